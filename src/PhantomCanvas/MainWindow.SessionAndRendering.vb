' Wires the main window's licensing gate, help access, property and canvas edit sessions, undo and
' redo shortcuts, autosave recovery, render scheduling and the File menu around one view model.
' Property edits and canvas gestures each hold at most one open document edit, which is committed
' or dropped before another starts, before undo or redo, and when the window loses activation. A
' background timer checkpoints the session every 30 seconds and chains recovery saves and clears
' through one task, so they run in order. Render requests only set a pending flag; a frame
' callback, a dispatcher post or a delayed pass then draws once, however many requests came in.
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports System.IO
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Application.Services

Partial Public Class MainWindow
    Inherits Window

#Region "Licensing"

    Private Sub InitializeLicensing()
        ' The delegate reads CanExport on every call, so the view model sees an activation made
        ' later in the session.
        _viewModel.ExportAuthorizer = Function() AppLicense.CanExport

        AddHandler MenuLicense.Click, Sub(sender, e) ShowLicenseWindow(Nothing)
        AddHandler MenuUserGuide.Click, Sub(sender, e) OpenUserGuide()
        ' F1 opens the guide only with no modifier held, and marks the key handled so no other
        ' handler acts on it.
        AddHandler PreviewKeyDown, Sub(sender, e)
                                       If e.Key = Key.F1 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                                           OpenUserGuide()
                                           e.Handled = True
                                       End If
                                   End Sub
        ' Started without waiting, so the constructor finishes before the startup check does.
        CheckLicenseAtStartupAsync()
    End Sub

    ''' <summary>
    ''' Returns True when export is allowed; otherwise opens the license window.
    ''' </summary>
    Private Function EnsureExportLicensed() As Boolean
        If AppLicense.CanExport Then Return True
        ' CanExport is read again after the modal dialog closes, so activating inside the dialog
        ' lets this same export go ahead.
        ShowLicenseWindow("Exporting needs an activated licence. You can keep editing and saving projects without one.")
        Return AppLicense.CanExport
    End Function

    Private Sub OpenUserGuide()
        Dim guidePath = Path.Combine(AppContext.BaseDirectory, "UserGuide.html")
        Try
            ' A missing file is raised as an exception so it shows the same message box as a
            ' failed launch.
            If Not File.Exists(guidePath) Then Throw New FileNotFoundException("The user guide is missing.", guidePath)
            ' Shell execution opens the page in the system's default handler for .html files.
            Process.Start(New ProcessStartInfo(guidePath) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, $"The user guide could not be opened.{Environment.NewLine}{ex.Message}", "User Guide",
                          MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Sub ShowLicenseWindow(intro As String)
        Dim licenseDialog As New LicenseWindow(intro) With {.Owner = Me}
        licenseDialog.ShowDialog()
        ' The status line changes only when the dialog left export enabled; closing it unlicensed
        ' leaves the status as it was.
        If AppLicense.CanExport Then StatusText.Text = "Licensed: exporting is enabled."
    End Sub

#End Region

#Region "Session: safety, shortcuts, recovery"

    ''' <summary>
    ''' Holds the latest recovery save or clear; new work is chained after it, and the timer skips a
    ''' tick while it is still running.
    ''' </summary>
    Private _recoveryWork As Task = Task.CompletedTask
    ''' <summary>
    ''' Revision of the last recovery copy; -1 means no copy is current.
    ''' </summary>
    Private _lastRecoveryRevision As Long = -1L

    Private Sub InitializeSessionUi()
        AddHandler PreviewGotKeyboardFocus, AddressOf OnPropertyFocusGained
        AddHandler LostKeyboardFocus, AddressOf OnPropertyFocusLost
        AddHandler PreviewMouseLeftButtonDown, AddressOf OnPropertyPointerDown
        AddHandler PreviewMouseLeftButtonUp, AddressOf OnPropertyPointerUp
        AddHandler PreviewKeyDown, AddressOf OnHistoryShortcut
        AddHandler ViewportImage.LostMouseCapture, AddressOf OnViewportCaptureLost
        AddHandler Deactivated, AddressOf OnEditorDeactivated
    End Sub

    ''' <summary>
    ''' The search starts at source itself and climbs visual parents for visual elements and logical
    ''' parents for others, such as text content, returning Nothing at the root or when source is
    ''' Nothing.
    ''' </summary>
    Private Function Ancestor(Of T As DependencyObject)(source As DependencyObject) As T
        While source IsNot Nothing
            If TypeOf source Is T Then Return DirectCast(source, T)
            If TypeOf source Is Visual OrElse TypeOf source Is Visual3D Then
                source = VisualTreeHelper.GetParent(source)
            Else
                source = LogicalTreeHelper.GetParent(source)
            End If
        End While
        Return Nothing
    End Function

    Private Sub OnPropertyFocusGained(sender As Object, e As KeyboardFocusChangedEventArgs)
        Dim focusedTextBox = TryCast(e.NewFocus, TextBox)
        ' Tagged "StagedEdit" boxes, read-only content and refocusing the box already being edited
        ' start no new edit.
        If focusedTextBox Is Nothing OrElse focusedTextBox Is _propertyTextBox OrElse
           Not _viewModel.CanEditContent OrElse
           Object.Equals(focusedTextBox.Tag, "StagedEdit") Then Return

        ' Any open property edit is committed first; if the session still reports an active edit,
        ' such as a canvas gesture, this focus change opens none.
        CompletePropertyEdit(commit:=True)
        If _viewModel.Session.HasActiveEdit Then Return

        _propertyTextBox = focusedTextBox
        ' From here until focus leaves, every change to the box's bound values falls under this
        ' one document edit.
        _propertyEdit = _viewModel.BeginDocumentEdit("Edit properties")
    End Sub

    Private Sub OnPropertyFocusLost(sender As Object, e As KeyboardFocusChangedEventArgs)
        If e.OldFocus Is _propertyTextBox Then CompletePropertyEdit(commit:=True)
    End Sub

    Private Sub OnPropertyPointerDown(sender As Object, e As MouseButtonEventArgs)
        Dim hitSlider = Ancestor(Of Slider)(TryCast(e.OriginalSource, DependencyObject))
        ' Timeline sliders are left out, so scrubbing the timeline opens no property edit.
        If hitSlider Is Nothing OrElse Ancestor(Of TimelineControl)(hitSlider) IsNot Nothing OrElse
           Not _viewModel.CanEditContent Then Return

        CompletePropertyEdit(commit:=True)
        If _viewModel.Session.HasActiveEdit Then Return

        _propertySlider = hitSlider
        ' The edit stays open for the whole drag and is committed on the mouse-up that follows.
        _propertyEdit = _viewModel.BeginDocumentEdit("Adjust property")
    End Sub

    Private Sub OnPropertyPointerUp(sender As Object, e As MouseButtonEventArgs)
        If _propertySlider IsNot Nothing Then CompletePropertyEdit(commit:=True)
    End Sub

    Private Sub CompletePropertyEdit(Optional commit As Boolean = True)
        Dim edit = _propertyEdit
        Dim editedTextBox = _propertyTextBox
        ' Fields are cleared before committing, so a focus or mouse event raised during the commit
        ' finds no open edit and cannot complete it twice.
        _propertyEdit = Nothing
        _propertyTextBox = Nothing
        _propertySlider = Nothing
        If edit Is Nothing Then Return

        Try
            If commit AndAlso editedTextBox IsNot Nothing Then
                ' A TextBox.Text binding normally writes back only on lost focus, so the typed
                ' text is pushed to the source now so the commit includes it.
                editedTextBox.GetBindingExpression(TextBox.TextProperty)?.UpdateSource()
            End If
            ' With commit False the edit is only disposed, never committed.
            If commit Then edit.Commit()
        Catch ex As Exception
            StatusText.Text = "The field could not be applied: " & ex.Message
        Finally
            Try
                edit.Dispose()
            Catch ex As Exception
                StatusText.Text = "The edit could not be applied: " & ex.Message
            End Try
            ' Reloads the box from its source after the edit ends, so text that failed to apply
            ' shows the bound value again.
            editedTextBox?.GetBindingExpression(TextBox.TextProperty)?.UpdateTarget()
        End Try
    End Sub

    Private Sub OnHistoryShortcut(sender As Object, e As KeyEventArgs)
        If e.Handled Then Return
        ' Escape drops the open property edit without committing it, whatever control has focus.
        If e.Key = Key.Escape AndAlso _propertyEdit IsNot Nothing Then
            CompletePropertyEdit(commit:=False)
            e.Handled = True
            Return
        End If
        Dim focused = TryCast(Keyboard.FocusedElement, DependencyObject)
        ' Text inputs keep their own Ctrl+Z and Ctrl+Y handling.
        If TypeOf focused Is TextBoxBase OrElse TypeOf focused Is PasswordBox Then Return
        ' Modifiers are compared exactly, so Ctrl+Alt+Z does nothing; redo accepts either Ctrl+Y
        ' or Ctrl+Shift+Z.
        If Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.Z Then
            OnUndoRequested(sender, e)
            e.Handled = True
        ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.Y _
            OrElse Keyboard.Modifiers = (ModifierKeys.Control Or ModifierKeys.Shift) AndAlso e.Key = Key.Z Then
            OnRedoRequested(sender, e)
            e.Handled = True
        End If
    End Sub

    Private Sub OnUndoRequested(sender As Object, e As RoutedEventArgs)
        ' Any pending field value is committed before undo, so undo acts on a finished history
        ' entry.
        CompletePropertyEdit()
        If _viewModel.UndoCommand.CanExecute(Nothing) Then _viewModel.UndoCommand.Execute(Nothing)
    End Sub

    Private Sub OnRedoRequested(sender As Object, e As RoutedEventArgs)
        CompletePropertyEdit()
        If _viewModel.RedoCommand.CanExecute(Nothing) Then _viewModel.RedoCommand.Execute(Nothing)
    End Sub

    Private Sub CommitCanvasEdit()
        Dim edit = _canvasEdit
        _canvasEdit = Nothing
        If edit Is Nothing Then Return
        edit.Commit()
        Try
            edit.Dispose()
        Catch ex As Exception
            StatusText.Text = "The gesture could not be applied: " & ex.Message
        End Try
    End Sub

    Private Sub CancelCanvasGesture()
        ' Which gesture was active is read before the flags are cleared, since the cancel and
        ' redraw below depend on it.
        Dim wasTransforming = _isDraggingSelection OrElse _isRotating OrElse _isScaling
        Dim wasInteractive = wasTransforming OrElse _isPainting OrElse _isDraggingControlPoint
        _isDraggingSelection = False : _isRotating = False : _isScaling = False
        _isPainting = False : _isDraggingControlPoint = False : _isPanning = False
        If wasTransforming Then _viewModel.CancelTransform()
        Dim edit = _canvasEdit
        _canvasEdit = Nothing
        ' The gesture's edit is disposed without being committed.
        edit?.Dispose()

        ' Clear preview strokes and dirty regions so the cancelled gesture leaves
        ' no half-drawn ghosts behind.
        _previewStroke = Nothing
        _previewSegIndex = -1
        _currentSegment = Nothing
        _strokePoints.Clear()
        _strokeSegments.Clear()
        _dirtyWorld.Clear()

        ' Releasing capture raises LostMouseCapture and re-enters this method; by then every flag
        ' is cleared and the edit is gone, so the second pass does no more work.
        If ViewportImage.IsMouseCaptured Then ViewportImage.ReleaseMouseCapture()
        ' Leave the interactive state and redraw once the gesture is abandoned.
        If wasInteractive Then
            _viewModel.EndInteractive()
            RequestRender()
        End If
    End Sub

    Private Sub OnViewportCaptureLost(sender As Object, e As MouseEventArgs)
        CancelCanvasGesture()
    End Sub

    Private Sub OnEditorDeactivated(sender As Object, e As EventArgs)
        ' When focus moves to another window, the canvas gesture is cancelled and a pending
        ' property value is committed.
        CancelCanvasGesture()
        CompletePropertyEdit()
    End Sub

    Private Sub InitializeRecovery(Optional recoveryDirectory As String = Nothing,
                                   Optional prompt As Boolean = True)
        ' Runs at most once after a service has been created; if construction throws, _recovery
        ' stays Nothing and a later call tries again.
        If _recovery IsNot Nothing Then Return
        Try
            _recovery = New RecoveryService(recoveryDirectory)
            ' Background priority lets autosave ticks yield to input and rendering.
            _recoveryTimer = New DispatcherTimer(DispatcherPriority.Background) With {
                .Interval = TimeSpan.FromSeconds(30)
            }
            AddHandler _recoveryTimer.Tick, AddressOf OnRecoveryTick
            _recoveryTimer.Start()

            Dim recoverable = _recovery.FindRecoverableProjects()
            If prompt AndAlso recoverable.Count > 0 AndAlso
                MessageBox.Show(Me,
                    "Recovery copies from a previous session are available. Recover the newest now? " &
                    "Other copies remain available from File > Recover autosaved project.",
                    "Recover project", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' Opens the first entry the service returned; the others are left on disk for the
                ' File menu.
                OpenRecoveryProject(recoverable(0))
            End If
        Catch ex As Exception
            StatusText.Text = "Recovery could not be started. Save your project regularly."
            StatusText.ToolTip = ex.Message
        End Try
    End Sub

    Private Sub OnRecoveryTick(sender As Object, e As EventArgs)
        ' Skips the tick while there is no service, a save or clear is still running, the window
        ' is closing or an edit is open, so a half-finished change is never autosaved.
        If _recovery Is Nothing OrElse Not _recoveryWork.IsCompleted OrElse
           _closingInProgress OrElse _viewModel.Session.HasActiveEdit Then Return
        Try
            _viewModel.Session.Checkpoint("Edit")
            If Not _viewModel.HasUnsavedChanges Then
                ' A document saved since the last copy has its recovery copy cleared once, because
                ' the clear resets the revision to -1.
                If _lastRecoveryRevision >= 0 Then QueueRecoveryClear(removeRecoveredSource:=False)
                Return
            End If

            Dim revision = _viewModel.Session.Revision
            ' Example: two ticks at revision 12 with no change between them write only one copy.
            If revision = _lastRecoveryRevision Then Return
            _recoveryWork = SaveRecoveryAsync(_viewModel.CurrentDocument, revision)
        Catch ex As Exception
            StatusText.Text = "Recovery copy could not be updated. Save your project regularly."
            StatusText.ToolTip = ex.Message
        End Try
    End Sub

    Private Sub QueueRecoveryClear(Optional removeRecoveredSource As Boolean = True)
        If _recovery Is Nothing Then Return
        ' With removeRecoveredSource the file this document was recovered from is handed to the
        ' clear as well; the autosave path passes False and keeps that file.
        Dim source = If(removeRecoveredSource, _recoveredSource, Nothing)
        If removeRecoveredSource Then _recoveredSource = Nothing
        _lastRecoveryRevision = -1L
        ' Chained after the current work, so a clear never overtakes a recovery save still being
        ' written.
        _recoveryWork = ClearRecoveryAfterAsync(_recoveryWork, source)
    End Sub

    Private Sub OnRecoverProject(sender As Object, e As RoutedEventArgs)
        CompletePropertyEdit()
        ' Starts the service on demand without the startup prompt; returns if it still could not
        ' start.
        If _recovery Is Nothing Then InitializeRecovery(prompt:=False)
        If _recovery Is Nothing Then Return

        Dim dialog As New OpenFileDialog With {
            .Title = "Recover autosaved project",
            .InitialDirectory = _recovery.DirectoryPath,
            .Filter = "Recovery projects (*.pcanvas.json)|*.pcanvas.json"
        }
        ' The replacement confirmation comes only after a file is chosen, so cancelling the picker
        ' never prompts.
        If dialog.ShowDialog(Me) = True AndAlso ConfirmDocumentReplacement() Then
            OpenRecoveryProject(dialog.FileName)
        End If
    End Sub

    Private Sub OpenRecoveryProject(recoveryPath As String)
        Try
            Dim recovered = _recovery.Recover(recoveryPath)
            ' When the same file is recovered again, the old source is forgotten so the clear
            ' below does not delete the file being opened.
            If String.Equals(_recoveredSource, Path.GetFullPath(recoveryPath), StringComparison.OrdinalIgnoreCase) Then
                _recoveredSource = Nothing
            End If
            QueueRecoveryClear()
            _viewModel.CurrentDocument = recovered
            ' Remembered so a later New, Open or recovery clears this file too.
            _recoveredSource = recoveryPath
            OnFitCamera(Me, New RoutedEventArgs())
            RequestRender()
            StatusText.Text = "Recovered project · Save as a new project to keep it."
        Catch ex As Exception
            MessageBox.Show(Me, "This recovery copy could not be opened: " & ex.Message, "Recovery",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DisposeSessionUi()
        ' Stops further autosave ticks before the service is disposed; disposal errors are
        ' swallowed so shutdown carries on.
        If _recoveryTimer IsNot Nothing Then _recoveryTimer.Stop()
        Try
            _recovery?.Dispose()
        Catch
        End Try
    End Sub

#End Region

#Region "Render scheduling"
    ''' <summary>
    ''' Set by every render request and cleared by whichever path draws first, so several requests
    ''' give one render.
    ''' </summary>
    Private _renderPending As Boolean = False

    ''' <summary>
    ''' Guards against subscribing to CompositionTarget.Rendering twice.
    ''' </summary>
    Private _frameSubscribed As Boolean = False
    ''' <summary>
    ''' Stopwatch timestamp of the last frame callback, used both for animation deltas and to decide
    ''' how to queue renders.
    ''' </summary>
    Private _lastFrameTime As Long = 0

    ''' <summary>
    ''' Stopwatch timestamp compared against frame times; at 0 the first request counts as idle.
    ''' </summary>
    Private _lastRenderTime As Long = 0
    ''' <summary>
    ''' True while a queued render is waiting, so further requests only set the pending flag.
    ''' </summary>
    Private _renderQueued As Boolean = False

    Private Sub InitRenderTimer()
        If _renderTimer Is Nothing Then
            ' A Background 80 ms fallback that can draw a render still owed when no frame callback
            ' has done so.
            _renderTimer = New DispatcherTimer(DispatcherPriority.Background) With {
                .Interval = TimeSpan.FromMilliseconds(80)
            }
            AddHandler _renderTimer.Tick, AddressOf OnRenderTimerTick
        End If
    End Sub

    Private Sub OnRenderTimerTick(sender As Object, e As EventArgs)
        ' Draws a render that is still owed, for when no frame callback has drawn it.
        If _renderPending Then RenderNow()
    End Sub

    Private Sub EnsureFrameRendering()
        If Not _frameSubscribed Then
            AddHandler CompositionTarget.Rendering, AddressOf OnFrameRendering
            _frameSubscribed = True
            ' Seeds the frame clock so the first frame's delta is measured from subscription, not
            ' from 0.
            _lastFrameTime = Stopwatch.GetTimestamp()
        End If
    End Sub

    Private Sub OnFrameRendering(sender As Object, e As EventArgs)
        Dim timestamp = Stopwatch.GetTimestamp()
        ' Seconds since the last frame; for example, 166,667 ticks at a frequency of 10,000,000
        ' give about 0.0167.
        Dim elapsed = CSng((timestamp - _lastFrameTime) / Stopwatch.Frequency)
        _lastFrameTime = timestamp

        ' A long gap, such as after a stall, is capped at MinZoom so animation does not jump
        ' ahead.
        If elapsed > MinZoom Then elapsed = MinZoom

        If _viewModel IsNot Nothing Then _viewModel.UpdateAnimation(elapsed)

        If _renderPending Then
            _renderPending = False
            RenderImmediate()
        End If
    End Sub

    Private Sub RequestRender()
        EnsureFrameRendering()
        _renderPending = True

        If Not _renderQueued Then
            _renderQueued = True

            ' With no render newer than the last frame and at least IdleRenderIntervalMilliseconds
            ' since the last one, the render is posted at Render priority; otherwise it goes
            ' through the delayed path.
            If (_lastRenderTime <= _lastFrameTime AndAlso
                Stopwatch.GetElapsedTime(_lastRenderTime).TotalMilliseconds >=
                IdleRenderIntervalMilliseconds) Then
                Dispatcher.BeginInvoke(DispatcherPriority.Render,
                                   New Action(AddressOf RenderQueued))
            Else
                QueueRenderAfterComposition()
            End If

        End If
    End Sub

    Private Sub QueueRenderAfterComposition()
        Dim requestedAt = Stopwatch.GetTimestamp()
        Dim targetDispatcher = Dispatcher
        ' A thread-pool task hops back onto the window's dispatcher, so the render runs after the
        ' current dispatcher work instead of inside it.
        Task.Run(Sub() targetDispatcher.Invoke(Sub() RenderAfterComposition(requestedAt)))
    End Sub

    Private Sub RenderAfterComposition(queuedAt As Long)
        ' If a render was recorded after this request and another is still pending, the request is
        ' queued again instead of drawing back to back.
        If _renderPending AndAlso _frameSubscribed AndAlso _lastRenderTime > queuedAt Then
            QueueRenderAfterComposition()
            Return
        End If
        RenderQueued()
    End Sub

    Private Sub RenderQueued()
        _renderQueued = False
        ' Draws only if no frame callback has already taken the pending render.
        If _renderPending AndAlso _frameSubscribed Then
            _renderPending = False
            RenderImmediate()
        End If
    End Sub

    Private Sub RenderNow()
        _renderPending = False
        RenderImmediate()
    End Sub

