' Pushes edits from the view model's bound settings into the document model: the noise, ripple,
' long-shadow and texture effect objects, the active layer, the render camera, and the backing
' fields for the drop shadow, glow and inner shadow styles. It also carries out grouping,
' alignment and distribution, polygons and circles from the pen, and shape adds at the viewport.
' Most handlers wrap their work in RunOnUiThread, which runs it at once on the UI thread or when
' no WPF application is running, and otherwise queues it on the dispatcher. They share
' _currentDocument, _activeLayer, the effect objects and the style fields. The style handlers
' depend on an order: store the field, then call the matching Update method, then raise the
' notification.
Imports System.Threading
Imports Phantom_Canvas.Interop
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Application.Services

Namespace ViewModels

    Partial Public Class ModularMainViewModel

#Region "Effect Property Changes (Noise, Ripple, LongShadow)"

#Region "LongShadow Effect Property Changes"
        ''' <summary>
        ''' Opacity and fade of the long shadow are clamped to 0..1 before they reach the effect, so
        ''' 1.4 is stored as 1 and -0.2 as 0. The effect handlers in these regions write straight to
        ''' the effect objects and raise no property notification or dirty flag here.
        ''' </summary>
        Private Sub OnLongShadowOpacityChanged(value As Single)
            RunOnUiThread(Sub()
                              _longShadow.Opacity = Math.Clamp(value, 0.0F, 1.0F)
                          End Sub)
        End Sub

        Private Sub OnLongShadowFadeChanged(value As Single)
            RunOnUiThread(Sub()
                              _longShadow.Fade = Math.Clamp(value, 0.0F, 1.0F)
                          End Sub)
        End Sub

        ''' <summary>
        ''' The color passes through unchanged; only the scalar opacity and fade settings are
        ''' range-limited.
        ''' </summary>
        Private Sub OnLongShadowColorChanged(value As ColorRgba)
            RunOnUiThread(Sub()
                              _longShadow.Color = value
                          End Sub)
        End Sub
#End Region

#Region "Ripple Effect Property Changes"
        ''' <summary>
        ''' Ripple enable, count, spacing and width are stored as given. There is no range check
        ''' here, so zero or negative values reach the effect unchanged.
        ''' </summary>
        Private Sub OnRippleEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              _ripple.Enabled = value
                          End Sub)
        End Sub

        Private Sub OnRippleCountChanged(value As Integer)
            RunOnUiThread(Sub()
                              _ripple.Count = value
                          End Sub)
        End Sub

        Private Sub OnRippleSpacingChanged(value As Single)
            RunOnUiThread(Sub()
                              _ripple.Spacing = value
                          End Sub)
        End Sub

        Private Sub OnRippleWidthChanged(value As Single)
            RunOnUiThread(Sub()
                              _ripple.Width = value
                          End Sub)
        End Sub

        ''' <summary>
        ''' Among the ripple settings only opacity and fade are clamped to 0..1, matching the
        ''' long-shadow handlers.
        ''' </summary>
        Private Sub OnRippleOpacityChanged(value As Single)
            RunOnUiThread(Sub()
                              _ripple.Opacity = Math.Clamp(value, 0.0F, 1.0F)
                          End Sub)
        End Sub

        Private Sub OnRippleFadeChanged(value As Single)
            RunOnUiThread(Sub()
                              _ripple.Fade = Math.Clamp(value, 0.0F, 1.0F)
                          End Sub)
        End Sub

        Private Sub OnRippleColorChanged(value As ColorRgba)
            RunOnUiThread(Sub()
                              _ripple.Color = value
                          End Sub)
        End Sub
#End Region

#Region "Noise Effect Property Changes"
        Private Sub OnNoiseEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              _noise.Enabled = value
                          End Sub)
        End Sub

        ''' <summary>
        ''' Amount is clamped to 0..1, so 3 becomes 1. Grain size and seed below are stored without
        ''' any check.
        ''' </summary>
        Private Sub OnNoiseAmountChanged(value As Single)
            RunOnUiThread(Sub()
                              _noise.Amount = Math.Clamp(value, 0.0F, 1.0F)
                          End Sub)
        End Sub

        Private Sub OnNoiseGrainSizeChanged(value As Single)
            RunOnUiThread(Sub()
                              _noise.GrainSize = value
                          End Sub)
        End Sub

        ''' <summary>
        ''' Any integer is accepted as the seed, including zero and negatives.
        ''' </summary>
        Private Sub OnNoiseSeedChanged(value As Integer)
            RunOnUiThread(Sub()
                              _noise.Seed = value
                          End Sub)
        End Sub
