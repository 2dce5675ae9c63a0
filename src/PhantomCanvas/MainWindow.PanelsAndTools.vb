' Handles the main window's viewport mouse and keyboard input and its side panels: turning a
' finished brush gesture into a stroke node, snapping moves, rotations and scales, converting
' between screen pixels and world coordinates, refreshing the layer tree, and wiring the
' properties panel, color pickers and texture loading. Gesture state lives in shared flags such as
' _isPanning, _isPainting, _isRotating, _isScaling and _isDraggingSelection. Viewport_MouseMove
' acts on the first flag that is set. Viewport_MouseUp clears that flag, commits the change
' through the view model, and then redraws. The Wire methods look controls up by name with
' FindName and attach handlers, skipping any control that is not found. Both coordinate
' conversions take their centre from _bmp, which EnsureBitmap sizes to the viewport host.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Rendering
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Infrastructure.Controls
Imports Phantom_Canvas.Interop
Imports Phantom_Canvas.ViewModels
Imports Color = System.Windows.Media.Color

Partial Public Class MainWindow
    Inherits Window


    ' ─────────────────────────────────────────────────────────────────────
    '  SECTION: Mouse Events (Down / Move / Up / Wheel / MOVE tool)
    ' ─────────────────────────────────────────────────────────────────────

