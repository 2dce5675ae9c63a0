' Asks the user to confirm discarding the document on close and, when recovery exists, stops its
' timer, awaits pending recovery work and clears saved recovery data before closing again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports PhantomCanvas.Infrastructure
Imports PixLic = Pixonix.Licensing

Partial Public Class MainWindow
    Inherits Window

    Private Async Sub OnWindowClosing(sender As Object, e As CancelEventArgs)
        If _closeApproved Then
            Return
        End If

        If _closingInProgress Then
            e.Cancel = True
            Return
        End If

        e.Cancel = Not ConfirmDocumentReplacement()
        If e.Cancel OrElse _recovery Is Nothing Then
            Return
        End If

        ' The close is cancelled first, since the awaits below return control to the caller before
        ' cleanup ends.
        e.Cancel = True
        _closingInProgress = True
        _recoveryTimer?.Stop()
        Try
            Await _recoveryWork
            Await _recovery.ClearAsync()
            If _recoveredSource IsNot Nothing Then
                _recovery.RemoveRecoveredFile(_recoveredSource)
            End If
        Catch ex As Exception
        Finally
            _closeApproved = True
            ' This runs after the handler returns, and _closeApproved lets that second close pass
            ' straight through.
            Dispatcher.BeginInvoke(New Action(Sub() Close()))
        End Try
    End Sub
End Class