#End Region

#End Region

        ''' <summary>
        ''' Builds a predicate rather than a value: CanEditContent and condition are read each time
        ''' the returned function runs, not when CanEditWhen is called. A null condition leaves
        ''' CanEditContent to decide alone. Otherwise both must be true, and AndAlso means condition
        ''' is never invoked while CanEditContent is False.
        ''' </summary>
        Private Function CanEditWhen(condition As Func(Of Boolean)) As Func(Of Boolean)
            Return Function() CanEditContent AndAlso (condition Is Nothing OrElse condition())
        End Function

#Region "Texture Layer Effect Property Changes"

        ''' <summary>
        ''' The texture handlers follow the effect pattern above: each writes one member of _texture
        ''' on the UI thread and raises no notification here.
        ''' </summary>
        Private Sub OnTextureEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              _texture.Enabled = value
                          End Sub)
        End Sub


        ''' <summary>
        ''' CType does no range check when converting the integer, so a number with no matching
        ''' TextureFit member is stored as that raw value. The blend handler below does the same
        ''' with TextureBlend.
        ''' </summary>
        Private Sub OnTextureFitChanged(value As Integer)
            RunOnUiThread(Sub()
                              _texture.Fit = CType(value, TextureFit)
                          End Sub)
        End Sub

        Private Sub OnTextureBlendChanged(value As Integer)
            RunOnUiThread(Sub()
                              _texture.Blend = CType(value, TextureBlend)
                          End Sub)
        End Sub

        Private Sub OnTextureScaleChanged(value As Single)
            RunOnUiThread(Sub()
                              _texture.Scale = value
                          End Sub)
        End Sub

        ''' <summary>
        ''' Offset is replaced as a whole Vec2 that keeps the current Y. Because _texture.Offset is
        ''' read inside the queued action, an X change and a Y change queued one after the other
        ''' each keep the other axis's latest value.
        ''' </summary>
        Private Sub OnTextureOffsetXChanged(value As Single)
            RunOnUiThread(Sub()
                              _texture.Offset = New Vec2(value, _texture.Offset.Y)
                          End Sub)
        End Sub

        Private Sub OnTextureOffsetYChanged(value As Single)
            RunOnUiThread(Sub()
                              _texture.Offset = New Vec2(_texture.Offset.X, value)
                          End Sub)
        End Sub

        ''' <summary>
        ''' Texture opacity is clamped to 0..1, like the other effect opacities; scale and offset
        ''' are not limited.
        ''' </summary>
        Private Sub OnTextureOpacityChanged(value As Single)
            RunOnUiThread(Sub()
                              _texture.Opacity = Math.Clamp(value, 0.0F, 1.0F)
                          End Sub)
        End Sub

#End Region