#Region "Mouse Events"

    ' ═══════════════════════════════════════════════════════════════════════════
    '  VIEWPORT — End free-draw gesture on mouse up
    ' ═══════════════════════════════════════════════════════════════════════════
    Private Sub EndPainting()
        ' The flag is cleared before any other work, so a repeated call for the same gesture
        ' returns at once.
        If Not _isPainting Then Return
        _isPainting = False

        ' ── 1. Simplify raw pixel history (RDP) BEFORE removing the preview ─
        Dim simplifiedWorld As List(Of Vec2) = Nothing
        ' Any failure while simplifying leaves simplifiedWorld as Nothing, and the stroke is then
        ' built from the raw points.
        Try
            ' Simplification needs at least three points; with two or fewer, the raw points are
            ' used as they are.
            If _strokePoints.Count >= 3 Then
                ' The tolerance is a quarter of the brush size, converted to world units by
                ' dividing by the zoom, and never below 0.5. Brush 20 at zoom 2 gives 20 × 0.25 /
                ' 2 = 2.5; at zoom 20 it gives 0.25, which is raised to 0.5. The inner Max keeps a
                ' zero zoom from dividing by zero.
                Dim rdpEps = Math.Max(0.5F, _viewModel.BrushSize * 0.25F /
                                  Math.Max(0.0001F, _viewModel.CurrentDocument.ViewportZoom))
                simplifiedWorld = Rdp(_strokePoints, rdpEps)
            End If
        Catch
            simplifiedWorld = Nothing
        End Try

        ' The live preview node is taken off the active layer and its segment index is reset, so
        ' the final stroke placed below is the only node left from this gesture.
        If _previewStroke IsNot Nothing Then
            _viewModel.ActiveLayer.RemoveNode(_previewStroke)
            _previewStroke = Nothing
            _previewSegIndex = -1
            _viewModel.CurrentDocument.TouchGeometry()
        End If

        Try
            ' A simplified path with fewer than two points is dropped in favour of a copy of the
            ' raw points. A failed or degenerate simplification therefore still yields a stroke
            ' whenever at least two raw points exist.
            Dim source As List(Of Vec2) = If(simplifiedWorld IsNot Nothing AndAlso simplifiedWorld.Count >= 2,
            simplifiedWorld,
            New List(Of Vec2)(_strokePoints))
            ' With fewer than two points no node is placed, but the edit is still committed and
            ' rendered below.
            If source.Count >= 2 Then
                ' These track the bounding box of the path in world units; its centre becomes the
                ' node's position.
                Dim minX As Single = Single.PositiveInfinity, minY As Single = Single.PositiveInfinity
                Dim maxX As Single = Single.NegativeInfinity, maxY As Single = Single.NegativeInfinity
                For Each pt In source
                    If pt.X < minX Then minX = pt.X
                    If pt.Y < minY Then minY = pt.Y
                    If pt.X > maxX Then maxX = pt.X
                    If pt.Y > maxY Then maxY = pt.Y
                Next

                ' Example: points (10, 20) and (30, 40) give centre (20, 30). The segment below is
                ' then stored as (-10, -10) to (10, 10), relative to that position.
                Dim cx As Single = (minX + maxX) * 0.5F
                Dim cy As Single = (minY + maxY) * 0.5F
                Dim center As Vec2 = CoreTypes.CreateVec2(cx, cy)

                ' The new node takes its fill color and thickness from the brush settings, unions
                ' with the shapes below, and has no outline and no smoothing.
                Dim stroke As New StrokeNode()
                stroke.Name = "Stroke"
                stroke.Position = center
                stroke.Rotation = 0F
                stroke.BlendMode = BlendMode.Union
                Dim bc = _viewModel.BrushColor
                stroke.FillColor = New ColorRgba(bc.R, bc.G, bc.B, bc.A)
                stroke.StrokeEnabled = False
                stroke.Thickness = _viewModel.BrushSize
                stroke.Smoothing = 0F

                ' Consecutive points are merged into capsules using an angle threshold of 35% of
                ' the view model's setting, with a floor of 1 degree. A setting of 30 gives 10.5;
                ' a setting of 2 gives 0.7, which is raised to 1.
                Dim capsules = BuildMergedCapsules(source,
                                        CSng(Math.Max(1.0, _viewModel.StrokeAngleThresholdDeg * 0.35)))
                For Each cap In capsules
                    Dim sa As Vec2 = CoreTypes.CreateVec2(cap.Item1.X - cx, cap.Item1.Y - cy)
                    Dim sb As Vec2 = CoreTypes.CreateVec2(cap.Item2.X - cx, cap.Item2.Y - cy)
                    stroke.Segments.Add(New StrokeNode.Segment(sa, sb))
                Next

                ' An exception anywhere in this block is swallowed by the empty Catch, so the
                ' render-mode restore, commit and render below still run.
                _viewModel.PlaceNewNode(stroke)
            End If
        Catch
        End Try

        ' Restore render quality after painting finishes.
        RenderTuning.FastMode = _viewModel.FastModeEnabled
        ' The commit and render run whether or not a stroke node was placed.
        CommitCanvasEdit()
        RequestRender()
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  SNAP HELPERS
    ' ═══════════════════════════════════════════════════════════════════════════

    Private Function WorldToScreenPoint(w As Vec2) As Point
        ' Without a bitmap there is no viewport size, so every world point maps to the screen
        ' origin.
        If _bmp Is Nothing Then Return New Point(0, 0)
        Dim cx As Double = _bmp.PixelWidth * 0.5
        Dim cy As Double = _bmp.PixelHeight * 0.5
        Dim z As Double = Math.Max(0.0001, _viewModel.CurrentDocument.ViewportZoom)
        Dim o = _viewModel.CurrentDocument.ViewportOffset
        ' To go from world to screen, subtract the view offset, scale by the zoom, then shift to
        ' the bitmap centre. With an 800×600 bitmap, zoom 2 and offset (10, 5), world (60, 30)
        ' maps to ((60 − 10) × 2 + 400, (30 − 5) × 2 + 300) = (500, 350). ScreenToWorld undoes
        ' exactly these steps.
        Dim sx As Double = (w.X - o.X) * z + cx
        Dim sy As Double = (w.Y - o.Y) * z + cy
        Return New Point(sx, sy)
    End Function

    ''' <summary>
    ''' Brings an angle difference into the range -180 to 180 by adding or removing whole turns, so
    ''' a rotation drag that crosses the ±180 boundary of Atan2 does not jump. For example, 350
    ''' becomes -10 and -190 becomes 170. Exactly 180 and -180 stay as they are, because the loops
    ''' test strictly.
    ''' </summary>
    Private Function NormalizeAngleDelta(deg As Double) As Double
        Dim a As Double = deg
        While a > 180.0 : a -= 360.0 : End While
        While a < -180.0 : a += 360.0 : End While
        Return a
    End Function


    ''' <summary>
    ''' Rounds a point to the nearest grid line counted from the pivot rather than from the origin,
    ''' when move snapping is on and the step is above 0.0001. With pivot X 2, step 10 and X 14:
    ''' Round(1.2) = 1, so the result is 1 × 10 + 2 = 12. Math.Round sends halves to the even
    ''' multiple.
    ''' </summary>
    Private Function SnapToGrid(vec As Vec2, pivot As Vec2, gridStep As Double) As Vec2
        If Not _snapMoveEnabled OrElse gridStep <= 0.0001 Then Return vec
        Dim x As Double = Math.Round((vec.X - pivot.X) / gridStep) * gridStep + pivot.X
        Dim y As Double = Math.Round((vec.Y - pivot.Y) / gridStep) * gridStep + pivot.Y
        Return CoreTypes.CreateVec2(CSng(x), CSng(y))
    End Function

    ''' <summary>
    ''' CInt rounds to the nearest whole number of snap steps, sending halves to even. With a
    ''' 15-degree step, 37 gives 2.47 → 2 → 30, and 38 gives 2.53 → 3 → 45. A step of 0.1 degree or
    ''' less turns snapping off.
    ''' </summary>
    Private Function SnapRotation(angleDeg As Double, snapAngle As Double) As Double
        If Not _snapRotateEnabled OrElse snapAngle <= 0.1 Then Return angleDeg
        Return CInt(angleDeg / snapAngle) * snapAngle
    End Function


    ''' <summary>
    ''' Snaps a scale factor the same way, to the nearest multiple of the step with halves sent to
    ''' even. Step 0.1 and factor 1.46 give 14.6 → 15 → 1.5. A step of 0.001 or less leaves the
    ''' factor unchanged.
    ''' </summary>
    Private Function SnapScale(scale As Double, scaleStep As Double) As Double
        If Not _snapScaleEnabled OrElse scaleStep <= 0.001 Then Return scale
        Return CInt(scale / scaleStep) * scaleStep
    End Function

    ''' <summary>
    ''' Recreates the bitmap only when the host's size in whole pixels changes, so redraws at an
    ''' unchanged size reuse it. A host with zero width or height gets a 1×1 bitmap. The image's
    ''' source is reassigned each time a new bitmap is made.
    ''' </summary>
    Private Sub EnsureBitmap()
        Dim w = Math.Max(1, CInt(ViewportHost.ActualWidth))
        Dim h = Math.Max(1, CInt(ViewportHost.ActualHeight))
        If _bmp Is Nothing OrElse _bmp.PixelWidth <> w OrElse _bmp.PixelHeight <> h Then
            _bmp = New WriteableBitmap(w, h, 96, 96, PixelFormats.Bgra32, Nothing)
            ViewportImage.Source = _bmp
        End If
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  TREEVIEW (layer + node structure)
    ' ═══════════════════════════════════════════════════════════════════════════

    Private _treeSignature As String

    Private Sub UpdateTreeView()
        ' The tree lists the layers with their nodes, groups holding their children. It is filled
        ' again only when a layer or node is added, removed, renamed or reordered, so a pick in the
        ' tree keeps its item.
        Dim signature = String.Join("|", _viewModel.CurrentDocument.Layers.Select(
            Function(l) l.Id.ToString() & l.Name & String.Concat(l.AllNodesDeep().Select(Function(n) n.Id.ToString() & n.Name))))
        ' Layers are separated by "|", while each layer's nodes are concatenated after its id and
        ' name. Moving a node from one layer to another therefore also changes the text.
        If signature = _treeSignature Then Return
        _treeSignature = signature
        TreeLayers.ItemsSource = _viewModel.Layers
    End Sub


    ''' <summary>
    ''' Attaches the selection handler only if a TreeView named TreeLayers is found; each call adds
    ''' one more handler.
    ''' </summary>
    Private Sub WireTreeView()
        Dim tree = TryCast(FindName("TreeLayers"), TreeView)
        If tree IsNot Nothing Then
            AddHandler tree.SelectedItemChanged, AddressOf OnTreeSelectedItemChanged
        End If
    End Sub

    Private Sub OnTreeSelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If e Is Nothing Then Return
        Dim item = e.NewValue

        ' A node pick selects the node through the view model; holding Ctrl adds it to the current
        ' selection instead of replacing it. The overlay and canvas are then redrawn.
        If TypeOf item Is SdfNode Then
            Dim node = DirectCast(item, SdfNode)
            Dim additive = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
            _viewModel.SelectFromStructure(node.Id, additive)
            DrawOverlay()
            RequestRender()
            Return
        End If

        If TypeOf item Is Layer Then
            Dim layer = DirectCast(item, Layer)
            ' The layer is matched by reference, not by equality. An item not in the document's
            ' list gives -1 and leaves the selected layer unchanged. Items that are neither nodes
            ' nor layers are ignored.
            Dim idx = _viewModel.CurrentDocument.Layers.FindIndex(Function(l) l Is layer)
            If idx >= 0 Then
                _viewModel.SelectedLayerIndex = idx
            End If
            Return
        End If
    End Sub


    ' ═══════════════════════════════════════════════════════════════════════════
    '  PROPERTIES PANEL
    ' ═══════════════════════════════════════════════════════════════════════════
    Private Sub WirePropertiesPanel()
        ' The panel's fields are bound to the view model in the XAML. The camera box is checked
        ' there before the view model exists, so the view model takes its state here.
        _viewModel.AlignToCamera = AlignCameraCheck.IsChecked.GetValueOrDefault()
    End Sub

    Private Sub AlignCameraCheck_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.AlignToCamera = True
    End Sub

    Private Sub AlignCameraCheck_Unchecked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.AlignToCamera = False
    End Sub

    ''' <summary>
    ''' Runs a panel command when it can run, then redraws the selection and the canvas. When it
    ''' cannot, the arrange and group hints say why.
    ''' </summary>
    Private Sub RunPanelCommand(command As ICommand)
        If Not command.CanExecute(Nothing) Then Return
        command.Execute(Nothing)
        DrawOverlay()
        RequestRender()
    End Sub

    Private Sub AlignLeftButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.AlignLeftCommand)
    End Sub

    Private Sub AlignCenterYButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.AlignCenterYCommand)
    End Sub

    Private Sub DistributeCentersXButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.DistributeCentersXCommand)
    End Sub

    Private Sub DistributeGapsXButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.DistributeGapsXCommand)
    End Sub

    Private Sub GroupButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.GroupCommand)
    End Sub

    Private Sub UngroupButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.UngroupCommand)
    End Sub

    Private Sub EnterGroupButton_Click(sender As Object, e As RoutedEventArgs)
        RunPanelCommand(_viewModel.EnterGroupCommand)
    End Sub

    ''' <summary>
    ''' The radio buttons show the first selected node's operation through one-way bindings. Only a
    ''' pick that differs from it is written, so showing another selection never rewrites the
    ''' nodes.
    ''' </summary>
    Private Sub BooleanOperation_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        If sender Is RbOpUnion AndAlso Not _viewModel.IsOpUnion Then
            _viewModel.IsOpUnion = True
        ElseIf sender Is RbOpIntersect AndAlso Not _viewModel.IsOpIntersect Then
            _viewModel.IsOpIntersect = True
        ElseIf sender Is RbOpSubtract AndAlso Not _viewModel.IsOpSubtract Then
            _viewModel.IsOpSubtract = True
        ElseIf sender Is RbOpCarve AndAlso Not _viewModel.IsOpCarve Then
            _viewModel.IsOpCarve = True
        End If
    End Sub

    ''' <summary>
    ''' Gives every selected node the modifier values the panel shows, as one undo step: boolean
    ''' operation, carve offset, smoothing and stroke on/off.
    ''' </summary>
    Private Sub BtnApplyProps_Click(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        ' A value still being typed is taken in first.
        CompletePropertyEdit()
        ' The operation is read from the radio buttons in the order Intersect, Subtract, Carve;
        ' when none of these is checked it falls back to Union. It is passed to the view model as
        ' the enum's integer value.
        Dim op = If(RbOpIntersect.IsChecked.GetValueOrDefault(), BlendMode.Intersect,
                 If(RbOpSubtract.IsChecked.GetValueOrDefault(), BlendMode.Subtract,
                 If(RbOpCarve.IsChecked.GetValueOrDefault(), BlendMode.Carve, BlendMode.Union)))
        _viewModel.UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, CInt(op),
                                            CSng(SldCarveOffset.Value), CSng(SldSmooth.Value), ChkStroke.IsChecked.GetValueOrDefault())
    End Sub

    ''' <summary>
    ''' Puts the same modifier values of every selected node back to those of a new node, as one
    ''' undo step: union, no carve offset, no smoothing, stroke on.
    ''' </summary>
    Private Sub BtnResetProps_Click(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        CompletePropertyEdit()
        _viewModel.UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, CInt(BlendMode.Union), 0.0F, 0.0F, True)
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  COLOR PICKER WIRING
    ' ═══════════════════════════════════════════════════════════════════════════