#End Region

    ' Uses the Windows Forms color dialog, opened with its full custom-color editor.
    Private Function PickColorFromDialog() As System.Nullable(Of System.Drawing.Color)
        ' Runs modally without an owner window and returns Nothing when the user cancels.
        Dim dlg As System.Windows.Forms.ColorDialog = New System.Windows.Forms.ColorDialog With {
            .FullOpen = True,
            .AllowFullOpen = True
        }
        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return dlg.Color
        End If
        Return Nothing
    End Function

    Public Sub New()
        InitializeComponent()
        _viewModel = New ViewModels.ModularMainViewModel()
        ' The view model is bound before any wiring that may read it.
        DataContext = _viewModel
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler ViewportHost.SizeChanged, AddressOf OnSizeChanged
        AddHandler ViewportImage.MouseWheel, AddressOf Viewport_MouseWheel
        AddHandler ViewportImage.MouseDown, AddressOf Viewport_MouseDown
        AddHandler ViewportImage.MouseMove, AddressOf Viewport_MouseMove
        AddHandler ViewportImage.MouseUp, AddressOf Viewport_MouseUp
        AddHandler _viewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
        AddHandler KeyDown, AddressOf OnEditorKeyDown
        AddHandler PreviewKeyDown, AddressOf OnFileShortcut
        AddHandler Closing, AddressOf OnWindowClosing
        AddHandler Closed, AddressOf OnWindowClosed
        WireToolbar()
        WireSnappingUi()
        WirePropertiesPanel()
        WireColorPickers()
        WirePaintingUi()
        WireMenu()
        InitializeLicensing()
        WireTreeView()
        InitializeSessionUi()
        ' The timeline view model can be absent, in which case no timeline-driven redraws are
        ' wired.
        If _viewModel.TimelineViewModel IsNot Nothing Then
            AddHandler _viewModel.TimelineViewModel.PropertyChanged, AddressOf OnTimelinePropertyChanged
        End If
    End Sub

    Private Sub OnTimelinePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Scrubbing time or changing tracks changes the drawn frame, so both ask for a render.
        If e.PropertyName = "CurrentTime" OrElse e.PropertyName = "TimelineTracks" Then
            RequestRender()
        End If
    End Sub

    Private Sub WireMenu()
        ' Items found by name are optional and skipped when absent; those used by field name must
        ' exist in the markup.
        Dim newItem = TryCast(FindName("MenuNew"), MenuItem)
        Dim openItem = TryCast(FindName("MenuOpen"), MenuItem)
        Dim saveItem = TryCast(FindName("MenuSave"), MenuItem)
        Dim exportPngItem = TryCast(FindName("MenuExportPng"), MenuItem)
        Dim exportSvgItem = TryCast(FindName("MenuExportSvg"), MenuItem)
        Dim exportGifItem = TryCast(FindName("MenuExportGif"), MenuItem)
        Dim exportVideoItem = TryCast(FindName("MenuExportVideo"), MenuItem)
        If newItem IsNot Nothing Then AddHandler newItem.Click, AddressOf OnMenuNew
        If openItem IsNot Nothing Then AddHandler openItem.Click, AddressOf OnMenuOpen
        If saveItem IsNot Nothing Then AddHandler saveItem.Click, AddressOf OnMenuSave
        AddHandler MenuSaveAs.Click, Sub(sender, e) SaveCurrentProject(True)
        AddHandler MenuExit.Click, Sub(sender, e) Close()
        If exportPngItem IsNot Nothing Then AddHandler exportPngItem.Click, AddressOf OnMenuExportPng
        If exportSvgItem IsNot Nothing Then AddHandler exportSvgItem.Click, AddressOf OnMenuExportSvg
        AddHandler MenuImportSvg.Click, AddressOf OnMenuImportSvg
        If exportGifItem IsNot Nothing Then AddHandler exportGifItem.Click, AddressOf OnMenuExportGif
        If exportVideoItem IsNot Nothing Then AddHandler exportVideoItem.Click, AddressOf OnMenuExportVideo
        AddHandler MenuExportPngSequence.Click, Sub(sender, e)
                                                    ' These two exports go through the license gate
                                                    ' here, and run only when it allows.
                                                    If EnsureExportLicensed() Then
                                                        _viewModel.ExportPngSequenceCommand.Execute(Nothing)
                                                    End If
                                                End Sub
        AddHandler MenuExportSpriteSheet.Click, Sub(sender, e)
                                                    If EnsureExportLicensed() Then
                                                        _viewModel.ExportSpriteSheetCommand.Execute(Nothing)
                                                    End If
                                                End Sub
        AddHandler MenuExportDistanceField.Click, AddressOf OnMenuExportDistanceField
        AddHandler MenuExportDistanceAtlas.Click, AddressOf OnMenuExportDistanceAtlas
    End Sub

    Private Sub OnMenuNew(sender As Object, e As RoutedEventArgs)
        If ConfirmDocumentReplacement() Then
            Try
                _viewModel.NewDocumentCommand.Execute(Nothing)
                ' Recovery copies of the replaced document, and the file it was recovered from,
                ' are cleared.
                QueueRecoveryClear()
                OnFitCamera(sender, e)
                UpdateTreeView()
                ' Drops overlay adorners that belonged to the previous document.
                OverlayCanvas.Children.Clear()
                RequestRender()
                UpdateDocumentChrome()
                StatusText.Text = "New document created"
            Catch ex As Exception
                MessageBox.Show($"New document failed: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub OnMenuOpen(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog()
        dialog.Filter = "Phantom Canvas Project (*.pcanvas.json;*.pcanvas)|*.pcanvas.json;*.pcanvas|JSON (*.json)|*.json|All files (*.*)|*.*"
        ' A Nothing dialog result counts as cancel, and the unsaved-changes prompt appears only
        ' after a file is picked.
        If dialog.ShowDialog(Me).GetValueOrDefault() AndAlso ConfirmDocumentReplacement() Then
            Try
                _viewModel.LoadProject(dialog.FileName)
                QueueRecoveryClear()
                ' The bitmap is prepared before drawing, and the render is synchronous so the
                ' loaded project appears at once rather than on a later frame.
                EnsureBitmap()
                UpdateTreeView()
                RenderImmediate()
                UpdateDocumentChrome()
                StatusText.Text = $"Opened: {Path.GetFileName(dialog.FileName)}"
            Catch ex As Exception
                MessageBox.Show($"Open failed: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub OnMenuSave(sender As Object, e As RoutedEventArgs)
        SaveCurrentProject(False)
    End Sub

End Class
