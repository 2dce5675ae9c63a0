' Drives the timeline panel: it forwards playback requests to the animation service, rebuilds
' track and key view models from the document's timeline, and turns key and channel edits into
' calls to the editing service. Each edit that changes the document runs inside an optional
' undoable edit from the session and is then followed by Refresh, which rebuilds the view models
' and restores the selection. The selection is restored by node id, property and key time rather
' than by object identity, because the view models are replaced on every refresh. Commands look at
' shared state (playing, previewing, an open edit, the selected track and keys) to decide whether
' they can run, and setters that change that state ask all commands to query again.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Animation
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene

Namespace ViewModels
''' <summary>
''' ViewModel for the timeline panel - animation controls
''' </summary>
Partial Public Class TimelineViewModel
    Implements INotifyPropertyChanged

    Private _document As Document
    Private _animationService As IAnimationService
    Public Property Session As DocumentSession

    Public ReadOnly Property PreviewStatus As String
        Get
            Return If(_document IsNot Nothing AndAlso _document.Timeline.IsPreviewing, "Preview", "Editing base values")
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Announcing PreviewStatus also re-announces CanEditBaseValues and the capture hint, and drops
    ''' any stored capture result, so every play, pause, stop, seek and frame update refreshes these
    ''' together.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        If propertyName = NameOf(PreviewStatus) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CanEditBaseValues)))
            _channelCaptureResult = Nothing
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ChannelCaptureHint)))
        End If
    End Sub

    Public ReadOnly Property CanEditBaseValues As Boolean
        Get
            Return _document IsNot Nothing AndAlso Not _document.Timeline.IsPreviewing
        End Get
    End Property

    ''' <summary>
    ''' Field initializers such as the selected-key list run before this body, so the command setup
    ''' below can build CanExecute lambdas that read them.
    ''' </summary>
    Public Sub New(animationService As IAnimationService)
        _animationService = animationService
        PlayCommand = New RelayCommand(AddressOf Play)
        PauseCommand = New RelayCommand(AddressOf Pause)
        StopCommand = New RelayCommand(AddressOf [Stop])
        AddKeyframeCommand = New RelayCommand(AddressOf AddKeyframe, Function() CanEditBaseValues)
        EditBaseCommand = New RelayCommand(AddressOf EditBase)
        ' InitializeKeyframeCommands also creates the batch key commands, so all key commands
        ' exist once these two calls return.
        InitializeKeyframeCommands()
        InitializeChannelCommands()
    End Sub

    Public Property Document As Document
        Get
            Return _document
        End Get
        Set(value As Document)
            ' Refresh runs before PreviewStatus is announced, so the status announcement also
            ' clears the stale capture result that Refresh leaves for the new document.
            _document = value
            OnPropertyChanged(NameOf(Document))
            OnPropertyChanged(NameOf(CurrentTime))
            OnPropertyChanged(NameOf(Duration))
            Refresh()
            OnPropertyChanged(NameOf(PreviewStatus))
        End Set
    End Property

    Public Property CurrentTime As Single
        Get
            ' With no document, or a null timeline, the cursor reads as 0.
            Return If(_document?.Timeline?.CurrentTime, 0)
        End Get
        Set(value As Single)
            ' Seeking is refused while the session has an edit open, so the cursor cannot move
            ' partway through an undoable change.
            If _document Is Nothing OrElse (Session IsNot Nothing AndAlso Session.HasActiveEdit) Then Return
            _animationService.Seek(_document, value)
            OnPropertyChanged(NameOf(CurrentTime))
            OnPropertyChanged(NameOf(PreviewStatus))
        End Set
    End Property

    Public Property Duration As Single
        Get
            ' With no document the panel shows a default length of 10.
            Return If(_document?.Timeline?.Duration, 10)
        End Get
        Set(value As Single)
            ' NaN, infinities, zero or negative lengths, and any change made while previewing are
            ' ignored silently, and the value is left as it was.
            If _document Is Nothing OrElse Not Single.IsFinite(value) OrElse value <= 0 OrElse _document.Timeline.IsPreviewing Then Return
            Using edit = Session?.BeginEdit("Change duration")
                _document.Timeline.Duration = value
                _document.IsDirty = True
                ' The cursor is clamped into the new length: shortening from 10 to 4 with the
                ' cursor at 6 moves it to 4, while a cursor at 2 stays put.
                _document.Timeline.CurrentTime = Math.Min(_document.Timeline.CurrentTime, value)
                edit?.Commit()
            End Using
            OnPropertyChanged(NameOf(Duration))
        End Set
    End Property

    Public Property PlayCommand As ICommand
    Public Property PauseCommand As ICommand
    Public Property StopCommand As ICommand
    Public Property AddKeyframeCommand As ICommand
    Public Property EditBaseCommand As ICommand

    ''' <summary>
    ''' Leaves both playback and preview by setting the timeline flags directly instead of going
    ''' through the animation service; the cursor time is left unchanged.
    ''' </summary>
    Private Sub EditBase()
        If _document Is Nothing Then Return
        _document.Timeline.IsPlaying = False
        _document.Timeline.IsPreviewing = False
        OnPropertyChanged(NameOf(PreviewStatus))
    End Sub

    Private Sub Play()
        If _document Is Nothing OrElse (Session IsNot Nothing AndAlso Session.HasActiveEdit) Then Return
        _animationService.Play(_document)
        OnPropertyChanged(NameOf(PreviewStatus))
    End Sub

    Private Sub Pause()
        If _document Is Nothing Then Return
        _animationService.Pause(_document)
        OnPropertyChanged(NameOf(PreviewStatus))
    End Sub

    Private Sub [Stop]()
        If _document Is Nothing Then Return
        _animationService.Stop(_document)
        OnPropertyChanged(NameOf(CurrentTime))
        OnPropertyChanged(NameOf(PreviewStatus))
    End Sub

    Private Sub AddKeyframe()
        RaiseAddKeyframeRequested()
    End Sub

    Public Event AddKeyframeRequested As EventHandler

    Private Sub RaiseAddKeyframeRequested()
        RaiseEvent AddKeyframeRequested(Me, EventArgs.Empty)
    End Sub

    Public Sub Update(deltaTime As Single)
        ' Only advances while playing, so a paused or stopped timeline ignores frame ticks and
        ' raises no notifications.
        If _document Is Nothing OrElse Not _document.Timeline.IsPlaying Then Return
        _animationService.Update(_document, deltaTime)
        OnPropertyChanged(NameOf(CurrentTime))
        OnPropertyChanged(NameOf(PreviewStatus))
    End Sub
End Class

Partial Public Class TimelineViewModel
    ''' <summary>
    ''' Refresh replaces this collection instead of changing it in place, so bindings follow the
    ''' TimelineTracks notification rather than collection-change events.
    ''' </summary>
    Private _tracks As New ObservableCollection(Of TrackViewModel)
    Private _selectedTrack As TrackViewModel
    Private _selectedKey As KeyframeViewModel
    Private _keyTimeText As String = ""
    Private _keyValueText As String = ""
    Private _keyEasing As EasingType
    Private _keyEditStatus As String = "Select a diamond to edit a key. Values use a decimal point; vectors use X, Y; colors use #RRGGBBAA."

    Public ReadOnly Property TimelineTracks As ObservableCollection(Of TrackViewModel)
        Get
            Return _tracks
        End Get
    End Property

    Public Property SelectedTrack As TrackViewModel
        Get
            Return _selectedTrack
        End Get
        Set(value As TrackViewModel)
            ' An identity check lets SelectKeyframe reassign the current track without wiping the
            ' key selection it is about to extend.
            If value Is _selectedTrack Then Return
            _selectedTrack = value
            SetKeySelection(Enumerable.Empty(Of KeyframeViewModel))
            OnPropertyChanged(NameOf(SelectedTrack))
            ' A binding problem on the new track takes precedence over the general hint.
            KeyEditStatus = If(value?.BindingProblem, "Select a diamond to edit a key. Values: number, X, Y, or #RRGGBBAA.")
            RelayCommand.RequeryAll()
        End Set
    End Property

    Public Property SelectedKey As KeyframeViewModel
        Get
            Return _selectedKey
        End Get
        Private Set(value As KeyframeViewModel)
            ' Loads the draft fields from the key; clearing the selection empties the time and
            ' value text but keeps the last easing.
            _selectedKey = value
            If value IsNot Nothing Then
                ' The round-trip format with the invariant culture writes a decimal point, which
                ' matches what the status hint asks users to type back.
                KeyTimeText = value.Time.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                KeyValueText = AnimationEditingService.FormatValue(value.Key.Value)
                KeyEasing = value.Key.Easing
            Else
                KeyTimeText = ""
                KeyValueText = ""
            End If
            OnPropertyChanged(NameOf(SelectedKey))
            RelayCommand.RequeryAll()
        End Set
    End Property

    Public Property KeyTimeText As String
        Get
            Return _keyTimeText
        End Get
        Set(value As String)
            _keyTimeText = value
            OnPropertyChanged(NameOf(KeyTimeText))
        End Set
    End Property

    Public Property KeyValueText As String
        Get
            Return _keyValueText
        End Get
        Set(value As String)
            _keyValueText = value
            OnPropertyChanged(NameOf(KeyValueText))
        End Set
    End Property

    Public Property KeyEasing As EasingType
        Get
            Return _keyEasing
        End Get
        Set(value As EasingType)
            _keyEasing = value
            OnPropertyChanged(NameOf(KeyEasing))
        End Set
    End Property

    Public Property KeyEditStatus As String
        Get
            Return _keyEditStatus
        End Get
        Private Set(value As String)
            _keyEditStatus = value
            OnPropertyChanged(NameOf(KeyEditStatus))
        End Set
    End Property

    Public ReadOnly Property EasingOptions As Array = [Enum].GetValues(GetType(EasingType))

    Public Sub SelectKeyframe(key As KeyframeViewModel, Optional extend As Boolean = False, Optional range As Boolean = False)
        ' Keys whose track is not in the current collection are ignored; such keys belong to view
        ' models from before the last Refresh.
        If key Is Nothing OrElse Not _tracks.Contains(key.Track) Then
            Return
        End If
        ' A range needs an anchor, and the anchor only counts when it lies on the clicked key's
        ' track; a click on another track starts over.
        Dim anchor = If(_selectedTrack Is key.Track, _selectedKey, Nothing)
        SelectedTrack = key.Track
        If range AndAlso anchor IsNot Nothing Then
            ' Example: anchor at 1.0 and a shift-click at 3.0 select every key with time from 1.0
            ' through 3.0 inclusive, whichever of the two was clicked first.
            Dim first = Math.Min(anchor.Time, key.Time)
            Dim last = Math.Max(anchor.Time, key.Time)
            Dim inclusiveRange = key.Track.Keys.Where(Function(k) k.Time >= first AndAlso k.Time <= last)
            ' With extend as well, the range is added to the existing selection; SetKeySelection
            ' removes any duplicates.
            SetKeySelection(If(extend, _selectedKeys.Concat(inclusiveRange), inclusiveRange), key)
        ElseIf extend Then
            Dim selection As New List(Of KeyframeViewModel)(_selectedKeys)
            ' Remove returns False when the key was not selected, so the same click either adds or
            ' removes it.
            If Not selection.Remove(key) Then selection.Add(key)
            ' When the click removed the key, no primary is passed, so the earliest remaining key
            ' becomes the key being edited.
            SetKeySelection(selection, If(selection.Contains(key), key, Nothing))
        Else
            SetKeySelection({key}, key)
        End If
        KeyEditStatus = If(_selectedTrack.BindingProblem, "Ctrl-click toggles keys; Shift-click selects a range within this channel. Move/stretch/duplicate act on all selected keys.")
    End Sub

    Public Sub CancelKeyDraft()
        ' Assigning the current key to itself reloads the time, value and easing text from the
        ' stored key, which discards typed changes.
        SelectedKey = _selectedKey
        KeyOffsetText = "0"
        KeyStretchText = "1"
        KeyEditStatus = If(_selectedTrack?.BindingProblem, "Draft discarded.")
    End Sub

    Public Sub Refresh()
        ' The selection is captured as node id, property and key times before the rebuild, because
        ' the old view models cannot be matched by reference afterwards.
        Dim selectedNodeId = _selectedTrack?.CoreTrack.TargetNodeId
        Dim selectedProperty = _selectedTrack?.CoreTrack.TargetProperty
        Dim selectedTime = _selectedKey?.Time
        ' Times are matched with exact Single equality, so only keys whose stored time is
        ' unchanged are selected again.
        Dim selectedTimes = _selectedKeys.Select(Function(k) k.Time).ToHashSet()
        _tracks = New ObservableCollection(Of TrackViewModel)(
            If(_document Is Nothing, Enumerable.Empty(Of TrackViewModel),
               _document.Timeline.Tracks.Select(Function(t) New TrackViewModel(t, _document))))
        OnPropertyChanged(NameOf(TimelineTracks))
        ' A new track instance differs from the old one, so this setter first clears the key
        ' selection; the captured times then restore it. With no match, the track selection
        ' becomes Nothing.
        SelectedTrack = _tracks.FirstOrDefault(Function(t) t.CoreTrack.TargetNodeId = selectedNodeId AndAlso
                                                          t.CoreTrack.TargetProperty = selectedProperty)
        If _selectedTrack IsNot Nothing Then
            ' The old primary key is found again by its time; if it is gone, SetKeySelection falls
            ' back to the earliest restored key.
            SetKeySelection(_selectedTrack.Keys.Where(Function(k) selectedTimes.Contains(k.Time)),
                            If(selectedTime.HasValue, _selectedTrack.Keys.FirstOrDefault(Function(k) k.Time = selectedTime.Value), Nothing))
        End If
        RefreshChannelChoices()
    End Sub

    Private Sub ApplyKeyframe()
        ' CanExecute is checked again so that a direct call obeys the same rules as the button.
        If Not ApplyKeyframeCommand.CanExecute(Nothing) Then Return
        Dim time As Single
        Dim value As Object = Nothing
        If Not AnimationEditingService.TryParseTime(KeyTimeText, time) OrElse
           Not AnimationEditingService.TryParseValue(_selectedTrack.CoreTrack.ValueType, KeyValueText, value) Then
            KeyEditStatus = "Enter finite numbers, a vector as X, Y, or a color as #RRGGBB / #RRGGBBAA."
            Return
        End If
        ' Track, key and easing are stored before the edit because Refresh replaces the view
        ' models that hold them.
        Dim track = _selectedTrack.CoreTrack
        Dim originalKey = _selectedKey.Key
        Dim easing = KeyEasing
        Try
            ' When there is no session, edit is Nothing, Using skips disposal and the change is
            ' applied without an undo step.
            Using edit = Session?.BeginEdit("Edit keyframe")
                AnimationEditingService.UpdateKeyframe(_document, track, originalKey, time, value, easing)
                edit?.Commit()
            End Using
            Refresh()
            ' The track is found again by reference to its core track, which stays valid only if
            ' the update keeps that core object in the timeline.
            SelectedTrack = _tracks.FirstOrDefault(Function(t) t.CoreTrack Is track)
            ' The updated key is found at its new time; if the track is gone, the selection is
            ' cleared instead of failing.
            SetKeySelection(If(_selectedTrack?.Keys.Where(Function(k) k.Time = time), Enumerable.Empty(Of KeyframeViewModel)()), Nothing)
            KeyEditStatus = "Key updated. Easing controls the interval after this key."
        Catch ex As Exception
            ' Errors from the service are shown as the status text rather than passed on to the
            ' caller.
            KeyEditStatus = ex.Message
        End Try
    End Sub

    Private Sub DeleteKeyframe()
        If Not DeleteKeyframeCommand.CanExecute(Nothing) Then Return
        Dim track = _selectedTrack.CoreTrack
        ' The core keys are copied into an array so that the deletion does not depend on the
        ' selection list that Refresh replaces.
        Dim keys = _selectedKeys.Select(Function(k) k.Key).ToArray()
        Try
            ' The undo label is singular or plural depending on how many keys are deleted.
            Using edit = Session?.BeginEdit(If(keys.Length = 1, "Delete keyframe", "Delete keyframes"))
                AnimationEditingService.DeleteKeyframes(_document, track, keys)
                edit?.Commit()
            End Using
            ' Refresh restores the selection by the old times, so deleted keys no longer match and
            ' do not come back as selected.
            Refresh()
            KeyEditStatus = "Selected keys deleted. Empty channels are removed."
        Catch ex As Exception
            KeyEditStatus = ex.Message
        End Try
    End Sub

    Private Sub DeleteTrack()
        If Not DeleteTrackCommand.CanExecute(Nothing) Then Return
        Dim track = _selectedTrack.CoreTrack
        Try
            Using edit = Session?.BeginEdit("Delete animation channel")
                AnimationEditingService.DeleteTrack(_document, track)
                edit?.Commit()
            End Using
            Refresh()
            KeyEditStatus = "Channel deleted."
        Catch ex As Exception
            KeyEditStatus = ex.Message
        End Try
    End Sub
End Class

Partial Public Class TimelineViewModel
    ''' <summary>
    ''' Holds the multi-selection sorted by time; SetKeySelection replaces it as a whole and keeps
    ''' each key's IsSelected flag in step with it.
    ''' </summary>
    Private _selectedKeys As New List(Of KeyframeViewModel)
    ''' <summary>
    ''' Survives changes to the selection and to the document, so keys copied from one channel can
    ''' be pasted later into another matching one.
    ''' </summary>
    Private _keyClipboard As AnimationKeyClipboard
    Private _keyOffsetText As String = "1"
    Private _keyStretchText As String = "1"

    Public Property SelectAllKeysCommand As ICommand
    Public Property CopyKeysCommand As ICommand
    Public Property PasteKeysCommand As ICommand
    Public Property MoveKeysCommand As ICommand
    Public Property DuplicateKeysCommand As ICommand

    Public ReadOnly Property SelectedKeyCount As Integer
        Get
            Return _selectedKeys.Count
        End Get
    End Property

    Public ReadOnly Property HasSingleKey As Boolean
        Get
            Return SelectedKeyCount = 1
        End Get
    End Property

    Public Property KeyOffsetText As String
        Get
            Return _keyOffsetText
        End Get
        Set(value As String)
            _keyOffsetText = value
            OnPropertyChanged(NameOf(KeyOffsetText))
        End Set
    End Property

    Public Property KeyStretchText As String
        Get
            Return _keyStretchText
        End Get
        Set(value As String)
            _keyStretchText = value
            OnPropertyChanged(NameOf(KeyStretchText))
        End Set
    End Property

    Private Sub InitializeBatchKeyCommands()
        ' Select-all needs a selected track with at least one key; copying needs a document and at
        ' least one selected key.
        SelectAllKeysCommand = New RelayCommand(AddressOf SelectAllKeys, Function() _selectedTrack IsNot Nothing AndAlso _selectedTrack.Keys.Count > 0)
        CopyKeysCommand = New RelayCommand(AddressOf CopyKeys, Function() SelectedKeyCount > 0 AndAlso _document IsNot Nothing)
        PasteKeysCommand = New RelayCommand(AddressOf PasteKeys, AddressOf CanPasteKeys)
        MoveKeysCommand = New RelayCommand(Sub() RetimeKeys(False), AddressOf CanRetimeKeys)
        DuplicateKeysCommand = New RelayCommand(Sub() RetimeKeys(True), AddressOf CanRetimeKeys)
    End Sub
    Private Sub SelectAllKeys()
        If Not SelectAllKeysCommand.CanExecute(Nothing) Then Return
        SetKeySelection(_selectedTrack.Keys)
        KeyEditStatus = If(_selectedTrack.BindingProblem, "All keys in this channel selected. Move/stretch/duplicate act on the selection.")
    End Sub
    Private Function CanRetimeKeys() As Boolean
        ' Moving and duplicating are refused on a track that reports a binding problem, even
        ' though the keys can still be selected.
        Return CanEditKeys AndAlso SelectedKeyCount > 0 AndAlso _selectedTrack.BindingProblem Is Nothing
    End Function
    Private Function CanPasteKeys() As Boolean
        ' Nothing can be pasted without an editable state and a clipboard.
        If Not CanEditKeys OrElse _keyClipboard Is Nothing Then
            Return False
        ElseIf _selectedTrack Is Nothing Then
            ' With no track selected, the paste goes back to the node the keys were copied from,
            ' so that node must still be in the document.
            Return _document.FindNode(_keyClipboard.SourceNodeId) IsNot Nothing
        Else
            ' With a track selected, it must be free of binding problems and must match the
            ' clipboard's property id and the exact same value Type object.
            Return _selectedTrack.BindingProblem Is Nothing AndAlso
                _selectedTrack.CoreTrack.TargetProperty = _keyClipboard.PropertyId AndAlso
                _selectedTrack.CoreTrack.ValueType Is _keyClipboard.ValueType
        End If
    End Function
    Private Sub SetKeySelection(keys As IEnumerable(Of KeyframeViewModel), Optional primary As KeyframeViewModel = Nothing)
        ' Distinct drops keys listed twice, for example when a range overlaps the existing
        ' selection, and the result is sorted by time.
        Dim ordered = keys.Distinct().OrderBy(Function(k) k.Time).ToList()
        ' The old keys are cleared before the new ones are flagged, so a key in both lists ends up
        ' selected.
        For Each key In _selectedKeys
            key.IsSelected = False
        Next
        _selectedKeys = ordered
        For Each key In _selectedKeys
            key.IsSelected = True
        Next
        ' The primary key is used only if it is part of the new selection; otherwise the earliest
        ' key is used, or Nothing when the selection is empty.
        SelectedKey = If(primary IsNot Nothing AndAlso _selectedKeys.Contains(primary), primary, _selectedKeys.FirstOrDefault())
        OnPropertyChanged(NameOf(SelectedKeyCount))
        OnPropertyChanged(NameOf(HasSingleKey))
        ' Selection count changes what many commands may do, so every command queries again.
        RelayCommand.RequeryAll()
    End Sub
    Private Sub CopyKeys()
        If Not CopyKeysCommand.CanExecute(Nothing) Then Return
        Try
            _keyClipboard = AnimationEditingService.CopyKeyframes(_document, _selectedTrack.CoreTrack, _selectedKeys.Select(Function(k) k.Key))
            ' The message uses the count of selected keys at the moment of copying.
            KeyEditStatus = SelectedKeyCount.ToString() & " keys copied. Paste at the cursor into a matching channel; spacing and easing are preserved."
            RelayCommand.RequeryAll()
        Catch ex As Exception
            KeyEditStatus = ex.Message
        End Try
    End Sub
    Private Sub PasteKeys()
        If Not PasteKeysCommand.CanExecute(Nothing) Then Return
        ' With no selected track, the node and property stored in the clipboard are used as the
        ' target.
        Dim nodeId = If(_selectedTrack?.CoreTrack.TargetNodeId, _keyClipboard.SourceNodeId)
        Dim propertyId = If(_selectedTrack?.CoreTrack.TargetProperty, _keyClipboard.PropertyId)
        ' Keys are pasted at the playhead, so moving the cursor first chooses where they land.
        Dim time = CurrentTime
        Try
            Dim result As AnimationKeyEditResult
            Using edit = Session?.BeginEdit("Paste keyframes")
                result = AnimationEditingService.PasteKeyframes(_document, nodeId, propertyId, _keyClipboard, time)
                edit?.Commit()
            End Using
            ' The pasted keys are selected by the times the service reports, not by the previous
            ' selection.
            SelectBatchResult(result)
            KeyEditStatus = "Pasted keys selected. Existing keys are preserved."
        Catch ex As Exception
            KeyEditStatus = ex.Message
        End Try
    End Sub
    Private Sub RetimeKeys(duplicate As Boolean)
        If Not CanRetimeKeys() Then Return
        Dim offset As Single, stretch As Single
        ' Offset and stretch both use the time parser; the offset may be negative or zero, but a
        ' stretch of zero or less is rejected.
        If Not AnimationEditingService.TryParseTime(KeyOffsetText, offset) OrElse Not AnimationEditingService.TryParseTime(KeyStretchText, stretch) OrElse stretch <= 0 Then
            KeyEditStatus = "Enter a finite offset and a stretch greater than zero. Stretch is anchored at the earliest selected key."
            Return
        End If
        Dim track = _selectedTrack.CoreTrack
        Dim keys = _selectedKeys.Select(Function(k) k.Key).ToArray()
        Try
            Dim result As AnimationKeyEditResult
            ' One undoable step covers the whole batch, so a multi-key move or duplicate is undone
            ' in one step.
            Using edit = Session?.BeginEdit(If(duplicate, "Duplicate keyframes", "Retime keyframes"))
                ' The duplicate flag chooses between moving the selected keys and adding retimed
                ' copies, using the same offset and stretch.
                result = AnimationEditingService.RetimeKeyframes(_document, track, keys, offset, stretch, duplicate)
                edit?.Commit()
            End Using
            SelectBatchResult(result)
            KeyEditStatus = If(duplicate, "Duplicated keys selected.", "Selected keys moved/stretched. Other keys retain their times.")
        Catch ex As Exception
            KeyEditStatus = ex.Message
        End Try
    End Sub
    Private Sub SelectBatchResult(result As AnimationKeyEditResult)
        ' Refresh first restores the old selection; the track and key assignments below then
        ' replace it with what the service reports.
        Refresh()
        ' Matching by core track reference lets the result pick a track different from the one
        ' that was selected, as happens after a paste into a new channel.
        SelectedTrack = _tracks.FirstOrDefault(Function(t) t.CoreTrack Is result.Track)
        If _selectedTrack IsNot Nothing Then
            Dim times = result.SelectedTimes.ToHashSet()
            ' No primary is passed, so the earliest key of the result becomes the one shown in the
            ' draft fields.
            SetKeySelection(_selectedTrack.Keys.Where(Function(k) times.Contains(k.Time)))
        End If
    End Sub
End Class

Partial Public Class TimelineViewModel
    Private _availableChannels As New ObservableCollection(Of AnimationProperty)
    Private _selectedChannel As AnimationProperty
    Private _channelCaptureResult As String
    ''' <summary>
    ''' Starts as an empty array, so the first refresh with no selected artwork takes the early exit
    ''' and leaves the channel list empty.
    ''' </summary>
    Private _channelTargets As SdfNode() = {}

    Public Property CaptureChannelCommand As ICommand

    Private Sub InitializeChannelCommands()
        CaptureChannelCommand = New RelayCommand(AddressOf CaptureChannel, AddressOf CanCaptureChannel)
    End Sub

    Public ReadOnly Property AvailableChannels As ObservableCollection(Of AnimationProperty)
        Get
            Return _availableChannels
        End Get
    End Property

    Public Property SelectedChannel As AnimationProperty
        Get
            Return _selectedChannel
        End Get
        Set(value As AnimationProperty)
            ' Any stored capture result is dropped because it described the previous channel.
            _selectedChannel = value
            _channelCaptureResult = Nothing
            OnPropertyChanged(NameOf(SelectedChannel))
            OnPropertyChanged(NameOf(ChannelCaptureHint))
            RelayCommand.RequeryAll()
        End Set
    End Property

    Public ReadOnly Property ChannelTargetSummary As String
        Get
            ' A missing document is treated like an empty selection.
            Dim targets = If(_document?.GetSelectedNodes().ToArray(), New SdfNode() {})
            If targets.Length = 0 Then Return "Select artwork"
            ' An unnamed or blank-named single object is shown with the word Shape.
            If targets.Length = 1 Then Return "Target: " & If(String.IsNullOrWhiteSpace(targets(0).Name), "Shape", targets(0).Name)
            Return targets.Length.ToString() & " objects selected"
        End Get
    End Property

    Public ReadOnly Property ChannelCaptureHint As String
        Get
            ' The checks run in priority order: no artwork, playback running, no channel chosen, a
            ' problem reported by the editing service, and then the stored result or the default
            ' guidance for preview or base mode.
            If _document Is Nothing OrElse Not _document.GetSelectedNodes().Any() Then
                Return "Select artwork in Edit base to add animation channels."
            End If
            If _document.Timeline.IsPlaying Then Return "Pause playback to capture a channel."
            If _selectedChannel Is Nothing Then Return "Choose a channel supported by every selected shape."
            Dim problem = AnimationEditingService.GetChannelCaptureProblem(_document, CaptureTargetIds(), _selectedChannel.Id)
            If problem IsNot Nothing Then Return problem
            ' A stored capture result, once reported, replaces the default guidance until
            ' something clears it.
            Return If(_channelCaptureResult,
                      If(_document.Timeline.IsPreviewing,
                         "Capture samples the paused preview at the cursor. Base artwork stays unchanged.",
                         "Capture records authored base values at the cursor. Existing keys at that time are replaced."))
        End Get
    End Property

    Private Function CaptureTargetIds() As Guid()
        Return If(_document?.GetSelectedNodes().Select(Function(n) n.Id).ToArray(), New Guid() {})
    End Function

    Private Function CanCaptureChannel() As Boolean
        ' Uses the same problem check as the hint, so the button is enabled exactly when the hint
        ' shows no problem and key editing is otherwise allowed.
        Return CanEditKeys AndAlso _selectedChannel IsNot Nothing AndAlso
            AnimationEditingService.GetChannelCaptureProblem(_document, CaptureTargetIds(), _selectedChannel.Id) Is Nothing
    End Function

    Public Sub RefreshChannelChoices()
        Dim targets = If(_document?.GetSelectedNodes().ToArray(), New SdfNode() {})
        ' The stored result is cleared first, so even an unchanged selection drops an old capture
        ' message.
        _channelCaptureResult = Nothing
        ' SequenceEqual compares the nodes in order with default equality; when the selection is
        ' the same, only the texts are refreshed and the chosen channel is kept.
        If targets.SequenceEqual(_channelTargets) Then
            OnPropertyChanged(NameOf(ChannelCaptureHint))
            OnPropertyChanged(NameOf(ChannelTargetSummary))
            Return
        End If
        _channelTargets = targets
        Dim previous = _selectedChannel?.Id
        ' The Length check is needed because All on an empty array returns True, which would
        ' otherwise offer every property when nothing is selected.
        Dim choices = AnimationProperties.All.Where(Function(p) targets.Length > 0 AndAlso targets.All(AddressOf p.Supports)).OrderBy(Function(p) p.DisplayName)
        _availableChannels = New ObservableCollection(Of AnimationProperty)(choices)
        OnPropertyChanged(NameOf(AvailableChannels))
        ' Example: if the previous channel is still supported it stays selected; if not, Position
        ' is chosen when offered, then the first by display name, and Nothing when the list is
        ' empty.
        Dim preferred = If(_availableChannels.FirstOrDefault(Function(p) p.Id = previous),
                           If(_availableChannels.FirstOrDefault(Function(p) p.Id = "Position"), _availableChannels.FirstOrDefault()))
        SelectedChannel = preferred
        OnPropertyChanged(NameOf(ChannelTargetSummary))
    End Sub

    ''' <summary>
    ''' Stores a message that overrides the default capture hint until the selection, channel or
    ''' preview state changes.
    ''' </summary>
    Public Sub ReportChannelCaptureStatus(message As String)
        _channelCaptureResult = message
        OnPropertyChanged(NameOf(ChannelCaptureHint))
        RelayCommand.RequeryAll()
    End Sub

    Private Sub CaptureChannel()
        If Not CanCaptureChannel() Then Return
        Dim targets = CaptureTargetIds()
        Dim propertyId = _selectedChannel.Id
        Dim time = CurrentTime
        ' The preview flag is read once so that the capture call and the final message agree on
        ' which values were sampled.
        Dim previewing = _document.Timeline.IsPreviewing
        Try
            Dim result As IReadOnlyList(Of AnimationKeyEditResult)
            Using edit = Session?.BeginEdit("Capture animation channel")
                ' Returns one result per captured object; only the first result decides which
                ' track and keys end up selected.
                result = AnimationEditingService.CaptureChannel(_document, targets, propertyId, time, previewing)
                edit?.Commit()
            End Using
            ' SelectBatchResult runs Refresh, which clears the stored capture result through
            ' RefreshChannelChoices, so the status must be reported after it.
            If result.Count > 0 Then SelectBatchResult(result(0))
            ReportChannelCaptureStatus("Captured " & If(previewing, "preview", "base") & " values for " &
                                       result.Count.ToString() & If(result.Count = 1, " object.", " objects.") &
                                       " Existing outgoing easing is retained.")
        Catch ex As Exception
            ' Failures are reported through the capture hint instead of the key status line.
            ReportChannelCaptureStatus(ex.Message)
        End Try
    End Sub
End Class

Partial Public Class TimelineViewModel
    Public Property SelectKeyframeCommand As ICommand
    Public Property ApplyKeyframeCommand As ICommand
    Public Property DeleteKeyframeCommand As ICommand
    Public Property DeleteTrackCommand As ICommand

    Private ReadOnly Property CanEditKeys As Boolean
        Get
            ' Key editing needs a document, playback stopped and no open session edit; preview
            ' alone does not block it, unlike CanEditBaseValues.
            Return _document IsNot Nothing AndAlso Not _document.Timeline.IsPlaying AndAlso (Session Is Nothing OrElse Not Session.HasActiveEdit)
        End Get
    End Property
    Private Sub InitializeKeyframeCommands()
        SelectKeyframeCommand = New KeySelectionCommand(Sub(key)
                                                            ' The modifier-aware path is taken only when WPF is
                                                            ' loaded; otherwise a click is a plain single
                                                            ' selection.
                                                            If RelayCommand.WpfLoaded() Then SelectKeyframeWithModifiers(key) Else SelectKeyframe(key)
                                                        End Sub)
        ' Applying a draft needs exactly one selected key on a track without a binding problem.
        ApplyKeyframeCommand = New RelayCommand(AddressOf ApplyKeyframe, Function() CanEditKeys AndAlso SelectedKeyCount = 1 AndAlso _selectedTrack.BindingProblem Is Nothing)
        DeleteKeyframeCommand = New RelayCommand(AddressOf DeleteKeyframe, Function() CanEditKeys AndAlso SelectedKeyCount > 0)
        ' Deleting a channel needs only a selected track and editable state; a binding problem
        ' does not block it.
        DeleteTrackCommand = New RelayCommand(AddressOf DeleteTrack, Function() CanEditKeys AndAlso _selectedTrack IsNot Nothing)
        InitializeBatchKeyCommands()
    End Sub

    ' Kept apart so that a host without WPF (the tests) never compiles the keyboard read.
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub SelectKeyframeWithModifiers(key As KeyframeViewModel)
        ' Ctrl toggles the clicked key and Shift selects a range; with both held, the range is
        ' added to the existing selection.
        SelectKeyframe(key,
                       (Keyboard.Modifiers And ModifierKeys.Control) <> 0,
                       (Keyboard.Modifiers And ModifierKeys.Shift) <> 0)
    End Sub
End Class
End Namespace
