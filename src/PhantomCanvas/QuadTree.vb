Imports PhantomCanvas.Core.Common
Public Class QuadTree
    ''' <summary>
    ''' Indices and Rects are parallel lists, where position i of one matches position i of the
    ''' other; Children stays Nothing until the node is split.
    ''' </summary>
    Private Class Node
        Public ReadOnly Bounds As RectF
        Public ReadOnly Depth As Integer
        Public ReadOnly Indices As List(Of Integer)
        Public ReadOnly Rects As List(Of RectF)
        Public Children As Node()

        Public Sub New(ByVal b As RectF, ByVal d As Integer)
            Bounds = b
            Depth = d
            Indices = New List(Of Integer)()
            Rects = New List(Of RectF)()
        End Sub
    End Class

    Private ReadOnly _root As Node
    Private ReadOnly _maxDepth As Integer
    Private ReadOnly _capacity As Integer

    Public Sub New(ByVal bounds As RectF, Optional ByVal capacity As Integer = 8, Optional ByVal maxDepth As Integer = 8)
        ' A degenerate box is widened to at least 1 unit on each side, so 0×50 becomes 1×50 and
        ' Subdivide never halves a zero or negative size.
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then
            bounds.Width = Math.Max(bounds.Width, 1.0F)
            bounds.Height = Math.Max(bounds.Height, 1.0F)
        End If
        _root = New Node(bounds, 0)
        _maxDepth = maxDepth
        _capacity = capacity
    End Sub

    Public Sub Insert(ByVal rect As RectF, ByVal index As Integer)
        InsertNode(_root, rect, index)
    End Sub

    Public Function Query(ByVal area As RectF) As List(Of Integer)
        Dim result As New List(Of Integer)()
        QueryInternal(_root, area, result)
        Return result
    End Function

    Private Sub InsertNode(ByVal n As Node, ByVal rect As RectF, ByVal index As Integer)
        ' An item moves down only into a child that wholly contains it; one straddling a quadrant
        ' line, or lying outside the root, stays in this node.
        If n.Children IsNot Nothing Then
            Dim fit = GetFittingChild(n, rect)
            If fit IsNot Nothing Then
                InsertNode(fit, rect, index)
                Return
            End If
        End If
        n.Indices.Add(index)
        n.Rects.Add(rect)
        ' With the default capacity of 8, the ninth item held here triggers a split; a node at
        ' _maxDepth keeps growing without limit.
        If n.Indices.Count > _capacity AndAlso n.Depth < _maxDepth Then
            If n.Children Is Nothing Then Subdivide(n)
            Dim i As Integer = 0
            ' i advances only when an item stays, because RemoveAt shifts the next item into slot
            ' i; re-inserting into a child may split that child in turn.
            While i < n.Indices.Count
                Dim childIdx = n.Indices(i)
                Dim childRect = n.Rects(i)
                Dim fit = GetFittingChild(n, childRect)
                If fit IsNot Nothing Then
                    n.Indices.RemoveAt(i)
                    n.Rects.RemoveAt(i)
                    InsertNode(fit, childRect, childIdx)
                Else
                    i += 1
                End If
            End While
        End If
    End Sub

    Private Function GetFittingChild(ByVal n As Node, ByVal r As RectF) As Node
        If n.Children Is Nothing Then Return Nothing
        For Each c As Node In n.Children
            ' Edges count as inside and children are tried in order, so a rect that fits more than
            ' one child goes to the first.
            If Contains(c.Bounds, r) Then Return c
        Next
        Return Nothing
    End Function

    Private Function Contains(ByVal a As RectF, ByVal b As RectF) As Boolean
        Return b.Left >= a.Left AndAlso b.Right <= a.Right AndAlso b.Top >= a.Top AndAlso b.Bottom <= a.Bottom
    End Function

    Private Sub QueryInternal(ByVal n As Node, ByVal area As RectF, ByVal result As List(Of Integer))
        ' Subtrees whose bounds miss the area are pruned, and results come in traversal order, a
        ' node's own items before its children's.
        If Not n.Bounds.Intersects(area) Then Return
        For i As Integer = 0 To n.Indices.Count - 1
            If i < n.Rects.Count AndAlso n.Rects(i).Intersects(area) Then result.Add(n.Indices(i))
        Next
        If n.Children IsNot Nothing Then
            For Each c As Node In n.Children
                QueryInternal(c, area, result)
            Next
        End If
    End Sub

    Private Sub Subdivide(ByVal n As Node)
        Dim b = n.Bounds
        Dim hw = b.Width / 2.0F
        Dim hh = b.Height / 2.0F
        Dim x = b.X
        Dim y = b.Y
        ' Bounds 0,0,100,100 give four 50×50 quadrants at (0,0), (50,0), (50,50) and (0,50), in
        ' that order.
        Dim q As RectF() = {New RectF(x, y, hw, hh), New RectF(x + hw, y, hw, hh), New RectF(x + hw, y + hh, hw, hh), New RectF(x, y + hh, hw, hh)}
        n.Children = New Node(3) {}
        For i As Integer = 0 To 3
            n.Children(i) = New Node(q(i), n.Depth + 1)
        Next
    End Sub
End Class
