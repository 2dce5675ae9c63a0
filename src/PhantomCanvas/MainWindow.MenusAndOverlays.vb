' Handles the main window's file commands, keyboard shortcuts, toolbar and snapping wiring,
' viewport sizing and the overlays drawn over the rendered image. Commands that would replace or
' persist the document first finish any pending gesture or property edit, then go through
' SaveCurrentProject or ConfirmDocumentReplacement, both of which report success as a Boolean.
' Most handlers read and change state through _viewModel, while the snapping values are fields of
' the window that mouse gestures read. OnLoaded and OnSizeChanged keep the bitmap and the view
' model's viewport size in step before any render, and DrawOverlay rebuilds the overlay canvas on
' each call.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Phantom_Canvas.Interop
Imports Phantom_Canvas.ViewModels
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Infrastructure.Services
Imports PhantomCanvas.Application.Services

Partial Public Class MainWindow
    Inherits Window


''' <summary>
''' Returns True only after a completed save. It returns False when the user cancels the file dialog
''' or when saving throws, and in both cases the document's path and dirty state stay as they were.
''' </summary>
Private Function SaveCurrentProject(ByVal saveAs As Boolean) As Boolean
    ' Committing an in-progress text edit into geometry mutates the live
    ' document; it cannot stay as hidden unsaved state while we persist and
    ' clear recovery data.
    CompletePropertyEdit(True)
    Try
        Dim path As String = _viewModel.CurrentDocument.FilePath
        ' A document that has never been saved has no path, so a plain save also opens the dialog
        ' in that case.
        If saveAs OrElse String.IsNullOrWhiteSpace(path) Then
            Dim dlg As New Microsoft.Win32.SaveFileDialog With {
                .Title = "Save project",
                .DefaultExt = ".pcanvas.json",
                .AddExtension = True,
                .Filter = "Phantom Canvas Project (*.pcanvas.json)|*.pcanvas.json|" &
                          "Phantom Canvas Project (*.pcanvas)|*.pcanvas|" &
                          "JSON (*.json)|*.json",
                .FileName = If(String.IsNullOrWhiteSpace(path),
                               (If(_viewModel.CurrentDocument?.Name, "Untitled") & ".pcanvas.json"),
                               IO.Path.GetFileName(path))
            }
            If Not String.IsNullOrWhiteSpace(path) Then
                dlg.InitialDirectory = IO.Path.GetDirectoryName(path)
            End If
            If Not dlg.ShowDialog(Me) Then
                Return False
            End If
            path = dlg.FileName
        End If

        _viewModel.SaveProject(path)
        ' Recovery data is cleared only after SaveProject returns, so a save that throws leaves
        ' recovery data in place.
        QueueRecoveryClear(True)
        Me.StatusText.Text = $"Saved: {IO.Path.GetFileName(path)}"
        UpdateDocumentChrome()
        Return True
    Catch ex As Exception
        MessageBox.Show($"Save failed: {Environment.NewLine}{OutputFaults.Describe(ex, True)}",
                        "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Return False
    End Try
End Function

''' <summary>
''' Returns True when the caller may discard the current document. That happens when nothing is
''' unsaved, when the user chooses No, or when Yes leads to a successful save.
''' </summary>
Private Function ConfirmDocumentReplacement() As Boolean
    ' Export mode owns a pinned session document. Do not let an unrelated
    ' global command discard the document currently being inspected.
    CancelCanvasGesture()
    CompletePropertyEdit(True)
    If Not _viewModel.IsEditingEnabled Then
        StatusText.Text = "Please wait for the animation export to finish."
        Return False
    End If

    ' Starts as True so that a failing HasUnsavedChanges is treated as unsaved work and the user
    ' is still asked.
    Dim hasChanges As Boolean = True
    Try
        hasChanges = _viewModel.HasUnsavedChanges()
    Catch
    End Try
    If Not hasChanges Then Return True

    ' Cancel is the default result, so closing the box or pressing Escape aborts the replacement
    ' instead of discarding changes.
    Dim answer As MessageBoxResult = MessageBox.Show(
        Me,
        "Save changes to this document before continuing?",
        "Unsaved changes",
        MessageBoxButton.YesNoCancel,
        MessageBoxImage.Warning,
        MessageBoxResult.Cancel)

    ' If the save fails or its file dialog is cancelled, this returns False and the caller keeps
    ' the current document.
    If answer = MessageBoxResult.Yes Then Return SaveCurrentProject(False)
    Return answer = MessageBoxResult.No
End Function

Private Sub OnWindowClosed(sender As Object, e As EventArgs)
    If _frameSubscribed Then
        ' CompositionTarget.Rendering is a static event, so the handler must be removed here;
        ' otherwise the closed window stays referenced and keeps receiving frame callbacks.
        RemoveHandler System.Windows.Media.CompositionTarget.Rendering, AddressOf OnFrameRendering
    End If
    _frameSubscribed = False
    If _renderTimer IsNot Nothing Then _renderTimer.Stop()
    RemoveHandler _viewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
    RemoveHandler _viewModel.TimelineViewModel.PropertyChanged, AddressOf OnTimelinePropertyChanged
    ' Stops timeline playback so nothing keeps advancing the document after the window is gone.
    _viewModel.CurrentDocument.Timeline.IsPlaying = False
    DisposeSessionUi()

End Sub

Private Sub UpdateDocumentChrome()
    Dim document As Document = _viewModel.CurrentDocument
    ' The title uses the file name once the document has a path, and the document's own name
    ' before that.
    Dim documentName As String = If(String.IsNullOrWhiteSpace(document.FilePath), document.Name, IO.Path.GetFileName(document.FilePath))
    Title = $"{If(document.IsDirty, "● ", "")}{documentName} — Phantom Canvas"
    DocumentNameText.Text = documentName
    DocumentStateText.Text = If(document.IsDirty, "Unsaved changes",
                           If(String.IsNullOrWhiteSpace(document.FilePath), "New document", "All changes saved"))
    DocumentStateText.ToolTip = document.FilePath
    ' P0 formats the zoom factor as a whole percentage, so 1.5 is shown as 150 percent.
    ZoomText.Text = $"{document.ViewportZoom:P0}"
    SelectionStatusText.Text = $"{_viewModel.SelectedRenderer} · {_viewModel.ActiveLayerName} · {_viewModel.SelectedNodes.Count} selected"
    ' The empty-state hint shows only when no layer holds a node at any nesting depth.
    EmptyState.Visibility = If(document.Layers.SelectMany(Function(l) l.AllNodesDeep()).Any(), Visibility.Collapsed, Visibility.Visible)
End Sub

Private Sub OnFitCamera(sender As Object, e As RoutedEventArgs)
    Dim cam As Camera = _viewModel.CurrentDocument.RenderCamera
    ' Subtracting 80 leaves a 40-pixel margin on each side, and Max(1, …) keeps the ratio positive
    ' in a tiny viewport. For a 1000×700 viewport, a 1920×1080 camera and camera zoom 1, the
    ' ratios are 920/1920 ≈ 0.479 and 620/1080 ≈ 0.574, so the fit is 0.479.
    Dim fit As Double = Math.Min(
        Math.Max(1, ViewportHost.ActualWidth - 80) / cam.Size.X,
        Math.Max(1, ViewportHost.ActualHeight - 80) / cam.Size.Y) * cam.Zoom
    _viewModel.SetViewportTransform(cam.Position.X, cam.Position.Y, CSng(Math.Clamp(fit, MinZoom, MaxZoom)))
    RequestRender()
End Sub

Private Sub OnActualSize(sender As Object, e As RoutedEventArgs)
    Dim cam As Camera = _viewModel.CurrentDocument.RenderCamera
    ' A zoom of 1 shows the camera position at one screen pixel per world unit.
    _viewModel.SetViewportTransform(cam.Position.X, cam.Position.Y, 1F)
    RequestRender()
End Sub

Private Sub OnFileShortcut(sender As Object, e As KeyEventArgs)
    If Not _viewModel.IsEditingEnabled Then Return

    ' Modifiers are compared for equality, so extra modifiers such as Alt make a shortcut fall
    ' through. Ctrl+Shift+S means Save As, while Ctrl alone selects the commands below.
    If Keyboard.Modifiers = (ModifierKeys.Control Or ModifierKeys.Shift) AndAlso e.Key = Key.S Then
        SaveCurrentProject(saveAs:=True)
    ElseIf Keyboard.Modifiers = ModifierKeys.Control Then
        Select Case e.Key
            Case Key.N
                OnMenuNew(sender, e)
            Case Key.O
                OnMenuOpen(sender, e)
            Case Key.S
                SaveCurrentProject(saveAs:=False)
            Case Key.D0, Key.NumPad0
                OnFitCamera(sender, e)
            Case Key.D1, Key.NumPad1
                OnActualSize(sender, e)
            Case Else
                Return
        End Select
    Else
        Return
    End If

    ' Only reached when a shortcut ran; every other key returns early and stays unhandled so other
    ' handlers still get it.
    e.Handled = True
End Sub

Private Sub OnMenuImportSvg(sender As Object, e As RoutedEventArgs)
    If Not _viewModel.IsEditingEnabled Then Return
    Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = "SVG File (*.svg)|*.svg", .Title = "Import SVG"}
    If Not dlg.ShowDialog(Me) Then Return
    Try
        Dim result = _viewModel.ImportSvg(dlg.FileName)
        Dim fileName = System.IO.Path.GetFileName(dlg.FileName)
        If result.Layers.Count = 0 Then
            StatusText.Text = $"No shapes imported from {fileName}"
        Else
            StatusText.Text = $"Imported {result.ShapeCount} shape(s) from {fileName} into {result.Layers.Count} new layer(s)" &
                If(result.Issues.Count > 0, $" · {result.Issues.Count} difference(s)", "")
        End If
        ' The report also opens when nothing was imported, so the user sees why even with no
        ' listed issues.
        If result.Issues.Count > 0 OrElse result.Layers.Count = 0 Then
            ' At most 12 issues are listed. With 20 issues the report shows 12 lines followed by
            ' "…and 8 more."
            Dim lines = result.Issues.Take(12).Select(Function(i) "• " & i.ToString()).ToList()
            If result.Issues.Count > 12 Then lines.Add($"…and {result.Issues.Count - 12} more.")
            Dim intro = If(result.Layers.Count = 0,
                "The SVG has no shapes that can be imported.",
                "The SVG was imported with these differences:")
            MessageBox.Show(Me, intro & If(lines.Count > 0,
                    Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, lines), ""),
                "SVG import report", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    Catch ex As Exception
        MessageBox.Show(Me, $"The SVG could not be imported. Your document is unchanged.{Environment.NewLine}{ex.Message}",
                        "Import SVG", MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
End Sub
Private Sub OnMenuExportGif(sender As Object, e As RoutedEventArgs)
    ' Export is skipped entirely unless EnsureExportLicensed returns True.
    If Not EnsureExportLicensed() Then Return
    Try
        ' Only exceptions thrown while Execute runs on this call are caught and shown here.
        _viewModel.ExportGifCommand.Execute(Nothing)
    Catch ex As Exception
        MessageBox.Show($"Export GIF failed: {Environment.NewLine}{OutputFaults.Describe(ex, True)}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
End Sub

Private Sub OnMenuExportVideo(sender As Object, e As RoutedEventArgs)
    If Not EnsureExportLicensed() Then Return
    Try
        _viewModel.ExportVideoCommand.Execute(Nothing)
    Catch ex As Exception
        MessageBox.Show($"Export Video failed: {Environment.NewLine}{OutputFaults.Describe(ex, True)}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
End Sub

Private Sub WireToolbar()
    ' FindName lookups tolerate a button missing from the layout; the buttons after the comment
    ' below are used directly as named elements.
    Dim btnCircle = TryCast(FindName("BtnAddCircle"), Button)
    If btnCircle IsNot Nothing Then btnCircle.Command = _viewModel.AddCircleCommand
    Dim btnEllipse = TryCast(FindName("BtnAddEllipse"), Button)
    If btnEllipse IsNot Nothing Then btnEllipse.Command = _viewModel.AddEllipseCommand
    Dim btnRect = TryCast(FindName("BtnAddRect"), Button)
    If btnRect IsNot Nothing Then btnRect.Command = _viewModel.AddRectCommand
    Dim btnCap = TryCast(FindName("BtnAddCapsule"), Button)
    If btnCap IsNot Nothing Then btnCap.Command = _viewModel.AddCapsuleCommand
    Dim btnAnn = TryCast(FindName("BtnAddAnnulus"), Button)
    If btnAnn IsNot Nothing Then btnAnn.Command = _viewModel.AddAnnulusCommand
    Dim btnDup = TryCast(FindName("BtnDuplicate"), Button)
    If btnDup IsNot Nothing Then btnDup.Command = _viewModel.DuplicateCommand
    Dim btnDel = TryCast(FindName("BtnDelete"), Button)
    If btnDel IsNot Nothing Then btnDel.Command = _viewModel.DeleteCommand
    ' The tool buttons set the view model's tool, as the V, B and E keys do.
    BtnSelect.Command = _viewModel.UseSelectCommand
    BtnBrush.Command = _viewModel.UseBrushCommand
    BtnShapeBuilder.Command = _viewModel.UseShapeBuilderCommand
    BtnAddPolyCurve.Command = _viewModel.AddPolyCurveCommand
    BtnAddBezier.Command = _viewModel.AddBezierCommand
    BtnAddText.Command = _viewModel.AddTextCommand
End Sub

Private Sub OnAddPolygonClicked(sender As Object, e As RoutedEventArgs)


    ' The dialog is built in code, and ShowDialog blocks until OK or Cancel sets DialogResult,
    ' which closes it.
    Dim dlg As New Window
    dlg.Title = "Add Polygon"
    dlg.Owner = Me
    dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
    dlg.SizeToContent = SizeToContent.WidthAndHeight
    dlg.ResizeMode = ResizeMode.NoResize


    Dim sp As New StackPanel With {.Margin = New Thickness(12)}

    Dim spSides As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 6)}
    spSides.Children.Add(New TextBlock With {.Text = "Sides", .Width = 70, .VerticalAlignment = VerticalAlignment.Center})
    Dim tbSides As New TextBox With {.Width = 80, .Text = "5"}
    spSides.Children.Add(tbSides)


    Dim spRadius As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 6)}
    spRadius.Children.Add(New TextBlock With {.Text = "Radius", .Width = 70, .VerticalAlignment = VerticalAlignment.Center})
    Dim tbRadius As New TextBox With {.Width = 80, .Text = "60"}
    spRadius.Children.Add(tbRadius)


    Dim spButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
    Dim btnOk As New Button With {.Content = "OK", .Width = 70, .Margin = New Thickness(0, 0, 6, 0)}
    Dim btnCancel As New Button With {.Content = "Cancel", .Width = 70}
    spButtons.Children.Add(btnOk)
    spButtons.Children.Add(btnCancel)

    sp.Children.Add(spSides)
    sp.Children.Add(spRadius)
    sp.Children.Add(spButtons)
    dlg.Content = sp


    AddHandler btnOk.Click, Sub() dlg.DialogResult = True
    AddHandler btnCancel.Click, Sub() dlg.DialogResult = False


    Dim result = dlg.ShowDialog()


    If result = True Then
        Dim sides As Integer = 5
        Dim radius As Single = 60.0F
        ' A failed Integer.TryParse sets sides to 0, which the clamp below raises to 3; a failed
        ' radius parse keeps the default of 60.
        Integer.TryParse(tbSides.Text, sides)
        Dim rval As Double
        If Double.TryParse(tbRadius.Text, rval) Then radius = CSng(rval)


        ' A polygon needs at least three sides, so an entry of "2" gives a triangle, and a
        ' negative radius becomes 0.
        sides = Math.Max(3, sides)
        radius = Math.Max(0.0F, radius)

        _viewModel.AddRegularPolygon(sides, radius)

        RequestRender()
    End If