#Region "Layer Property Changes (ActiveLayer Properties)"

        ''' <summary>
        ''' Because of the equality check, setting the same blend mode again skips Touch, the dirty
        ''' flag and both notifications, so repeat calls with an unchanged value have no effect.
        ''' </summary>
        Private Sub OnActiveLayerBlendModeChanged(value As LayerBlendMode)
            RunOnUiThread(Sub()
                              If _activeLayer Is Nothing Then Return
                              ' Guard against redundant updates during async initialization
                              If _activeLayer.BlendMode = value Then Return

                              _activeLayer.BlendMode = value
                              _activeLayer.Touch()  ' Force thumbnail update for LayerBlendModeOverlay
                              ' When a document is open, the change marks it unsaved and calls
                              ' TouchGeometry. With no document, the layer is still updated and
                              ' both notifications still fire.
                              If _currentDocument IsNot Nothing Then
                                  _currentDocument.IsDirty = True
                                  _currentDocument.TouchGeometry()
                              End If
                              ' Both ActiveLayerBlendMode and Layers are raised, so views bound to
                              ' the single setting or to the layer list both read the new mode.
                              OnPropertyChanged(NameOf(ActiveLayerBlendMode))
                              OnPropertyChanged(NameOf(Layers))
                          End Sub)
        End Sub

        ''' <summary>
        ''' Renames the active layer, then marks the document, when one is open, dirty and refreshes the
        ''' layer list.
        ''' </summary>
        Private Sub OnActiveLayerNameChanged(value As String)
            ' Unlike the blend-mode handler there is no equality check. Every call, even with the
            ' same name, touches the layer, marks the document dirty and raises all four
            ' notifications.
            RunOnUiThread(Sub()
                              If _activeLayer Is Nothing Then Return
                              _activeLayer.Name = value
                              _activeLayer.Touch()
                              If _currentDocument IsNot Nothing Then _currentDocument.IsDirty = True
                              OnPropertyChanged(NameOf(ActiveLayerName))
                              OnPropertyChanged(NameOf(Layers))
                              ' LayerDisplayNames and SelectedLayerIndex are raised too, so
                              ' anything bound to the name list or the selected index rereads it
                              ' after the rename.
                              OnPropertyChanged(NameOf(LayerDisplayNames))
                              OnPropertyChanged(NameOf(SelectedLayerIndex))
                              ' The null-conditional call skips TouchGeometry when no document is
                              ' open. Here it runs after the notifications, whereas the blend-mode
                              ' handler calls it before them.
                              _currentDocument?.TouchGeometry()
                          End Sub)
        End Sub

#End Region

#Region "Camera Property Change Handlers"

        ''' <summary>
        ''' Each camera handler returns early when there is no document or no camera, or when value
        ''' is NaN or infinite. A non-finite input therefore leaves the camera untouched and raises
        ''' no notification.
        ''' </summary>
        Private Sub OnCameraXChanged(value As Single)
            RunOnUiThread(Sub()
                              If _currentDocument?.RenderCamera Is Nothing OrElse Not Single.IsFinite(value) Then Return
                              ' Position is rebuilt from the new X and the current Y; the Y
                              ' handler below does the mirror image.
                              _currentDocument.RenderCamera.Position = CoreTypes.CreateVec2(value, _currentDocument.RenderCamera.Position.Y)
                              ' Camera edits mark the document dirty, so they count as unsaved
                              ' changes, which the effect handlers above do not.
                              _currentDocument.IsDirty = True
                              OnPropertyChanged(NameOf(CameraX))
                          End Sub)
        End Sub

        Private Sub OnCameraYChanged(value As Single)
            RunOnUiThread(Sub()
                              If _currentDocument?.RenderCamera Is Nothing OrElse Not Single.IsFinite(value) Then Return
                              _currentDocument.RenderCamera.Position = CoreTypes.CreateVec2(_currentDocument.RenderCamera.Position.X, value)
                              _currentDocument.IsDirty = True
                              OnPropertyChanged(NameOf(CameraY))
                          End Sub)
        End Sub

        Private Sub OnCameraWidthChanged(value As Single)
            RunOnUiThread(Sub()
                              If _currentDocument?.RenderCamera Is Nothing OrElse Not Single.IsFinite(value) Then Return
                              ' Width is floored at 1, so 0.3 or -5 becomes 1 while 640 passes
                              ' through; the height handler below uses the same floor.
                              _currentDocument.RenderCamera.Size = CoreTypes.CreateVec2(Math.Max(1.0F, value), _currentDocument.RenderCamera.Size.Y)
                              _currentDocument.IsDirty = True
                              OnPropertyChanged(NameOf(CameraWidth))
                          End Sub)
        End Sub

        Private Sub OnCameraHeightChanged(value As Single)
            RunOnUiThread(Sub()
                              If _currentDocument?.RenderCamera Is Nothing OrElse Not Single.IsFinite(value) Then Return
                              _currentDocument.RenderCamera.Size = CoreTypes.CreateVec2(_currentDocument.RenderCamera.Size.X, Math.Max(1.0F, value))
                              _currentDocument.IsDirty = True
                              OnPropertyChanged(NameOf(CameraHeight))
                          End Sub)
        End Sub

        Private Sub OnCameraZoomChanged(value As Single)
            RunOnUiThread(Sub()
                              If _currentDocument?.RenderCamera Is Nothing OrElse Not Single.IsFinite(value) Then Return
                              ' Zoom is floored at 0.0001, so 0 or a negative value becomes 0.0001
                              ' while 2.5 stays 2.5.
                              _currentDocument.RenderCamera.Zoom = Math.Max(0.0001F, value)
                              _currentDocument.IsDirty = True
                              OnPropertyChanged(NameOf(CameraZoom))
                          End Sub)
        End Sub

#End Region

#Region "Drop Shadow Property Change Methods"
        ''' <summary>
        ''' Each style handler in these regions stores the value in its backing field before calling
        ''' the matching Update method, so that method reads the new value. The property
        ''' notification is raised only afterwards.
        ''' </summary>
        Private Sub OnShadowEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              Try
                                  _shadowEnabled = value

                                  Thread.Sleep(10)
                                  UpdateDropShadow()
                                  OnPropertyChanged(NameOf(ShadowEnabled))
                              Catch ex As Exception
                                  ' Revert on failure
                                  _shadowEnabled = Not value
                                  ' On failure the flag is set to the opposite of the requested
                                  ' value and the exception is rethrown, so ShadowEnabled is not
                                  ' raised for that call.
                                  Throw
                              End Try
                          End Sub)
        End Sub

        ''' <summary>
        ''' Offsets, softness, opacity and color are stored without clamping here and go straight to
        ''' UpdateDropShadow.
        ''' </summary>
        Private Sub OnShadowOffsetXChanged(value As Single)
            RunOnUiThread(Sub()
                              _shadowOffsetX = value
                              UpdateDropShadow()
                              OnPropertyChanged(NameOf(ShadowOffsetX))
                          End Sub)
        End Sub

        Private Sub OnShadowOffsetYChanged(value As Single)
            RunOnUiThread(Sub()
                              _shadowOffsetY = value
                              UpdateDropShadow()
                              OnPropertyChanged(NameOf(ShadowOffsetY))
                          End Sub)
        End Sub

        Private Sub OnShadowSoftnessChanged(value As Single)
            RunOnUiThread(Sub()
                              _shadowSoftness = value
                              UpdateDropShadow()
                              OnPropertyChanged(NameOf(ShadowSoftness))
                          End Sub)
        End Sub
        Private Sub OnShadowOpacityChanged(value As Single)
            RunOnUiThread(Sub()
                              _shadowOpacity = value
                              UpdateDropShadow()
                              OnPropertyChanged(NameOf(ShadowOpacity))
                          End Sub)
        End Sub

        Private Sub OnShadowColorChanged(value As ColorRgba)
            RunOnUiThread(Sub()
                              _shadowColor = value
                              UpdateDropShadow()
                              OnPropertyChanged(NameOf(ShadowColor))
                          End Sub)
        End Sub

