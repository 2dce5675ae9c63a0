' Implements the editing side of the main view model: selection colour edits, control-point
' editing, adding shapes, removing layers, undo/redo and group-isolation command handlers,
' keyframe capture and export progress. Most changes run inside ExecuteDocumentEdit under a label.
' After the change they mark the document dirty, call TouchGeometry, raise SelectedNodes and then
' call RaiseSelectedPropertiesChanged, so every panel bound to the selection reads its values
' again. Control points go out in world space through NodeFrame, and MoveControlPoint maps deltas
' back through the same frame. The fast-mode flag is kept here and copied into the global
' RenderTuning. RequeryCommands refreshes command availability after history, node or layer
' changes.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Rendering
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Core.Common
Imports Phantom_Canvas.Interop

Namespace ViewModels
Partial Public Class ModularMainViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Undo/redo history. CanUndo and CanRedo also ask it whether an edit is still open.
    ''' </summary>
    Private _session As DocumentSession
    ''' <summary>
    ''' Captures keyframes for selected nodes in OnAddKeyframeRequested.
    ''' </summary>
    Private _animationService As IAnimationService
    ''' <summary>
    ''' Gates ApplyExportProgress, so progress reports that arrive while no export is running do not
    ''' change the status text.
    ''' </summary>
    Private _isExporting As Boolean

    Public Sub PaintAt(world As Vec2, Optional isEraser As Boolean = False)
        ExecuteDocumentEdit("Paint at", Sub()
                                        End Sub)
    End Sub

    ''' <summary>
    ''' The user's fast-mode choice. RenderTuning.FastMode is global, and EndInteractive writes this
    ''' value back into it so the flag returns to the user's setting once an interaction ends.
    ''' </summary>
    Private _fastModeEnabled As Boolean
    Public Property FastModeEnabled As Boolean
        Get
            Return _fastModeEnabled
        End Get
        Set(value As Boolean)
            ' Setting the same value does nothing. A real change updates the global render flag
            ' before notifying bindings.
            If _fastModeEnabled <> value Then
                _fastModeEnabled = value
                RenderTuning.FastMode = value
                OnPropertyChanged(NameOf(FastModeEnabled))
            End If
        End Set
    End Property

    Public Sub EndInteractive()
        RenderTuning.FastMode = _fastModeEnabled
    End Sub

    ''' <summary>
    ''' Refreshes timeline channel choices and the arrange state, then notifies each selection-bound
    ''' property so panels read it again from the current selection. Every edit path in this class
    ''' ends here.
    ''' </summary>
    Private Sub RaiseSelectedPropertiesChanged()
        TimelineViewModel?.RefreshChannelChoices()
        RefreshArrangeState()
        OnPropertyChanged(NameOf(SelectedName))
        OnPropertyChanged(NameOf(SelectedType))
        OnPropertyChanged(NameOf(SelectedPosX))
        OnPropertyChanged(NameOf(SelectedPosY))
        OnPropertyChanged(NameOf(SelectedWidth))
        OnPropertyChanged(NameOf(SelectedHeight))
        OnPropertyChanged(NameOf(SelectedRadius))
        OnPropertyChanged(NameOf(SelectedText))
        OnPropertyChanged(NameOf(SelectedFontName))
        OnPropertyChanged(NameOf(SelectedLetterSpacing))
        OnPropertyChanged(NameOf(SelectedGroupOffset))
        OnPropertyChanged(NameOf(SelectedGroupOutline))
        OnPropertyChanged(NameOf(SelectedTextFillEnabled))
        OnPropertyChanged(NameOf(SelectedSmoothing))
        OnPropertyChanged(NameOf(SelectedCarveOffset))
        OnPropertyChanged(NameOf(SelectedStrokeEnabled))
        OnPropertyChanged(NameOf(SelectedStrokeWidth))
        OnPropertyChanged(NameOf(SelectedOpacity))
        OnPropertyChanged(NameOf(IsOpUnion))
        OnPropertyChanged(NameOf(IsOpIntersect))
        OnPropertyChanged(NameOf(IsOpSubtract))
        OnPropertyChanged(NameOf(IsOpCarve))
    End Sub

    ''' <summary>
    ''' Only the first selected node is recoloured. With nothing selected the document is left
    ''' untouched, but notifications are still raised.
    ''' </summary>
    Public Sub SetSelectedFillColor(color As ColorRgba)
        ExecuteDocumentEdit("Set selection fill color", Sub()
                                                           Dim node = GetFirstSelectedNode()
                                                           If node IsNot Nothing Then
                                                               node.FillColor = color
                                                               _currentDocument.IsDirty = True
                                                               _currentDocument.TouchGeometry()
                                                           End If
                                                           OnPropertyChanged(NameOf(SelectedNodes))
                                                           RaiseSelectedPropertiesChanged()
                                                       End Sub)
    End Sub

    ''' <summary>
    ''' Same pattern as the fill colour: only the first selected node changes, and notifications are
    ''' raised either way.
    ''' </summary>
    Public Sub SetSelectedStrokeColor(color As ColorRgba)
        ExecuteDocumentEdit("Set selection stroke color", Sub()
                                                             Dim node = GetFirstSelectedNode()
                                                             If node IsNot Nothing Then
                                                                 node.StrokeColor = color
                                                                 _currentDocument.IsDirty = True
                                                                 _currentDocument.TouchGeometry()
                                                             End If
                                                             OnPropertyChanged(NameOf(SelectedNodes))
                                                             RaiseSelectedPropertiesChanged()
                                                         End Sub)
    End Sub

    ''' <summary>
    ''' Rotates about the origin with the standard rotation matrix; positive angles turn from +X
    ''' towards +Y. Angles under 0.001 degrees return the point unchanged. Example: (1,0) at 90
    ''' degrees gives (cos 90, sin 90), which is about (0,1).
    ''' </summary>
    Private Function RotatePoint(p As Vec2, angleDeg As Single) As Vec2
        If Math.Abs(angleDeg) < 0.001F Then Return p
        Dim rad = angleDeg * Math.PI / 180.0
        Dim cos As Single = CSng(Math.Cos(rad))
        Dim sin As Single = CSng(Math.Sin(rad))
        Return New Vec2(p.X * cos - p.Y * sin, p.X * sin + p.Y * cos)
    End Function

    ''' <summary>
    ''' Reports handles for the first selected node only. The result is empty when nothing is
    ''' selected or the node is not one of the three point-based types. Index is the raw position in
    ''' the node's point list, which MoveControlPoint expects back.
    ''' </summary>
    Public Function GetSelectedControlPoints() As List(Of ControlPointInfo)
        Dim points As New List(Of ControlPointInfo)
        Dim node = GetFirstSelectedNode()
        If node Is Nothing Then Return points

        ' Control points are reported in world space through the node's frame.
        Dim frame = NodeFrame(node)

        If TypeOf node Is PolyNode Then
            Dim poly = CType(node, PolyNode)
            For i = 0 To poly.Vertices.Count - 1
                Dim wp = frame.Apply(poly.Vertices(i))
                points.Add(New ControlPointInfo With {
                    .NodeId = node.Id,
                    .Index = i,
                    .WorldPosition = wp,
                    .IsControl = False
                })
            Next
        ElseIf TypeOf node Is BezierNode Then
            Dim bezier = CType(node, BezierNode)
            For i = 0 To bezier.Points.Count - 1
                Dim wp = frame.Apply(bezier.Points(i))
                ' Bezier points alternate anchor, control, anchor, so odd indices are controls.
                ' Example: five points give anchors 0, 2 and 4.
                points.Add(New ControlPointInfo With {
                    .NodeId = node.Id,
                    .Index = i,
                    .WorldPosition = wp,
                    .IsControl = (i Mod 2 <> 0)
                })
            Next
        ElseIf TypeOf node Is PolyCurveNode Then
            Dim pcn = CType(node, PolyCurveNode)
            For i = 0 To pcn.Points.Count - 1
                Dim wp = frame.Apply(pcn.Points(i))
                ' PolyCurve points come in groups of three: an anchor followed by two controls.
                ' Indices 0, 3, 6 and so on are anchors, and 1, 2, 4, 5 are controls.
                points.Add(New ControlPointInfo With {
                    .NodeId = node.Id,
                    .Index = i,
                    .WorldPosition = wp,
                    .IsControl = (i Mod 3 <> 0)
                })
            Next
        End If
        Return points
    End Function

    ' =========================================================
    ' CONTROL POINT MANIPULATION
    ' =========================================================
    Public Sub MoveControlPoint(nodeId As Guid, index As Integer, deltaWorld As Vec2)
        ' The delta is added to the point's current position, not used as an absolute target, so
        ' callers pass the movement since the last call. An index outside the list leaves the
        ' points unchanged.
        ExecuteDocumentEdit("Move control point",
            Sub()
                Dim node = _currentDocument.FindNode(nodeId)
                ' Looks the node up by id rather than through the selection, so any id reported in
                ' a ControlPointInfo works.
                If node Is Nothing Then Return
                ' Points and vertices sit in the node's frame, the one GetSelectedControlPoints shows
                ' them through: the world delta is carried back into it.
                Dim localDelta = NodeFrame(node).InverseVector(deltaWorld)

                If TypeOf node Is BezierNode Then
                    Dim bezier = CType(node, BezierNode)
                    If index >= 0 AndAlso index < bezier.Points.Count Then
                        bezier.Points(index) += localDelta
                    End If
                ElseIf TypeOf node Is PolyCurveNode Then
                    Dim pcn = CType(node, PolyCurveNode)
                    If index >= 0 AndAlso index < pcn.Points.Count Then
                        pcn.Points(index) += localDelta
                    End If
                ElseIf TypeOf node Is PolyNode Then
                    Dim poly = CType(node, PolyNode)
                    If index >= 0 AndAlso index < poly.Vertices.Count Then
                        poly.Vertices(index) += localDelta
                    End If
                End If

                _currentDocument.IsDirty = True
                _currentDocument.TouchGeometry()
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
            End Sub)
    End Sub

    Public Sub AddControlPointToSelected()
        ExecuteDocumentEdit("Add control point to selection",
            Sub()
                ' Extends a Bezier by one control and one anchor in the direction of its last
                ' step. It reads the last two points. Example: previous (10,0) and last (20,0)
                ' give a delta of (10,0), a control at (30,0) and an anchor at (40,0).
                Dim node = _selectionService.GetSelected(_currentDocument).FirstOrDefault()
                If node Is Nothing OrElse Not TypeOf node Is BezierNode Then Return
                Dim bezier = CType(node, BezierNode)

                Dim lastPoint = bezier.Points.Last()
                Dim prevPoint = bezier.Points(bezier.Points.Count - 2)
                Dim delta = lastPoint - prevPoint
                ' A near-zero last step would stack the new points on the last one, so a fixed
                ' 10-unit step along X is used instead.
                If delta.Length < 0.1F Then delta = New Vec2(10, 0)

                Dim newControl = lastPoint + delta
                Dim newAnchor = lastPoint + delta + delta
                bezier.Points.Add(newControl)
                bezier.Points.Add(newAnchor)

                _currentDocument.IsDirty = True
                _currentDocument.TouchGeometry()
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
            End Sub)
    End Sub

    Public Sub RemoveControlPointFromSelected()
        ExecuteDocumentEdit("Remove control point from selection",
            Sub()
                Dim node = _selectionService.GetSelected(_currentDocument).FirstOrDefault()
                If node Is Nothing OrElse Not TypeOf node Is BezierNode Then Return
                Dim bezier = CType(node, BezierNode)

                ' Keeps at least three points, one anchor-control-anchor segment. Five points drop
                ' to three; three or fewer are left alone. The last control and anchor are removed
                ' together so the alternation stays intact.
                If bezier.Points.Count <= 3 Then Return
                bezier.Points.RemoveAt(bezier.Points.Count - 1)
                bezier.Points.RemoveAt(bezier.Points.Count - 1)

                _currentDocument.IsDirty = True
                _currentDocument.TouchGeometry()
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
            End Sub)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' With CallerMemberName, a call with no argument inside a property setter, as in
    ''' MoveTargetIndex, raises that property's name.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Function GetSelectedFillColor() As ColorRgba
        Dim node = GetFirstSelectedNode()
        ' With no selection the fill reads as opaque white.
        If node Is Nothing Then Return New ColorRgba(255, 255, 255, 255)
        Return node.FillColor
    End Function

    Public Function GetSelectedStrokeColor() As ColorRgba
        Dim node = GetFirstSelectedNode()
        ' With no selection the stroke reads as opaque black.
        If node Is Nothing Then Return New ColorRgba(0, 0, 0, 255)
        Return node.StrokeColor
    End Function

    Private _moveTargetIndex As Integer
    Public Property MoveTargetIndex As Integer
        Get
            Return _moveTargetIndex
        End Get
        Set(value As Integer)
            ' Commands are requeried on change so any CanExecute that reads this index updates.
            If value <> _moveTargetIndex Then
                _moveTargetIndex = value
                OnPropertyChanged()
                RequeryCommands()
            End If
        End Set
    End Property

    Private Sub RequeryCommands()
        RelayCommand.RequeryAll()
    End Sub

    ''' <summary>
    ''' Captures keyframes for all selected nodes at the timeline's current time, then refreshes the
    ''' timeline. An empty selection captures nothing. Any exception is shown as the timeline's
    ''' capture status and not rethrown.
    ''' </summary>
    Private Sub OnAddKeyframeRequested(sender As Object, e As EventArgs)
        Try
            ExecuteDocumentEdit("Add keyframe", Sub()
                                                    Dim nodes = _selectionService.GetSelected(_currentDocument).ToList()
                                                    If nodes.Count = 0 Then Return
                                                    Dim time As Single = TimelineViewModel.CurrentTime
                                                    _animationService.CaptureKeyframes(_currentDocument, nodes.Select(Function(node) node.Id), time)
                                                    TimelineViewModel.Refresh()
                                                End Sub)
        Catch ex As Exception
            TimelineViewModel.ReportChannelCaptureStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Advances playback by the frame's elapsed time. All timing lives in the timeline view model.
    ''' </summary>
    Public Sub UpdateAnimation(deltaTime As Single)
        TimelineViewModel.Update(deltaTime)
    End Sub

    ' ========== GROUP ISOLATION COMMANDS ==========