End Sub

Private Sub WireSnappingUi()
    Dim chkMove = TryCast(FindName("ChkSnapMove"), CheckBox)
    Dim chkRotate = TryCast(FindName("ChkSnapRotate"), CheckBox)
    Dim chkScale = TryCast(FindName("ChkSnapScale"), CheckBox)
    Dim txtUnits = TryCast(FindName("TxtSnapUnits"), TextBox)
    Dim txtAngle = TryCast(FindName("TxtSnapAngle"), TextBox)
    Dim txtScalePct = TryCast(FindName("TxtSnapScalePct"), TextBox)


    ' The snapping settings are the window's own fields, which the mouse gestures read.
    If chkMove IsNot Nothing Then
        ' These flags change only on Checked and Unchecked events, so they follow the boxes from
        ' the first toggle on.
        AddHandler chkMove.Checked, Sub() _snapMoveEnabled = True
        AddHandler chkMove.Unchecked, Sub() _snapMoveEnabled = False
    End If
    If chkRotate IsNot Nothing Then
        AddHandler chkRotate.Checked, Sub() _snapRotateEnabled = True
        AddHandler chkRotate.Unchecked, Sub() _snapRotateEnabled = False
    End If
    If chkScale IsNot Nothing Then
        AddHandler chkScale.Checked, Sub() _snapScaleEnabled = True
        AddHandler chkScale.Unchecked, Sub() _snapScaleEnabled = False
    End If


    If txtUnits IsNot Nothing Then
        ' Values are committed on LostFocus rather than per keystroke. Text that does not parse is
        ' replaced with the current setting, which each box shows from the start.
        txtUnits.Text = _snapUnits.ToString()
        AddHandler txtUnits.LostFocus, Sub(_s, _e)
                                           Dim v As Double
                                           ' Parsing uses the current culture, and a rejected
                                           ' entry puts the last accepted value back into the box.
                                           If Double.TryParse(txtUnits.Text, v) Then _snapUnits = v Else txtUnits.Text = _snapUnits.ToString()
                                       End Sub
    End If


    If txtAngle IsNot Nothing Then
        txtAngle.Text = _snapAngleDeg.ToString()
        AddHandler txtAngle.LostFocus, Sub(_s, _e)
                                           Dim v As Double
                                           If Double.TryParse(txtAngle.Text, v) Then _snapAngleDeg = v Else txtAngle.Text = _snapAngleDeg.ToString()
                                       End Sub
    End If


    If txtScalePct IsNot Nothing Then
        ' The step is kept as a percentage; the scale gesture divides it by 100, so 25 snaps to
        ' steps of 0.25.
        txtScalePct.Text = _snapScaleStepPct.ToString()
        AddHandler txtScalePct.LostFocus, Sub(_s, _e)
                                              Dim pct As Double
                                              If Double.TryParse(txtScalePct.Text, pct) Then _snapScaleStepPct = pct Else txtScalePct.Text = _snapScaleStepPct.ToString()
                                          End Sub
    End If