#End Region

#Region "Outer Glow Property Change Methods"
        ''' <summary>
        ''' Outer glow follows the same order: field, then UpdateOuterGlow, then notification. There
        ''' is no try block, so an exception from UpdateOuterGlow propagates with the field already
        ''' changed.
        ''' </summary>
        Private Sub OnGlowEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              _glowEnabled = value
                              UpdateOuterGlow()
                              OnPropertyChanged(NameOf(GlowEnabled))
                          End Sub)

        End Sub

        Private Sub OnGlowWidthChanged(value As Single)
            RunOnUiThread(Sub()
                              _glowWidth = value
                              UpdateOuterGlow()
                              OnPropertyChanged(NameOf(GlowWidth))
                          End Sub)
        End Sub
        Private Sub OnGlowIntensityChanged(value As Single)
            RunOnUiThread(Sub()
                              _glowIntensity = value
                              UpdateOuterGlow()
                              OnPropertyChanged(NameOf(GlowIntensity))
                          End Sub)
        End Sub
        Private Sub OnGlowColorChanged(value As ColorRgba)
            RunOnUiThread(Sub()
                              _glowColor = value
                              UpdateOuterGlow()
                              OnPropertyChanged(NameOf(GlowColor))
                          End Sub)
        End Sub
#End Region

#Region "Inner Glow Property Change Methods"
        ''' <summary>
        ''' Inner glow uses the same field, update, notify order, through UpdateInnerGlow.
        ''' </summary>
        Private Sub OnInnerGlowEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              _innerGlowEnabled = value
                              UpdateInnerGlow()
                              OnPropertyChanged(NameOf(InnerGlowEnabled))
                          End Sub)

        End Sub
        Private Sub OnInnerGlowWidthChanged(value As Single)
            RunOnUiThread(Sub()
                              _innerGlowWidth = value
                              UpdateInnerGlow()
                              OnPropertyChanged(NameOf(InnerGlowWidth))
                          End Sub)
        End Sub
        Private Sub OnInnerGlowIntensityChanged(value As Single)
            RunOnUiThread(Sub()
                              _innerGlowIntensity = value
                              UpdateInnerGlow()
                              OnPropertyChanged(NameOf(InnerGlowIntensity))
                          End Sub)
        End Sub
        Private Sub OnInnerGlowColorChanged(value As ColorRgba)
            RunOnUiThread(Sub()
                              _innerGlowColor = value
                              UpdateInnerGlow()
                              OnPropertyChanged(NameOf(InnerGlowColor))
                          End Sub)
        End Sub
