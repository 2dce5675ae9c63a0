Imports System.Numerics
Imports System.Windows.Media

''' <summary>
''' SDF Circle node - Signed distance to circle boundary
''' </summary>
Public Class CircleNode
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

    ' Circle-specific properties
    Property Center As Vec2
    Property Radius As Single

    Public Sub New(center As Vec2, radius As Single)
        Me.Center = center
        Me.Radius = radius
    End Sub

    ''' <summary>
    ''' Evaluate signed distance to circle boundary
    ''' </summary>
    Public Function Evaluate(world As Vec2) As SdfSample Implements ISdfNode.Evaluate
        Dim distance = (world - Center).Length() - Radius
        Return New SdfSample(distance, Id)
    End Function

    ''' <summary>
    ''' Calculate Axis-Aligned Bounding Box
    ''' </summary>
    Public Function GetAabb() As RectF Implements ISdfNode.GetAabb
        Dim r = New Vec2(Radius, Radius)
        Return RectF.FromCenter(Center, r * 2.0F)
    End Function
End Class