End Sub

Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
    ' The glyph provider is set before the first render so that text nodes can be turned into
    ' glyph shapes.
    PhantomCanvas.Core.Nodes.SdfGlyphLibrary.Provider = New PhantomCanvas.Infrastructure.Rendering.WpfGlyphProvider()

    ' The bitmap must exist before the viewport size is passed on and before RenderImmediate draws
    ' into it.
    EnsureBitmap()

    _viewModel.ViewportWidth = CInt(ViewportHost.ActualWidth)
    _viewModel.ViewportHeight = CInt(ViewportHost.ActualHeight)

    UpdateTreeView()

    ' Fits the render camera to the now known viewport size before the first frame.
    OnFitCamera(sender, e)

    RenderImmediate()
    UpdateDocumentChrome()

    If Me.IsVisible Then
        ' Recovery starts only when the window is actually visible.
        InitializeRecovery(Nothing, True)
    End If
End Sub
Private Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
    ' SizeChanged can fire while no view model is set, and everything below depends on it.
    If _viewModel Is Nothing Then Return

    EnsureBitmap()

    ' CInt rounds the fractional ActualWidth and ActualHeight to whole pixels, so 799.5 becomes
    ' 800.
    _viewModel.ViewportWidth = CInt(ViewportHost.ActualWidth)
    _viewModel.ViewportHeight = CInt(ViewportHost.ActualHeight)

    RequestRender()