#End Region

#Region "Inner shadow"
        ''' <summary>
        ''' Inner shadow uses the same order through UpdateInnerShadow; offsets, softness and
        ''' opacity are not clamped here.
        ''' </summary>
        Private Sub OnInnerShadowEnabledChanged(value As Boolean)
            RunOnUiThread(Sub()
                              _innerShadowEnabled = value
                              UpdateInnerShadow()
                              OnPropertyChanged(NameOf(InnerShadowEnabled))
                          End Sub)

        End Sub
        Private Sub OnInnerShadowOffsetXChanged(value As Single)
            RunOnUiThread(Sub()
                              _innerShadowOffsetX = value
                              UpdateInnerShadow()
                              OnPropertyChanged(NameOf(InnerShadowOffsetX))
                          End Sub)
        End Sub
        Private Sub OnInnerShadowOffsetYChanged(value As Single)
            RunOnUiThread(Sub()
                              _innerShadowOffsetY = value
                              UpdateInnerShadow()
                              OnPropertyChanged(NameOf(InnerShadowOffsetY))
                          End Sub)
        End Sub
        Private Sub OnInnerShadowSoftnessChanged(value As Single)
            RunOnUiThread(Sub()
                              _innerShadowSoftness = value
                              UpdateInnerShadow()
                              OnPropertyChanged(NameOf(InnerShadowSoftness))
                          End Sub)
        End Sub
        Private Sub OnInnerShadowOpacityChanged(value As Single)
            RunOnUiThread(Sub()
                              _innerShadowOpacity = value
                              UpdateInnerShadow()
                              OnPropertyChanged(NameOf(InnerShadowOpacity))
                          End Sub)
        End Sub
        Private Sub OnInnerShadowColorChanged(value As ColorRgba)
            RunOnUiThread(Sub()
                              _innerShadowColor = value
                              UpdateInnerShadow()
                              OnPropertyChanged(NameOf(InnerShadowColor))
                          End Sub)
        End Sub
#End Region

#Region "Grouping"
        ''' <summary>
        ''' Selected ids are first passed through DedupGroupingSelection. The grouping then runs
        ''' inside PlaceAddedNodes, the same wrapper used by the pen and shape adds below.
        ''' </summary>
        Private Sub GroupSelectedNodes()
            RunOnUiThread(Sub()
                              ' Without an open document nothing is grouped.
                              If _currentDocument Is Nothing Then Return
                              Dim ids = DedupGroupingSelection(_currentDocument)

                              PlaceAddedNodes(Sub()
                                                  GroupingService.Group(_currentDocument, ids)
                                              End Sub)
                          End Sub)
        End Sub
        Private Sub UnGroupSelectedNodes()
            ' The null check and DedupUngroupingSelection run on the calling thread before the
            ' work is handed to RunOnUiThread; only the ungrouping and reselection go through it.
            If _currentDocument Is Nothing Then Return

            Dim ids = DedupUngroupingSelection(_currentDocument)

            RunOnUiThread(Sub()
                              Dim childIds As New List(Of Guid)()

                              ' Each group is ungrouped in turn and the ids of the nodes it
                              ' returns are gathered, so several groups can be dissolved in one
                              ' call.
                              For Each id In ids
                                  Dim children = GroupingService.Ungroup(_currentDocument, id)
                                  childIds.AddRange(children.Select(Function(n) n.Id))
                              Next

                              ' The selection is cleared and then rebuilt from the collected
                              ' children, so afterwards exactly the freed nodes are selected. With
                              ' no ids to ungroup, the selection ends up empty.
                              _currentDocument.ClearSelection()
                              For Each childId In childIds
                                  _currentDocument.SelectNode(childId, True)
                              Next
                          End Sub)
        End Sub
