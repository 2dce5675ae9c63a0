' Exports the open document's animation as a PNG sequence, a sprite sheet, a GIF or a video. The
' two command handlers pass a kind to ExportAnimationAsync. It checks a busy flag and the licence,
' then uses dialogs to ask for the FPS, an optional trim choice and the output path, and calls the
' matching export service method with a progress reporter and a cancellation token. _isExporting
' and _exportCancellation hold one export's state and are always reset in Finally. The
' ExportStatus and IsEditingEnabled notifications keep bindings current.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Pixonix.Licensing
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene

Namespace ViewModels
Partial Public Class ModularMainViewModel
    Implements INotifyPropertyChanged

#Region "Animation export"

    ''' <summary>Exports a frame-by-frame PNG sequence of the current document.</summary>
    Private Async Sub ExecuteExportPngSequence()
        ' Async Sub matches the command-handler form; errors raised during the encode are caught
        ' inside ExportAnimationAsync and shown to the user.
        Await ExportAnimationAsync(AnimationExportKind.PngSequence)
    End Sub

    ''' <summary>Exports one still image — animated frames laid out in a grid.</summary>
    Private Async Sub ExecuteExportSpriteSheet()
        Await ExportAnimationAsync(AnimationExportKind.SpriteSheet)
    End Sub

    ''' <summary>
    ''' Asks for an output file and FPS, then exports the document's animation with a live progress
    ''' status line.
    ''' </summary>
    Private Async Function ExportAnimationAsync(kind As AnimationExportKind) As Task
        ' A request made while an export is running returns without any message.
        If _isExporting Then Return
        ' An unlicensed request only updates the status line; no dialog is shown.
        If Not IsExportAuthorized() Then
            _exportStatus = ExportNotLicensedMessage
            OnPropertyChanged(NameOf(ExportStatus))
            Return
        End If

        Dim filter As String, defaultExt As String, dialogTitle As String
        ' Case Else covers PngSequence and any other kind; Video offers two filters and defaults
        ' to .mp4.
        Select Case kind
            Case AnimationExportKind.Gif
                dialogTitle = "Export GIF" : filter = "GIF animation (*.gif)|*.gif" : defaultExt = ".gif"
            Case AnimationExportKind.Video
                dialogTitle = "Export video"
                filter = "MP4 video, H.264 (*.mp4)|*.mp4|AVI video, MJPEG (*.avi)|*.avi"
                defaultExt = ".mp4"
            Case AnimationExportKind.SpriteSheet
                dialogTitle = "Export sprite sheet" : filter = "Sprite sheet (*.png)|*.png" : defaultExt = ".png"
            Case Else
                dialogTitle = "Export PNG sequence" : filter = "PNG sequence (*.png)|*.png" : defaultExt = ".png"
        End Select

        ' InputBox returns an empty string when cancelled, so a blank or cancelled entry quietly
        ' aborts the export.
        Dim fpsText As String = InputBox(
            "Frames per second (1–60):", dialogTitle, "30")
        If String.IsNullOrWhiteSpace(fpsText) Then Return
        Dim fps As Integer
        ' Only whole numbers from 1 to 60 pass; "0", "61" or "12.5" show the message and abort.
        If Not Integer.TryParse(fpsText, fps) OrElse fps < 1 OrElse fps > 60 Then
            MessageBox.Show("Enter a whole number from 1 to 60.", dialogTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' A sprite sheet repeats every frame at full canvas size, so offer to trim each frame to
        ' its visible pixels; .sprites.json records each frame's placement.
        Dim trimToContent = False
        If kind = AnimationExportKind.SpriteSheet Then
            Select Case MessageBox.Show(
                "Trim each frame to its visible pixels?" & Environment.NewLine &
                "The .sprites.json gives each frame's offset, so frames still line up.",
                dialogTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                ' Cancel or closing the box aborts before the file dialog opens.
                Case MessageBoxResult.Yes : trimToContent = True
                Case MessageBoxResult.No : trimToContent = False
                Case Else : Return
            End Select
        End If

        ' A document with no name gives a default such as "Untitled.png". The overwrite prompt is
        ' off for PNG sequences because frames are written as numbered _#### files.
        Dim dlg As New SaveFileDialog With {
            .Filter = filter,
            .FileName = If(_currentDocument?.Name, "Untitled") & defaultExt,
            .OverwritePrompt = kind <> AnimationExportKind.PngSequence}
        ' ShowDialog returns a nullable Boolean, so both False and Nothing count as cancel.
        If dlg.ShowDialog() <> True Then Return

        ' Run the encode on a cancellable job; Esc cancels it.
        Try
            _isExporting = True
            _exportCancellation = New System.Threading.CancellationTokenSource()
            ' The flag is set before this notification so bindings see the export in progress;
            ' Finally raises it again after clearing.
            OnPropertyChanged(NameOf(IsEditingEnabled))
            _exportStatus = "Exporting animation… (Esc to cancel)"
            OnPropertyChanged(NameOf(ExportStatus))

            ' Progress(Of T) captures the current synchronization context, so ApplyExportProgress
            ' runs on the UI thread that started the export.
            Dim progress = New Progress(Of Single)(AddressOf ApplyExportProgress)
            ' CInt rounds to the nearest integer, using banker's rounding at .5, so a camera width
            ' of 1920.4 gives 1920.
            Dim w = CInt(_currentDocument.RenderCamera.Size.X)
            Dim h = CInt(_currentDocument.RenderCamera.Size.Y)
            Select Case kind
                Case AnimationExportKind.Video
                    ' The check ignores case, so ".MP4" takes the MP4 path; .avi or any other
                    ' extension goes to ExportVideoAsync.
                    If String.Equals(Path.GetExtension(dlg.FileName), ".mp4", StringComparison.OrdinalIgnoreCase) Then
                        Await _animationExportService.ExportMp4Async(
                            _currentDocument, dlg.FileName, w, h, fps, progress, _exportCancellation.Token)
                    Else
                        Await _animationExportService.ExportVideoAsync(
                            _currentDocument, dlg.FileName, w, h, fps, progress, _exportCancellation.Token)
                    End If
                Case AnimationExportKind.SpriteSheet
                    Await _animationExportService.ExportSpriteSheetAsync(
                        _currentDocument, dlg.FileName, w, h, fps, trimToContent, progress, _exportCancellation.Token)
                Case AnimationExportKind.Gif
                    Await _animationExportService.ExportGifAsync(
                        _currentDocument, dlg.FileName, w, h, fps, progress, _exportCancellation.Token)
                Case Else
                    Await _animationExportService.ExportPngSequenceAsync(
                        _currentDocument, dlg.FileName, w, h, fps, progress, _exportCancellation.Token)
            End Select
            ' For "walk.png" the status reads "Exported PNG sequence: walk_####.png".
            _exportStatus = If(kind = AnimationExportKind.PngSequence,
                                $"Exported PNG sequence: {Path.GetFileNameWithoutExtension(dlg.FileName)}_####.png",
                                $"Exported: {Path.GetFileName(dlg.FileName)}")
        Catch canceled As OperationCanceledException
            _exportStatus = "Export cancelled. No file was written."
        Catch ex As Exception
            _exportStatus = "Export failed. Your document is unchanged."
            MessageBox.Show($"The animation could not be exported.{Environment.NewLine}{OutputFaults.Describe(ex, True)}",
                            dialogTitle,
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Finally runs on success, cancel and failure. It disposes the token source and clears
            ' the field, so later code finds Nothing instead of a disposed source.
            _isExporting = False
            _exportCancellation?.Dispose()
            _exportCancellation = Nothing
            OnPropertyChanged(NameOf(IsEditingEnabled))
            OnPropertyChanged(NameOf(ExportStatus))
        End Try
    End Function


#End Region

End Class
End Namespace
