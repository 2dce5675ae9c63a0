' Modal dialog that closes with DialogResult True on apply or False on cancel, leaving
' CurrentColor for the caller to read.
Imports System.Windows
Imports PhantomCanvas.Core.Common

Public Class ColorSlidersWindow
    Public Property CurrentColor As ColorRgba

    Private Sub OnApply(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub OnCancel(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
End Class
