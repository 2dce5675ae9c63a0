' Holds the command, rendering and binding surface of the main view model. Document changes such
' as adding shapes, deleting, duplicating, reordering layers and nodes, and editing layer effects
' run through ExecuteDocumentEdit with an action label, then raise PropertyChanged for the values
' a view must re-read. Interactive transforms are split into a Begin call that opens an edit,
' Update calls forwarded to the transform service, and a Commit or Cancel that closes it.
' Rendering reads the shared _currentDocument and the viewport size, and switches from the GPU
' renderer to the CPU one when a GPU render fails. Adding and removing a layer keep
' _selectedLayerIndex, _activeLayer and the document's ActiveLayerId pointing at the same layer.
Imports Phantom_Canvas.Interop
Imports Phantom_Canvas.Interop.CoreTypes
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Rendering
Imports PhantomCanvas.Core.Scene
Imports GpuRenderer
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Shapes
Imports System.Windows.Data

Namespace ViewModels

    Partial Public Class ModularMainViewModel
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Services the commands delegate to: node operations on the document, rendering into pixel
        ''' buffers, and the live move, rotate or scale state that lasts from a Begin* call until
        ''' CommitTransform or CancelTransform.
        ''' </summary>
        Private _documentService As IDocumentService
        Private _renderingService As IRenderingService
        Private _transformService As ITransformService
        ''' <summary>
        ''' Renderer name. The render methods compare it with "GPU" to decide whether a failure may
        ''' switch to "CPU".
        ''' </summary>
        Private _selectedRenderer As String
        ''' <summary>
        ''' Backing text for ExportStatus. The render fallback writes this field directly, so it
        ''' raises the notification itself.
        ''' </summary>
        Private _exportStatus As String
        ''' <summary>
        ''' Viewport size in pixels. It sets the size of every render buffer and the bounds
        ''' RenderTarget.Validate checks, and HitTest maps screen points through it.
        ''' </summary>
        Private _viewportWidth As Integer
        Private _viewportHeight As Integer


#Region "Document Properties"

        ''' <summary>
        ''' Effect settings shown for the active layer. These initial values are only starting
        ''' defaults; each setter below pushes its value to the layer.
        ''' </summary>
        Private _shadowEnabled As Boolean
        Private _shadowOffsetX As Single = 2, _shadowOffsetY As Single = 2, _shadowSoftness As Single = 4, _shadowOpacity As Single = 0.75F
        Private _shadowColor As New ColorRgba(0, 0, 0, 255)

        Private _glowEnabled As Boolean
        Private _glowWidth As Single = 12, _glowIntensity As Single = 0.6F
        ''' <summary>
        ''' Outer glow, inner glow and inner shadow start with the same RGB triple. The drop shadow
        ''' starts opaque black.
        ''' </summary>
        Private _glowColor As New ColorRgba(&H25, &HD4, &HA7, 255)

        Private _innerGlowEnabled As Boolean
        Private _innerGlowWidth As Single = 8, _innerGlowIntensity As Single = 0.4F
        Private _innerGlowColor As New ColorRgba(&H25, &HD4, &HA7, 255)

        Private _innerShadowEnabled As Boolean
        Private _innerShadowOffsetX As Single = 2, _innerShadowOffsetY As Single = 2, _innerShadowSoftness As Single = 5, _innerShadowOpacity As Single = 0.5F
        Private _innerShadowColor As New ColorRgba(&H25, &HD4, &HA7, 255)

        ''' <summary>
        ''' View-only toggle that is not stored in the document, so its setter does not go through
        ''' ExecuteDocumentEdit.
        ''' </summary>
        Private _liveBrushPreview As Boolean

#End Region
#Region "Commands"

        ''' <summary>
        ''' Adds a user-drawn polygon to the active layer as one path node. The whole addition is a
        ''' single edit labelled "Add poly node".
        ''' </summary>
        Public Sub AddPolyNode(vertices As List(Of Vec2))
            ExecuteDocumentEdit("Add poly node", Sub()
                                                     ' Clearing first means that nothing selected before
                                                     ' the addition stays selected afterward.
                                                     _selectionService.Clear(_currentDocument)
                                                     ' VectorizePolygon converts the raw vertices into the
                                                     ' node's path. The node starts with a white fill and
                                                     ' a white stroke.
                                                     Dim node As New PolyCurveNode() With {
                                                        .FillColor = New ColorRgba(255, 255, 255, 255),
                                                        .StrokeColor = New ColorRgba(255, 255, 255, 255)
                                                    }
                                                     node.Points.AddRange(VectorizePolygon(vertices))
                                                     ' The target is the layer whose Id matches
                                                     ' ActiveLayerId. With no active id, or an id no
                                                     ' layer carries (FindIndex returns -1), the node
                                                     ' goes to the first layer.
                                                     Dim layerIndex As Integer = -1
                                                     If _currentDocument.ActiveLayerId IsNot Nothing Then layerIndex = _currentDocument.Layers.FindIndex(Function(l) l.Id = _currentDocument.ActiveLayerId)
                                                     If layerIndex < 0 Then layerIndex = 0
                                                     ' AddNode sets the node's layer and touches it;
                                                     ' TouchGeometry marks the scene as changed.
                                                     _currentDocument.Layers(layerIndex).AddNode(node)
                                                     _currentDocument.TouchGeometry()
                                                 End Sub)
        End Sub

        ''' <summary>
        ''' Turns the vertices of a closed polygon into a closed cubic path of three points per
        ''' side: the vertex, then two handles on the edge to the next vertex, so every side stays
        ''' straight. For example, (0,0), (30,0), (0,30) gives (0,0), (10,0), (20,0), (30,0), ...
        ''' </summary>
        Private Shared Function VectorizePolygon(vertices As List(Of Vec2)) As List(Of Vec2)
            ' Capacity is the exact result size, three points per vertex. An empty vertex list
            ' yields an empty path, and a single vertex yields three copies of itself because it
            ' pairs with itself.
            Dim points As New List(Of Vec2)(vertices.Count * 3)
            For i = 0 To vertices.Count - 1
                Dim a = vertices(i)
                ' Mod wraps the last vertex around to the first, which closes the path. With three
                ' vertices, i = 2 pairs vertices(2) with vertices(0).
                Dim b = vertices((i + 1) Mod vertices.Count)
                points.Add(a)
                ' Placing the handles at one third and two thirds along the edge keeps the cubic
                ' segment a straight line. For the edge (30,0) to (0,30) the handles are (20,10)
                ' and (10,20).
                points.Add(CreateVec2(a.X + (b.X - a.X) / 3.0F, a.Y + (b.Y - a.Y) / 3.0F))
                points.Add(CreateVec2(a.X + (b.X - a.X) * 2.0F / 3.0F, a.Y + (b.Y - a.Y) * 2.0F / 3.0F))
            Next
            Return points
        End Function

        ''' <summary>
        ''' Plain auto-properties holding the commands a view binds to. Assigning one raises no
        ''' PropertyChanged, so a binding only sees the value that is present when it first reads
        ''' the property.
        ''' </summary>
        Public Property AddCircleCommand As ICommand
        Public Property AddEllipseCommand As ICommand
        Public Property AddCapsuleCommand As ICommand
        Public Property AddAnnulusCommand As ICommand
        Public Property AddRectCommand As ICommand
        Public Property AddPolygonCommand As ICommand
        Public Property AddPolyCurveCommand As ICommand
        Public Property AddBezierCommand As ICommand
        Public Property AddTextCommand As ICommand
        Public Property DeleteCommand As ICommand
        Public Property DuplicateCommand As ICommand
        Public Property AddLayerCommand As ICommand
        Public Property RemoveLayerCommand As ICommand
        Public Property LayerUpCommand As ICommand
        Public Property LayerDownCommand As ICommand
        Public Property MoveToLayerCommand As ICommand
        Public Property MoveNodeUpCommand As ICommand
        Public Property MoveNodeDownCommand As ICommand
        Public Property UseBrushCommand As ICommand
        Public Property UseEraserCommand As ICommand
        Public Property UseSelectCommand As ICommand
        Public Property UseShapeBuilderCommand As ICommand
        Public Property NewDocumentCommand As ICommand
        Public Property ExportPngCommand As ICommand
        Public Property ExportSvgCommand As ICommand
        Public Property ExportGifCommand As ICommand
        Public Property ExportVideoCommand As ICommand
        Public Property ExportPngSequenceCommand As ICommand
        Public Property ExportSpriteSheetCommand As ICommand
        Public Property SaveProjectCommand As ICommand
        Public Property OpenProjectCommand As ICommand

        ''' <summary>
        ''' Each shape wrapper passes its builder to ExecuteDocumentEdit under a label that names
        ''' the action. The shape-building code itself is in the called method.
        ''' </summary>
        Private Sub ExecuteAddCircle()
            ExecuteDocumentEdit("Add circle", Sub() OnAddCircle())
        End Sub

        Private Sub ExecuteAddEllipse()
            ExecuteDocumentEdit("Add ellipse", Sub() OnAddEllipse())
        End Sub

        Private Sub ExecuteAddCapsule()
            ExecuteDocumentEdit("Add capsule", Sub() AddCapsule())
        End Sub

        Private Sub ExecuteAddAnnulus()
            ExecuteDocumentEdit("Add annulus", Sub() AddAnnulus())
        End Sub

        Private Sub ExecuteAddRect()
            ExecuteDocumentEdit("Add rect", Sub() OnAddRect())
        End Sub

        Private Sub ExecuteAddPolygon()
            ExecuteDocumentEdit("Add polygon", Sub()
                                                   Dim centerX As Single = CoreTypes.X(_currentDocument.ViewportOffset)
                                                   Dim centerY As Single = CoreTypes.Y(_currentDocument.ViewportOffset)

                                                   Dim radius As Single = 60.0F

                                                   ' The prompt opens inside the edit. Pressing Cancel
                                                   ' returns an empty string, and text that is not an
                                                   ' integer fails TryParse; both leave the document
                                                   ' unchanged. Out-of-range counts are clamped, so "2"
                                                   ' gives a triangle and "100" gives 64 sides.
                                                   Dim sidesStr As String = InputBox("Number of sides (3-64):", "Add Polygon", "5")
                                                   Dim sides As Integer
                                                   If Not String.IsNullOrWhiteSpace(sidesStr) AndAlso Integer.TryParse(sidesStr, sides) Then
                                                       If sides < 3 Then sides = 3
                                                       If sides > 64 Then sides = 64

                                                       AddRegularPolygon(sides, radius)

                                                       ' These notifications are raised only when a polygon
                                                       ' was actually added.
                                                       OnPropertyChanged("Layers")
                                                       OnPropertyChanged("SelectedNodes")
                                                       RaiseSelectedPropertiesChanged()
                                                   End If
                                               End Sub)
        End Sub

        Private Sub ExecuteAddPolyCurve()
            ExecuteDocumentEdit("Add poly curve", Sub() OnAddRect12())
        End Sub

        Private Sub ExecuteAddBezier()
            ExecuteDocumentEdit("Add bezier", Sub() AddBezier())
        End Sub

        Private Sub ExecuteAddText()
            ExecuteDocumentEdit("Add text", Sub() OnAddText())
        End Sub

        Private Sub ExecuteDelete()
            ExecuteDocumentEdit("Delete", Sub()
                                              ' The document service does the removal or copying.
                                              ' SelectedNodes is rebuilt as a new snapshot on each
                                              ' read, so raising it makes bindings re-query, and
                                              ' RaiseSelectedPropertiesChanged refreshes the
                                              ' properties that depend on the selection.
                                              _documentService.DeleteSelectedNodes(_currentDocument)
                                              OnPropertyChanged("Layers")
                                              OnPropertyChanged("SelectedNodes")
                                              RaiseSelectedPropertiesChanged()
                                          End Sub)
        End Sub

        Private Sub ExecuteDuplicate()
            ExecuteDocumentEdit("Duplicate", Sub()
                                                 _documentService.DuplicateSelectedNodes(_currentDocument)
                                                 OnPropertyChanged("Layers")
                                                 OnPropertyChanged("SelectedNodes")
                                                 RaiseSelectedPropertiesChanged()
                                             End Sub)
        End Sub

        Private Sub ExecuteAddLayer()
            ExecuteDocumentEdit("Add layer", Sub()
                                                 ' The name is based on the current layer count: with
                                                 ' two layers, the new one is "Layer 3". After a
                                                 ' removal, the count can repeat an existing name.
                                                 ' For example, removing "Layer 1" from three layers
                                                 ' and then adding one gives a second "Layer 3".
                                                 Dim layerName = "Layer " & (_currentDocument.Layers.Count + 1).ToString()
                                                 Dim newLayer = _currentDocument.AddLayer(layerName)
                                                 ' Selects the last index, which is newLayer when
                                                 ' AddLayer appends it. The index, _activeLayer and
                                                 ' ActiveLayerId are set together so that all three
                                                 ' refer to the same layer.
                                                 _selectedLayerIndex = _currentDocument.Layers.Count - 1
                                                 _activeLayer = newLayer
                                                 _currentDocument.ActiveLayerId = _activeLayer.Id
                                                 OnPropertyChanged("Layers")
                                                 OnPropertyChanged("LayerDisplayNames")
                                                 OnPropertyChanged("SelectedLayerIndex")
                                                 OnPropertyChanged("ActiveLayerName")
                                                 OnPropertyChanged("ActiveLayerBlendMode")
                                                 RefreshEffectProperties()
                                                 RefreshSelection()
                                                 RaiseSelectedPropertiesChanged()
                                                 ' Re-querying lets state checks such as
                                                 ' CanRemoveLayer and CanMoveLayerDown see the new
                                                 ' layer count and index.
                                                 RequeryCommands()
                                             End Sub)
        End Sub

        Private Sub ExecuteRemoveLayer()
            ExecuteDocumentEdit("Remove layer", Sub()
                                                    ' Same rule as CanRemoveLayer: the only remaining
                                                    ' layer is never removed, and in that case the edit
                                                    ' changes nothing.
                                                    If _currentDocument.Layers.Count <= 1 Then
                                                        Return
                                                    End If
                                                    ' Removes the selected layer along with everything
                                                    ' it holds, then selects the layer before it. With
                                                    ' three layers and index 2 selected, index 1 becomes
                                                    ' selected. Removing index 0 selects the new index
                                                    ' 0, which was formerly index 1.
                                                    _currentDocument.Layers.RemoveAt(_selectedLayerIndex)
                                                    _selectedLayerIndex = Math.Max(0, _selectedLayerIndex - 1)
                                                    _activeLayer = _currentDocument.Layers(_selectedLayerIndex)
                                                    _currentDocument.ActiveLayerId = _activeLayer.Id
                                                    OnPropertyChanged("Layers")
                                                    OnPropertyChanged("LayerDisplayNames")
                                                    OnPropertyChanged("SelectedLayerIndex")
                                                    OnPropertyChanged("ActiveLayerName")
                                                    OnPropertyChanged("ActiveLayerBlendMode")
                                                    RefreshEffectProperties()
                                                    RefreshSelection()
                                                    RaiseSelectedPropertiesChanged()
                                                    RequeryCommands()
                                                End Sub)
        End Sub

        Private Function CanRemoveLayer() As Boolean
            Return _currentDocument.Layers.Count > 1
        End Function

        Private Sub ExecuteLayerUp()
            ExecuteDocumentEdit("Layer up", Sub()
                                                ' Swaps the selected layer with the one at the next
                                                ' lower index and moves the selection along with it,
                                                ' so the same layer stays selected; for example,
                                                ' index 2 becomes index 1. _activeLayer still refers
                                                ' to that layer object, so only the index needs
                                                ' updating. IsDirty and TouchGeometry mark the
                                                ' change because the layer order differs.
                                                If CanMoveLayerUp() Then
                                                    Dim layers = _currentDocument.Layers
                                                    Dim tempLayer = layers(_selectedLayerIndex)
                                                    layers(_selectedLayerIndex) = layers(_selectedLayerIndex - 1)
                                                    layers(_selectedLayerIndex - 1) = tempLayer
                                                    _selectedLayerIndex = _selectedLayerIndex - 1
                                                    _currentDocument.IsDirty = True
                                                    _currentDocument.TouchGeometry()
                                                    OnPropertyChanged("Layers")
                                                    OnPropertyChanged("LayerDisplayNames")
                                                    OnPropertyChanged("SelectedLayerIndex")
                                                    RequeryCommands()
                                                End If
                                            End Sub)
        End Sub

        Private Sub ExecuteLayerDown()
            ExecuteDocumentEdit("Layer down", Sub()
                                                  ' Mirror of ExecuteLayerUp toward the end of the
                                                  ' list. With three layers, index 1 becomes index 2.
                                                  ' At the last index, CanMoveLayerDown fails and
                                                  ' nothing happens.
                                                  If CanMoveLayerDown() Then
                                                      Dim layers = _currentDocument.Layers
                                                      Dim tempLayer = layers(_selectedLayerIndex)
                                                      layers(_selectedLayerIndex) = layers(_selectedLayerIndex + 1)
                                                      layers(_selectedLayerIndex + 1) = tempLayer
                                                      _selectedLayerIndex = _selectedLayerIndex + 1
                                                      _currentDocument.IsDirty = True
                                                      _currentDocument.TouchGeometry()
                                                      OnPropertyChanged("Layers")
                                                      OnPropertyChanged("LayerDisplayNames")
                                                      OnPropertyChanged("SelectedLayerIndex")
                                                      RequeryCommands()
                                                  End If
                                              End Sub)
        End Sub

        ''' <summary>
        ''' Index 0 has no layer before it, and the last index has none after it. These bounds keep
        ''' both swaps within the list.
        ''' </summary>
        Private Function CanMoveLayerUp() As Boolean
            Return _selectedLayerIndex > 0
        End Function

        Private Function CanMoveLayerDown() As Boolean
            Return _selectedLayerIndex < _currentDocument.Layers.Count - 1
        End Function

        ''' <summary>
        ''' Only the sign of direction matters: -3 makes the same single MoveSelectedNodeUp call as
        ''' -1.
        ''' </summary>
        Private Sub MoveSelectedNodesZ(direction As Integer)
            ExecuteDocumentEdit("Move selection nodes z", Sub() MoveNodeZ(direction))
        End Sub

        ''' <summary>
        ''' A negative direction moves the selected nodes up, toward index 0 of their layer; a
        ''' positive one moves them down. Zero changes nothing.
        ''' </summary>
        Private Sub MoveNodeZ(direction As Integer)
            If direction < 0 Then MoveSelectedNodeUp()
            If direction > 0 Then MoveSelectedNodeDown()
        End Sub

        ''' <summary>
        ''' Transforms follow a fixed order. A Begin* call opens an edit with a mode and a pivot.
        ''' Update* calls then go straight to the transform service without opening edits of their
        ''' own. Finally, CommitTransform or CancelTransform closes the edit.
        ''' </summary>
        Public Sub BeginMove(pivotX As Single, pivotY As Single)
            BeginTransformEdit("Move selection", TransformMode.Move, CreateVec2(pivotX, pivotY))
        End Sub

        Public Sub UpdateMove(deltaX As Single, deltaY As Single)
            _transformService.UpdateMove(CreateVec2(deltaX, deltaY))
        End Sub

        Public Sub BeginRotate(pivotX As Single, pivotY As Single)
            BeginTransformEdit("Rotate selection", TransformMode.Rotate, CreateVec2(pivotX, pivotY))
        End Sub

        Public Sub UpdateRotate(deltaDegrees As Single)
            _transformService.UpdateRotate(deltaDegrees)
        End Sub

        Public Sub BeginScale(pivotX As Single, pivotY As Single)
            BeginTransformEdit("Scale selection", TransformMode.Scale, CreateVec2(pivotX, pivotY))
        End Sub

        Public Sub UpdateScale(scaleX As Single, scaleY As Single)
            _transformService.UpdateScale(scaleX, scaleY)
        End Sub

        Public Sub CommitTransform()
            ' The service finishes first so that the edit closes over its final state.
            ' FinishTransformEdit receives True from commit and False from cancel.
            _transformService.Commit()
            FinishTransformEdit(True)
        End Sub

        Public Sub CancelTransform()
            _transformService.Cancel()
            FinishTransformEdit(False)
        End Sub

        ''' <summary>
        ''' Renders into a buffer the caller owns. Validate checks it against the current viewport
        ''' width and height before anything is drawn.
        ''' </summary>
        Public Sub RenderCurrentDocumentInto(destination As UInteger())
            RenderTarget.Validate(destination, _viewportWidth, _viewportHeight)
            ApplyCanvasQuality()
            Try
                _renderingService.RenderDocumentInto(_currentDocument, _viewportWidth, _viewportHeight, destination)
            Catch ex As Exception When _selectedRenderer = "GPU" AndAlso TypeOf ex IsNot OutOfMemoryException
                SelectedRenderer = "CPU"
                _exportStatus = "GPU preview unavailable. Using CPU rendering."
                OnPropertyChanged(NameOf(ExportStatus))
                _renderingService.RenderDocumentInto(_currentDocument, _viewportWidth, _viewportHeight, destination)
            End Try
        End Sub

        Private Sub ApplyCanvasQuality()
            ' FastMode selects interactive quality; otherwise renders use final quality. This is
            ' applied before every render, so a toggle takes effect on the next frame.
            _renderingService.Quality = If(RenderTuning.FastMode, RenderQuality.Interactive, RenderQuality.Final)
        End Sub

        ''' <summary>
        ''' Same quality and fallback rules as RenderCurrentDocumentInto, except that the service
        ''' returns a new buffer instead of filling one.
        ''' </summary>
        Public Function RenderCurrentDocument() As UInteger()
            ApplyCanvasQuality()
            Try
                Return _renderingService.RenderDocument(_currentDocument, _viewportWidth, _viewportHeight)
            Catch ex As Exception When _selectedRenderer = "GPU" AndAlso TypeOf ex IsNot OutOfMemoryException
                SelectedRenderer = "CPU"
                _exportStatus = "GPU preview unavailable. Using CPU rendering."
                OnPropertyChanged(NameOf(ExportStatus))
                Return _renderingService.RenderDocument(_currentDocument, _viewportWidth, _viewportHeight)
            End Try
        End Function

        Public Function HitTest(screenX As Single, screenY As Single) As PhantomCanvas.Core.Rendering.HitTestResult
            ' Inside an isolated group, hits are limited to that group. The screen point is mapped
            ' to world space using the document's offset and zoom, and the result carries a
            ' distance of 0 on a hit or Single.MaxValue on a miss. Outside isolation, the
            ' selection service receives the screen coordinates together with the viewport size.
            If _isolatedGroupId.HasValue Then
                Dim vp = New Viewport With {
                    .Width = _viewportWidth,
                    .Height = _viewportHeight,
                    .Offset = _currentDocument.ViewportOffset,
                    .Zoom = _currentDocument.ViewportZoom
                }

                Dim worldPos = vp.ScreenToWorld(CreateVec2(screenX, screenY))
                Dim hit = GroupingService.HitTestInGroup(_currentDocument, _isolatedGroupId.Value, worldPos)

                Return New PhantomCanvas.Core.Rendering.HitTestResult(hit, If(hit IsNot Nothing, 0.0F, Single.MaxValue), Nothing)
            End If

            Return _selectionService.HitTest(_currentDocument, CreateVec2(screenX, screenY), _viewportWidth, _viewportHeight)
        End Function

        ''' <summary>
        ''' Selection changes are not wrapped in ExecuteDocumentEdit. They go straight to the
        ''' selection service, and then SelectedNodes and the selection-dependent properties are
        ''' raised.
        ''' </summary>
        Public Sub SelectNode(nodeId As Guid, Optional addToSelection As Boolean = False)
            _selectionService.SelectNode(_currentDocument, nodeId, addToSelection)
            OnPropertyChanged("SelectedNodes")
            RaiseSelectedPropertiesChanged()
        End Sub

        Public Sub ClearSelection()
            _selectionService.Clear(_currentDocument)
            OnPropertyChanged("SelectedNodes")
            RaiseSelectedPropertiesChanged()
        End Sub

        ''' <summary>
        ''' Stores pan and zoom on the document without an edit or any notification; the next render
        ''' or hit test reads them. Zoom is stored exactly as given, with no range check.
        ''' </summary>
        Public Sub SetViewportTransform(offsetX As Single, offsetY As Single, zoom As Single)
            _currentDocument.ViewportOffset = CreateVec2(offsetX, offsetY)
            _currentDocument.ViewportZoom = zoom
        End Sub

#End Region
#Region "Properties for Binding"
        ''' <summary>
        ''' Each read builds a new collection from the current selection, so changes to the returned
        ''' collection do not affect the selection. Raising SelectedNodes is what makes a binding
        ''' pick up a fresh snapshot.
        ''' </summary>
        Public ReadOnly Property SelectedNodes As ObservableCollection(Of SdfNode)
            Get
                Return New ObservableCollection(Of SdfNode)(_selectionService.GetSelected(_currentDocument))
            End Get
        End Property

        Public ReadOnly Property LayerDisplayNames As ObservableCollection(Of String)
            Get
                ' Returns one name per layer, in layer order, rebuilt on each read like
                ' SelectedNodes.
                Return New ObservableCollection(Of String)(_currentDocument.Layers.Select(Function(l) l.Name))
            End Get
        End Property

        Public Property SelectedRenderer As String
            Get
                Return _selectedRenderer
            End Get
            Set(value As String)
                ' Stores the name, applies it through SetRenderer, and notifies on every set, even
                ' when the value is unchanged. The render fallback uses this setter to switch to
                ' CPU.
                _selectedRenderer = value
                SetRenderer(value)
                OnPropertyChanged("SelectedRenderer")
            End Set
        End Property

        Public Property ViewportWidth As Integer
            Get
                Return _viewportWidth
            End Get
            Set(value As Integer)
                ' The setter does no validation and triggers no render. The new size takes effect
                ' on the next render or hit test, and RenderCurrentDocumentInto then expects a
                ' buffer of the new size.
                _viewportWidth = value
                OnPropertyChanged("ViewportWidth")
            End Set
        End Property

        Public Property ViewportHeight As Integer
            Get
                Return _viewportHeight
            End Get
            Set(value As Integer)
                _viewportHeight = value
                OnPropertyChanged("ViewportHeight")
            End Set
        End Property

        Public Property CameraX As Single
            Get
                ' Without a document or camera the camera properties read as 0, 0, 800 x 600 and
                ' zoom 1. The setters run the On*Changed handlers inside an edit: non-finite values
                ' are ignored, width and height stay at 1 or more and zoom stays positive.
                Dim camera = _currentDocument?.RenderCamera
                Return If(camera Is Nothing, 0.0F, CoreTypes.X(camera.Position))
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit camera x", Sub() OnCameraXChanged(value))
            End Set
        End Property

        Public Property CameraY As Single
            Get
                Dim camera = _currentDocument?.RenderCamera
                Return If(camera Is Nothing, 0.0F, CoreTypes.Y(camera.Position))
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit camera y", Sub() OnCameraYChanged(value))
            End Set
        End Property

        Public Property CameraWidth As Single
            Get
                Dim camera = _currentDocument?.RenderCamera
                Return If(camera Is Nothing, 800.0F, CoreTypes.X(camera.Size))
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit camera width", Sub() OnCameraWidthChanged(value))
            End Set
        End Property

        Public Property CameraHeight As Single
            Get
                Dim camera = _currentDocument?.RenderCamera
                Return If(camera Is Nothing, 600.0F, CoreTypes.Y(camera.Size))
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit camera height", Sub() OnCameraHeightChanged(value))
            End Set
        End Property

        Public Property CameraZoom As Single
            Get
                ' The null-conditional chain yields Nothing when either the document or its camera
                ' is missing, and If then substitutes a zoom of 1.
                Return If(_currentDocument?.RenderCamera?.Zoom, 1.0F)
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit camera zoom", Sub() OnCameraZoomChanged(value))
            End Set
        End Property

        ''' <summary>
        ''' The effect setters have no equality check, so writing the same value again still opens
        ''' an edit and rewrites the layer's effect.
        ''' </summary>
        Public Property ShadowEnabled As Boolean
            Get
                Return _shadowEnabled
            End Get
            Set(value As Boolean)
                ExecuteDocumentEdit("Edit shadow enabled", Sub()
                                                               ' Each setter stores its field, then Update* writes
                                                               ' the effect to the active layer, in one edit.
                                                               ' RefreshEffectProperties reloads the fields when
                                                               ' the active layer changes.
                                                               _shadowEnabled = value
                                                               UpdateDropShadow()
                                                               OnPropertyChanged("ShadowEnabled")
                                                           End Sub)
            End Set
        End Property

        Public Property ShadowOffsetX As Single
            Get
                Return _shadowOffsetX
            End Get
            Set(value As Single)
                ' Offsets, softness, opacity and color are stored exactly as set, with no range
                ' checks in these setters.
                ExecuteDocumentEdit("Edit shadow offset x", Sub()
                                                                _shadowOffsetX = value
                                                                UpdateDropShadow()
                                                                OnPropertyChanged("ShadowOffsetX")
                                                            End Sub)
            End Set
        End Property

        Public Property ShadowOffsetY As Single
            Get
                Return _shadowOffsetY
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit shadow offset y", Sub()
                                                                _shadowOffsetY = value
                                                                UpdateDropShadow()
                                                                OnPropertyChanged("ShadowOffsetY")
                                                            End Sub)
            End Set
        End Property

        Public Property ShadowSoftness As Single
            Get
                Return _shadowSoftness
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit shadow softness", Sub()
                                                                _shadowSoftness = value
                                                                UpdateDropShadow()
                                                                OnPropertyChanged("ShadowSoftness")
                                                            End Sub)
            End Set
        End Property

        Public Property ShadowOpacity As Single
            Get
                Return _shadowOpacity
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit shadow opacity", Sub()
                                                               _shadowOpacity = value
                                                               UpdateDropShadow()
                                                               OnPropertyChanged("ShadowOpacity")
                                                           End Sub)
            End Set
        End Property

        Public Property ShadowColor As ColorRgba
            Get
                Return _shadowColor
            End Get
            Set(value As ColorRgba)
                ExecuteDocumentEdit("Edit shadow color", Sub()
                                                             _shadowColor = value
                                                             UpdateDropShadow()
                                                             OnPropertyChanged("ShadowColor")
                                                         End Sub)
            End Set
        End Property

        Public Property GlowEnabled As Boolean
            Get
                Return _glowEnabled
            End Get
            Set(value As Boolean)
                ' Outer glow follows the same pattern as the shadow settings but writes through
                ' UpdateOuterGlow, so changing glow settings leaves the drop shadow untouched.
                ExecuteDocumentEdit("Edit glow enabled", Sub()
                                                             _glowEnabled = value
                                                             UpdateOuterGlow()
                                                             OnPropertyChanged("GlowEnabled")
                                                         End Sub)
            End Set
        End Property

        Public Property GlowWidth As Single
            Get
                Return _glowWidth
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit glow width", Sub()
                                                           _glowWidth = value
                                                           UpdateOuterGlow()
                                                           OnPropertyChanged("GlowWidth")
                                                       End Sub)
            End Set
        End Property

        Public Property GlowIntensity As Single
            Get
                Return _glowIntensity
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit glow intensity", Sub()
                                                               _glowIntensity = value
                                                               UpdateOuterGlow()
                                                               OnPropertyChanged("GlowIntensity")
                                                           End Sub)
            End Set
        End Property

        Public Property GlowColor As ColorRgba
            Get
                Return _glowColor
            End Get
            Set(value As ColorRgba)
                ExecuteDocumentEdit("Edit glow color", Sub()
                                                           _glowColor = value
                                                           UpdateOuterGlow()
                                                           OnPropertyChanged("GlowColor")
                                                       End Sub)
            End Set
        End Property

        Public Property InnerGlowEnabled As Boolean
            Get
                Return _innerGlowEnabled
            End Get
            Set(value As Boolean)
                ' Inner glow has its own width, intensity and color, separate from the outer glow,
                ' and writes through UpdateInnerGlow.
                ExecuteDocumentEdit("Edit inner glow enabled", Sub()
                                                                   _innerGlowEnabled = value
                                                                   UpdateInnerGlow()
                                                                   OnPropertyChanged("InnerGlowEnabled")
                                                               End Sub)
            End Set
        End Property

        Public Property InnerGlowWidth As Single
            Get
                Return _innerGlowWidth
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit inner glow width", Sub()
                                                                 _innerGlowWidth = value
                                                                 UpdateInnerGlow()
                                                                 OnPropertyChanged("InnerGlowWidth")
                                                             End Sub)
            End Set
        End Property

        Public Property InnerGlowIntensity As Single
            Get
                Return _innerGlowIntensity
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit inner glow intensity", Sub()
                                                                     _innerGlowIntensity = value
                                                                     UpdateInnerGlow()
                                                                     OnPropertyChanged("InnerGlowIntensity")
                                                                 End Sub)
            End Set
        End Property

        Public Property InnerGlowColor As ColorRgba
            Get
                Return _innerGlowColor
            End Get
            Set(value As ColorRgba)
                ExecuteDocumentEdit("Edit inner glow color", Sub()
                                                                 _innerGlowColor = value
                                                                 UpdateInnerGlow()
                                                                 OnPropertyChanged("InnerGlowColor")
                                                             End Sub)
            End Set
        End Property

        Public Property InnerShadowEnabled As Boolean
            Get
                Return _innerShadowEnabled
            End Get
            Set(value As Boolean)
                ' Inner shadow keeps its own offset, softness, opacity and color, separate from
                ' the drop shadow, and writes through UpdateInnerShadow.
                ExecuteDocumentEdit("Edit inner shadow enabled", Sub()
                                                                     _innerShadowEnabled = value
                                                                     UpdateInnerShadow()
                                                                     OnPropertyChanged("InnerShadowEnabled")
                                                                 End Sub)
            End Set
        End Property

        Public Property InnerShadowOffsetX As Single
            Get
                Return _innerShadowOffsetX
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit inner shadow offset x", Sub()
                                                                      _innerShadowOffsetX = value
                                                                      UpdateInnerShadow()
                                                                      OnPropertyChanged("InnerShadowOffsetX")
                                                                  End Sub)
            End Set
        End Property

        Public Property InnerShadowOffsetY As Single
            Get
                Return _innerShadowOffsetY
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit inner shadow offset y", Sub()
                                                                      _innerShadowOffsetY = value
                                                                      UpdateInnerShadow()
                                                                      OnPropertyChanged("InnerShadowOffsetY")
                                                                  End Sub)
            End Set
        End Property

        Public Property InnerShadowSoftness As Single
            Get
                Return _innerShadowSoftness
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit inner shadow softness", Sub()
                                                                      _innerShadowSoftness = value
                                                                      UpdateInnerShadow()
                                                                      OnPropertyChanged("InnerShadowSoftness")
                                                                  End Sub)
            End Set
        End Property

        Public Property InnerShadowOpacity As Single
            Get
                Return _innerShadowOpacity
            End Get
            Set(value As Single)
                ExecuteDocumentEdit("Edit inner shadow opacity", Sub()
                                                                     _innerShadowOpacity = value
                                                                     UpdateInnerShadow()
                                                                     OnPropertyChanged("InnerShadowOpacity")
                                                                 End Sub)
            End Set
        End Property

        Public Property InnerShadowColor As ColorRgba
            Get
                Return _innerShadowColor
            End Get
            Set(value As ColorRgba)
                ExecuteDocumentEdit("Edit inner shadow color", Sub()
                                                                   _innerShadowColor = value
                                                                   UpdateInnerShadow()
                                                                   OnPropertyChanged("InnerShadowColor")
                                                               End Sub)
            End Set
        End Property

        Public Property LiveBrushPreview As Boolean
            Get
                Return _liveBrushPreview
            End Get
            Set(value As Boolean)
                ' The only setter here with a change check and no edit. Setting an unchanged value
                ' raises nothing.
                If _liveBrushPreview <> value Then
                    _liveBrushPreview = value
                    OnPropertyChanged("LiveBrushPreview")
                End If
            End Set
        End Property
#End Region

    End Class
End Namespace