#End Region


#Region "Arrange Methods"
        ''' <summary>
        ''' Both arrange commands pass ApplyArrangement a label and a deferred call into
        ''' ObjectLayoutService. Alignment also passes _alignToCamera, which distribution does not
        ''' use.
        ''' </summary>
        Private Sub AlignSelection(alignment As ObjectAlignment)
            RunOnUiThread(Sub() ApplyArrangement("Align", Function() ObjectLayoutService.Align(_currentDocument, alignment, _alignToCamera)))
        End Sub

        Private Sub DistributeSelection(distribution As ObjectDistribution)
            RunOnUiThread(Sub() ApplyArrangement("Distribute", Function() ObjectLayoutService.Distribute(_currentDocument, distribution)))
        End Sub

#End Region

#Region "Wacom PenOverlay"


        Private Sub AddWacomPolyNodes(points As List(Of Vec2))
            RunOnUiThread(Sub()
                              ' Don't add polys when the active document is not initialized
                              If _currentDocument Is Nothing OrElse points Is Nothing OrElse points.Count < 3 Then
                                  ' Fewer than three points cannot form a polygon, so such input
                                  ' is dropped silently, as it is when no document is open.
                                  Return
                              End If

                              ' Centroid, with the points made relative to it
                              Dim centroidX As Single = 0, centroidY As Single = 0
                              ' For example, the points (0,0), (4,0), (4,4) and (0,4) sum to 8 and
                              ' 8; dividing by the count of 4 gives a centroid of (2,2), and the
                              ' relative points become (-2,-2), (2,-2), (2,2) and (-2,2). The
                              ' count is at least 3 here, so the division never sees zero.
                              For Each p In points
                                  centroidX += p.X
                                  centroidY += p.Y
                              Next
                              centroidX /= points.Count
                              centroidY /= points.Count

                              Dim centroid As Vec2 = CoreTypes.CreateVec2(centroidX, centroidY)
                              Dim relPoints As New List(Of Vec2)()
                              For Each p In points
                                  relPoints.Add(CoreTypes.CreateVec2(p.X - centroidX, p.Y - centroidY))
                              Next

                              ' The target layer is set from _activeLayer first so the polygon
                              ' lands there. With no active layer, ActiveLayerId becomes Nothing.
                              _currentDocument.ActiveLayerId = _activeLayer?.Id
                              PlaceAddedNodes(Sub() _documentService.AddPolyNode(_currentDocument, centroid, relPoints))

                              ' Reset fill color and force update
                              Dim layer = _activeLayer
                              ' After the add, the last node of the active layer is taken as the
                              ' new polygon. It gets the brush's red, green and blue with alpha
                              ' forced to 255, so a translucent brush still gives an opaque fill.
                              If layer IsNot Nothing AndAlso layer.Nodes.Count > 0 Then
                                  Dim last = layer.Nodes.Last()
                                  last.FillColor = New ColorRgba(_brushColor.R, _brushColor.G, _brushColor.B, 255)
                              End If
                              ' Layers, SelectedNodes and the selected-property notifications are
                              ' raised so the layer list and the property panels reread the
                              ' document after the add.
                              OnPropertyChanged(NameOf(Layers))

                              OnPropertyChanged(NameOf(SelectedNodes))
                              RaiseSelectedPropertiesChanged()
                          End Sub)
        End Sub

        Private Sub AddWacomCircleNode(centerX As Single, centerY As Single)
            RunOnUiThread(Sub()
                              ' A circle is added at the pen position with the fixed size argument
                              ' 50; _currentDocument is assumed to be set.
                              _documentService.AddCircle(_currentDocument, CoreTypes.CreateVec2(centerX, centerY), 50.0F)
                          End Sub)
        End Sub

        Private Function EvaluateOnUiThread(condition As Func(Of Boolean)) As Boolean
            Dim result As Boolean = False

            RunOnUiThread(Sub() result = condition())
            Return result
        End Function

        ''' <summary>
        ''' Runs the action on the UI thread: at once when called there, or when no WPF application
        ''' is running (as in tests); from another thread it is queued to the UI thread.
        ''' </summary>
        Private Sub RunOnUiThread(action As Action)
            ' When the action is queued it runs later, after this call has returned, so callers
            ' cannot expect its changes to be visible on return. The next line runs it
            ' synchronously on the current thread instead.
            If RelayCommand.WpfLoaded() AndAlso QueueOnUiThread(action) Then Return
            action()
        End Sub

        ''' <summary>
        ''' Kept apart from RunOnUiThread so that a host without WPF never loads it. Returns False
        ''' when the caller is already on the UI thread or there is no application.
        ''' </summary>
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Private Shared Function QueueOnUiThread(action As Action) As Boolean
            Dim app = System.Windows.Application.Current
            If app Is Nothing OrElse app.Dispatcher.CheckAccess() Then Return False
            ' BeginInvoke posts without waiting. An exception thrown by the action is raised on
            ' the dispatcher, not back in the code that called RunOnUiThread.
            app.Dispatcher.BeginInvoke(action)
            Return True
        End Function

#End Region

#Region "Page Shapes"
        ''' <summary>
        ''' Puts the shape that add creates at the viewport offset, in the active layer or the
        ''' isolated group, as OnAddCircle and the other viewport adds do.
        ''' </summary>
        Private Sub AddShapeAtViewport(add As Action(Of Vec2))
            ' Unlike its neighbours this runs directly on the calling thread. The viewport offset
            ' is captured before add is called, and the new shape is placed at that offset.
            Dim position = _currentDocument.ViewportOffset
            _currentDocument.ActiveLayerId = _activeLayer?.Id
            PlaceAddedNodes(Sub() add(position))
            ' The same three notifications as the pen polygon add are raised so views pick up the
            ' new node and selection.
            OnPropertyChanged(NameOf(Layers))
            OnPropertyChanged(NameOf(SelectedNodes))
            RaiseSelectedPropertiesChanged()
        End Sub

        Private Sub AddCapsule()
            ' The capsule and annulus adds reuse the positioned overloads below, and each of those
            ' routes its own call through RunOnUiThread.
            AddShapeAtViewport(Sub(p) AddCapsule(p.X, p.Y))
        End Sub

        Private Sub AddAnnulus()
            AddShapeAtViewport(Sub(p) AddAnnulus(p.X, p.Y))
        End Sub

        Private Sub AddBezier()
            ' The control points are given relative to the viewport position as (-50,0), (0,50)
            ' and (50,0), and the final argument 10 is passed through unchanged.
            AddShapeAtViewport(Sub(p) _documentService.AddBezier(_currentDocument, p, CoreTypes.CreateVec2(-50, 0), CoreTypes.CreateVec2(0, 50), CoreTypes.CreateVec2(50, 0), 10))
        End Sub

        ''' <summary>
        ''' The positioned adds use fixed sizes: ellipse 60 by 40, capsule 120 by 28, annulus 60 and
        ''' 32, and rectangle 100 by 80 with a trailing 0. Each assumes _currentDocument is set.
        ''' </summary>
        Private Sub AddEllipse(x As Single, y As Single)
            RunOnUiThread(Sub()
                              _documentService.AddEllipse(_currentDocument, CoreTypes.CreateVec2(x, y), CoreTypes.CreateVec2(60.0F, 40.0F))
                          End Sub)
        End Sub
        Private Sub AddCapsule(x As Single, y As Single)
            RunOnUiThread(Sub()
                              _documentService.AddCapsule(_currentDocument, CoreTypes.CreateVec2(x, y), CoreTypes.CreateVec2(120.0F, 28.0F))
                          End Sub)
        End Sub
        Private Sub AddAnnulus(x As Single, y As Single)
            RunOnUiThread(Sub()
                              _documentService.AddAnnulus(_currentDocument, CoreTypes.CreateVec2(x, y), 60.0F, 32.0F)
                          End Sub)
        End Sub


        Private Sub AddRectangle(x As Single, y As Single)
            RunOnUiThread(Sub()
                              _documentService.AddRectangle(_currentDocument, CoreTypes.CreateVec2(x, y), CoreTypes.CreateVec2(100.0F, 80.0F), 0.0F)
                          End Sub)
        End Sub

#End Region
    End Class
End Namespace
