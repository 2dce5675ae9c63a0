''' <summary>
''' Converts screen pixel positions to world coordinates using a zoom factor and an offset, so the
''' centre of the screen lands on Offset.
''' </summary>
Public Class Viewport
    Public Sub New()
        ' Zoom starts at 1 because ScreenToWorld divides by it, and a zero Zoom would give
        ' infinite or NaN coordinates.
        Zoom = 1.0F
        Offset = New Vec2(0F, 0F)
    End Sub

    Public Property Zoom As Single

    Public Property Offset As Vec2

    Public Function ScreenToWorld(x As Integer, y As Integer, width As Integer, height As Integer) As Vec2
        Dim halfWidth As Single = width / 2.0F
        Dim halfHeight As Single = height / 2.0F
        ' Screen centre maps to Offset; e.g. x=500, width=800, Zoom=2, Offset.X=10 gives
        ' (500-400)/2+10 = 60.
        Dim worldX As Single = (x - halfWidth) / Zoom + Offset.X
        Dim worldY As Single = (y - halfHeight) / Zoom + Offset.Y
        Return New Vec2(worldX, worldY)
    End Function
End Class
