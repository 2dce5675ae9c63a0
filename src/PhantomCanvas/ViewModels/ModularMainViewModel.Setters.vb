' Adds shapes to the current document through the document service, reorders selected nodes inside
' their layers, appends imported SVG layers, and applies property edits to the current selection.
' The property setters share one path: EditSelectionOnUiThread wraps a delegate in
' ExecuteDocumentEdit and hands it to RunOnUiThread, and the delegate fills one argument slot of
' UpdateSelectedProperties. Methods that change the document directly follow a fixed order: change
' the nodes or layers, touch the affected layers, set IsDirty, call TouchGeometry, then raise
' property-change notifications. All of them read the shared _currentDocument, and selection comes
' from _selectionService.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Input
Imports Phantom_Canvas.Interop
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Infrastructure.Services

Namespace ViewModels
    Partial Public Class ModularMainViewModel
        Implements INotifyPropertyChanged

#Region "Composition 2D, helper method"

        ' Legacy methods redirect to helpers
        Public Sub CreatePolyLine(points As List(Of Vec2))
            ' Fewer than two points cannot form a line. The first point is passed as the origin,
            ' and the full list, including that point, is passed as the point list.
            If _currentDocument Is Nothing OrElse points Is Nothing OrElse points.Count < 2 Then Return
            Dim origin = points(0)
            _documentService.AddPolyCurveNode(_currentDocument, origin, points)
        End Sub

        Public Sub CreateBezier(startX As Single, startY As Single)
            If _currentDocument Is Nothing Then Return
            ' Only the start point comes from the caller. The three other vectors and the final 10
            ' are fixed for every new curve.
            _documentService.AddBezier(_currentDocument, CoreTypes.CreateVec2(startX, startY), CoreTypes.CreateVec2(-50, 0), CoreTypes.CreateVec2(0, 50), CoreTypes.CreateVec2(50, 0), 10)
        End Sub

        Public Sub CreateText(startX As Single, startY As Single, value As String)
            ' Null or empty text adds nothing, and every new text node gets the same fixed final
            ' argument of 50.
            If _currentDocument Is Nothing OrElse String.IsNullOrEmpty(value) Then Return
            _documentService.AddText(_currentDocument, CoreTypes.CreateVec2(startX, startY), value, 50)
        End Sub
#End Region

