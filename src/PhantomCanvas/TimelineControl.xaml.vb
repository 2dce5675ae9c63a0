Imports System.Windows.Controls
Imports System.Windows.Input
Imports Phantom_Canvas.ViewModels

Partial Public Class TimelineControl
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
        AddHandler Me.KeyDown, AddressOf OnTimelineKeyDown
    End Sub

    ' Escape / Delete / Backspace / Ctrl+A / Ctrl+C / Ctrl+V for the keyframe list.
    ' Hooked at the UserControl level so it catches keys from any child
    ' (TrackList, the offset/stretch boxes, etc.).
    Private Sub OnTimelineKeyDown(sender As Object, e As KeyEventArgs)
        ' KeyDown bubbles, so a child that already handled the key keeps it.
        If e.Handled Then Return
        Dim vm = TryCast(DataContext, TimelineViewModel)
        ' With no TimelineViewModel bound there is nothing to act on.
        If vm Is Nothing Then Return

        ' Escape: cancel the pending draft. No-op when nothing is pending.
        If e.Key = Key.Escape Then
            ' Runs before the focus check, so Escape cancels the draft even while typing in the
            ' Time or Value box.
            vm.CancelKeyDraft()
            e.Handled = True
            Return
        End If

        ' Don't steal keys while the user is typing inside a text box.
        If TypeOf Keyboard.FocusedElement Is Primitives.TextBoxBase OrElse
           TypeOf Keyboard.FocusedElement Is ComboBox Then Return

        ' Ctrl+A / Ctrl+C / Ctrl+V inside the timeline — let the system handle these
        ' on text boxes, but steal them here for the keyframe list.
        If Keyboard.Modifiers = ModifierKeys.Control Then
            ' Reached only when Control is the sole modifier, so Ctrl+Shift+A falls through.
            Dim cmd As ICommand = Nothing
            Select Case e.Key
                Case Key.A : cmd = vm.SelectAllKeysCommand
                Case Key.C : cmd = vm.CopyKeysCommand
                Case Key.V : cmd = vm.PasteKeysCommand
            End Select
            If cmd IsNot Nothing Then
                If cmd.CanExecute(Nothing) Then cmd.Execute(Nothing)
                ' Consumed even when CanExecute is false, so the shortcut never bubbles past the
                ' timeline.
                e.Handled = True
                Return
            End If
        End If

        ' Delete / Backspace on the timeline → remove the selected keyframes.
        If e.Key = Key.Delete OrElse e.Key = Key.Back Then
            If vm.DeleteKeyframeCommand.CanExecute(Nothing) Then
                vm.DeleteKeyframeCommand.Execute(Nothing)
            End If
            e.Handled = True
        End If
    End Sub
End Class
