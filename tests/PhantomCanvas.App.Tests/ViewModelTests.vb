Imports System.IO
Imports System.Windows.Input
Imports Phantom_Canvas
Imports Phantom_Canvas.ViewModels
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports Xunit

''' <summary>Drives ModularMainViewModel the way MainWindow does, on a 64×48 viewport.</summary>
Friend Module ViewModelTestKit
    ''' <summary>
    ''' The view centre maps to pixel (32, 24), half of each size, and every pixel coordinate in the
    ''' asserts rests on that.
    ''' </summary>
    Friend Const W As Integer = 64
    Friend Const H As Integer = 48
    ''' <summary>
    ''' Two distinct fills, compared with rendered pixels through ToUInt32.
    ''' </summary>
    Friend ReadOnly Red As New ColorRgba(220, 30, 40, 255)
    Friend ReadOnly Blue As New ColorRgba(20, 40, 230, 255)

    Friend Function NewViewModel() As ModularMainViewModel
        ' The viewport size is set in the initializer, before any add or render.
        Return New ModularMainViewModel() With {.ViewportWidth = W, .ViewportHeight = H}
    End Function

    ''' <summary>Runs an add command with the view centred on (x, y), where the command puts the shape.</summary>
    Friend Function AddAt(vm As ModularMainViewModel, command As ICommand, x As Single, y As Single) As SdfNode
        ' Add commands place the shape at the view centre, so centring on (x, y) at zoom 1 puts it
        ' there; the last node of the active layer is the new one only when it was added at top
        ' level.
        vm.SetViewportTransform(x, y, 1.0F)
        command.Execute(Nothing)
        Return vm.ActiveLayer.Nodes.Last()
    End Function

    Friend Function Render(vm As ModularMainViewModel) As UInteger()
        ' The buffer is sized exactly W × H, because a buffer of any other length is rejected.
        Dim frame(W * H - 1) As UInteger
        vm.RenderCurrentDocumentInto(frame)
        Return frame
    End Function

    Friend Function Pixel(frame As UInteger(), x As Integer, y As Integer) As UInteger
        ' Pixels are stored by rows, so (x, y) is at y × W + x; for example, (7, 24) is index 24 ×
        ' 64 + 7 = 1543.
        Return frame(y * W + x)
    End Function

    Friend Function Node(vm As ModularMainViewModel, id As Guid) As SdfNode
        ' The node is looked up by id in CurrentDocument each time, so asserts see the document as
        ' it stands after undo, redo or load.
        Return vm.CurrentDocument.FindNode(id)
    End Function
End Module

Public Class ViewModelTests

    <Fact>
    Public Sub AddCommands_PutEachKindOfShapeInTheActiveLayer_OneUndoStepEach()
        Dim vm = NewViewModel()
        ' The text command asks for its text in a dialog, which cannot open here.
        For Each cmd In {vm.AddCircleCommand, vm.AddEllipseCommand, vm.AddCapsuleCommand, vm.AddAnnulusCommand,
                             vm.AddRectCommand, vm.AddPolyCurveCommand, vm.AddBezierCommand}
            ' Seven commands and two direct calls make nine nodes, and together with the initial
            ' state the history holds ten entries.
            cmd.Execute(Nothing)
        Next
        vm.AddRegularPolygon(6, 40.0F)
        vm.AddPolyNode(New List(Of Vec2) From {New Vec2(0, 0), New Vec2(30, 0), New Vec2(0, 30)})

        ' AddPolyNode produces a PolyCurveNode, the same type as the poly-curve command.
        Assert.Equal({GetType(CircleNode), GetType(EllipseNode), GetType(CapsuleNode), GetType(AnnulusNode), GetType(RectNode),
                      GetType(PolyCurveNode), GetType(BezierNode), GetType(RegularPolygonNode), GetType(PolyCurveNode)},
                     vm.ActiveLayer.Nodes.Select(Function(n) n.GetType()))
        ' Index 7 is the regular polygon, with the 6 sides passed in.
        Assert.Equal(6, CType(vm.ActiveLayer.Nodes(7), RegularPolygonNode).Sides)
        Assert.Equal(10, vm.HistoryEntries.Count)
        Assert.Equal("Undo Add poly node", vm.UndoLabel)
    End Sub

    <Fact>
    Public Sub HitTest_SelectsTheShapeUnderThePointer_CtrlAdds_AndClearEmptiesTheSelection()
        Dim vm = NewViewModel()
        Dim circle = AddAt(vm, vm.AddCircleCommand, -100, 0)
        Dim rect = AddAt(vm, vm.AddRectCommand, 100, 0)
        ' At zoom 0.25 both shapes fit inside the 64-pixel width.
        vm.SetViewportTransform(0, 0, 0.25F)

        ' At zoom 0.25 world x maps to pixel 32 + x / 4: the circle is at pixel 7, the rectangle at 57.
        Dim hit = vm.HitTest(7, 24)
        Assert.Same(circle, hit.Node)
        ' SelectNode with False replaces the selection, and with True it adds to it.
        vm.SelectNode(hit.Node.Id, False)
        vm.SelectNode(vm.HitTest(57, 24).Node.Id, True)
        Dim selected = vm.SelectedNodes.Select(Function(n) n.Id).ToList()
        Assert.Equal(2, selected.Count)
        Assert.Contains(circle.Id, selected)
        Assert.Contains(rect.Id, selected)

        ' A click between the shapes finds no node, which is what clears the selection in the window.
        Assert.Null(vm.HitTest(32, 24).Node)
        ' HitTest only reports what is under the point; clearing the selection is a separate call.
        vm.ClearSelection()
        Assert.Empty(vm.SelectedNodes)
    End Sub

    <Fact>
    Public Sub MoveRotateAndScale_CommitOneUndoStepEach_ThatUndoAndRedoRestore()
        Dim vm = NewViewModel()
        Dim id = AddAt(vm, vm.AddCircleCommand, 0, 0).Id
        vm.SelectNode(id)

        ' Each Begin, Update and Commit is one undo step; the rotate and scale start from the
        ' moved position (30, 10).
        vm.BeginMove(0, 0)
        vm.UpdateMove(30, 10)
        vm.CommitTransform()
        vm.BeginRotate(30, 10)
        vm.UpdateRotate(90)
        vm.CommitTransform()
        vm.BeginScale(30, 10)
        ' Scaling by 2 doubles radius × scale from 50 to 100.
        vm.UpdateScale(2, 2)
        vm.CommitTransform()

        Dim circle = CType(Node(vm, id), CircleNode)
        Assert.Equal(New Vec2(30, 10), circle.Position)
        Assert.Equal(90.0F, circle.Rotation, 0.01F)
        Assert.Equal(100.0F, circle.Radius * circle.Scale, 0.01F)
        Assert.Equal("Undo Scale selection", vm.UndoLabel)

        ' Two undos remove the scale and the rotate and leave the move: rotation 0, size 50,
        ' position still (30, 10).
        vm.UndoCommand.Execute(Nothing)
        vm.UndoCommand.Execute(Nothing)
        circle = CType(Node(vm, id), CircleNode)
        Assert.Equal(0.0F, circle.Rotation, 0.01F)
        Assert.Equal(50.0F, circle.Radius * circle.Scale, 0.01F)
        Assert.Equal(New Vec2(30, 10), circle.Position)

        ' Redo reapplies the rotate, and the scale is then next, which is why the label names it.
        vm.RedoCommand.Execute(Nothing)
        Assert.Equal(90.0F, Node(vm, id).Rotation, 0.01F)
        Assert.Equal("Redo Scale selection", vm.RedoLabel)
    End Sub

    <Fact>
    Public Sub DuplicateAndDelete_WorkOnTheSelection()
        Dim vm = NewViewModel()
        Dim keep = AddAt(vm, vm.AddCircleCommand, -60, 0)
        Dim original = AddAt(vm, vm.AddRectCommand, 60, 0)
        vm.SelectNode(original.Id)

        ' Duplicate adds a rectangle with a new id to the same layer; the copy is the node that is
        ' neither the circle nor the original.
        vm.DuplicateCommand.Execute(Nothing)
        Assert.Equal(3, vm.ActiveLayer.Nodes.Count)
        Dim copy = vm.ActiveLayer.Nodes.Single(Function(n) n.Id <> keep.Id AndAlso n.Id <> original.Id)
        Assert.IsType(Of RectNode)(copy)

        vm.SelectNode(original.Id)
        vm.SelectNode(copy.Id, True)
        ' Deleting both rectangles leaves only the circle and empties the selection.
        vm.DeleteCommand.Execute(Nothing)
        Assert.Equal({keep.Id}, vm.ActiveLayer.Nodes.Select(Function(n) n.Id))
        Assert.Empty(vm.SelectedNodes)
    End Sub

    <Fact>
    Public Sub GroupEnterExitUngroup_RunAsTheirOwnUndoSteps()
        Dim vm = NewViewModel()
        Dim a = AddAt(vm, vm.AddCircleCommand, -60, 0)
        Dim b = AddAt(vm, vm.AddRectCommand, 60, 0)
        vm.SelectNode(a.Id)
        vm.SelectNode(b.Id, True)

        Assert.True(vm.GroupCommand.CanExecute(Nothing))
        ' Grouping replaces the two nodes with one group that keeps their order, and the group
        ' becomes the selection.
        vm.GroupCommand.Execute(Nothing)
        Dim group = Assert.IsType(Of GroupNode)(Assert.Single(vm.ActiveLayer.Nodes))
        Assert.Equal({a.Id, b.Id}, group.Children.Select(Function(n) n.Id))
        Assert.Equal(group.Id, Assert.Single(vm.SelectedNodes).Id)
        Assert.Equal("Undo Group", vm.UndoLabel)

        ' Entering the group clears the selection, and exiting selects the group again.
        vm.EnterGroupCommand.Execute(Nothing)
        Assert.Equal(group.Id, vm.IsolatedGroupId)
        Assert.Empty(vm.SelectedNodes)
        vm.ExitGroupCommand.Execute(Nothing)
        Assert.False(vm.IsIsolatingGroup)
        Assert.Equal(group.Id, Assert.Single(vm.SelectedNodes).Id)

        ' Ungroup puts the children back at top level in their order, as a separate undo step.
        vm.UngroupCommand.Execute(Nothing)
        Assert.Equal({a.Id, b.Id}, vm.ActiveLayer.Nodes.Select(Function(n) n.Id))
        Assert.Equal("Undo Ungroup", vm.UndoLabel)
    End Sub

    <Fact>
    Public Sub AlignAndDistribute_MoveTheSelectedBounds()
        Dim vm = NewViewModel()
        ' The three rectangles start with centre y values of 0, 30 and -10, and each one is added
        ' to the selection.
        Dim nodes = {AddAt(vm, vm.AddRectCommand, -100, 0), AddAt(vm, vm.AddRectCommand, 20, 30), AddAt(vm, vm.AddRectCommand, 100, -10)}
        For Each n In nodes
            vm.SelectNode(n.Id, True)
        Next

        vm.AlignTopCommand.Execute(Nothing)
        ' All three end at y -10, the y of the one already highest, so top here means the smaller
        ' y.
        Assert.All(nodes, Sub(n) Assert.Equal(-10.0F, Node(vm, n.Id).Position.Y, 0.01F))
        Assert.Equal("Undo Align top", vm.UndoLabel)

        vm.DistributeCentersXCommand.Execute(Nothing)
        ' Distributing centres keeps the outer x values -100 and 100 and moves the middle one from
        ' 20 to 0; the values are rounded to 2 places to absorb float error.
        Assert.Equal({-100.0F, 0.0F, 100.0F}, nodes.Select(Function(n) CSng(Math.Round(Node(vm, n.Id).Position.X, 2))))
    End Sub

    <Fact>
    Public Sub LayerCommands_AddRenameBlendReorderAndRemoveLayers()
        Dim vm = NewViewModel()
        Dim first = vm.ActiveLayer

        ' AddLayer appends "Layer 2" and makes it active at index 1.
        vm.AddLayerCommand.Execute(Nothing)
        Assert.Equal({"Layer 1", "Layer 2"}, vm.LayerDisplayNames)
        Assert.Equal(1, vm.SelectedLayerIndex)
        vm.ActiveLayerName = "Top"
        vm.ActiveLayerBlendMode = LayerBlendMode.Multiply
        Assert.Equal(LayerBlendMode.Multiply, vm.CurrentDocument.Layers(1).BlendMode)

        ' Layer up moves the active layer to index 0, and the selected index follows it.
        vm.LayerUpCommand.Execute(Nothing)
        Assert.Equal({"Top", "Layer 1"}, vm.LayerDisplayNames)
        Assert.Equal(0, vm.SelectedLayerIndex)

        ' Removing the active "Top" layer leaves the first layer as the active one.
        vm.RemoveLayerCommand.Execute(Nothing)
        Assert.Equal({"Layer 1"}, vm.LayerDisplayNames)
        Assert.Equal(first.Id, vm.ActiveLayer.Id)
    End Sub

    <Fact>
    Public Sub MoveToLayer_MovesTheSelectionAndActivatesTheTarget()
        Dim vm = NewViewModel()
        Dim circle = AddAt(vm, vm.AddCircleCommand, 0, 0)
        vm.AddLayerCommand.Execute(Nothing)
        vm.SelectedLayerIndex = 0
        vm.SelectNode(circle.Id)

        vm.MoveTargetIndex = 1
        ' The circle leaves layer 0 for layer 1, and the target layer becomes active.
        vm.MoveToLayerCommand.Execute(Nothing)

        Assert.Empty(vm.CurrentDocument.Layers(0).Nodes)
        Assert.Equal(circle.Id, Assert.Single(vm.CurrentDocument.Layers(1).Nodes).Id)
        Assert.Equal(1, vm.SelectedLayerIndex)
        ' The shape builder's next polygon lands on the target layer, now the active one.
        vm.AddPolyNode(New List(Of Vec2) From {New Vec2(0, 0), New Vec2(30, 0), New Vec2(0, 30)})
        Assert.Equal(2, vm.CurrentDocument.Layers(1).Nodes.Count)
    End Sub

    <Fact>
    Public Sub MoveNodeUpAndDown_ShiftTheSelectionInItsLayer_OneUndoStepEach()
        Dim vm = NewViewModel()
        Dim a = AddAt(vm, vm.AddCircleCommand, 0, 0).Id
        Dim b = AddAt(vm, vm.AddRectCommand, 0, 0).Id
        Dim c = AddAt(vm, vm.AddEllipseCommand, 0, 0).Id
        vm.SelectNode(c)

        ' Move up takes c from index 2 to 1; move down returns it, and one undo reverts only the
        ' down move.
        vm.MoveNodeUpCommand.Execute(Nothing)
        Assert.Equal({a, c, b}, vm.ActiveLayer.Nodes.Select(Function(n) n.Id))
        vm.MoveNodeDownCommand.Execute(Nothing)
        Assert.Equal({a, b, c}, vm.ActiveLayer.Nodes.Select(Function(n) n.Id))
        vm.UndoCommand.Execute(Nothing)
        Assert.Equal({a, c, b}, vm.ActiveLayer.Nodes.Select(Function(n) n.Id))
    End Sub

    <Fact>
    Public Sub InspectorSetters_WriteNamePositionSizeOpacityAndBooleanOpToTheNode()
        Dim vm = NewViewModel()
        Dim id = AddAt(vm, vm.AddRectCommand, 0, 0).Id
        vm.SelectNode(id)

        vm.SelectedName = "Box"
        vm.SelectedPosX = 12
        vm.SelectedPosY = -7
        vm.SelectedWidth = 40
        vm.SelectedHeight = 30
        ' Opacity 0.2 becomes alpha 51, which is 0.2 × 255.
        vm.SelectedOpacity = 0.2F
        vm.IsOpSubtract = True

        Dim rect = CType(Node(vm, id), RectNode)
        Assert.Equal("Box", rect.Name)
        Assert.Equal(New Vec2(12, -7), rect.Position)
        Assert.Equal(New Vec2(40, 30), rect.Size)
        Assert.Equal(51, rect.FillColor.A)
        Assert.Equal(BlendMode.Subtract, rect.BlendMode)
        Assert.True(vm.IsOpSubtract)
        ' The undo label comes from the last setter, IsOpSubtract, written out as words.
        Assert.Equal("Undo Edit is op subtract", vm.UndoLabel)
    End Sub

    <Fact>
    Public Sub RenderCurrentDocumentInto_DrawsEachShapeInItsColourOnTheBackground()
        Dim vm = NewViewModel()
        ' Each shape is selected right after it is added, so SetSelectedFillColor colours that
        ' shape.
        vm.SelectNode(AddAt(vm, vm.AddCircleCommand, -100, 0).Id)
        vm.SetSelectedFillColor(Red)
        vm.SelectNode(AddAt(vm, vm.AddRectCommand, 100, 0).Id)
        vm.SetSelectedFillColor(Blue)
        ' At zoom 0.25 the circle's centre is pixel 7 and the rectangle's is 57; pixel 32 lies
        ' between them and shows the background.
        vm.SetViewportTransform(0, 0, 0.25F)

        Dim frame = Render(vm)

        Assert.Equal(Red.ToUInt32(), Pixel(frame, 7, 24))
        Assert.Equal(Blue.ToUInt32(), Pixel(frame, 57, 24))
        Assert.Equal(vm.CurrentDocument.BackgroundColor.ToUInt32(), Pixel(frame, 32, 24))
        ' The test expects the GPU renderer to be selected.
        Assert.Equal("GPU", vm.SelectedRenderer)
    End Sub

    <Fact>
    Public Sub DropShadow_TurnedOnForTheLayer_DarkensTheFrameBesideTheShape()
        Dim vm = NewViewModel()
        AddAt(vm, vm.AddCircleCommand, 0, 0)
        vm.SetViewportTransform(0, 0, 0.25F)
        Dim before = Render(vm)

        vm.ShadowOffsetX = 60
        vm.ShadowOffsetY = 0
        ' Softness 0 and opacity 1 give a hard black shadow, so the pixel matches black exactly;
        ' enabling comes after every parameter is set.
        vm.ShadowSoftness = 0
        vm.ShadowOpacity = 1
        vm.ShadowColor = New ColorRgba(0, 0, 0, 255)
        vm.ShadowEnabled = True
        Dim after = Render(vm)

        ' The circle spans pixels 19.5 to 44.5; its shadow, 15 pixels to the right, reaches 59.5.
        Assert.Equal(vm.CurrentDocument.BackgroundColor.ToUInt32(), Pixel(before, 52, 24))
        Assert.Equal(New ColorRgba(0, 0, 0, 255).ToUInt32(), Pixel(after, 52, 24))
        ' The circle's centre pixel is unchanged, so the shadow does not cover the shape.
        Assert.Equal(Pixel(before, 32, 24), Pixel(after, 32, 24))
    End Sub

    <Fact>
    Public Sub Glow_TurnedOnAlone_StartsFromTheCardValues_AndTintsTheFrameBesideTheShape()
        Dim vm = NewViewModel()
        AddAt(vm, vm.AddCircleCommand, 0, 0)
        vm.SetViewportTransform(0, 0, 0.25F)
        Dim before = Render(vm)

        ' Only the enable flag is set, so the glow runs with the values the card already holds.
        vm.GlowEnabled = True
        Dim after = Render(vm)

        ' The circle ends at pixel 44.5; the glow reaches past it.
        Assert.Equal(vm.CurrentDocument.BackgroundColor.ToUInt32(), Pixel(before, 46, 24))
        ' Pixel 46 shows the background before the glow, so any change there comes from the glow.
        Assert.NotEqual(Pixel(before, 46, 24), Pixel(after, 46, 24))
    End Sub

    <Fact>
    Public Sub MoveControlPoint_OnATurnedScaledBezierInATurnedLayer_MovesThePointByTheWorldDelta()
        Dim vm = NewViewModel()
        Dim bezier = AddAt(vm, vm.AddBezierCommand, 0, 0)
        vm.SelectNode(bezier.Id)
        ' Rotation, scale and the layer's rotation are set straight on the objects, so the point's
        ' world position passes through all three.
        bezier.Rotation = 90
        bezier.Scale = 2
        vm.ActiveLayer.Rotation = 30
        ' Index 1 is the bezier's second control point.
        Dim start = vm.GetSelectedControlPoints()(1).WorldPosition

        ' The delta is given in world space, so the point moves by exactly (20, 0) in world space
        ' whatever the node and layer transforms.
        vm.MoveControlPoint(bezier.Id, 1, New Vec2(20, 0))

        Dim moved = vm.GetSelectedControlPoints()(1).WorldPosition
        Assert.Equal(start.X + 20, moved.X, 0.01F)
        Assert.Equal(start.Y, moved.Y, 0.01F)
    End Sub

    <Fact>
    Public Sub SaveNewAndLoadProject_BringTheDocumentBack()
        Dim vm = NewViewModel()
        Dim id = AddAt(vm, vm.AddCircleCommand, 25, -15).Id
        vm.SelectNode(id)
        vm.SelectedName = "Sun"
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pcanvas.json")
        Try
            ' Saving clears the dirty flag.
            vm.SaveProject(path)
            Assert.False(vm.CurrentDocument.IsDirty)

            ' A new document leaves no nodes in any layer.
            vm.NewDocumentCommand.Execute(Nothing)
            Assert.Empty(vm.CurrentDocument.Layers.SelectMany(Function(l) l.Nodes))

            ' Loading brings the node back with the same id, name and position, and makes the
            ' first layer active.
            vm.LoadProject(path)
            Dim circle = Node(vm, id)
            Assert.Equal("Sun", circle.Name)
            Assert.Equal(New Vec2(25, -15), circle.Position)
            Assert.Same(vm.CurrentDocument.Layers(0), vm.ActiveLayer)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ImportSvg_AddsALayerHoldingEachShapeOnce()
        Dim vm = NewViewModel()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".svg")
        ' The file holds two shapes, a rectangle and a circle.
        File.WriteAllText(path, "<svg xmlns='http://www.w3.org/2000/svg' width='100' height='100'>" &
                                "<rect x='10' y='10' width='30' height='20' fill='#ff0000'/>" &
                                "<circle cx='70' cy='60' r='15' fill='#0000ff'/></svg>")
        ' The shadow is turned on for the existing layer first, so the test can show that the
        ' effect panel switches to the imported layer.
        vm.ShadowEnabled = True
        Try
            ' The import adds one new layer, makes it active, and records one undo step.
            Dim result = vm.ImportSvg(path)

            Assert.Equal(2, vm.CurrentDocument.Layers.Count)
            Dim layer = vm.CurrentDocument.Layers(1)
            Assert.Same(layer, Assert.Single(result.Layers))
            Assert.Same(layer, vm.ActiveLayer)
            Assert.Equal(layer.Id, vm.CurrentDocument.ActiveLayerId)
            ' The effect panel now shows the imported layer, which has no drop shadow.
            Assert.False(vm.ShadowEnabled)
            ' Group nodes are left out so only leaf shapes are counted, and the distinct ids show
            ' that no shape was added twice.
            Dim shapes = layer.AllNodesDeep().Where(Function(n) Not TypeOf n Is GroupNode).ToList()
            Assert.Equal(2, shapes.Count)
            Assert.Equal(2, shapes.Select(Function(n) n.Id).Distinct().Count())
            Assert.Equal("Undo Import SVG", vm.UndoLabel)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub Keyframes_AddedOnTheTimeline_DrivePlaybackBetweenThem()
        Dim vm = NewViewModel()
        Dim id = AddAt(vm, vm.AddCircleCommand, 0, 0).Id
        vm.SelectNode(id)
        Dim timeline = vm.TimelineViewModel

        timeline.CurrentTime = 0
        ' Each key is added after Edit base, so it records base values: X 0 at 0 s, then X 400 set
        ' at 2 s.
        timeline.EditBaseCommand.Execute(Nothing)
        timeline.AddKeyframeCommand.Execute(Nothing)
        timeline.CurrentTime = 2
        timeline.EditBaseCommand.Execute(Nothing)
        vm.SelectedPosX = 400
        timeline.AddKeyframeCommand.Execute(Nothing)

        ' Stop rewinds to 0, and one second of updates after Play puts the cursor at 1.
        timeline.StopCommand.Execute(Nothing)
        timeline.PlayCommand.Execute(Nothing)
        vm.UpdateAnimation(1)
        Assert.Equal(1.0F, timeline.CurrentTime, 0.001F)
        Assert.True(vm.IsAnimationPreview)

        ' At zoom 1/8 on (200, 0), x = 0 is pixel 7 and x = 400 is pixel 57. Captured keys hold
        ' their value until the next key, so at 1 s the frame shows the circle at 0, at 2.5 s at 400.
        Dim background = vm.CurrentDocument.BackgroundColor.ToUInt32()
        vm.SetViewportTransform(200, 0, 0.125F)
        Dim frame = Render(vm)
        Assert.NotEqual(background, Pixel(frame, 7, 24))
        Assert.Equal(background, Pixel(frame, 57, 24))
        ' A further 1.5 s puts the cursor at 2.5 s, past the second key.
        vm.UpdateAnimation(1.5F)
        frame = Render(vm)
        Assert.Equal(background, Pixel(frame, 7, 24))
        Assert.NotEqual(background, Pixel(frame, 57, 24))
        ' The node's base X stays at 400, the value set before the second key was added.
        Assert.Equal(400.0F, Node(vm, id).Position.X)
    End Sub

    <Fact>
    Public Sub ExportPng_IsRefusedWhileTheLicenceRefuses_AndWritesNoFile()
        Dim vm = NewViewModel()
        AddAt(vm, vm.AddCircleCommand, 0, 0)
        ' The authorizer reads AppLicense.CanExport, which the test expects to refuse here.
        vm.ExportAuthorizer = Function() AppLicense.CanExport
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")

        ' ExportPngAsync throws synchronously, before any task is returned, so the refusal comes
        ' before a file is written.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() vm.ExportPngAsync(path))
        Assert.Contains("licence", ex.Message)
        Assert.False(File.Exists(path))
    End Sub
End Class