#Region "Command condition handlers"

    Private Sub OnEditGroup()
        ' Reads .Value without a check and relies on OnEditGroupCanExecute having confirmed a
        ' group is available.
        EnterGroup(SelectedGroupForIsolation().Value)
    End Sub

    Private Function OnEditGroupCanExecute() As Boolean
        Return SelectedGroupForIsolation().HasValue
    End Function

    Private Sub OnExitGroup()
        ExitGroup()
    End Sub

    Private Function OnExitGroupCanExecute() As Boolean
        ' Exit is only possible while a group is isolated.
        Return _isolatedGroupId.HasValue
    End Function

    Private Sub Undo()
        _session.Undo()
    End Sub

    Private Function CanUndo() As Boolean
        ' Undo is blocked while an edit is still open, so history is never stepped in the middle
        ' of a change.
        Return IsEditingEnabled AndAlso Not _session.HasActiveEdit AndAlso _session.CanUndo
    End Function

    Private Sub Redo()
        _session.Redo()
    End Sub

    Private Function CanRedo() As Boolean
        ' Same rule as CanUndo, applied to the redo side of the history.
        Return IsEditingEnabled AndAlso Not _session.HasActiveEdit AndAlso _session.CanRedo
    End Function

    Private Sub OnUndoRedoChanged(ByVal doc As Document)
        ' Changes to history in other documents are ignored; only the document on screen refreshes
        ' its bindings.
        If doc Is _currentDocument Then
            OnPropertyChanged(NameOf(SelectedNodes))
            RaiseSelectedPropertiesChanged()
            ' Undo/redo availability changes with the history; CommandManager
            ' needs an explicit poke to requery.
            RequeryCommands()
        End If
    End Sub

    Private Sub OnLayersChanged(doc As Document)
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
    End Sub

    ''' <summary>
    ''' Node changes can alter what grouping and other commands allow, so commands are requeried
    ''' along with the selection bindings.
    ''' </summary>
    Private Sub OnNodesChanged(doc As Document)
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
        RequeryCommands()
    End Sub

    ''' <summary>
    ''' Grouping only needs a non-empty selection; CanUngroupNodes uses the same test.
    ''' </summary>
    Private Function CanGroupNodes() As Boolean
        Return _currentDocument.SelectedNodes.Count > 0
    End Function

    Private Function CanUngroupNodes() As Boolean
        Return _currentDocument.SelectedNodes.Count > 0
    End Function

    Private Sub OnSetActiveToolBrush()
        ActiveTool = ToolKind.Brush
    End Sub

    Private Sub OnSetActiveToolEraser()
        ActiveTool = ToolKind.Eraser
    End Sub

    Private Sub OnSetActiveToolSelectTool()
        ActiveTool = ToolKind.SelectTool
    End Sub

    Private Sub OnSetActiveToolShapeBuilder()
        ActiveTool = ToolKind.ShapeBuilder
    End Sub

    Private Sub OnAddRect()
        ' New shapes are placed at the document's viewport offset. The active layer id is copied
        ' to the document first so it matches the view model's layer when the add runs.
        Dim cx = CoreTypes.X(_currentDocument.ViewportOffset)
        Dim cy = CoreTypes.Y(_currentDocument.ViewportOffset)
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        PlaceAddedNodes(Sub() _documentService.AddRectangle(_currentDocument, New Vec2(cx, cy), New Vec2(100, 100)))
        OnPropertyChanged(NameOf(Layers))
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
    End Sub

    Private Sub OnAddCircle()
        Dim cx = CoreTypes.X(_currentDocument.ViewportOffset)
        Dim cy = CoreTypes.Y(_currentDocument.ViewportOffset)
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        ' Radius 50, so the circle is 100 units across, matching the default rectangle.
        PlaceAddedNodes(Sub() _documentService.AddCircle(_currentDocument, New Vec2(cx, cy), 50))
        OnPropertyChanged(NameOf(Layers))
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
    End Sub

    Private Sub OnAddEllipse()
        Dim cx = CoreTypes.X(_currentDocument.ViewportOffset)
        Dim cy = CoreTypes.Y(_currentDocument.ViewportOffset)
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        ' 60 by 40, given in the same form as the rectangle's size.
        PlaceAddedNodes(Sub() _documentService.AddEllipse(_currentDocument, New Vec2(cx, cy), New Vec2(60, 40)))
        OnPropertyChanged(NameOf(Layers))
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
    End Sub

    Private Sub OnAddTriangle()
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        ' A triangle is the regular polygon with three sides and radius 50, at the viewport offset.
        CreatePolygon(3, 50)
    End Sub

    Private Sub OnAddPentagon()
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        CreatePolygon(5, 50)
    End Sub

    ''' <summary>
    ''' Builds a circle from four cubic segments as a 12-point polycurve, centred on the selection
    ''' centre rather than the viewport. 0.5522848 is the usual cubic Bezier circle constant; at
    ''' radius 100 the control offset is about 55.23. Anchors sit at indices 0, 3, 6 and 9, and the
    ''' last two controls close back to index 0.
    ''' </summary>
    Private Sub OnAddCircle12()
        Dim radius As Single = 100
        Dim kappa As Single = 0.5522848F * radius
        Dim circleCenter = GetSelectionCenter()
        Dim circlePoints As New List(Of Vec2) From {
            New Vec2(radius, 0),
            New Vec2(radius, kappa),
            New Vec2(kappa, radius),
            New Vec2(0, radius),
            New Vec2(-kappa, radius),
            New Vec2(-radius, kappa),
            New Vec2(-radius, 0),
            New Vec2(-radius, -kappa),
            New Vec2(-kappa, -radius),
            New Vec2(0, -radius),
            New Vec2(kappa, -radius),
            New Vec2(radius, -kappa)
        }
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        PlaceAddedNodes(Sub() _documentService.AddPolyCurveNode(_currentDocument, circleCenter, circlePoints))
    End Sub

    Private Sub OnAddRect12()
        Dim cx = CoreTypes.X(_currentDocument.ViewportOffset)
        Dim cy = CoreTypes.Y(_currentDocument.ViewportOffset)
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        ' Copies the Rect12 template into a new list so the node does not share it.
        PlaceAddedNodes(Sub() _documentService.AddPolyCurveNode(_currentDocument, New Vec2(cx, cy), New List(Of Vec2)(RectTemplates.Rect12)))
        OnPropertyChanged(NameOf(Layers))
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
    End Sub

    Private Sub OnAddText()
        Dim cx = CoreTypes.X(_currentDocument.ViewportOffset)
        Dim cy = CoreTypes.Y(_currentDocument.ViewportOffset)
        ' Blank or whitespace-only input adds nothing.
        Dim text = InputBox("Enter text:", "Add Text", "Text")
        If String.IsNullOrWhiteSpace(text) Then Return
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        PlaceAddedNodes(Sub() _documentService.AddText(_currentDocument, New Vec2(cx, cy), text))
        OnPropertyChanged(NameOf(Layers))
        OnPropertyChanged(NameOf(SelectedNodes))
        RaiseSelectedPropertiesChanged()
    End Sub

    ''' <summary>
    ''' Removes the active layer and then clamps the selected index. Example: with three layers and
    ''' index 2, removal leaves two, so the index becomes 1. When no layers remain, the active layer
    ''' and the document's ActiveLayerId both become Nothing.
    ''' </summary>
    Private Sub OnRemoveLayer()
        If Not CanRemoveLayer() Then Return
        _currentDocument.Layers.Remove(_activeLayer)
        If _selectedLayerIndex >= _currentDocument.Layers.Count Then
            _selectedLayerIndex = Math.Max(0, _currentDocument.Layers.Count - 1)
        End If
        _activeLayer = If(_currentDocument.Layers.Count > 0, _currentDocument.Layers(_selectedLayerIndex), Nothing)
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        OnPropertyChanged(NameOf(Layers))
        OnPropertyChanged(NameOf(LayerDisplayNames))
        OnPropertyChanged(NameOf(SelectedLayerIndex))
        OnPropertyChanged(NameOf(ActiveLayerName))
        RefreshEffectProperties()
        RefreshSelection()
        RaiseSelectedPropertiesChanged()
        RequeryCommands()
    End Sub

    ''' <summary>
    ''' Value is a fraction formatted as a whole percentage. Example: 0.25 shows about 25 %, with
    ''' the exact form depending on the current culture.
    ''' </summary>
    Private Sub ApplyExportProgress(ByVal value As Single)
        If Not _isExporting Then Return

        _exportStatus = $"Exporting animation… {value:P0} (Esc to cancel)"
        OnPropertyChanged(NameOf(ExportStatus))
    End Sub

    ''' <summary>
    ''' Async Sub lets a command start the export and return at once while the export is awaited;
    ''' the Video variant differs only in its kind.
    ''' </summary>
    Private Async Sub ExecuteExportGif()
        Await ExportAnimationAsync(AnimationExportKind.Gif)
    End Sub

    Private Async Sub ExecuteExportVideo()
        Await ExportAnimationAsync(AnimationExportKind.Video)
    End Sub

#End Region

End Class
End Namespace