End Sub

Private Sub DrawOverlay()
    ' Clearing first removes last frame's camera frame and shape-builder shapes. The selection
    ' adorner lives on the adorner layer, so this does not remove it.
    OverlayCanvas.Children.Clear()
    UpdateSelectionAdorner()
    DrawShapeBuilderOverlay()
    DrawCameraOverlay()
End Sub
Private Sub UpdateSelectionAdorner()
    ' The adorner layer is Nothing until ViewportImage is in a visual tree, so nothing is drawn
    ' before then.
    Dim layer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(ViewportImage)
    If layer Is Nothing Then Return

    ' The adorner is created once and reused; later calls only update its state and visibility.
    If _selectionAdorner Is Nothing Then
        _selectionAdorner = New PhantomCanvas.Infrastructure.Controls.SelectionAdorner(ViewportImage)
        layer.Add(_selectionAdorner)
    End If

    Dim nodes = _viewModel.SelectedNodes
    ' The selection frame is hidden with no selection, with no bitmap yet, or during animation
    ' preview.
    If nodes Is Nothing OrElse nodes.Count = 0 OrElse _bmp Is Nothing OrElse _viewModel.IsAnimationPreview Then
        _selectionAdorner.Visibility = Visibility.Collapsed
        Return
    End If

    _selectionAdorner.Visibility = Visibility.Visible

    Dim selectionBaseBounds = _viewModel.GetSelectionBounds()
    Dim selectionBoundsCenter = GetSelectionBoundsCenter()
    Dim selectionRotationAngle = _viewModel.GetSelectionAverageRotation()
    ' A NaN or infinite average rotation would corrupt the drawn frame, so it falls back to an
    ' unrotated one.
    If Double.IsNaN(selectionRotationAngle) OrElse Double.IsInfinity(selectionRotationAngle) Then
        selectionRotationAngle = 0
    End If

    ' The floor keeps the zoom passed to the adorner above zero even if the document zoom is 0.
    Dim selZoom As Double = Math.Max(0.0001, _viewModel.CurrentDocument.ViewportZoom)
    Dim camOffset = _viewModel.CurrentDocument.ViewportOffset

    Dim cps = _viewModel.GetSelectedControlPoints()

    Dim cpInfo As New List(Of System.Tuple(Of PhantomCanvas.Core.Common.Vec2, Boolean, Guid, Integer))
    If cps IsNot Nothing Then
        For Each cp In cps
            ' Each tuple carries a control point's world position, whether it is a control handle,
            ' its node id and its index, in the order the adorner receives them.
            cpInfo.Add(System.Tuple.Create(cp.WorldPosition, cp.IsControl, cp.NodeId, cp.Index))
        Next
    End If


    _selectionAdorner.UpdateState(selectionBaseBounds, selectionRotationAngle, selectionBoundsCenter, selZoom, camOffset, cpInfo)
