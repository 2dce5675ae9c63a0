' Rotates world points about a pivot before mapping them to the screen, and holds brush-stroke
' geometry helpers. Rdp simplifies a polyline with Ramer–Douglas–Peucker, using
' PerpendicularDistance to measure each point's deviation, and BuildMergedCapsules turns a point
' list into consecutive segment pairs.
Option Strict On
Imports System.Windows
Imports PhantomCanvas.Core.Common
Imports Phantom_Canvas.Interop

Partial Public Class MainWindow
    Inherits Global.System.Windows.Window

#Region "Point Helpers with Rotation"
        Private Function WorldToScreenWithRotation(ByVal w As Vec2, ByVal pivot As Vec2, ByVal angleDeg As Double) As Point
            ' Applies the standard 2D rotation about the pivot. For example, 90 degrees with pivot
            ' (0,0) takes (1,0) to about (0,1).
            Dim rad As Double = angleDeg * Math.PI / 180.0
            Dim cosA As Double = Math.Cos(rad)
            Dim sinA As Double = Math.Sin(rad)
            Dim dx As Double = w.X - pivot.X
            Dim dy As Double = w.Y - pivot.Y
            ' The rotated coordinates are narrowed to Single before being passed to
            ' WorldToScreenPoint.
            Dim rotX As Single = CType(pivot.X + dx * cosA - dy * sinA, Single)
            Dim rotY As Single = CType(pivot.Y + dx * sinA + dy * cosA, Single)
            Return WorldToScreenPoint(CoreTypes.CreateVec2(rotX, rotY))
        End Function
#End Region


#Region "Group / Layer Helpers"

        Private Sub ExpandSelectionIfGrouped(ByVal nodeId As Guid)

        End Sub

#End Region

End Class

''' <summary>Stroke geometry helpers of the brush tool; they touch no WPF type.</summary>
Friend Module StrokeGeometry

        ''' <summary>
        ''' Recursive: it keeps both endpoints, and while the farthest interior point lies beyond
        ''' epsilon it splits there and simplifies each half. Lists with fewer than three points
        ''' come back as an unchanged copy.
        ''' </summary>
        Friend Function Rdp(ByVal points As List(Of Vec2), ByVal epsilon As Single) As List(Of Vec2)
            If points.Count < 3 Then Return New List(Of Vec2)(points)
            Dim startPt As Vec2 = points(0)
            Dim endPt As Vec2 = points(points.Count - 1)
            Dim maxDist As Single = 0
            Dim index As Integer = -1
            For i As Integer = 1 To points.Count - 2
                Dim dist As Single = PerpendicularDistance(points(i), startPt, endPt)
                If dist > maxDist Then
                    maxDist = dist
                    index = i
                End If
            Next
            If maxDist > epsilon Then
                Dim left As List(Of Vec2) = Rdp(points.GetRange(0, index + 1), epsilon)
                Dim right As List(Of Vec2) = Rdp(points.GetRange(index, points.Count - index), epsilon)
                Dim result As New List(Of Vec2)(left)
                ' The split point ends the left half and starts the right half, so it is dropped
                ' once to avoid a duplicate.
                result.RemoveAt(result.Count - 1)
                result.AddRange(right)
                Return result
            Else
                ' Every interior point lies within epsilon, so the run collapses to its two
                ' endpoints.
                Return New List(Of Vec2)(New Vec2() {
                    startPt,
                    endPt
                })
            End If
        End Function

        Private Function PerpendicularDistance(ByVal pt As Vec2, ByVal lineStart As Vec2, ByVal lineEnd As Vec2) As Single
            Dim dx As Single = lineEnd.X - lineStart.X
            Dim dy As Single = lineEnd.Y - lineStart.Y
            Dim mag As Double = Math.Sqrt(dx * dx + dy * dy)
            ' A zero-length segment has no direction, so the plain distance to its start point is
            ' used instead.
            If mag < 0.000001 Then
                Return CType(Math.Sqrt(Math.Pow(pt.X - lineStart.X, 2) + Math.Pow(pt.Y - lineStart.Y, 2)), Single)
            End If
            ' The cross product divided by the segment length gives the distance. Line (0,0)-(4,0)
            ' with point (2,3) gives cross -12, and 12/4 = 3.
            Dim cross As Single = (pt.X - lineStart.X) * dy - (pt.Y - lineStart.Y) * dx
            Return CType(Math.Abs(cross) / mag, Single)
        End Function

        Friend Function BuildMergedCapsules(ByVal points As List(Of Vec2), ByVal threshold As Single) As List(Of Tuple(Of Vec2, Vec2))
            Dim result As New List(Of Tuple(Of Vec2, Vec2))()
            ' n points yield n-1 pairs, each joining a point to the next one.
            If points.Count < 2 Then Return result
            For i As Integer = 0 To points.Count - 2
                result.Add(Tuple.Create(points(i), points(i + 1)))
            Next
            Return result
        End Function

End Module
