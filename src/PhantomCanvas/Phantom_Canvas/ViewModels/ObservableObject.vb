Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Phantom_Canvas.ViewModels
    ''' <summary>
    ''' Base for view models: derived setters call SetProperty, so PropertyChanged fires only when a
    ''' value actually changes.
    ''' </summary>
    Public MustInherit Class ObservableObject
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The name defaults to the caller's member name; the method is overridable, so subclasses
        ''' can react to every change.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Function SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
            ' Uses the type's default equality comparer; when the values are equal it returns
            ' False and raises no event.
            If EqualityComparer(Of T).Default.Equals(storage, value) Then Return False
            storage = value
            ' The field is written before the event, so handlers reading the property see the new
            ' value.
            OnPropertyChanged(propertyName)
            Return True
        End Function
    End Class
End Namespace