End Sub

Private Sub DrawCameraOverlay()
    If _viewModel.CurrentDocument Is Nothing Then Return

    Dim cx As Single = _viewModel.CameraX
    Dim cy As Single = _viewModel.CameraY
    Dim camWidth As Single = _viewModel.CameraWidth
    Dim camHeight As Single = _viewModel.CameraHeight
    ' Dividing by the camera zoom gives the visible world extent; a 1920-wide camera at zoom 2 has
    ' a half-width of 480 world units.
    Dim halfWidth As Single = camWidth * 0.5F / _viewModel.CameraZoom
    Dim halfHeight As Single = camHeight * 0.5F / _viewModel.CameraZoom

    Dim topLeft = WorldToScreenPoint(CoreTypes.CreateVec2(cx - halfWidth, cy - halfHeight))
    Dim topRight = WorldToScreenPoint(CoreTypes.CreateVec2(cx + halfWidth, cy - halfHeight))
    Dim bottomRight = WorldToScreenPoint(CoreTypes.CreateVec2(cx + halfWidth, cy + halfHeight))
    Dim bottomLeft = WorldToScreenPoint(CoreTypes.CreateVec2(cx - halfWidth, cy + halfHeight))

    ' If any corner maps to a non-finite screen point, the frame is skipped for this pass rather
    ' than drawn distorted.
    If Not IsFinitePoint(topLeft) OrElse Not IsFinitePoint(topRight) OrElse Not IsFinitePoint(bottomRight) OrElse Not IsFinitePoint(bottomLeft) Then Return

    ' Hit testing is off on the frame and its label so mouse input passes through to the viewport
    ' underneath.
    Dim cameraRect As New System.Windows.Shapes.Polygon With {
        .Stroke = Brushes.Yellow,
        .StrokeThickness = 2,
        .StrokeDashArray = New DoubleCollection(New Double() {4, 4}),
        .Fill = Brushes.Transparent,
        .IsHitTestVisible = False
    }
    cameraRect.Points.Add(topLeft)
    cameraRect.Points.Add(topRight)
    cameraRect.Points.Add(bottomRight)
    cameraRect.Points.Add(bottomLeft)
    OverlayCanvas.Children.Add(cameraRect)

    Dim cameraLabel As New TextBlock With {
        .Text = "Camera",
        .Foreground = Brushes.Yellow,
        .FontSize = 12,
        .Background = New SolidColorBrush(Color.FromArgb(128, 0, 0, 0)),
        .IsHitTestVisible = False
    }
    Canvas.SetLeft(cameraLabel, topLeft.X)
    ' The label sits 20 pixels above the frame's top-left corner, which stays correct even when
    ' the frame is rotated or flipped on screen.
    Canvas.SetTop(cameraLabel, topLeft.Y - 20)
    OverlayCanvas.Children.Add(cameraLabel)
End Sub

End Class
