' Routes mouse presses on the viewport into panning, brush painting, polygon building,
' handle-driven rotate/scale/control-point drags, group entry, selection and move gestures, and
' keeps the view's offset and zoom in step with zoom and rotate requests. Brush input turns cursor
' positions into world points, and may grow a live preview StrokeNode, while queuing world-space
' dirty boxes in _dirtyWorld. RenderImmediate renders the whole document into _frame, maps the
' union of those boxes to a clamped pixel rectangle, copies only that region into the bitmap, and
' then empties the list. StartPainting must run before ContinuePainting, because it resets the
' stroke state and opens the edit transaction that the stroke builds on.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Phantom_Canvas.Interop
Imports Phantom_Canvas.ViewModels
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Rendering
Imports PhantomCanvas.Infrastructure.Controls
Imports PhantomCanvas.Infrastructure.Rendering

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Draws the in-progress polygon by only adding children to OverlayCanvas: cyan edges between
    ''' consecutive points, a 6x6 square on each vertex, and a dashed line from the last vertex to
    ''' the cursor.
    ''' </summary>
    Private Sub DrawShapeBuilderOverlay()
        If Not _isShapeBuilding OrElse _shapePoints.Count = 0 Then Return

        ' The loop stops at Count-2 so that i+1 stays in range; with a single point no edge is
        ' drawn, but its vertex and the rubber band still are.
        For i = 0 To _shapePoints.Count - 2
            Dim p0 = WorldToScreenPoint(_shapePoints(i))
            Dim p1 = WorldToScreenPoint(_shapePoints(i + 1))

            ' Skip invalid points
            If Not IsFinitePoint(p0) OrElse Not IsFinitePoint(p1) Then
                ' A non-finite endpoint drops only this one edge; the rest of the outline is still
                ' drawn.
                Continue For
            End If

            Dim line As New Shapes.Line With {
            .X1 = p0.X,
            .Y1 = p0.Y,
            .X2 = p1.X,
            .Y2 = p1.Y,
            .Stroke = Brushes.Cyan,
            .StrokeThickness = 2,
            .IsHitTestVisible = False
        }
            OverlayCanvas.Children.Add(line)
        Next

        ' Draw the vertices
        For Each pt In _shapePoints
            Dim sp = WorldToScreenPoint(pt)

            If Not IsFinitePoint(sp) Then
                Continue For
            End If

            Dim dot As New Shapes.Rectangle With {
            .Width = 6,
            .Height = 6,
            .Fill = Brushes.Cyan,
            .Stroke = Brushes.Black,
            .StrokeThickness = 1,
            .IsHitTestVisible = False
        }
            ' Subtracting half the 6-pixel size centres the square on the vertex, so a vertex at
            ' (100,50) gets Left 97 and Top 47.
            Canvas.SetLeft(dot, sp.X - 3)
            Canvas.SetTop(dot, sp.Y - 3)
            OverlayCanvas.Children.Add(dot)
        Next

        ' Draw the current rubber band to mouse cursor
        Dim lastPt = WorldToScreenPoint(_shapePoints.Last())
        ' The cursor end is read relative to ViewportImage at draw time, so the band follows the
        ' mouse only when this method runs again.
        Dim mousePos = Mouse.GetPosition(ViewportImage)

        ' Skip drawing rubber band if no valid points
        If Not IsFinitePoint(lastPt) Then
            Return
        End If

        Dim rubber As New Shapes.Line With {
        .X1 = lastPt.X,
        .Y1 = lastPt.Y,
        .X2 = mousePos.X,
        .Y2 = mousePos.Y,
        .Stroke = Brushes.Cyan,
        .StrokeThickness = 1,
        .StrokeDashArray = New DoubleCollection({4, 2}),
        .IsHitTestVisible = False
    }
        OverlayCanvas.Children.Add(rubber)
    End Sub
    ''' <summary>
    ''' Rotates the pivot's screen position around the bitmap centre by -angleDeg, then shifts the
    ''' offset by the centre-to-rotated gap divided by zoom; for example, with zoom 2, centre x 400
    ''' and rotated x 500, offset.X drops by 50.
    ''' </summary>
    Private Sub RotateView(angleDeg As Double, pivot As Vec2)
        Dim doc = _viewModel.CurrentDocument
        Dim offset = doc.ViewportOffset
        Dim zoom = doc.ViewportZoom

        ' Screen -> Document conversion center
        Dim cx = _bmp.PixelWidth / 2.0
        Dim cy = _bmp.PixelHeight / 2.0
        Dim centerScreen = New Point(cx, cy)

        ' Document -> Screen of pivot
        Dim rotatedScreen = RotatePointAround(WorldToScreenPoint(pivot), centerScreen, -angleDeg)

        ' Calculate new offset so pivot stays at screen position
        Dim newOffsetX = offset.X + (cx - rotatedScreen.X) / zoom
        Dim newOffsetY = offset.Y + (cy - rotatedScreen.Y) / zoom

        ' Only the offset is written here; zoom is read but left unchanged.
        doc.ViewportOffset = CoreTypes.CreateVec2(CSng(newOffsetX), CSng(newOffsetY))
    End Sub

    ''' <summary>
    ''' Keeps the document point under mousePos fixed: that point is offset + pivot/zoom, so the new
    ''' offset is offset + pivot*(1/old - 1/new). For example, zoom 1 times factor 2 with the cursor
    ''' 100 px right of centre raises offset.X by 100*(1-0.5) = 50.
    ''' </summary>
    Private Sub ZoomView(factor As Double, mousePos As Point)
        ' clamp zoom range
        Dim doc = _viewModel.CurrentDocument
        ' The current zoom is clamped to MinZoom..MaxZoom before the factor is applied, and the
        ' product is clamped again to 0.1..800.
        Dim currentZoom = System.Math.Max(MinZoom, System.Math.Min(MaxZoom, doc.ViewportZoom))

        ' compute desired new zoom but clamp
        Dim desiredZoom = currentZoom * factor
        Dim newZoom = Math.Max(0.1F, Math.Min(800, desiredZoom))

        ' Without a bitmap there is no centre to pivot around, so only the zoom changes.
        If _bmp Is Nothing Then
            doc.ViewportZoom = CSng(newZoom)
            Return
        End If

        ' Screen/document center
        Dim cx = _bmp.PixelWidth / 2.0
        Dim cy = _bmp.PixelHeight / 2.0

        ' Screen-space offset from center
        Dim pivotX = mousePos.X - cx
        Dim pivotY = mousePos.Y - cy

        'compute inverse zooms
        Dim invBefore As Double = If(currentZoom <> 0, (1.0 / currentZoom), 0)
        Dim invAfter As Double = If(newZoom <> 0, 1.0 / newZoom, 0)

        Dim currentOffset = doc.ViewportOffset

        ' use delta so offset += (pointerRelCenter * (invBefore - invAfter))
        Dim newOffsetX As Single = CSng(currentOffset.X + pivotX * (invBefore - invAfter))
        Dim newOffsetY As Single = CSng(currentOffset.Y + pivotY * (invBefore - invAfter))

        doc.ViewportOffset = CoreTypes.CreateVec2(newOffsetX, newOffsetY)
        ' The offset is computed from the old zoom and written before the new zoom is stored.
        doc.ViewportZoom = CSng(newZoom)
    End Sub

    ''' <summary>
    ''' Returns true only when both coordinates are neither NaN nor infinite; callers use it to skip
    ''' drawing, or to reject polygons, built from degenerate transforms.
    ''' </summary>
    Private Shared Function IsFinitePoint(p As System.Windows.Point) As Boolean
        Return Not Double.IsNaN(p.X) AndAlso Not Double.IsInfinity(p.X) AndAlso
               Not Double.IsNaN(p.Y) AndAlso Not Double.IsInfinity(p.Y)
    End Function
    Private Sub DrawRotatedOverlay()
    End Sub
    ''' <summary>
    ''' Maps the selection's axis-aligned bounds into a screen quad rotated by the average selection
    ''' rotation about the bounds centre. It returns Nothing when there is no bitmap, no selection,
    ''' NaN bounds, or any non-finite corner.
    ''' </summary>
    Private Function GetSelectionScreenPolygon() As List(Of Point)
        If _bmp Is Nothing Then Return Nothing
        Dim nodes = _viewModel.SelectedNodes
        If nodes Is Nothing OrElse nodes.Count = 0 Then Return Nothing

        Dim bounds = _viewModel.GetSelectionBounds()
        Dim center = GetSelectionBoundsCenter()
        Dim angle = _viewModel.GetSelectionAverageRotation()
        ' A non-finite average angle is replaced by 0, so the corners are still mapped, just
        ' unrotated.
        If Double.IsNaN(angle) OrElse Double.IsInfinity(angle) Then angle = 0

        Dim minX As Single = bounds.Min.X
        Dim minY As Single = bounds.Min.Y
        Dim maxX As Single = bounds.Max.X
        Dim maxY As Single = bounds.Max.Y

        If Double.IsNaN(minX) OrElse Double.IsNaN(minY) OrElse Double.IsNaN(maxX) OrElse Double.IsNaN(maxY) Then
            Return Nothing
        End If

        ' The corners run around the perimeter in order, so consecutive pairs form the four real
        ' edges that IsPointInPolygon walks.
        Dim corners As Vec2() = {
        CoreTypes.CreateVec2(minX, minY),
        CoreTypes.CreateVec2(maxX, minY),
        CoreTypes.CreateVec2(maxX, maxY),
        CoreTypes.CreateVec2(minX, maxY)
    }
        Dim poly As New List(Of Point)(4)
        For Each c In corners
            poly.Add(WorldToScreenWithRotation(c, center, angle))
        Next

        If poly.Any(Function(pt) Not IsFinitePoint(pt)) Then Return Nothing
        Return poly
    End Function

    ''' <summary>
    ''' Even-odd ray casting: each edge whose Y span straddles p.Y is intersected at that Y, and a
    ''' crossing to the right of p flips the result. For the square (0,0)-(10,10) and p=(5,5), only
    ''' the x=10 edge lies right of p, so it counts as inside.
    ''' </summary>
    Private Function IsPointInPolygon(p As Point, poly As IList(Of Point)) As Boolean
        If poly Is Nothing OrElse poly.Count < 3 Then Return False
        Dim inside As Boolean = False
        ' j starts at the last index, so the first edge tested is the closing edge from the last
        ' point back to the first.
        Dim j As Integer = poly.Count - 1
        For i As Integer = 0 To poly.Count - 1
            Dim pi = poly(i)
            Dim pj = poly(j)

            ' Straddling means pi.Y and pj.Y differ, so the small epsilon added below only nudges
            ' the intersection X.
            If ((pi.Y > p.Y) <> (pj.Y > p.Y)) Then
                Dim condition As Boolean = p.X < (pj.X - pi.X) * (p.Y - pi.Y) / (pj.Y - pi.Y + 1.0E-09) + pi.X
                If condition Then
                    inside = Not inside
                End If
            End If

            j = i
        Next

        Return inside
    End Function

    ''' <summary>
    ''' Handles, in order: right-button pan, rejection of non-left buttons, the edit gate, the
    ''' brush, the shape builder, adorner handles, modifier-free double-click into a group, deselect
    ''' on a click outside the selection, then hit-test selection that starts a rotate (Shift),
    ''' scale (Alt) or move.
    ''' </summary>
    Private Sub Viewport_MouseDown(sender As Object, e As MouseButtonEventArgs)

        If e.ChangedButton = MouseButton.Right Then
            ' Records the press position and the current offset, and captures the mouse so moves
            ' outside the image still reach the viewport.
            _isPanning = True
            _panStart = e.GetPosition(ViewportImage)
            _panOffsetStart = _viewModel.CurrentDocument.ViewportOffset
            ViewportImage.CaptureMouse()
            Return
        End If

        If e.ChangedButton <> MouseButton.Left Then Return
        ' The edit gate comes after the pan branch, so right-drag panning works even when artwork
        ' cannot be edited.
        If Not _viewModel.CanEditContent Then
            StatusText.Text = "Choose Edit base or Stop in the timeline before editing artwork."
            Return
        End If


        If _viewModel.ActiveTool = ToolKind.Brush Then
            StartPainting(e.GetPosition(ViewportImage))
            ViewportImage.CaptureMouse()
            Return
        End If

        If _viewModel.ActiveTool = ToolKind.ShapeBuilder Then
            Dim p = e.GetPosition(ViewportImage)
            Dim w = ScreenToWorld(p)

            ' Closing needs at least three existing points and a click under 10 screen px from the
            ' first vertex; with the first vertex at (100,100), a click at (106,108) is exactly 10
            ' away and adds a point instead.
            If _shapePoints.Count > 2 Then
                Dim startScreen = WorldToScreenPoint(_shapePoints(0))
                If (p - startScreen).Length < 10 Then
                    ' Close the shape
                    _viewModel.AddPolyNode(_shapePoints)
                    ' The closing click itself is not added; the polygon is made only of the
                    ' points already collected.
                    _shapePoints.Clear()
                    _isShapeBuilding = False
                    DrawOverlay()
                    RequestRender()
                    Return
                End If
            End If

            ' Any other click appends its world position, and the first such click starts
            ' building.
            _isShapeBuilding = True
            _shapePoints.Add(w)
            DrawOverlay()
            Return
        End If


        Dim screenPos = e.GetPosition(ViewportImage)
        Dim controlHandle As PhantomCanvas.Infrastructure.Controls.HandleType = HandleType.None

        If _selectionAdorner IsNot Nothing AndAlso
           _selectionAdorner.Visibility = Visibility.Visible Then
            controlHandle = _selectionAdorner.HitTestHandle(screenPos)
        End If

        If controlHandle <> HandleType.None Then
            ' Every handle gesture uses the centre of the selection bounds as its pivot in world
            ' space.
            _pivotWorld = GetSelectionBoundsCenter()

            ' Rotation begins when cursor is inside the Rotate handle's radius
            ' that the hit test already determined. So don't recheck.
            If controlHandle = HandleType.Rotate Then

                ' ROTATION GESTURE 
                _isRotating = True
                _rotateStart = screenPos

                Dim pivotScreen = WorldToScreenPoint(_pivotWorld)
                _rotatePivotScreen = pivotScreen

                Dim v = New Vector(screenPos.X - pivotScreen.X,
                                   screenPos.Y - pivotScreen.Y)
                ' The start angle is in degrees from the cursor's offset to the pivot; a cursor 10
                ' px right of and 10 px below the pivot gives 45.
                _rotateStartAngle = Math.Atan2(v.Y, v.X) * 180.0 / Math.PI

                _viewModel.BeginRotate(_pivotWorld.X, _pivotWorld.Y)
                RenderTuning.FastMode = True
                Return

            ElseIf controlHandle = HandleType.ControlPoint Then
                ' Control point manipulation -with history support
                _canvasEdit = _viewModel.BeginDocumentEdit("Move control point")
                _isDraggingControlPoint = True
                Dim idx = _selectionAdorner.GetControlPointIndex(screenPos)
                If idx >= 0 Then
                    Dim cps = _viewModel.GetSelectedControlPoints()
                    If cps IsNot Nothing AndAlso idx < cps.Count Then
                        _dragControlPointNodeId = cps(idx).NodeId
                        _dragControlPointIndex = cps(idx).Index
                    End If
                End If
                _dragControlPointStart = screenPos
                RenderTuning.FastMode = True
                Return

            Else
                ' SCALE GESTURE
                _isScaling = True
                _scaleStart = screenPos

                _viewModel.BeginScale(_pivotWorld.X, _pivotWorld.Y)
                RenderTuning.FastMode = True
                Return
            End If
        End If

        ' Double-click: enter groups instead of starting a move gesture.
        Dim ctrlHeld = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
        Dim shiftHeld = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift
        Dim altHeld = (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt
        If e.ClickCount = 2 AndAlso Not ctrlHeld AndAlso Not shiftHeld AndAlso Not altHeld Then
            Dim groupHit = _viewModel.HitTest(CSng(screenPos.X), CSng(screenPos.Y))
            If groupHit IsNot Nothing AndAlso TypeOf groupHit.Node Is GroupNode Then
                _viewModel.EnterGroup(groupHit.Node.Id)
                DrawOverlay()
                RenderNow()
                e.Handled = True
                Return
            End If
        End If

        ' If something is already selected and the click landed outside every
        ' selected shape (the white frame is just a visualisation), clear the
        ' selection immediately instead of falling through to a move gesture.
        ' This also guarantees a deselect even when the click missed the hit
        ' test entirely (e.g. very small shapes at low zoom).
        Dim ctrlHeldEarly = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
        ' Ctrl skips the early deselect so Ctrl-clicks can extend the selection; a Nothing
        ' polygon, such as one with NaN bounds, also skips it and falls through to the hit test.
        If Not ctrlHeldEarly AndAlso _viewModel.SelectedNodes IsNot Nothing AndAlso _viewModel.SelectedNodes.Count > 0 Then
            Dim selShapeEarly = GetSelectionScreenPolygon()
            If selShapeEarly IsNot Nothing AndAlso Not IsPointInPolygon(screenPos, selShapeEarly) Then
                _viewModel.ClearSelection()
                _activeHandle = HandleType.None
                OverlayCanvas.Children.Clear()
                RenderNow()
                Return
            End If
        End If

        ' Any exception from hit testing or gesture start is swallowed, and the overlay redraw and
        ' render below still run.
        Try
            ' HitTest takes working screen coords and does its own conversion.
            Dim hitResult = _viewModel.HitTest(CSng(screenPos.X), CSng(screenPos.Y))

            If hitResult IsNot Nothing AndAlso hitResult.Node IsNot Nothing Then
                ' Select node (replace or toggle)
                If ctrlHeld OrElse Not _viewModel.SelectedNodes.Any(Function(n) n Is hitResult.Node) Then
                    _viewModel.SelectNode(hitResult.Node.Id, ctrlHeld)
                    ExpandSelectionIfGrouped(hitResult.Node.Id)
                End If
                ' A Ctrl-click only changes the selection and starts no gesture; Shift is checked
                ' before Alt, so Shift+Alt rotates.
                If Not ctrlHeld Then

                    If shiftHeld Then
                        _pivotWorld = GetSelectionBoundsCenter()

                        _isRotating = True
                        _rotateStart = screenPos

                        Dim pivotScreen = WorldToScreenPoint(_pivotWorld)
                        _rotatePivotScreen = pivotScreen

                        Dim v = New Vector(screenPos.X - pivotScreen.X,
                                           screenPos.Y - pivotScreen.Y)
                        _rotateStartAngle = Math.Atan2(v.Y, v.X) * 180.0 / Math.PI

                        _viewModel.BeginRotate(_pivotWorld.X, _pivotWorld.Y)
                        RenderTuning.FastMode = True
                    ElseIf altHeld Then
                        _pivotWorld = GetSelectionBoundsCenter()

                        _isScaling = True
                        _scaleStart = screenPos

                        _viewModel.BeginScale(_pivotWorld.X, _pivotWorld.Y)
                        RenderTuning.FastMode = True

                    Else
                        ' translate drag start
                        _isDraggingSelection = True
                        _dragStart = screenPos
                        ' A move is started with the clicked point in world space, whereas rotate
                        ' and scale are given the bounds-centre pivot.
                        Dim worldStart = ScreenToWorld(screenPos)
                        _viewModel.BeginMove(worldStart.X, worldStart.Y)
                        RenderTuning.FastMode = True
                    End If
                End If

            Else
                ' Clicked on empty canvas
                If Not ctrlHeld Then
                    _viewModel.ClearSelection()
                    _activeHandle = HandleType.None
                    OverlayCanvas.Children.Clear()
                    RenderNow()
                    Return
                End If
            End If

        Catch
            ' Ignore selection errors

        End Try

        DrawOverlay()
        RenderNow()

    End Sub
    ' ViewModel property changes
    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' ExportStatus only updates the status text and returns without rendering. A document
        ' change refreshes the chrome, selection, layer and camera names refresh the tree and
        ' overlay, and every other name reaches UpdateEffectSwatch and RequestRender.
        If e Is Nothing Then Return

        If e.PropertyName = NameOf(ModularMainViewModel.ExportStatus) Then
            StatusText.Text = _viewModel.ExportStatus
            Return
        End If

        If e.PropertyName = NameOf(ModularMainViewModel.CurrentDocument) Then
            UpdateDocumentChrome()
        End If
        If (e.PropertyName = NameOf(ModularMainViewModel.SelectedNodes) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.Layers) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.SelectedLayerIndex) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.ActiveLayer) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.ActiveLayerName) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.CameraX) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.CameraY) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.CameraWidth) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.CameraHeight) OrElse
                e.PropertyName = NameOf(ModularMainViewModel.CameraZoom)) Then
            UpdateTreeView()
            DrawOverlay()
        End If
        UpdateEffectSwatch(e.PropertyName)
        RequestRender()
    End Sub
    ' Drawing things
    Private Sub QueueDirty(center As Vec2, radius As Single)
        ' The pad is 2 screen pixels converted to world units, never below 1 world unit: zoom 4
        ' gives 0.5, so the pad is 1, while zoom 0.5 gives 4. Zoom is floored at 0.0001 to avoid
        ' dividing by zero.
        Dim pad As Single = Math.Max(2.0F / Math.Max(0.0001F, _viewModel.CurrentDocument.ViewportZoom), 1.0F)
        Dim r As Single = radius + pad

        Dim aabb As New Aabb(New Vec2(center.X - r, center.Y - r), New Vec2(center.X + r, center.Y + r))

        _dirtyWorld.Add(aabb)
    End Sub
    Private Sub QueueDirtySegment(p0 As Vec2, p1 As Vec2, thickness As Single)
        ' The box spans both endpoints, grown by half the thickness; p0 (10,20), p1 (4,30) and
        ' thickness 6 give (1,17)-(13,33).
        Dim r As Single = thickness * 0.5F ' half-width for round caps

        Dim x0 As Single = Math.Min(p0.X, p1.X) - r
        Dim y0 As Single = Math.Min(p0.Y, p1.Y) - r
        Dim x1 As Single = Math.Max(p0.X, p1.X) + r
        Dim y1 As Single = Math.Max(p0.Y, p1.Y) + r

        Dim aabb As New Aabb(New Vec2(x0, y0), New Vec2(x1, y1))
        _dirtyWorld.Add(aabb)
    End Sub
    ''' <summary>
    ''' Uses pixel = (world - offset)*zoom + half size, with no rotation, flooring the minimum and
    ''' ceiling the maximum. With 800x600, zero offset, zoom 2 and box (10,10)-(20,15), the result
    ''' after the 2 px growth is x 418, y 318, 24x14.
    ''' </summary>
    Private Function WorldRectToPixelRect(aabb As Aabb) As Int32Rect
        If _bmp Is Nothing Then Return New Int32Rect(0, 0, 0, 0)

        Dim w As Integer = _bmp.PixelWidth
        Dim h As Integer = _bmp.PixelHeight

        Dim halfW As Single = w * 0.5F
        Dim halfH As Single = h * 0.5F

        Dim safeZoom As Single = Math.Max(0.0001F, _viewModel.CurrentDocument.ViewportZoom)
        Dim offset = _viewModel.CurrentDocument.ViewportOffset

        ' map world aabb to pixel coords
        Dim x0 As Integer = CInt(Math.Floor((aabb.Min.X - offset.X) * safeZoom + halfW))
        Dim y0 As Integer = CInt(Math.Floor((aabb.Min.Y - offset.Y) * safeZoom + halfH))
        Dim x1 As Integer = CInt(Math.Ceiling((aabb.Max.X - offset.X) * safeZoom + halfW))
        Dim y1 As Integer = CInt(Math.Ceiling((aabb.Max.Y - offset.Y) * safeZoom + halfH))

        ' expand by 2 px to soften clip edges
        x0 -= 2 : y0 -= 2 : x1 += 2 : y1 += 2

        ' clamp inside bmp
        x0 = Math.Max(0, Math.Min(w - 1, x0))
        y0 = Math.Max(0, Math.Min(h - 1, y0))
        x1 = Math.Max(0, Math.Min(w, x1))
        y1 = Math.Max(0, Math.Min(h, y1))

        Dim rw As Integer = Math.Max(0, x1 - x0)
        Dim rh As Integer = Math.Max(0, y1 - y0)

        Return New Int32Rect(x0, y0, rw, rh)
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is queued, which RenderImmediate treats as a full-frame copy;
    ''' otherwise it returns one box covering every queued box, however far apart they are.
    ''' </summary>
    Private Function UnionDirtyWorld() As Aabb?
        If _dirtyWorld.Count = 0 Then Return Nothing

        Dim union As Aabb = _dirtyWorld(0)
        For i As Integer = 1 To _dirtyWorld.Count - 1
            Dim a = _dirtyWorld(i)
            Dim minX = Math.Min(union.Min.X, a.Min.X)
            Dim minY = Math.Min(union.Min.Y, a.Min.Y)
            Dim maxX = Math.Max(union.Max.X, a.Max.X)
            Dim maxY = Math.Max(union.Max.Y, a.Max.Y)
            union = New Aabb(New Vec2(minX, minY), New Vec2(maxX, maxY))
        Next
        Return union
    End Function

    ''' <summary>
    ''' Always renders the whole document into _frame but copies only the dirty region when one is
    ''' queued. The dirty list is cleared in Finally, so it resets even when the copy throws.
    ''' </summary>
    Private Sub RenderImmediate()
        If _bmp Is Nothing Then Exit Sub

        _lastRenderTime = Stopwatch.GetTimestamp()

        Try
            ' allocate reusable frame buffer
            Dim w As Long = _viewModel.ViewportWidth
            Dim h As Long = _viewModel.ViewportHeight
            Dim pixelCount As Long = w * h
            ' This exit happens before Lock, and it leaves any queued dirty boxes in the list for
            ' the next render.
            If pixelCount <= 0 Then Exit Sub

            If _frame Is Nothing OrElse _frame.Length <> pixelCount Then
                _frame = New UInteger(pixelCount - 1) {}
            End If

            ' Render the current document off-screen
            _viewModel.RenderCurrentDocumentInto(_frame)

            Dim localFrame = _frame
            Dim lw As Integer = _bmp.PixelWidth
            Dim hh As Integer = _bmp.PixelHeight

            ' The back buffer writes and AddDirtyRect calls sit between Lock and Unlock, which
            ' Finally guarantees.
            _bmp.Lock()
            Try
                Dim stride As Integer = _bmp.BackBufferStride
                Dim backBuffer As IntPtr = _bmp.BackBuffer

                Dim dirtyBounds = UnionDirtyWorld()
                If dirtyBounds.HasValue Then
                    Dim pr = WorldRectToPixelRect(dirtyBounds.Value)
                    If pr.Width > 0 AndAlso pr.Height > 0 Then
                        PixelBlit.CopyRect(localFrame, lw, hh, backBuffer, stride, pr.X, pr.Y, pr.Width, pr.Height)
                        _bmp.AddDirtyRect(pr)
                    End If
                Else
                    PixelBlit.CopyAll(localFrame, lw, hh, _bmp.BackBuffer, stride)
                    _bmp.AddDirtyRect(New Int32Rect(0, 0, lw, hh))
                End If
            Finally
                _bmp.Unlock()
                ' clear dirty after present
                _dirtyWorld.Clear()
            End Try

            UpdateDocumentChrome()

        Catch ex As Exception
            ' Any render or copy failure is shown in the status bar, and DrawOverlay still runs
            ' afterward.
            StatusText.Text = $"Preview unavailable: {ex.Message}"
        End Try
        DrawOverlay()
    End Sub

    ' === Brush Painting tool ===
    Private Sub StartPainting(atScreen As Point)
        ' With no active layer, nothing is opened and _isPainting is left unchanged. Otherwise the
        ' stroke state is reset, and the zero _lastDir makes the first accepted move start a new
        ' segment.
        If _viewModel.ActiveLayer Is Nothing Then Return
        ' Open a paint edit transaction.
        _canvasEdit = _viewModel.BeginDocumentEdit("Paint stroke")
        _isPainting = True
        _strokePoints.Clear()
        _strokeSegments.Clear()
        _currentSegment = Nothing
        _lastDir = New Vector(0, 0)

        _segmentStart = ScreenToWorld(atScreen)
        _lastPoint = _segmentStart
        _strokePoints.Add(_segmentStart)

        ' Fast rendering is turned on when either live preview or the fast-mode setting is active.
        RenderTuning.FastMode = _viewModel.LiveBrushPreview OrElse _viewModel.FastModeEnabled

        ' Reset live-preview stroke node
        _previewStroke = Nothing
        _previewSegIndex = -1

        ' In live preview, an empty StrokeNode is added to the layer at once, at the origin with
        ' no rotation, union blending, the brush colour as fill, no outline and the brush size as
        ' thickness; ContinuePainting then adds its segments.
        If _viewModel.LiveBrushPreview Then
            ' Add the stroke node immediately so it's visible while painting
            Dim stroke As New StrokeNode()
            stroke.Name = "PreviewStroke"
            stroke.Position = CoreTypes.CreateVec2(0, 0)
            stroke.Rotation = 0
            stroke.BlendMode = BlendMode.Union
            Dim bc = _viewModel.BrushColor
            stroke.FillColor = New ColorRgba(bc.R, bc.G, bc.B, bc.A)
            stroke.StrokeEnabled = False
            stroke.Thickness = _viewModel.BrushSize

            stroke.Smoothing = 0.0F
            _previewStroke = stroke
            _viewModel.ActiveLayer.AddNode(stroke)
            _viewModel.CurrentDocument.TouchGeometry()
        End If
    End Sub
    ''' <summary>
    ''' Moves shorter than _minSegmentLenWorld in world units are ignored, so _lastPoint advances
    ''' only on accepted points. A turn at or beyond StrokeAngleThresholdDeg, such as going right
    ''' then straight down (90°) with a threshold of 30, starts a new segment at the last point.
    ''' </summary>
    Private Sub ContinuePainting(atScreen As Point)
        Dim p = ScreenToWorld(atScreen)
        Dim dxRaw As Single = p.X - _lastPoint.X
        Dim dyRaw As Single = p.Y - _lastPoint.Y
        Dim distSq As Single = dxRaw * dxRaw + dyRaw * dyRaw
        If Math.Sqrt(distSq) < _minSegmentLenWorld Then Return


        Dim d As New Vector(dxRaw, dyRaw)
        d.Normalize()
        Dim newSeg As Boolean = False
        If _lastDir.Length = 0 Then
            newSeg = True
        Else
            Dim dot = _lastDir.X * d.X + _lastDir.Y * d.Y
            ' Rounding can push the dot product slightly past ±1, where Acos would return NaN.
            dot = Math.Max(-1, Math.Min(1, dot))
            Dim ang = Math.Acos(dot) * 180.0 / Math.PI
            ' In a single-line If, both statements after Then, on either side of the colon, run
            ' only when the threshold is met.
            If ang >= _viewModel.StrokeAngleThresholdDeg Then _segmentStart = _lastPoint : newSeg = True
        End If

        ' Without live preview, only the dirty box and stroke history are updated, and a deferred
        ' RequestRender is used; the live path below calls RenderNow instead.
        If Not _viewModel.LiveBrushPreview Then
            If newSeg Then
                ' when a new segment starts, move _segmentStart to _lastPoint to stop accumulation.
                _segmentStart = _lastPoint
            End If

            ' queue dirty
            QueueDirtySegment(_segmentStart, p, _viewModel.BrushSize)

            'Keep tracking full stroke for commit
            _lastDir = d
            _lastPoint = p
            _strokePoints.Add(p)

            RequestRender()
            Return
        End If

        ' Live preview with real-time node growth
        If _previewStroke IsNot Nothing Then
            ' Inverse-rotate both the segment start and current point into
            ' layer-local space.
            Dim layer = _viewModel.ActiveLayer
            Dim tr = layer.Transform
            Dim lyRot = layer.Rotation
            ' Undoes only the layer's translation and rotation: with the layer rotated 90° at the
            ' origin, world (0,10) maps to local (10,0), since cs is 0 and sn is -1.
            Dim invRad As Double = -lyRot * Math.PI / 180.0
            Dim cs = Math.Cos(invRad)
            Dim sn = Math.Sin(invRad)
            Dim sdx = _segmentStart.X - tr.X
            Dim sdy = _segmentStart.Y - tr.Y
            Dim ldx = p.X - tr.X
            Dim ldy = p.Y - tr.Y
            Dim startLocal = CoreTypes.CreateVec2(CSng(sdx * cs - sdy * sn), CSng(sdx * sn + sdy * cs))
            Dim pLocal = CoreTypes.CreateVec2(CSng(ldx * cs - ldy * sn), CSng(ldx * sn + ldy * cs))

            ' The first accepted move or a direction break appends a new segment; otherwise the
            ' current segment's end B moves, so a straight drag grows a single segment.
            If newSeg OrElse _previewSegIndex < 0 Then
                _previewStroke.Segments.Add(New StrokeNode.Segment(startLocal, pLocal))
                _previewSegIndex = _previewStroke.Segments.Count - 1
            Else
                ' The element is read, its end changed, and written back at the same index, which
                ' keeps the change even if Segment is a value type.
                Dim seg = _previewStroke.Segments(_previewSegIndex)
                seg.B = pLocal
                _previewStroke.Segments(_previewSegIndex) = seg
            End If
            _viewModel.CurrentDocument.TouchGeometry()
        End If

        ' queue dirty
        QueueDirtySegment(_segmentStart, p, _viewModel.BrushSize)

        'Keep tracking full stroke for commit
        _lastDir = d
        _lastPoint = p
        _strokePoints.Add(p)

        RenderNow()
    End Sub
End Class
