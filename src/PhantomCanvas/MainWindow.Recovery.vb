' Keeps a recovery copy of the document and clears it after an earlier task completes. Save
' results are reported in the status bar, and failures in either method are caught rather than
' passed to the caller.
Imports System.Windows
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Rendering
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Infrastructure.Services
Partial Public Class MainWindow
    Inherits Window

    Private Async Function SaveRecoveryAsync(document As Document, revision As Long) As Task
        Try
            Await _recovery.SaveAsync(document)
            ' This is recorded only after SaveAsync succeeds, so a failed save keeps the previous
            ' revision.
            _lastRecoveryRevision = revision
            StatusText.Text = "Recovery copy updated · " & DateTime.Now.ToShortTimeString()
        Catch ex As Exception
            StatusText.Text = "Recovery copy could not be updated. Save your project regularly."
            StatusText.ToolTip = ex.Message
        End Try
    End Function

    Private Async Function ClearRecoveryAfterAsync(previous As Task, source As String) As Task
        Try
            ' Waits for the earlier task and ignores its outcome, so the clear never runs before
            ' or alongside it and is not skipped if that task fails.
            Try
                Await previous
            Catch ex As Exception
            End Try
            Await _recovery.ClearAsync()
            ' A Nothing source clears only the recovery copy, and no recovered file is removed.
            If source IsNot Nothing Then _recovery.RemoveRecoveredFile(source)
        Catch ex As Exception
        End Try
    End Function

End Class
