Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Input
Imports PhantomCanvas.Core.Animation
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Application.Services

Namespace ViewModels
''' <summary>
''' A single keyframe in a track row, with a back-reference to the owning track
''' and its model keyframe.
''' </summary>
Public Class KeyframeViewModel
    Implements System.ComponentModel.INotifyPropertyChanged
    Public ReadOnly Property Track As TrackViewModel
    Public ReadOnly Property Key As AnimationKeyframe


    Public Sub New(track As TrackViewModel, key As AnimationKeyframe)
        ' Assigning the backing fields lets the read-only Track and Key properties be set once,
        ' here.
        _Track = track
        _Key = key
    End Sub

    Public ReadOnly Property Time As Single
        Get
            Return Key.Time
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            ' The "R" format and invariant culture give the same round-trip time text in any
            ' locale. This is rebuilt on each read and raises no change notice of its own.
            Return $"{Time.ToString("R", CultureInfo.InvariantCulture)} s · {AnimationEditingService.FormatValue(Key.Value)} · {Key.Easing.ToString()}"
        End Get
    End Property
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            ' This raises a notice even when the value is unchanged.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(IsSelected)))
        End Set
    End Property
End Class

Class KeySelectionCommand
    Implements ICommand

    Private ReadOnly _select As Action(Of KeyframeViewModel)

    Public Sub New(selectKey As Action(Of KeyframeViewModel))
        _select = selectKey
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' A null or non-keyframe parameter disables the command.
        Return TypeOf parameter Is KeyframeViewModel
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' This repeats the check so a direct call with a wrong parameter does nothing instead of
        ' failing the cast.
        If CanExecute(parameter) Then
            _select(DirectCast(parameter, KeyframeViewModel))
        End If
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
End Class
''' <summary>
''' A single track row: identifies its target channel and holds its keyframes.
''' Exposes the channel and node names, keyframe count, and keyframe times.
''' </summary>
Public Class TrackViewModel
    Private _track As AnimationTrack
    Private _document As Document
    Public Sub New(track As AnimationTrack, document As Document)
        _track = track
        _document = document
        ' Keys is filled once from the model track. Keyframes added to the track later do not
        ' appear until a new view model is built.
        _Keys = New ObservableCollection(Of KeyframeViewModel)(track.GetKeyframes().[Select](Function(k) New KeyframeViewModel(Me, k)))
    End Sub
    ''' <summary>The underlying model track.</summary>
    Public ReadOnly Property CoreTrack As AnimationTrack
        Get
            Return _track
        End Get
    End Property

    Public ReadOnly Property Keys As ObservableCollection(Of KeyframeViewModel)

    ''' <summary>
    ''' Describes why this track's target binding cannot be resolved, or <c>Nothing</c> when
    ''' the binding is valid (see <see cref="AnimationEditingService.GetBindingProblem"/>).
    ''' </summary>
    Public ReadOnly Property BindingProblem As String
        Get
            ' The binding is checked again on every read, and ChannelName reads this too.
            Return AnimationEditingService.GetBindingProblem(_document, _track)
        End Get
    End Property

    ''' <summary>
    ''' Display name of the targeted channel, resolved from the property descriptor.
    ''' When the binding cannot be resolved, <see cref="BindingProblem"/> explains why.
    ''' </summary>
    Public ReadOnly Property ChannelName As String
        Get
            ' With no matching descriptor, the raw property identifier is shown instead.
            Dim channelDisplayName As String = If(AnimationProperties.Find(_track.TargetProperty)?.DisplayName, _track.TargetProperty)

            ' Prefix with a warning glyph when the binding is unresolvable so a broken
            ' row is visually distinguishable even at a glance.
            If BindingProblem IsNot Nothing Then Return $"⚠ {channelDisplayName}"

            Return channelDisplayName
        End Get
    End Property

    ''' <summary>
    ''' The name of the targeted node, resolved from the document by
    ''' <see cref="AnimationTrack.TargetNodeId"/>, or "Unknown Node" when the node
    ''' is not found.
    ''' </summary>
    Public ReadOnly Property NodeName As String
        Get
            ' The node is looked up on every read, so a renamed or removed node shows up without
            ' rebuilding the row.
            Dim node As SdfNode = _document.FindNode(_track.TargetNodeId)

            Return If(node Is Nothing, "Unknown Node", node.Name)
        End Get
    End Property

    Public ReadOnly Property TargetProperty As String
        Get
            Return _track.TargetProperty
        End Get
    End Property

    Public ReadOnly Property KeyframeCount As Integer
        Get
            ' This counts the view-model list, so it matches Keys and not the live model track.
            Return Keys.Count
        End Get
    End Property

    ''' <summary>
    ''' Keyframe time positions.
    ''' </summary>
    Public ReadOnly Property KeyframeTimes As IEnumerable(Of Single)
        Get
            ' This is lazy: each enumeration walks Keys again.
            Return Keys.[Select](Function(k) k.Time)
        End Get
    End Property
End Class
End Namespace
