Imports System.IO
Imports Phantom_Canvas.ViewModels
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports Xunit

''' <summary>The rules the view model's jobs rest on.</summary>
Public Class ViewModelRuleTests

    <Fact>
    Public Sub AnOpenEdit_RefusesSaveUndoGroupingAndArranging_UntilItIsCommitted()
        Dim vm = NewViewModel()
        ' Both shapes are selected, so the open move spans several nodes; BeginMove and UpdateMove
        ' leave it uncommitted.
        Dim a = AddAt(vm, vm.AddCircleCommand, -60, 0)
        Dim b = AddAt(vm, vm.AddRectCommand, 60, 0)
        vm.SelectNode(a.Id)
        vm.SelectNode(b.Id, True)
        ' A GUID file name keeps runs apart, and Finally deletes the file whether or not it was
        ' written; File.Delete does not throw for a missing file.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pcanvas.json")
        Try
            vm.BeginMove(0, 0)
            vm.UpdateMove(5, 0)

            ' While the edit is open, saving throws before any file is created and undo is
            ' disabled.
            Assert.Throws(Of InvalidOperationException)(Sub() vm.SaveProject(path))
            Assert.False(File.Exists(path))
            Assert.False(vm.UndoCommand.CanExecute(Nothing))
            ' Group and Align do not throw here: they leave the nodes as they are and report the
            ' reason through their hint text.
            vm.GroupCommand.Execute(Nothing)
            Assert.Equal(2, vm.ActiveLayer.Nodes.Count)
            Assert.StartsWith("Finish or cancel the active edit", vm.GroupHint)
            vm.AlignTopCommand.Execute(Nothing)
            Assert.StartsWith("Finish or cancel the active edit", vm.ArrangeHint)
            ' A second transform cannot begin while the first is open.
            Assert.Throws(Of InvalidOperationException)(Sub() vm.BeginRotate(0, 0))

            ' Committing closes the edit and records it, after which saving works and undo is
            ' enabled again.
            vm.CommitTransform()
            vm.SaveProject(path)
            Assert.True(File.Exists(path))
            Assert.True(vm.UndoCommand.CanExecute(Nothing))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub CancelTransform_PutsTheNodeBack_AndRecordsNoUndoStep()
        Dim vm = NewViewModel()
        Dim id = AddAt(vm, vm.AddCircleCommand, 10, 20).Id
        vm.SelectNode(id)
        ' The history count is taken before the scale so the test can show that cancelling adds no
        ' entry.
        Dim steps = vm.HistoryEntries.Count

        vm.BeginScale(10, 20)
        ' The circle is scaled by 3 and then cancelled, so radius × scale returns to 50, and the
        ' undo label still names the add.
        vm.UpdateScale(3, 3)
        vm.CancelTransform()

        Assert.Equal(50.0F, CType(Node(vm, id), CircleNode).Radius * Node(vm, id).Scale, 0.01F)
        Assert.Equal(steps, vm.HistoryEntries.Count)
        Assert.Equal("Undo Add circle", vm.UndoLabel)
    End Sub

    <Fact>
    Public Sub AnimationPreview_BlocksEdits_UntilEditBase()
        Dim vm = NewViewModel()
        AddAt(vm, vm.AddCircleCommand, 0, 0)
        ' Setting the cursor to 1 s is enough to enter preview; no playback is needed.
        vm.TimelineViewModel.CurrentTime = 1

        Assert.True(vm.IsAnimationPreview)
        Assert.False(vm.AddCircleCommand.CanExecute(Nothing))
        ' Executing a disabled command does nothing and does not throw, so the layer still holds
        ' one node.
        vm.AddCircleCommand.Execute(Nothing)
        Assert.Single(vm.ActiveLayer.Nodes)
        ' BeginDocumentEdit and ImportSvg throw instead of silently doing nothing.
        Assert.Throws(Of InvalidOperationException)(Function() vm.BeginDocumentEdit("Paint"))
        Assert.Throws(Of InvalidOperationException)(Function() vm.ImportSvg("unused.svg"))
        Assert.Equal("Choose Edit base before arranging artwork.", vm.ArrangeHint)

        ' Edit base leaves preview, and adding shapes is enabled again.
        vm.TimelineViewModel.EditBaseCommand.Execute(Nothing)
        Assert.True(vm.AddCircleCommand.CanExecute(Nothing))
    End Sub

    <Fact>
    Public Sub LayerCommands_KeepTheLastLayer_StayInsideTheList_AndNeedASelectionToMoveNodes()
        Dim vm = NewViewModel()
        ' With a single layer, remove is disabled, and executing it anyway keeps that layer.
        Assert.False(vm.RemoveLayerCommand.CanExecute(Nothing))
        vm.RemoveLayerCommand.Execute(Nothing)
        Assert.Single(vm.CurrentDocument.Layers)

        vm.AddLayerCommand.Execute(Nothing)
        ' AddLayer selects the new layer at index 1, the end of the list, where Down is disabled;
        ' Up is disabled at index 0.
        Assert.False(vm.LayerDownCommand.CanExecute(Nothing))
        vm.SelectedLayerIndex = 0
        Assert.False(vm.LayerUpCommand.CanExecute(Nothing))
        ' An index past the end is refused, and the selection stays at 0.
        vm.SelectedLayerIndex = 5
        Assert.Equal(0, vm.SelectedLayerIndex)

        vm.MoveTargetIndex = 1
        ' MoveToLayer needs a selected node and a target inside the list: with two layers, index 1
        ' is valid and 2 is not.
        Assert.False(vm.MoveToLayerCommand.CanExecute(Nothing))
        vm.SelectNode(AddAt(vm, vm.AddCircleCommand, 0, 0).Id)
        Assert.True(vm.MoveToLayerCommand.CanExecute(Nothing))
        vm.MoveTargetIndex = 2
        Assert.False(vm.MoveToLayerCommand.CanExecute(Nothing))
    End Sub

    <Fact>
    Public Sub InsideAnEnteredGroup_NewShapesJoinIt_HitsStayInIt_AndAStructurePickOutsideLeavesIt()
        Dim vm = NewViewModel()
        Dim a = AddAt(vm, vm.AddCircleCommand, -60, 0)
        Dim b = AddAt(vm, vm.AddCircleCommand, 60, 0)
        Dim outside = AddAt(vm, vm.AddRectCommand, 0, 200)
        vm.SelectNode(a.Id)
        vm.SelectNode(b.Id, True)
        vm.GroupCommand.Execute(Nothing)
        Dim group = vm.ActiveLayer.Nodes.OfType(Of GroupNode)().Single()
        ' Entering the group isolates it, so later adds go into the group's children and not the
        ' layer.
        vm.EnterGroup(group.Id)

        ' Centring the view on the origin places the new ellipse at (0, 0) inside the group.
        vm.SetViewportTransform(0, 0, 1)
        vm.AddEllipseCommand.Execute(Nothing)
        Assert.IsType(Of EllipseNode)(group.Children.Last())
        ' The layer still holds two nodes, the group and the rectangle, because the ellipse went
        ' into the group.
        Assert.Equal(2, vm.ActiveLayer.Nodes.Count)

        ' The view is centred on (0, 0) at zoom 1, so the rectangle at (0, 200) is under pixel (32, 224)
        ' and the new ellipse at (0, 0) under pixel (32, 24).
        Assert.Null(vm.HitTest(32, 224).Node)
        Assert.Same(group.Children.Last(), vm.HitTest(32, 24).Node)

        ' A structure pick outside the group ends isolation, and it replaces the selection even
        ' though the add flag is True.
        vm.SelectFromStructure(outside.Id, True)
        Assert.False(vm.IsIsolatingGroup)
        Assert.Equal(outside.Id, Assert.Single(vm.SelectedNodes).Id)
    End Sub

    <Fact>
    Public Sub Arranging_NeedsTwoObjectsToAlign_OneAgainstTheCamera_AndThreeToDistribute()
        Dim vm = NewViewModel()
        Dim a = AddAt(vm, vm.AddRectCommand, 30, 0)
        vm.SelectNode(a.Id)
        ' One selected object has nothing to align against, unless it aligns to the camera frame.
        Assert.False(vm.AlignLeftCommand.CanExecute(Nothing))

        vm.AlignToCamera = True
        Assert.True(vm.AlignLeftCommand.CanExecute(Nothing))
        vm.AlignLeftCommand.Execute(Nothing)
        ' The 800-wide camera on (0, 0) starts at x = -400; the 100-wide rectangle's centre lands at -350.
        Assert.Equal(-350.0F, Node(vm, a.Id).Position.X, 0.01F)

        vm.SelectNode(AddAt(vm, vm.AddRectCommand, 100, 0).Id, True)
        ' Two objects are not enough to distribute gaps; a third one enables it.
        Assert.False(vm.DistributeGapsXCommand.CanExecute(Nothing))
        vm.SelectNode(AddAt(vm, vm.AddRectCommand, 300, 0).Id, True)
        Assert.True(vm.DistributeGapsXCommand.CanExecute(Nothing))
    End Sub

    <Fact>
    Public Sub SelectNode_WithCtrl_TogglesANodeOutOfTheSelection()
        Dim vm = NewViewModel()
        Dim a = AddAt(vm, vm.AddCircleCommand, -60, 0)
        Dim b = AddAt(vm, vm.AddCircleCommand, 60, 0)
        vm.SelectNode(a.Id)
        vm.SelectNode(b.Id, True)

        ' Ctrl-selecting a node that is already selected removes it and keeps the others.
        vm.SelectNode(a.Id, True)

        Assert.Equal(b.Id, Assert.Single(vm.SelectedNodes).Id)
    End Sub

    <Fact>
    Public Sub InspectorSetters_IgnoreBlankNamesAndUncheckedOps_AndClampOpacity()
        Dim vm = NewViewModel()
        Dim id = AddAt(vm, vm.AddCircleCommand, 0, 0).Id
        vm.SelectNode(id)
        Dim name = Node(vm, id).Name
        ' Intersect is set first so the test can show that unchecking it later leaves the op
        ' unchanged.
        vm.IsOpIntersect = True

        ' A blank name is ignored, and an opacity of 1.4 clamps to 1, so the alpha is 255.
        vm.SelectedName = "  "
        vm.IsOpIntersect = False
        vm.SelectedOpacity = 1.4F

        Assert.Equal(name, Node(vm, id).Name)
        Assert.Equal(BlendMode.Intersect, Node(vm, id).BlendMode)
        Assert.Equal(255, Node(vm, id).FillColor.A)
        ' A negative group outline is refused with an ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() vm.SelectedGroupOutline = -1)
    End Sub

    <Fact>
    Public Sub LayerEffects_BelongToTheActiveLayer()
        Dim vm = NewViewModel()
        ' Effect properties read and write the active layer: the new layer shows no shadow, and
        ' layer 0 shows its shadow again.
        vm.ShadowEnabled = True
        vm.AddLayerCommand.Execute(Nothing)
        Assert.False(vm.ShadowEnabled)

        vm.SelectedLayerIndex = 0
        Assert.True(vm.ShadowEnabled)
        ' Turning the shadow off removes the effect from the layer's list; it is not just
        ' disabled.
        vm.ShadowEnabled = False
        Assert.Empty(vm.CurrentDocument.Layers(0).Effects)
    End Sub

    <Fact>
    Public Sub ExportCamera_KeepsASizeOfAtLeastOnePixel_APositiveZoom_AndIgnoresNaN()
        Dim vm = NewViewModel()
        ' A width of 0 rises to 1, a zoom of -2 rises to 0.0001, and a NaN X is ignored, keeping
        ' the earlier 0.
        vm.CameraWidth = 0
        vm.CameraZoom = -2
        vm.CameraX = Single.NaN

        Assert.Equal(1.0F, vm.CameraWidth)
        Assert.Equal(0.0001F, vm.CameraZoom)
        Assert.Equal(0.0F, vm.CameraX)
    End Sub

    <Fact>
    Public Sub NewDocument_StartsAFreshHistory_AndRenderRefusesAWrongSizedBuffer()
        Dim vm = NewViewModel()
        AddAt(vm, vm.AddCircleCommand, 0, 0)
        Assert.True(vm.UndoCommand.CanExecute(Nothing))

        ' A new document resets history to one entry; the entries are trimmed of spaces and the
        ' marker before they are compared.
        vm.NewDocumentCommand.Execute(Nothing)

        Assert.False(vm.UndoCommand.CanExecute(Nothing))
        Assert.Equal({"Initial state"}, vm.HistoryEntries.Select(Function(e) e.Trim(" "c, "●"c)))
        ' The buffer is one pixel short of W × H, so rendering must reject it.
        Dim small(W * H - 2) As UInteger
        Assert.ThrowsAny(Of ArgumentException)(Sub() vm.RenderCurrentDocumentInto(small))
    End Sub
End Class