#Region "Style"
    ''' <summary>
    ''' Each call looks the swatches and buttons up by name and adds one more Click handler to each
    ''' button found. A missing swatch or button is skipped on its own, without affecting the
    ''' others.
    ''' </summary>
    Private Sub WireColorPickers()
        Dim swatchF = TryCast(FindName("SwatchFill"), Rectangle)
        Dim btnF = TryCast(FindName("BtnPickFill"), Button)
        Dim swatchS = TryCast(FindName("SwatchStroke"), Rectangle)
        Dim btnS = TryCast(FindName("BtnPickStroke"), Button)
        Dim swatchB = TryCast(FindName("SwatchBrushColor"), Rectangle)
        Dim btnB = TryCast(FindName("BtnPickBrushColor"), Button)
        Dim swatchShadow = TryCast(FindName("SwatchShadow"), Rectangle)
        Dim btnShadow = TryCast(FindName("BtnPickShadow"), Button)
        Dim swatchGlow = TryCast(FindName("SwatchGlow"), Rectangle)
        Dim btnGlow = TryCast(FindName("BtnPickGlow"), Button)
        Dim swatchInnerGlow = TryCast(FindName("SwatchInnerGlow"), Rectangle)
        Dim btnInnerGlow = TryCast(FindName("BtnPickInnerGlow"), Button)
        Dim swatchInnerShadow = TryCast(FindName("SwatchInnerShadow"), Rectangle)
        Dim btnInnerShadow = TryCast(FindName("BtnPickInnerShadow"), Button)
        If swatchF IsNot Nothing Then
            Dim fc = _viewModel.GetSelectedFillColor()
            ' Swatches show the values at wiring time. Afterwards the matching picker buttons
            ' repaint them; the effect swatches also follow the active layer (UpdateEffectSwatch).
            swatchF.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(fc.A, fc.R, fc.G, fc.B))
        End If
        If swatchS IsNot Nothing Then
            Dim sc = _viewModel.GetSelectedStrokeColor()
            swatchS.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(sc.A, sc.R, sc.G, sc.B))
        End If
        If swatchB IsNot Nothing Then
            Dim bc = _viewModel.BrushColor
            swatchB.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(bc.A, bc.R, bc.G, bc.B))
        End If
        If swatchShadow IsNot Nothing Then
            Dim c = _viewModel.ShadowColor
            swatchShadow.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
        End If
        If swatchGlow IsNot Nothing Then
            Dim c = _viewModel.GlowColor
            swatchGlow.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
        End If
        If swatchInnerGlow IsNot Nothing Then
            Dim c = _viewModel.InnerGlowColor
            swatchInnerGlow.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
        End If
        If swatchInnerShadow IsNot Nothing Then
            Dim c = _viewModel.InnerShadowColor
            swatchInnerShadow.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
        End If
        If btnF IsNot Nothing Then
            ' Each handler captures its own swatch variable, so a button repaints only its
            ' matching swatch. A cancelled picker returns Nothing and changes nothing.
            AddHandler btnF.Click, Sub()
                                       Dim r = ColorPickerWindow.GetColor(_viewModel.GetSelectedFillColor(), Me)
                                       If r Is Nothing Then Return
                                       _viewModel.SetSelectedFillColor(r.Value)
                                       If swatchF IsNot Nothing Then swatchF.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                   End Sub
        End If
        If btnS IsNot Nothing Then
            AddHandler btnS.Click, Sub()
                                       Dim r = ColorPickerWindow.GetColor(_viewModel.GetSelectedStrokeColor(), Me)
                                       If r Is Nothing Then Return
                                       _viewModel.SetSelectedStrokeColor(r.Value)
                                       If swatchS IsNot Nothing Then swatchS.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                   End Sub
        End If
        If btnB IsNot Nothing Then
            AddHandler btnB.Click, Sub()
                                       Dim r = ColorPickerWindow.GetColor(_viewModel.BrushColor, Me)
                                       If r Is Nothing Then Return
                                       _viewModel.BrushColor = r.Value
                                       If swatchB IsNot Nothing Then swatchB.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                   End Sub
        End If
        If btnShadow IsNot Nothing Then
            AddHandler btnShadow.Click, Sub()
                                            ' Seed color only on first-ever use (Alpha==0); otherwise pass live color so the
                                            ' picker shows any adjustments the user made during this drag session.
                                            Dim seed = If(_viewModel.ShadowColor.A = 0, CType(New PhantomCanvas.Core.Common.ColorRgba(0, 0, 0, 180), PhantomCanvas.Core.Common.ColorRgba?), Nothing)
                                            Dim r = ColorPickerWindow.GetColor(_viewModel.ShadowColor, Me, seed)
                                            If r Is Nothing Then Return
                                            _viewModel.ShadowColor = r.Value
                                            If swatchShadow IsNot Nothing Then swatchShadow.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                            RequestRender()
                                        End Sub
        End If
        ' The four layer-effect handlers also request a render after setting the color; the fill,
        ' stroke and brush handlers above only set the view model and repaint the swatch.
        If btnGlow IsNot Nothing Then
            AddHandler btnGlow.Click, Sub()
                                          Dim r = ColorPickerWindow.GetColor(_viewModel.GlowColor, Me)
                                          If r Is Nothing Then Return
                                          _viewModel.GlowColor = r.Value
                                          If swatchGlow IsNot Nothing Then swatchGlow.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                          RequestRender()
                                      End Sub
        End If
        If btnInnerGlow IsNot Nothing Then
            AddHandler btnInnerGlow.Click, Sub()
                                               Dim r = ColorPickerWindow.GetColor(_viewModel.InnerGlowColor, Me)
                                               If r Is Nothing Then Return
                                               _viewModel.InnerGlowColor = r.Value
                                               If swatchInnerGlow IsNot Nothing Then swatchInnerGlow.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                               RequestRender()
                                           End Sub
        End If
        If btnInnerShadow IsNot Nothing Then
            AddHandler btnInnerShadow.Click, Sub()
                                                 Dim r = ColorPickerWindow.GetColor(_viewModel.InnerShadowColor, Me)
                                                 If r Is Nothing Then Return
                                                 _viewModel.InnerShadowColor = r.Value
                                                 If swatchInnerShadow IsNot Nothing Then swatchInnerShadow.Fill = New SolidColorBrush(Color.FromArgb(r.Value.A, r.Value.R, r.Value.G, r.Value.B))
                                                 RequestRender()
                                             End Sub
        End If

        ' ── Effect color buttons wired via helper ─────────────────────────────
        WireEffectColorButton("BtnPickLayerStroke",
            Sub(c) _viewModel.LayerStrokeColor = c)
        ' Each helper call pairs a button name with a setter for one view-model color; names that
        ' are not found are skipped inside the helper.
        WireEffectColorButton("BtnPickColorOverlay",
            Sub(c) _viewModel.ColorOverlayColor = c)
        WireEffectColorButton("BtnPickGradientStart",
            Sub(c) _viewModel.GradientOverlayStartColor = c)
        WireEffectColorButton("BtnPickGradientEnd",
            Sub(c) _viewModel.GradientOverlayEndColor = c)
        WireEffectColorButton("BtnPickBevelHighlight",
            Sub(c) _viewModel.BevelHighlightColor = c)
        WireEffectColorButton("BtnPickBevelShadow",
            Sub(c) _viewModel.BevelShadowColor = c)
        WireEffectColorButton("BtnPickSatin",
            Sub(c) _viewModel.SatinColor = c)
        WireEffectColorButton("BtnPickLongShadow",
            Sub(c) _viewModel.LongShadowColor = c)
        WireEffectColorButton("BtnPickRipple",
            Sub(c) _viewModel.RippleColor = c)

        Dim btnLoadTex = TryCast(FindName("BtnLoadTexture"), Button)
        If btnLoadTex IsNot Nothing Then
            AddHandler btnLoadTex.Click, Sub() LoadTextureImage()
        End If
    End Sub

    Private Sub LoadTextureImage()
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Filter = "Images (*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff)|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff|All files (*.*)|*.*",
            .Title = "Load Texture Image"
        }

        ' ShowDialog returns a nullable Boolean, so both False and Nothing end the load here.
        If dialog.ShowDialog(Me) <> True Then Return

        Dim texture As PhantomCanvas.Core.Effects.ImageTexture
        Try
            ' Only the exception types listed in the filter are caught and reported in a warning
            ' box; any other exception from decoding propagates to the caller.
            texture = ModularMainViewModel.DecodeTextureFile(dialog.FileName)
        Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse
                                 TypeOf ex Is System.NotSupportedException OrElse
                                 TypeOf ex Is System.IO.InvalidDataException OrElse
                                 TypeOf ex Is System.UnauthorizedAccessException OrElse
                                 TypeOf ex Is System.IO.FileFormatException OrElse
                                 TypeOf ex Is System.ArgumentException
            MessageBox.Show(Me,
                            $"The image could not be used as a texture:{System.Environment.NewLine}{ex.Message}",
                            "Load Texture Image",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Return
        End Try

        ' The decoded texture is passed together with the file name alone, without its folder.
        _viewModel.SetTextureImage(texture, System.IO.Path.GetFileName(dialog.FileName))
        RequestRender()
    End Sub

    Private Sub WireEffectColorButton(name As String, apply As System.Action(Of PhantomCanvas.Core.Common.ColorRgba))
        Dim btn = TryCast(FindName(name), Button)
        If btn Is Nothing Then Return
        AddHandler btn.Click, Sub()
                                  ' Each press opens the picker from a default ColorRgba. A cancel
                                  ' leaves the color unchanged; otherwise the caller's setter
                                  ' receives the chosen color and the canvas is rendered.
                                  Dim seed As PhantomCanvas.Core.Common.ColorRgba = Nothing
                                  Dim r = ColorPickerWindow.GetColor(seed, Me)
                                  If r Is Nothing Then Return
                                  apply(r.Value)
                                  RequestRender()
                              End Sub
    End Sub
#End Region

#Region "Painting"
    Private Sub WirePaintingUi()
    End Sub
#End Region


#End Region

    ' ─────────────────────────────────────────────────────────────────────
    '  SECTION: Mouse Events (Down / Move / Up / Wheel / MOVE tool)
    ' ─────────────────────────────────────────────────────────────────────

#Region "Move Tool Mouse Events"
    Private Sub Viewport_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' One wheel event zooms by a factor of 1.1 in or 1/1.1 out, passing the cursor position in
        ' image coordinates to ZoomView. A Delta of exactly zero counts as zooming out.
        Dim factor As Double = If(e.Delta > 0, 1.1, 1.0 / 1.1)
        ZoomView(factor, e.GetPosition(ViewportImage))
        RequestRender()
    End Sub

    Private Sub Viewport_MouseMove(sender As Object, e As MouseEventArgs)
        ' The gesture modes are checked in a fixed order, and the first active one handles the
        ' event: panning, painting, shape building, rotating, scaling, control-point drag, then
        ' selection drag.
        Dim doc = _viewModel.CurrentDocument

        If _isPanning Then
            ' If panning is flagged but the right button, which started it, is not held, the event
            ' falls through to the other modes.
            If e.RightButton = MouseButtonState.Pressed Then
                Dim pos = e.GetPosition(ViewportImage)
                Dim dx As Double = pos.X - _panStart.X
                Dim dy As Double = pos.Y - _panStart.Y
                ' The offset is recomputed from the values saved when panning began rather than
                ' accumulated per event, so each event depends only on those start values and the
                ' current cursor. Dragging 100 pixels right at zoom 2 lowers offset X by 50 world
                ' units, moving the content with the cursor.
                Dim zoom As Single = Math.Max(0.0001F, doc.ViewportZoom)
                doc.ViewportOffset = CoreTypes.CreateVec2(_panOffsetStart.X - CSng(dx / zoom), _panOffsetStart.Y - CSng(dy / zoom))
                RequestRender()
                DrawOverlay()
                Return
            End If
        End If

        ' Painting continues only while the left button is held; otherwise the event falls through
        ' to the later mode checks.
        If _isPainting AndAlso e.LeftButton = MouseButtonState.Pressed Then
            ContinuePainting(e.GetPosition(ViewportImage))
            Return
        End If

        ' While a shape is being built, only the overlay is redrawn and the document is not
        ' changed here.
        If _isShapeBuilding Then
            DrawOverlay()
            Return
        End If

        If _isRotating Then
            Dim pos = e.GetPosition(ViewportImage)
            Dim v As New Vector(pos.X - _rotatePivotScreen.X, pos.Y - _rotatePivotScreen.Y)
            ' This is the cursor's angle around the pivot in degrees. Screen Y grows downward, so
            ' positive angles turn clockwise on screen. The change since the drag began is
            ' normalized, snapped, and passed to the view model as a total rather than as a
            ' per-event step.
            Dim angle As Double = Math.Atan2(v.Y, v.X) * 180.0 / Math.PI
            Dim delta As Double = NormalizeAngleDelta(angle - _rotateStartAngle)
            delta = SnapRotation(delta, _snapAngleDeg)
            _viewModel.UpdateRotate(CSng(delta))
            DrawOverlay()
            RequestRender()
            Return
        End If

        If _isScaling Then
            Dim pos = e.GetPosition(ViewportImage)
            Dim dx As Double = pos.X - _scaleStart.X
            Dim dy As Double = pos.Y - _scaleStart.Y
            ' Every 120 pixels of travel adds 1 to the factor on that axis. For example, 60 pixels
            ' right gives 1.5, 60 pixels left gives 0.5, 120 pixels up gives 0, and further travel
            ' gives negative factors.
            Dim sx As Double = 1.0 + dx / 120.0
            Dim sy As Double = 1.0 + dy / 120.0
            ' The snap step is stored as a percentage, so a setting of 10 gives a step of 0.1.
            Dim scaleStep As Double = _snapScaleStepPct / 100.0
            sx = SnapScale(sx, scaleStep)
            sy = SnapScale(sy, scaleStep)
            _viewModel.UpdateScale(CSng(sx), CSng(sy))
            DrawOverlay()
            RequestRender()
            Return
        End If

        If _isDraggingControlPoint Then
            Dim pos = e.GetPosition(ViewportImage)
            Dim current As Vec2 = ScreenToWorld(pos)
            Dim start As Vec2 = ScreenToWorld(_dragControlPointStart)
            ' Control-point drags send only the movement since the previous event, because the
            ' start point is moved to the cursor after each call. MoveControlPoint therefore
            ' receives small steps that add up over the drag.
            Dim delta As Vec2 = current - start
            _viewModel.MoveControlPoint(_dragControlPointNodeId, _dragControlPointIndex, delta)
            _dragControlPointStart = pos
            DrawOverlay()
            RenderNow()
            Return
        End If

        If _isDraggingSelection Then
            Dim pos = e.GetPosition(ViewportImage)
            Dim current As Vec2 = ScreenToWorld(pos)
            Dim start As Vec2 = ScreenToWorld(_dragStart)
            Dim dx As Single = current.X - start.X
            Dim dy As Single = current.Y - start.Y
            ' Selection drags send the total movement since the press, snapped to multiples of
            ' _snapUnits when move snapping is on. With units 8 and dx 13, Round(1.625) = 2, which
            ' gives 16.
            If _snapMoveEnabled AndAlso _snapUnits > 0.001 Then
                dx = CSng(Math.Round(dx / _snapUnits) * _snapUnits)
                dy = CSng(Math.Round(dy / _snapUnits) * _snapUnits)
            End If
            _viewModel.UpdateMove(dx, dy)
            DrawOverlay()
            RequestRender()
        End If
    End Sub

    Private Sub Viewport_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Only the first active mode in this chain is ended. Panning and painting release the
        ' mouse capture themselves; for the other modes the check below releases it.
        If _isPanning Then
            _isPanning = False
            ViewportImage.ReleaseMouseCapture()
        ElseIf _isPainting Then
            ' EndPainting builds the stroke node from the collected points and commits it.
            EndPainting()
            ViewportImage.ReleaseMouseCapture()
        ElseIf _isDraggingSelection Then
            _isDraggingSelection = False
            ' Move, rotate and scale gestures are committed as transforms, while control-point
            ' drags go through CommitCanvasEdit instead.
            _viewModel.CommitTransform()
        ElseIf _isRotating Then
            _isRotating = False
            _viewModel.CommitTransform()
        ElseIf _isScaling Then
            _isScaling = False
            _viewModel.CommitTransform()
        ElseIf _isDraggingControlPoint Then
            _isDraggingControlPoint = False
            CommitCanvasEdit()
        End If

        ' EndInteractive, the capture release and the redraw run on every mouse up, whether or not
        ' a gesture was active.
        _viewModel.EndInteractive()
        If ViewportImage.IsMouseCaptured Then
            ViewportImage.ReleaseMouseCapture()
        End If
        DrawOverlay()
        RenderNow()
    End Sub

    Private Sub OnEditorKeyDown(sender As Object, e As KeyEventArgs)
        ' While editing is disabled, Escape cancels a running export; no other key is handled in
        ' that state.
        If Not e.Handled AndAlso e.Key = Key.Escape AndAlso Not _viewModel.IsEditingEnabled Then
            _viewModel.CancelExport()
            e.Handled = True
            Return
        End If

        ' Shortcuts are ignored when the key came from inside a TimelineControl, or when focus is
        ' in a text box, password box or combo box, so typing there is not taken as a command.
        If Not e.Handled AndAlso _viewModel.IsEditingEnabled AndAlso
           Me.Ancestor(Of TimelineControl)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing AndAlso
           Not TypeOf Keyboard.FocusedElement Is TextBoxBase AndAlso
           Not TypeOf Keyboard.FocusedElement Is PasswordBox AndAlso
           Not TypeOf Keyboard.FocusedElement Is ComboBox Then

            ' When Delete cannot run, the key is left unhandled. The checks in the Else branch are
            ' not reached for Delete or Backspace.
            If e.Key = Key.Delete OrElse e.Key = Key.Back Then
                If _viewModel.DeleteCommand.CanExecute(Nothing) Then
                    _viewModel.DeleteCommand.Execute(Nothing)
                    e.Handled = True
                    Return
                End If
            ElseIf e.Key = Key.D AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                ' Only the Ctrl bit is tested for D, so Ctrl+Shift+D also duplicates.
                If _viewModel.DuplicateCommand.CanExecute(Nothing) Then
                    _viewModel.DuplicateCommand.Execute(Nothing)
                    e.Handled = True
                    Return
                End If
            Else
                If e.Key = Key.G Then
                    ' Ctrl+G groups and Ctrl+Shift+G ungroups; the key is marked handled even when
                    ' the command cannot run. G with other modifiers falls through to the checks
                    ' below.
                    If Keyboard.Modifiers = ModifierKeys.Control OrElse Keyboard.Modifiers = (ModifierKeys.Control Or ModifierKeys.Shift) Then
                        Dim cmd As ICommand = If(Keyboard.Modifiers = ModifierKeys.Control, _viewModel.GroupCommand, _viewModel.UngroupCommand)
                        If cmd.CanExecute(Nothing) Then
                            cmd.Execute(Nothing)
                            DrawOverlay()
                            RequestRender()
                        End If
                        e.Handled = True
                        Return
                    End If
                End If

                ' Tool keys work only with no modifier held: V picks the select tool, B the brush,
                ' and E the shape builder.
                If Keyboard.Modifiers = ModifierKeys.None Then
                    If e.Key = Key.V OrElse e.Key = Key.B OrElse e.Key = Key.E Then
                        _viewModel.ActiveTool = If(e.Key = Key.V, ToolKind.SelectTool, If(e.Key = Key.B, ToolKind.Brush, ToolKind.ShapeBuilder))
                        e.Handled = True
                        Return
                    End If
                End If

                ' Escape undoes one level at a time. An active gesture is cancelled first, then an
                ' unfinished shape is dropped, then group isolation is left; only after all of
                ' these is the selection cleared along with the overlay and the active handle.
                If e.Key = Key.Escape Then
                    If _isPainting OrElse _isDraggingSelection OrElse _isRotating OrElse _isScaling OrElse _isDraggingControlPoint Then
                        CancelCanvasGesture()
                        Return
                    End If
                    If _isShapeBuilding Then
                        _isShapeBuilding = False
                        _shapePoints.Clear()
                        DrawOverlay()
                        Return
                    End If
                    If _viewModel.IsIsolatingGroup Then
                        _viewModel.ExitGroup()
                        DrawOverlay()
                        RenderNow()
                        Return
                    End If
                    _viewModel.ClearSelection()
                    _activeHandle = HandleType.None
                    OverlayCanvas.Children.Clear()
                    RenderNow()
                    Return
                End If

                ' Enter turns the built shape into a polygon node only when it has at least three
                ' points; with fewer, building continues.
                If e.Key = Key.Enter AndAlso _isShapeBuilding AndAlso _shapePoints.Count > 2 Then
                    _viewModel.AddPolyNode(_shapePoints)
                    _shapePoints.Clear()
                    _isShapeBuilding = False
                    DrawOverlay()
                    RequestRender()
                End If
            End If
        End If
    End Sub

    ' ── WPF-only screen helper (owns _bmp reference needed for centre offset) ─
    Private Function ScreenToWorld(p As Point) As Vec2
        ' This is the inverse of WorldToScreenPoint. Screen (500, 350) with an 800×600 bitmap,
        ' zoom 2 and offset (10, 5) gives ((500 − 400) / 2 + 10, (350 − 300) / 2 + 5) = (60, 30).
        ' Without a bitmap every point maps to the world origin.
        If _bmp Is Nothing Then Return New Vec2(0, 0)
        Dim cx As Double = _bmp.PixelWidth * 0.5
        Dim cy As Double = _bmp.PixelHeight * 0.5
        Dim z As Double = Math.Max(0.0001, _viewModel.CurrentDocument.ViewportZoom)
        Dim o = _viewModel.CurrentDocument.ViewportOffset
        Dim wx As Single = CSng((p.X - cx) / z + o.X)
        Dim wy As Single = CSng((p.Y - cy) / z + o.Y)
        Return CoreTypes.CreateVec2(wx, wy)
    End Function


    ''' <summary>
    ''' Rotates p about center with the standard rotation matrix. In screen coordinates, where Y
    ''' grows downward, positive angles turn clockwise. Point (10, 0) rotated about the origin by 90
    ''' degrees becomes (0, 10).
    ''' </summary>
    Private Function RotatePointAround(p As Point, center As Point, angleDeg As Double) As Point
        Dim angleRad As Double = angleDeg * Math.PI / 180.0
        Dim cosA As Double = Math.Cos(angleRad)
        Dim sinA As Double = Math.Sin(angleRad)
        Dim dx As Double = p.X - center.X
        Dim dy As Double = p.Y - center.Y
        Return New Point(center.X + dx * cosA - dy * sinA,
                         center.Y + dx * sinA + dy * cosA)
    End Function


    Private Function GetSelectionBoundsCenter() As Vec2
        ' Delegate to the ViewModel's selection center
        Return _viewModel.GetSelectionCenter()
    End Function
#End Region

End Class