#Region "Layer Reorder"
        ''' <summary>
        ''' Up means toward index 0. For nodes [A,B,C,D] with C and D selected: at i=2, C swaps past
        ''' B, giving [A,C,B,D]; at i=3, D swaps past B, giving [A,C,D,B]. A selected node at index
        ''' 0 never moves, and it blocks any selected nodes directly below it.
        ''' </summary>
        Public Sub MoveSelectedNodeUp()
            Dim selected = _selectionService.GetSelected(_currentDocument).ToList()
            If selected.Count = 0 Then Return
            Dim modified = False
            ' Process each layer that contains selected nodes. Within each
            ' layer, scan upward through the list and swap each selected node
            ' whose neighbour above is NOT also selected, so a block of
            ' selected nodes moves together.
            For Each group In selected.GroupBy(Function(n) n.LayerId)
                Dim layer = _currentDocument.FindLayer(group.Key)
                ' A missing layer or a layer with one node has nothing to swap.
                If layer Is Nothing OrElse layer.Nodes Is Nothing OrElse layer.Nodes.Count <= 1 Then Continue For
                ' Only ids from this group are in the set, so a swap is decided against selections
                ' in the same layer.
                Dim selectedIds = New HashSet(Of Guid)(group.Select(Function(n) n.Id))
                For i = 1 To layer.Nodes.Count - 1
                    ' A node that has just been swapped moves to i-1 while the loop goes on to
                    ' i+1, so it is not moved twice in one call.
                    If selectedIds.Contains(layer.Nodes(i).Id) AndAlso Not selectedIds.Contains(layer.Nodes(i - 1).Id) Then
                        ' Node at i is selected and the one above is not — swap up
                        Dim tmp = layer.Nodes(i - 1)
                        layer.Nodes(i - 1) = layer.Nodes(i)
                        layer.Nodes(i) = tmp
                        modified = True
                    End If
                Next
                ' modified is not reset between layers. Once one layer swaps, each later layer in
                ' the loop is also touched.
                If modified Then layer.Touch()
            Next
            ' Notifications and command requery happen only when at least one swap took place.
            If modified Then
                _currentDocument.IsDirty = True
                _currentDocument.TouchGeometry() ' Z-order change affects rendering
                OnPropertyChanged(NameOf(Layers))
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
                RequeryCommands()
            End If
        End Sub

        ''' <summary>
        ''' For [A,B,C,D] with A and B selected: at i=1, B swaps past C, giving [A,C,B,D]; at i=0, A
        ''' swaps past C, giving [C,A,B,D]. The block moves one step toward the end of the list.
        ''' </summary>
        Public Sub MoveSelectedNodeDown()
            Dim selected = _selectionService.GetSelected(_currentDocument).ToList()
            If selected.Count = 0 Then Return
            Dim modified = False
            ' Same swap-based strategy as MoveSelectedNodeUp, but iterating
            ' from bottom to top and checking the node BELOW.
            For Each group In selected.GroupBy(Function(n) n.LayerId)
                Dim layer = _currentDocument.FindLayer(group.Key)
                If layer Is Nothing OrElse layer.Nodes Is Nothing OrElse layer.Nodes.Count <= 1 Then Continue For
                Dim selectedIds = New HashSet(Of Guid)(group.Select(Function(n) n.Id))
                ' Iterating downward lets a swapped node land at i+1, which the loop has already
                ' passed, so it moves only one step.
                For i = layer.Nodes.Count - 2 To 0 Step -1
                    If selectedIds.Contains(layer.Nodes(i).Id) AndAlso Not selectedIds.Contains(layer.Nodes(i + 1).Id) Then
                        ' Node at i is selected and the one below is not — swap down
                        Dim tmp = layer.Nodes(i + 1)
                        layer.Nodes(i + 1) = layer.Nodes(i)
                        layer.Nodes(i) = tmp
                        modified = True
                    End If
                Next
                If modified Then layer.Touch()
            Next
            If modified Then
                _currentDocument.IsDirty = True
                _currentDocument.TouchGeometry()
                OnPropertyChanged(NameOf(Layers))
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
                RequeryCommands()
            End If
        End Sub
#End Region

#Region "Grouping"
        ''' <summary>
        ''' Adds a regular polygon at the viewport offset. Its fill uses the brush colour with full
        ''' alpha, and stroke is off.
        ''' </summary>
        Public Sub CreatePolygon(sides As Integer, radius As Single)
            If _currentDocument Is Nothing Then Return
            ' Ensure we have an active layer
            If _activeLayer Is Nothing Then _activeLayer = _currentDocument.Layers.FirstOrDefault()
            Dim offset = _currentDocument.ViewportOffset
            ' Sides are clamped to at least 3 and radius to at least 0. For example, sides=2 and
            ' radius=-5 become 3 and 0.
            Dim sideCount = Math.Max(3, sides)
            Dim r = Math.Max(0F, radius)
            ' The name number is the count of nodes across all layers plus one, so with four
            ' existing nodes the name is "Polygon 5". After deletions, a name can repeat.
            Dim node As New RegularPolygonNode() With {
    .Name = $"Polygon {(_currentDocument.Layers.SelectMany(Function(l) l.Nodes).Count() + 1).ToString()}",
    .Position = offset,
    .Sides = sideCount,
    .Radius = r,
    .BlendMode = BlendMode.Union,
    .FillColor = New ColorRgba(_brushColor.R, _brushColor.G, _brushColor.B, 255),
    .StrokeEnabled = False
}
            PlaceNewNode(node)
            _currentDocument.IsDirty = True
            _currentDocument.TouchGeometry()
            OnPropertyChanged(NameOf(Layers))
            OnPropertyChanged(NameOf(SelectedNodes))
            RaiseSelectedPropertiesChanged()
        End Sub

#End Region

#Region "SVG Entry Point"

        ''' <summary>
        ''' Appends the layers of an imported SVG file to the current document
        ''' and makes the last of them the active layer.
        ''' </summary>
        Private Sub ApplySvgImport(result As SvgImportResult)
            ' Imported layers are appended in their result order after the existing layers.
            For Each layer In result.Layers
                _currentDocument.Layers.Add(layer)
            Next
            _currentDocument.IsDirty = True
            _currentDocument.TouchGeometry()
            ' The index, the active layer and ActiveLayerId are set together, so they stay in
            ' step. With no imported layers, the existing last layer becomes active. Indexing here
            ' needs the document to hold at least one layer.
            _selectedLayerIndex = _currentDocument.Layers.Count - 1
            _activeLayer = _currentDocument.Layers(_selectedLayerIndex)
            _currentDocument.ActiveLayerId = _activeLayer.Id
            ' Layer names, the layer index and the active layer name all changed, so each is
            ' announced before selection and effect properties are refreshed.
            OnPropertyChanged(NameOf(Layers))
            OnPropertyChanged(NameOf(LayerDisplayNames))
            OnPropertyChanged(NameOf(SelectedLayerIndex))
            OnPropertyChanged(NameOf(ActiveLayerName))
            RefreshEffectProperties()
            RefreshSelection()
            RaiseSelectedPropertiesChanged()
            RequeryCommands()
        End Sub

#End Region

#Region "Property Setters"
        ''' <summary>
        ''' Runs a selection change from the setters below on the UI thread, as one undo step.
        ''' </summary>
        Private Sub EditSelectionOnUiThread(action As Action)
            RunOnUiThread(Sub() ExecuteDocumentEdit("Edit selection", action))
        End Sub

        ''' <summary>
        ''' Each setter fills only the positional slot it edits and passes Nothing for the rest.
        ''' From these calls: slot 1 is name, 2 position, 3 width, 4 height, 5 size, 6 blend mode, 8
        ''' smoothing, 9 stroke enabled, 10 text and 12 font name. Rotation and stroke width are
        ''' passed by name.
        ''' </summary>
        Public Sub SetSelectedName(name As String)
            EditSelectionOnUiThread(Sub()
                         ' A blank or whitespace-only name still runs through ExecuteDocumentEdit
                         ' but changes nothing.
                         If Not String.IsNullOrWhiteSpace(name) Then
                             UpdateSelectedProperties(name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                         End If
                     End Sub)
        End Sub

        Public Sub SetSelectedPositionX(x As Single)
            EditSelectionOnUiThread(Sub()
                         Dim node = GetFirstSelectedNode()
                         If node IsNot Nothing Then
                             ' The unchanged Y comes from the first selected node only. For
                             ' example, a first node at (10,20) with x=35 gives (35,20). With
                             ' nothing selected, no update is made.
                             Dim position = CoreTypes.CreateVec2(x, node.Position.Y)
                             UpdateSelectedProperties(Nothing, position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                         End If
                     End Sub)
        End Sub

        Public Sub SetSelectedPositionY(y As Single)
            EditSelectionOnUiThread(Sub()
                         Dim node = GetFirstSelectedNode()
                         If node IsNot Nothing Then
                             ' Mirrors SetSelectedPositionX, keeping the first selected node's X.
                             Dim position = CoreTypes.CreateVec2(node.Position.X, y)
                             UpdateSelectedProperties(Nothing, position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                         End If
                     End Sub)
        End Sub

        Public Sub SetSelectedRotation(value As Single)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, rotation:=value))
        End Sub

        Public Sub SetSelectedWidth(value As Single)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        End Sub

        Public Sub SetSelectedHeight(value As Single)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        End Sub

        Public Sub SetSelectedText(text As String)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, text, Nothing, Nothing, Nothing))
        End Sub

        Public Sub SetSelectedFontName(fontName As String)
            EditSelectionOnUiThread(Sub()
                         UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, fontName, Nothing)
                         ' The font name is announced inside the edit delegate, after the update
                         ' call.
                         OnPropertyChanged(NameOf(SelectedFontName))
                     End Sub)
        End Sub

        Public Sub SetSelectedFontSize(size As Single)
            ' A text node's font size is its radius value.
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, size, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        End Sub

        Public Sub SetSelectedSmoothingFlag(enabled As Boolean)
            ' In Visual Basic, CSng(True) is -1 and CSng(False) is 0. That number goes into the
            ' same slot that SetSelectedSmoothing fills.
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CSng(enabled), Nothing, Nothing, Nothing, Nothing, Nothing))
        End Sub

        Public Sub SetSelectedSmoothing(value As Single)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, value, Nothing, Nothing, Nothing, Nothing, Nothing))
        End Sub

        Public Sub SetSelectedStrokeEnabled(enabled As Boolean)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, enabled, Nothing, Nothing, Nothing, Nothing))
        End Sub

