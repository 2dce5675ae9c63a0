Imports System.Windows.Input

Namespace ViewModels
Public Enum ToolKind As Integer
    SelectTool = 0
    Brush = 1
    Eraser = 2
    ShapeBuilder = 3
End Enum

Partial Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action
    Private ReadOnly _canExecute As Func(Of Boolean)

    Public Sub New(execute As Action, Optional canExecute As Func(Of Boolean) = Nothing)
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' With no predicate, the command is always enabled.
        Return If(_canExecute?.Invoke(), True)
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' A null action makes Execute a no-op.
        _execute?.Invoke()
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            ' Handlers go to RequerySuggested, so WPF re-queries this command on its own input and
            ' focus changes.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Sub RaiseCanExecuteChanged()
        ' This asks WPF to re-query every command on RequerySuggested, not only this one.
        CommandManager.InvalidateRequerySuggested()
    End Sub

    ''' <summary>
    ''' True once WPF is loaded in the process, as in the running app. A host without WPF (the
    ''' tests on Linux) never loads it, so the helpers below skip the WPF step there.
    ''' </summary>
    Friend Shared Function WpfLoaded() As Boolean
        Return Array.Exists(AppDomain.CurrentDomain.GetAssemblies(), Function(a) a.FullName.StartsWith("PresentationFramework,", StringComparison.Ordinal))
    End Function

    ''' <summary>Asks WPF to re-query every command, where WPF is loaded.</summary>
    Friend Shared Sub RequeryAll()
        If WpfLoaded() Then InvalidateRequery()
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Sub InvalidateRequery()
        CommandManager.InvalidateRequerySuggested()
    End Sub
End Class
End Namespace
