Imports Xunit
Imports Phantom_Canvas
Imports PhantomCanvas.Core.Common

' The brush tool's own geometry in MainWindow.StrokeGeometry.vb (module StrokeGeometry), which EndPainting uses
' to turn a painted stroke into capsule segments.
Public Class WindowLogicTests
    Private Shared Function Path(ParamArray xy As Single()) As List(Of Vec2)
        Return Enumerable.Range(0, xy.Length \ 2).Select(Function(i) New Vec2(xy(2 * i), xy(2 * i + 1))).ToList()
    End Function

    <Fact>
    Public Sub SimplificationKeepsEndsAndFarPointsOnly()
        ' (5, 3) is 3 from the chord of the whole path; once it is kept, (2.5, 1.8) and (7.5, 1.2)
        ' lie about 0.26 from the chords on either side of it.
        Dim points = Path(0, 0, 2.5F, 1.8F, 5, 3, 7.5F, 1.2F, 10, 0)
        Assert.Equal(Path(0, 0, 5, 3, 10, 0), StrokeGeometry.Rdp(points, 0.5F))
        Assert.Equal(Path(0, 0, 10, 0), StrokeGeometry.Rdp(points, 3.5F))
    End Sub

    <Fact>
    Public Sub CapsulesJoinNeighbouringPointsAndKeepTheCorner()
        Dim caps = StrokeGeometry.BuildMergedCapsules(Path(0, 0, 10, 0, 10, 10), 3.5F)
        Assert.Equal({Tuple.Create(New Vec2(0, 0), New Vec2(10, 0)), Tuple.Create(New Vec2(10, 0), New Vec2(10, 10))}, caps)
        Assert.Empty(StrokeGeometry.BuildMergedCapsules(Path(4, 4), 3.5F))
    End Sub
End Class
