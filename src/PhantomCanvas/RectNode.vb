Imports System.Numerics
Imports System.Windows.Media

''' <summary>
''' SDF rounded rectangle node - Supports corner radius and rotation
''' </summary>
Public Class RectNode
    Implements ISdfNode

    ' Interface implementations
    Property Id As Integer Implements ISdfNode.Id
    Property Name As String Implements ISdfNode.Name
    Property BlendOp As SdfBlendOp = SdfBlendOp.Union Implements ISdfNode.BlendOp
    Property SmoothK As Single = 0 Implements ISdfNode.SmoothK
    Property CarveOffset As Single = 0 Implements ISdfNode.CarveOffset
    Property FillColor As Color = Colors.Black Implements ISdfNode.FillColor
    Property StrokeColor As Color = Colors.DarkRed Implements ISdfNode.StrokeColor
    Property StrokeEnabled As Boolean = True Implements ISdfNode.StrokeEnabled

    ' Rectangle-specific properties
    Property Center As Vec2
    Property Size As Vec2  ' Width and height
    Property Radius As Single  ' Corner radius
    Property RotationDegrees As Single  ' Rotation angle

    Public Sub New(center As Vec2, size As Vec2, Optional cornerRadius As Single = 0)
        Me.Center = center
        Me.Size = size
        Me.Radius = cornerRadius
        Me.RotationDegrees = 0
    End Sub

    ''' <summary>
    ''' Evaluate signed distance to rectangle boundary (with corner radius)
    ''' </summary>
    Public Function Evaluate(world As Vec2) As SdfSample Implements ISdfNode.Evaluate
        ' Translate to local space
        Dim p = world - Center
        If Math.Abs(RotationDegrees) > 0.0001 Then
            ' Rotate into local space
            Dim rad As Double = RotationDegrees * Math.PI / 180.0
            Dim cos = CSng(Math.Cos(-rad))
            Dim sin = CSng(Math.Sin(-rad))
            Dim x = p.X * cos - p.Y * sin
            Dim y = p.X * sin + p.Y * cos
            p = New Vec2(x, y)
        End If

        ' Calculate half size
        Dim s = Size * 0.5F
        Dim q = Vec2.Abs(p) - (s - New Vec2(Radius, Radius))

        ' SDF of rounded rectangle (length of max part + min part - radius)
        Dim outside = New Vec2(Math.Max(q.X, 0), Math.Max(q.Y, 0))
        Dim dOutside As Single = outside.Length()
        Dim dInside As Single = Math.Min(Math.Max(q.X, q.Y), 0)
        Dim distance = dOutside + dInside - Radius

        Return New SdfSample(distance, Id)
    End Function

    ''' <summary>
    ''' Calculate Axis-Aligned Bounding Box for rotated rectangle
    ''' </summary>
    Public Function GetAabb() As RectF Implements ISdfNode.GetAabb
        Dim halfW = Size.X * 0.5F
        Dim halfH = Size.Y * 0.5F

        ' Calculate four corners (local space)
        Dim corners = {
            New Vec2(-halfW, -halfH),
            New Vec2(halfW, -halfH),
            New Vec2(halfW, halfH),
            New Vec2(-halfW, halfH)
        }

        ' Initialize min/max bounds
        Dim minX As Single = Single.PositiveInfinity
        Dim minY As Single = Single.PositiveInfinity
        Dim maxX As Single = Single.NegativeInfinity
        Dim maxY As Single = Single.NegativeInfinity

        ' Pre-calculate rotation values
        Dim cosR As Single = 1
        Dim sinR As Single = 0
        If Math.Abs(RotationDegrees) > 0.0001 Then
            Dim rad As Double = RotationDegrees * Math.PI / 180.0
            cosR = CSng(Math.Cos(rad))
            sinR = CSng(Math.Sin(rad))
        End If

        ' Rotate each corner and find bounds
        For Each corner In corners
            Dim rotX = corner.X * cosR - corner.Y * sinR
            Dim rotY = corner.X * sinR + corner.Y * cosR

            ' Translate to world space
            Dim worldX = Center.X + rotX
            Dim worldY = Center.Y + rotY

            ' Update bounds
            If worldX < minX Then minX = worldX
            If worldY < minY Then minY = worldY
            If worldX > maxX Then maxX = worldX
            If worldY > maxY Then maxY = worldY
        Next

        Return New RectF(minX, minY, Math.Max(0, maxX - minX), Math.Max(0, maxY - minY))
    End Function
End Class
