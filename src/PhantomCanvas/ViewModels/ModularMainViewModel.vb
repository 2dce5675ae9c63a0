Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace ViewModels

    Partial Public Class ModularMainViewModel
        Implements INotifyPropertyChanged

#Region "Fields"

        Private _alignToCamera As Boolean
        Private _arrangeStatus As String
        ''' <summary>Aligns object bounds to the anchor and the left edge of the same axis.</summary>
        Public Property AlignLeftCommand As ICommand

        ''' <summary>Aligns object bounds to the anchor and the horizontal centre on the same axis.</summary>
        Public Property AlignCenterXCommand As ICommand

        ''' <summary>Aligns object bounds to the anchor and the right edge of the same axis.</summary>
        Public Property AlignRightCommand As ICommand

        ''' <summary>Aligns object bounds to the anchor and the top edge of the same axis.</summary>
        Public Property AlignTopCommand As ICommand

        ''' <summary>Aligns object bounds to the anchor and the vertical centre on the same axis.</summary>
        Public Property AlignCenterYCommand As ICommand

        ''' <summary>Aligns object bounds to the anchor and the bottom edge of the same axis.</summary>
        Public Property AlignBottomCommand As ICommand

        ''' <summary>Spaces three or more objects evenly between their fixed outer horizontal centres.</summary>
        Public Property DistributeCentersXCommand As ICommand

        ''' <summary>Spaces three or more objects evenly between their fixed outer vertical centres.</summary>
        Public Property DistributeCentersYCommand As ICommand

        ''' <summary>Spaces three or more objects evenly by horizontal gaps between their fixed outer bounds.</summary>
        Public Property DistributeGapsXCommand As ICommand

        ''' <summary>Spaces three or more objects evenly by vertical gaps between their fixed outer bounds.</summary>
        Public Property DistributeGapsYCommand As ICommand

        Private Sub InitializeArrangeCommands()
            AlignLeftCommand = AlignmentCommand(ObjectAlignment.Left, "Align left")
            AlignCenterXCommand = AlignmentCommand(ObjectAlignment.CenterX, "Align horizontal centers")
            AlignRightCommand = AlignmentCommand(ObjectAlignment.Right, "Align right")
            AlignTopCommand = AlignmentCommand(ObjectAlignment.Top, "Align top")
            AlignCenterYCommand = AlignmentCommand(ObjectAlignment.CenterY, "Align vertical centers")
            AlignBottomCommand = AlignmentCommand(ObjectAlignment.Bottom, "Align bottom")
            DistributeCentersXCommand = DistributionCommand(ObjectDistribution.HorizontalCenters, "Distribute horizontal centers")
            DistributeCentersYCommand = DistributionCommand(ObjectDistribution.VerticalCenters, "Distribute vertical centers")
            DistributeGapsXCommand = DistributionCommand(ObjectDistribution.HorizontalGaps, "Distribute horizontal gaps")
            DistributeGapsYCommand = DistributionCommand(ObjectDistribution.VerticalGaps, "Distribute vertical gaps")
            ' Group is enabled for any non-empty selection, including a single node; Ungroup needs
            ' at least one selected GroupNode.
            GroupCommand = CreateEditCommand(AddressOf ExecuteGroup, Function() _currentDocument IsNot Nothing AndAlso _currentDocument.SelectedNodes.Count > 0)
            UngroupCommand = CreateEditCommand(AddressOf ExecuteUngroup, Function() SelectedGroupIds().Count > 0)
        End Sub

        ''' <summary>Wraps the current direct selection in a <see cref="GroupNode"/> at the selected node's position.</summary>
        Public Property GroupCommand As ICommand

        ''' <summary>Removes selected groups and reinserts their stored children at their parent indexes.</summary>
        Public Property UngroupCommand As ICommand

        Private Function SelectedGroupIds() As List(Of Guid)
            If _currentDocument Is Nothing Then Return New List(Of Guid)()
            Return _currentDocument.GetSelectedNodes().Where(Function(n) TypeOf n Is GroupNode).Select(Function(n) n.Id).ToList()
        End Function

        ''' <summary>The selected ids, each once, as the grouping service takes them.</summary>
        Private Function DedupGroupingSelection(doc As Document) As List(Of Guid)
            Return doc.SelectedNodes.Distinct().ToList()
        End Function

        ''' <summary>The ids of the selected groups, each once.</summary>
        Private Function DedupUngroupingSelection(doc As Document) As List(Of Guid)
            Return doc.GetSelectedNodes().OfType(Of GroupNode)().Select(Function(g) g.Id).Distinct().ToList()
        End Function

        Private Sub ExecuteGroup()
            ' ToList copies the ids before the edit starts, so the action groups the selection as
            ' it stood when the command ran, whatever grouping later does to SelectedNodes.
            Dim selectedNodeIds = _currentDocument.SelectedNodes.ToList()
            ApplyStructureEdit("Group", Sub() GroupingService.Group(_currentDocument, selectedNodeIds))
        End Sub

        Private Sub ExecuteUngroup()
            ' The group ids are captured up front for the same reason; ungrouping changes what
            ' GetSelectedNodes would return halfway through the loop.
            Dim groupIds = SelectedGroupIds()
            ApplyStructureEdit("Ungroup", Sub()
                                              For Each groupId In groupIds
                                                  GroupingService.Ungroup(_currentDocument, groupId)
                                              Next
                                          End Sub)
        End Sub

        Private Sub ApplyStructureEdit(label As String, action As Action)
            ' Grouping changes node identity and paths; an open node edit binds
            ' a node object that the command may remove.
            If _session.HasActiveEdit Then
                _groupStatus = "Finish or cancel the active edit before changing groups."
                OnPropertyChanged("GroupHint")
                Return
            End If
            ' Failures are caught and shown as the group hint instead of propagating; the
            ' notifications below run on both paths so the views re-read layers and selection
            ' either way.
            Dim status As String
            Try
                ExecuteDocumentEdit(label, action)
                status = label & " completed; one undo step."
            Catch ex As Exception
                status = ex.Message
            End Try
            OnPropertyChanged("Layers")
            OnPropertyChanged("SelectedNodes")
            RaiseSelectedPropertiesChanged()
            _groupStatus = status
            OnPropertyChanged("GroupHint")
            OnPropertyChanged("ArrangeHint")
            RequeryCommands()
        End Sub
        Public Property AlignToCamera As Boolean
            Get
                Return _alignToCamera
            End Get
            Set(value As Boolean)
                _alignToCamera = value
                ' The setter refreshes and requeries even when the value is unchanged, because
                ' command availability depends on the target.
                RefreshArrangeState()
                OnPropertyChanged("AlignToCamera")
                RequeryCommands()
            End Set
        End Property

        Public ReadOnly Property ArrangeHint As String
            Get
                If _currentDocument Is Nothing Then Return "Select artwork to arrange."
                If Not CanEditContent Then Return "Choose Edit base before arranging artwork."
                ' A selection problem always wins over the last result message; with no problem
                ' and no stored result, the generic guidance is shown.
                ' The minimum count names the target: 1 object against the camera, 2 against each other.
                Return If(ObjectLayoutService.GetSelectionProblem(_currentDocument, If(_alignToCamera, 1, 2)),
                    If(_arrangeStatus, "Align object bounds to the selection or export camera. Distribution requires 3 objects; effects are excluded."))
            End Get
        End Property

        ''' <summary>
        ''' Clearing both stored results lets the hints fall back to current validation, so a
        ''' message from the previous target does not linger.
        ''' </summary>
        Private Sub RefreshArrangeState()
            _arrangeStatus = Nothing
            _groupStatus = Nothing
            OnPropertyChanged("ArrangeHint")
            OnPropertyChanged("GroupHint")
        End Sub
        Private _groupStatus As String

        Public ReadOnly Property GroupHint As String
            Get
                If _groupStatus IsNot Nothing Then Return _groupStatus
                Return "Booleans inside a group affect only its members. Ctrl+G groups, Ctrl+Shift+G ungroups."
            End Get
        End Property


        Private Function AlignmentCommand(mode As ObjectAlignment, label As String) As ICommand
            ' CanExecute asks about the same target as ArrangeHint, so a button is enabled exactly
            ' when the hint reports no problem for it.
            Return CreateEditCommand(Sub() ApplyArrangement(label, Function() ObjectLayoutService.Align(_currentDocument, mode, _alignToCamera)),
                Function() ObjectLayoutService.GetSelectionProblem(_currentDocument, If(_alignToCamera, 1, 2)) Is Nothing)
        End Function

        Private Function DistributionCommand(mode As ObjectDistribution, label As String) As ICommand
            ' Distribution always needs 3 objects and ignores AlignToCamera; Distribute is not
            ' given the camera flag.
            Return CreateEditCommand(Sub() ApplyArrangement(label, Function() ObjectLayoutService.Distribute(_currentDocument, mode)),
                Function() ObjectLayoutService.GetSelectionProblem(_currentDocument, 3) Is Nothing)
        End Function

        Private Sub ApplyArrangement(label As String, action As Func(Of Boolean))
            If _session.HasActiveEdit Then
                _arrangeStatus = "Finish or cancel the active edit before arranging artwork."
                OnPropertyChanged("ArrangeHint")
                Return
            End If

            Try
                Dim changed = False
                ' changed is set inside the edit closure and stays False if the action throws, so
                ' the status line can tell an actual move from a no-op.
                ExecuteDocumentEdit(label, Sub() changed = action())
                RaiseSelectedPropertiesChanged()
                OnPropertyChanged("SelectedNodes")
                ' A no-op still runs through ExecuteDocumentEdit; only the message differs when no
                ' bounds moved.
                _arrangeStatus = If(changed, label & " completed; one undo step.", "The selected bounds already match this arrangement.")
            Catch ex As Exception
                _arrangeStatus = ex.Message
            End Try
            OnPropertyChanged("ArrangeHint")
        End Sub
        Private _isolatedGroupId As Guid?

        ''' <summary>Enters the selected group in place instead of replacing the root-level selection.</summary>
        Public Property EnterGroupCommand As ICommand

        ''' <summary>Steps out of the active isolation scope.</summary>
        Public Property ExitGroupCommand As ICommand

        Private Sub InitializeIsolationCommands()
            EnterGroupCommand = New RelayCommand(
                Sub() EnterGroup(SelectedGroupForIsolation().Value),
                Function() SelectedGroupForIsolation().HasValue)
            ExitGroupCommand = New RelayCommand(AddressOf ExitGroup, Function() _isolatedGroupId.HasValue)
        End Sub

        Public ReadOnly Property IsolatedGroupId As Guid?
            Get
                Return _isolatedGroupId
            End Get
        End Property

        Public ReadOnly Property IsIsolatingGroup As Boolean
            Get
                Return _isolatedGroupId.HasValue
            End Get
        End Property

        Public ReadOnly Property IsolationPath As String
            Get
                If Not _isolatedGroupId.HasValue OrElse _currentDocument Is Nothing Then Return ""
                Dim location = SceneCoordinates.Locate(_currentDocument, _isolatedGroupId.Value)
                If location Is Nothing Then Return ""
                ' Order is layer, ancestor groups as Locate lists them, then the isolated group,
                ' e.g. "Editing Layer 1 › Outer › Inner — Esc exits".
                Dim names As New List(Of String) From {location.Layer.Name}
                names.AddRange(location.Ancestors.Select(Function(g) g.Name))
                names.Add(_currentDocument.FindNode(_isolatedGroupId.Value).Name)
                Return "Editing " & String.Join(" › ", names) & " — Esc exits"
            End Get
        End Property

        Private Function SelectedGroupForIsolation() As Guid?
            ' Isolation is offered only for exactly one selected node that is a GroupNode.
            If _currentDocument Is Nothing OrElse _currentDocument.SelectedNodes.Count <> 1 Then Return Nothing
            Dim group = TryCast(_currentDocument.FindNode(_currentDocument.SelectedNodes.First()), GroupNode)
            Return If(group Is Nothing, CType(Nothing, Guid?), group.Id)
        End Function

        Public Sub EnterGroup(groupId As Guid)
            ' Ids that are missing or not groups are ignored; with no document the
            ' null-conditional yields Nothing and the test is False.
            If TypeOf _currentDocument?.FindNode(groupId) Is GroupNode Then
                _isolatedGroupId = groupId
                _selectionService.Clear(_currentDocument)
                RaiseIsolationChanged()
            End If
        End Sub

        Public Sub ExitGroup()
            If Not _isolatedGroupId.HasValue Then Return
            Dim previousGroupId = _isolatedGroupId.Value
            Dim location = SceneCoordinates.Locate(_currentDocument, previousGroupId)
            ' Exiting moves one level up: the parent group becomes the scope, or the root when the
            ' exited group has no parent group or can no longer be located.
            _isolatedGroupId = If(location?.Parent IsNot Nothing, CType(location.Parent.Id, Guid?), Nothing)
            _selectionService.Clear(_currentDocument)
            ' The exited group is reselected only if it still exists, so the user sees what they
            ' just left.
            If location IsNot Nothing Then _selectionService.SelectNode(_currentDocument, previousGroupId, False)
            RaiseIsolationChanged()
        End Sub

        Public Sub SelectFromStructure(nodeId As Guid, addToSelection As Boolean)
            Dim location = SceneCoordinates.Locate(_currentDocument, nodeId)
            If location Is Nothing Then Return
            Dim containerId As Guid? = location.Parent?.Id
            ' Nullable.Equals treats two Nothing values as equal, so root-level picks with no
            ' isolation do not reset the scope.
            If Not Nullable.Equals(containerId, _isolatedGroupId) Then
                _isolatedGroupId = containerId
                _selectionService.Clear(_currentDocument)
                ' When the scope changes, the old selection belongs to another container, so it is
                ' cleared and the pick cannot be additive.
                addToSelection = False
                RaiseIsolationChanged()
            End If
            SelectNode(nodeId, addToSelection)
        End Sub

        Private Sub RevalidateIsolation()
            ' Drops isolation when the group was removed or replaced by a non-group node, then
            ' always notifies so bound views refresh.
            If _isolatedGroupId.HasValue AndAlso Not (TypeOf _currentDocument?.FindNode(_isolatedGroupId.Value) Is GroupNode) Then _isolatedGroupId = Nothing
            RaiseIsolationChanged()
        End Sub

        Private Sub RaiseIsolationChanged()
            OnPropertyChanged("IsolatedGroupId")
            OnPropertyChanged("IsIsolatingGroup")
            OnPropertyChanged("IsolationPath")
            OnPropertyChanged("SelectedNodes")
            RaiseSelectedPropertiesChanged()
            RequeryCommands()
        End Sub

        ''' <summary>World-space selection bounds, or an empty box at the viewport offset when nothing is selected.</summary>
        Public Function GetSelectionBounds() As Aabb
            Dim selected = _selectionService.GetSelected(_currentDocument).ToList()
            ' An empty selection gives a zero-size box at the viewport offset rather than Nothing.
            If selected.Count = 0 Then Return New Aabb(_currentDocument.ViewportOffset, _currentDocument.ViewportOffset)
            Dim bounds As Aabb? = Nothing
            For Each node In selected
                Dim nodeBounds As Aabb
                Try
                    ' If the parent frame cannot be resolved and an ArgumentException is thrown,
                    ' the node's own GetBounds is used instead of world bounds.
                    nodeBounds = SceneCoordinates.GetWorldBounds(node, SceneCoordinates.GetParentFrame(_currentDocument, node))
                Catch ex As ArgumentException
                    nodeBounds = node.GetBounds()
                End Try

                ' The first node seeds the box and later ones are unioned in; bounds.Value below
                ' always has a value because the empty case returned early.
                bounds = If(bounds Is Nothing, nodeBounds, Aabb.Union(bounds.Value, nodeBounds))
            Next
            Return bounds.Value
        End Function

#End Region
    End Class
End Namespace
