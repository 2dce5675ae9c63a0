Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Rendering
Imports System.Runtime.CompilerServices
Public Class Scene
    ' A scene is a manifold of layers. Each layer holds its own nodes.
    Public Property Layers As New List(Of Layer)()

    ' For UI convenience across thousands of commands, we provide a "Nodes" facade
    ' that maps to the first layer. This prevents breaking thousands of commands.
    Public Property Nodes As List(Of ISdfNode)
        Get
            ' Reading Nodes on an empty scene has a side effect: it first creates a layer named
            ' "Layer 1".
            If Layers.Count = 0 Then Layers.Add(New Layer() With {.Name = "Layer 1"})
            Return Layers(0).Nodes
        End Get
        Set(value As List(Of ISdfNode))
            If Layers.Count = 0 Then Layers.Add(New Layer() With {.Name = "Layer 1"})
            ' Assigning Nothing stores an empty list instead, so later loops over the first
            ' layer's nodes never meet Nothing.
            Layers(0).Nodes = If(value, New List(Of ISdfNode)())
        End Set
    End Property

    ' ── Evaluation & Hit Testing ──
    Public Function Evaluate(ByVal point As Vec2) As SdfSample
        ' PositiveInfinity means nothing has been accumulated yet, so the first node of each
        ' accumulator sets it directly instead of blending with infinity.
        Dim sceneDist As Single = Single.PositiveInfinity
        Dim carveDist As Single = Single.PositiveInfinity

        ' Layers and nodes are folded in list order, so reordering them can change the result.
        For Each lyr In Layers
            If Not lyr.Visible Then Continue For

            ' The world point is carried into each layer's local space, so the layer's Transform
            ' moves all its nodes at once.
            Dim localPoint = lyr.Transform.ToLocal(point)

            For Each node In lyr.Nodes
                Dim sample = node.Evaluate(localPoint)
                Dim nodeDist = sample.Distance
                Dim k = node.SmoothK

                ' A carve node feeds two things: carveDist, the union of all carve shapes, and a
                ' cut into the scene built so far.
                If node.BlendOp = SdfBlendOp.Carve Then
                    If carveDist = Single.PositiveInfinity Then
                        carveDist = nodeDist
                    Else
                        carveDist = If(k > 0, SdfOps.SmoothMin(carveDist, nodeDist, k), Math.Min(carveDist, nodeDist))
                    End If

                    ' Apply carve to the already accumulated scene geometry
                    If sceneDist <> Single.PositiveInfinity Then
                        ' The cut removes the carve shape grown by CarveOffset: a scene distance
                        ' of -3 and a carve distance of -1 with offset 0 give max(-3, 1) = 1, so
                        ' the point ends up outside; a carve met before any scene geometry cuts
                        ' nothing.
                        Dim carveDistRaw = nodeDist - node.CarveOffset
                        Dim negCarve = -carveDistRaw
                        sceneDist = If(k > 0, SdfOps.SmoothMax(sceneDist, negCarve, k), Math.Max(sceneDist, negCarve))
                    End If
                Else
                    ' A k above zero switches each blend to its smooth SdfOps variant, while zero
                    ' or negative k gives the hard min or max.
                    Select Case node.BlendOp
                        Case SdfBlendOp.Union
                            If sceneDist = Single.PositiveInfinity Then
                                sceneDist = nodeDist
                            Else
                                sceneDist = If(k > 0, SdfOps.SmoothMin(sceneDist, nodeDist, k), Math.Min(sceneDist, nodeDist))
                            End If
                        Case SdfBlendOp.Intersect
                            If sceneDist = Single.PositiveInfinity Then
                                sceneDist = nodeDist
                            Else
                                sceneDist = If(k > 0, SdfOps.SmoothMax(sceneDist, nodeDist, k), Math.Max(sceneDist, nodeDist))
                            End If
                        Case SdfBlendOp.Subtract
                            If sceneDist = Single.PositiveInfinity Then
                                ' A Subtract with nothing before it clamps to zero, so a nodeDist
                                ' of -2 gives 0 and a nodeDist of 3 stays 3.
                                sceneDist = If(k > 0, SdfOps.SmoothMax(nodeDist, 0.0F, k), Math.Max(nodeDist, 0.0F))
                            Else
                                Dim neg = -nodeDist
                                sceneDist = If(k > 0, SdfOps.SmoothMax(sceneDist, neg, k), Math.Max(sceneDist, neg))
                            End If
                    End Select
                End If
            Next
        Next

        Dim dist As Single
        If sceneDist = Single.PositiveInfinity AndAlso carveDist = Single.PositiveInfinity Then
            dist = Single.PositiveInfinity
        ElseIf sceneDist = Single.PositiveInfinity Then
            dist = carveDist
        ElseIf carveDist = Single.PositiveInfinity Then
            dist = sceneDist
        Else
            ' Carve shapes are unioned back into the final result, so a scene distance of 2 and a
            ' carve distance of 0.5 yield 0.5; with no geometry at all the result is
            ' PositiveInfinity.
            dist = Math.Min(sceneDist, carveDist)
        End If

        Return New SdfSample(dist, -1)
    End Function

    Public Function Query(ByVal rect As RectF) As List(Of ISdfNode)
        Dim results As New List(Of ISdfNode)()
        For Each lyr In Layers
            If Not lyr.Visible Then Continue For
            ' Node boxes sit in the layer's space, so the world area is carried into it, as Evaluate
            ' carries its point, and bounded there.
            Dim corners = {lyr.Transform.ToLocal(New Vec2(rect.Left, rect.Top)), lyr.Transform.ToLocal(New Vec2(rect.Right, rect.Top)),
                           lyr.Transform.ToLocal(New Vec2(rect.Left, rect.Bottom)), lyr.Transform.ToLocal(New Vec2(rect.Right, rect.Bottom))}
            ' Taking min and max over all four mapped corners gives a local box that covers them
            ' with non-negative width and height, however ToLocal orients them.
            Dim minX = corners.Min(Function(c) c.X), minY = corners.Min(Function(c) c.Y)
            Dim localRect As New RectF(minX, minY, corners.Max(Function(c) c.X) - minX, corners.Max(Function(c) c.Y) - minY)
            For Each n In lyr.Nodes
                ' Only bounding boxes are compared, so a node can be returned where its shape
                ' misses the area; results follow layer order, then node order.
                If n.GetAabb().Intersects(localRect) Then results.Add(n)
            Next
        Next
        Return results
    End Function
End Class

Public Module SdfOps
    ' These are duplicated here to avoid C# compiler issues with inheriting
    ' "Module-hidden" types from the core library.

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function SmoothMin(ByVal a As Single, ByVal b As Single, ByVal k As Single) As Single
        If k <= 0 Then Return Math.Min(a, b)
        ' h is 0.5 when a equals b and clamps to 0 or 1 once they differ by k or more, where the
        ' correction k*h*(1-h) vanishes; a=b=0 with k=1 gives h=0.5 and a result of -0.25, below
        ' both inputs.
        Dim h = SdfMath.Clamp(0.5F + 0.5F * (b - a) / k, 0.0F, 1.0F)
        Return SdfMath.Lerp(b, a, h) - k * h * (1.0F - h)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function SmoothMax(ByVal a As Single, ByVal b As Single, ByVal k As Single) As Single
        ' Negating both inputs and the result turns the smooth min into a smooth max with the same
        ' k, so a k of zero or less gives the exact max.
        Return -SmoothMin(-a, -b, k)
    End Function
End Module
