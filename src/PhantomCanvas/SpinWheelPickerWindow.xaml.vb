' Modal picker that closes with DialogResult True on apply or False on cancel, leaving
' CurrentColor for callers to read.
Imports System.Windows

Imports PhantomCanvas.Core.Common

Public Partial Class SpinWheelPickerWindow
    Public Sub New()
        InitializeComponent()
    End Sub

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