#End Region

#Region "Color and Line Style"
        Public Sub SetSelectedStrokeWidth(width As Single)
            EditSelectionOnUiThread(Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, strokeWidth:=width))
            ' This notification is raised after EditSelectionOnUiThread returns, outside the edit
            ' delegate.
            OnPropertyChanged(NameOf(SelectedStrokeWidth))
        End Sub

        Public Sub SetOpacity(opacity As Single)
            EditSelectionOnUiThread(Sub()
                         ' The input is clamped before use, so 1.4 becomes 1 and -0.2 becomes 0.
                         Dim clamped = Math.Clamp(opacity, 0F, 1F)
                         SetSelectedOpacity(clamped)
                         OnPropertyChanged(NameOf(SelectedOpacity))
                     End Sub)
        End Sub

        ''' <summary>
        ''' Sets the alpha of both fill and stroke on every selected node to one value and keeps
        ''' their RGB. Alpha is the clamped opacity times 255 through CByte, which rounds half to
        ''' even: 0.5 gives 127.5, which becomes 128.
        ''' </summary>
        Private Sub SetSelectedOpacity(opacity As Single)
            Dim selected = _selectionService.GetSelected(_currentDocument).ToList()
            ' With nothing selected, the document is not marked dirty and no notifications are
            ' raised.
            If selected.Count = 0 Then Return
            Dim layerIds As New HashSet(Of Guid)()
            Dim alpha = CByte(Math.Clamp(opacity, 0F, 1F) * 255F)
            For Each node In selected
                Dim fill = node.FillColor
                node.FillColor = New ColorRgba(fill.R, fill.G, fill.B, alpha)
                Dim stroke = node.StrokeColor
                node.StrokeColor = New ColorRgba(stroke.R, stroke.G, stroke.B, alpha)
                ' The hash set collects each affected layer once, however many of its nodes are
                ' selected.
                layerIds.Add(node.LayerId)
            Next
            For Each layerId In layerIds
                Dim layer As Layer = Nothing
                ' A linear scan takes the first layer with the matching id. An id with no layer is
                ' skipped.
                For Each candidate In _currentDocument.Layers
                    If candidate.Id = layerId Then
                        layer = candidate
                        Exit For
                    End If
                Next
                If layer IsNot Nothing Then layer.Touch()
            Next
            ' Dirty and geometry are set whenever any node was selected, even if the alpha values
            ' did not change.
            _currentDocument.IsDirty = True
            _currentDocument.TouchGeometry()
            OnPropertyChanged(NameOf(SelectedNodes))
            RaiseSelectedPropertiesChanged()
        End Sub

#End Region

#Region "Group Method"
        Public Sub SetBlendModeForSelection(mode As BlendMode)
            EditSelectionOnUiThread(Sub()
                         ' The mode travels as an Integer in the sixth slot. All four radio-state
                         ' properties are raised so each button re-reads its checked state.
                         UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, CInt(mode), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                         OnPropertyChanged(NameOf(IsOpUnion))
                         OnPropertyChanged(NameOf(IsOpIntersect))
                         OnPropertyChanged(NameOf(IsOpSubtract))
                         OnPropertyChanged(NameOf(IsOpCarve))
                     End Sub)
        End Sub

#End Region

#Region "Grouping"
        ''' <summary>
        ''' Each of the four handlers acts only on a check. Switching from one radio button to
        ''' another therefore makes a single edit, for the newly checked mode.
        ''' </summary>
        Public Sub SetOpUnion(isChecked As Boolean)
            If Not isChecked Then Return ' Ignore unchecking individual radio buttons
            SetBlendModeForSelection(BlendMode.Union)
        End Sub

        Public Sub SetOpIntersect(isChecked As Boolean)
            If Not isChecked Then Return
            SetBlendModeForSelection(BlendMode.Intersect)
        End Sub

        Public Sub SetOpSubtract(isChecked As Boolean)
            If Not isChecked Then Return
            SetBlendModeForSelection(BlendMode.Subtract)
        End Sub

        Public Sub SetOpCarve(isChecked As Boolean)
            If Not isChecked Then Return
            SetBlendModeForSelection(BlendMode.Carve)
        End Sub
#End Region

    End Class
End Namespace
