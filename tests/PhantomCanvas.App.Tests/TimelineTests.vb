Imports Xunit
Imports Phantom_Canvas.ViewModels
Imports PhantomCanvas.Core.Animation
Imports PhantomCanvas.Core.Effects

' The timeline panel driven as TimelineControl.xaml binds it, and a layer-effect card as
' MainWindow.xaml binds it, through the window's ModularMainViewModel.
Public Class TimelineTests
    ''' <summary>
    ''' xUnit builds a new TimelineTests for each Fact, so every test starts from an empty document;
    ''' _tl is read once from that view model.
    ''' </summary>
    Private ReadOnly _vm As New ModularMainViewModel()
    Private ReadOnly _tl As TimelineViewModel = _vm.TimelineViewModel

    ' A selected circle with a Rotation channel: 90 at 0 s easing in, and the base 0 at 4 s.
    Private Sub MakeTwoKeys()
        _vm.AddCircleCommand.Execute(Nothing)
        ' The circle is the only node, so selecting it makes the timeline's channel list refer to
        ' it.
        _vm.SelectNode(_vm.ActiveLayer.Nodes(0).Id)
        ' First throws if no channel has the Id "Rotation", which makes the test fail before any
        ' key is made.
        _tl.SelectedChannel = _tl.AvailableChannels.First(Function(p) p.Id = "Rotation")
        ' Capture fills the key editor from the channel first, and the value and easing are then
        ' overwritten; Apply writes the key at the cursor, which is still 0.
        _tl.CaptureChannelCommand.Execute(Nothing)
        _tl.KeyValueText = "90"
        _tl.KeyEasing = EasingType.EaseInQuad
        _tl.ApplyKeyframeCommand.Execute(Nothing)
        ' Moving the cursor off 0 enters preview, and Edit base leaves it with the cursor kept at
        ' 4, so AddKeyframe records the base rotation with Hold easing.
        _tl.CurrentTime = 4
        _tl.EditBaseCommand.Execute(Nothing)
        _tl.AddKeyframeCommand.Execute(Nothing)
    End Sub

    Private Function Keys() As String()
        ' The track's keys as Description strings in the track's order, which is the form the
        ' asserts compare.
        Return _tl.SelectedTrack.Keys.Select(Function(k) k.Description).ToArray()
    End Function

    <Fact>
    Public Sub CaptureApplyAndAddKeyframeBuildTheChannel()
        MakeTwoKeys()
        ' Each description reads time, value and easing; the applied key keeps EaseInQuad, and the
        ' added key gets Hold.
        Assert.Equal({"0 s · 90 · EaseInQuad", "4 s · 0 · Hold"}, Keys())
    End Sub

    <Fact>
    Public Sub MoveAndStretchRetimeTheSelectedKeys()
        MakeTwoKeys()
        _tl.SelectAllKeysCommand.Execute(Nothing)
        _tl.KeyOffsetText = "1"
        _tl.KeyStretchText = "2"
        ' Each selected time becomes t × 2 + 1: 0 goes to 1 and 4 goes to 9, so the stretch
        ' applies about time 0 before the offset.
        _tl.MoveKeysCommand.Execute(Nothing)
        Assert.Equal({"1 s · 90 · EaseInQuad", "9 s · 0 · Hold"}, Keys())
    End Sub

    <Fact>
    Public Sub CopyAndPasteTheClickedKeyAtTheCursor()
        MakeTwoKeys()
        ' Clicking the second key makes it the only selection, so only the 4 s key is copied;
        ' pasting at 6 adds a copy and keeps the original.
        _tl.SelectKeyframeCommand.Execute(_tl.SelectedTrack.Keys(1))
        _tl.CopyKeysCommand.Execute(Nothing)
        _tl.CurrentTime = 6
        _tl.PasteKeysCommand.Execute(Nothing)
        Assert.Equal({"0 s · 90 · EaseInQuad", "4 s · 0 · Hold", "6 s · 0 · Hold"}, Keys())
        Assert.Equal("6", _tl.KeyTimeText)
    End Sub

    <Fact>
    Public Sub PlayToBetweenKeysShowsTheEasedValue()
        MakeTwoKeys()
        ' Stop rewinds the cursor from 4 to 0 before Play, so UpdateAnimation(2) lands half way
        ' between the keys.
        _tl.StopCommand.Execute(Nothing)
        _tl.PlayCommand.Execute(Nothing)
        _vm.UpdateAnimation(2)
        _tl.PauseCommand.Execute(Nothing)
        ' Capture in a paused preview samples the animated value at the cursor.
        _tl.CaptureChannelCommand.Execute(Nothing)
        Assert.Equal("2", _tl.KeyTimeText)
        ' Half way with ease-in: 90 + (0 - 90) * 0.5² = 67.5.
        Assert.Equal("67.5", _tl.KeyValueText)
        ' The node's own Rotation stays at its base 0; the eased value is shown only in the
        ' preview.
        Assert.Equal(0F, _vm.ActiveLayer.Nodes(0).Rotation)
    End Sub

    <Fact>
    Public Sub EditBaseLeavesPreviewAndStopRewinds()
        MakeTwoKeys()
        _tl.PlayCommand.Execute(Nothing)
        ' Playing from 4 s for one second puts the cursor at 5 s, and while the preview is shown
        ' content edits are refused.
        _vm.UpdateAnimation(1)
        Assert.False(_vm.CanEditContent)
        _tl.EditBaseCommand.Execute(Nothing)
        Assert.True(_vm.CanEditContent)
        ' Edit base stops playback and keeps the cursor at 5, so a further update does not move
        ' it.
        Assert.Equal(5F, _tl.CurrentTime)
        _vm.UpdateAnimation(1)
        Assert.Equal(5F, _tl.CurrentTime)
        _tl.PlayCommand.Execute(Nothing)
        ' Play then Stop rewinds to 0, and the status returns to base editing.
        _tl.StopCommand.Execute(Nothing)
        Assert.Equal(0F, _tl.CurrentTime)
        Assert.Equal("Editing base values", _tl.PreviewStatus)
    End Sub

    <Fact>
    Public Sub ColorOverlayCardChangesLayerAndFrame()
        _vm.AddCircleCommand.Execute(Nothing)
        ' The viewport is sized before rendering, and both buffers hold exactly W × H pixels.
        _vm.ViewportWidth = W
        _vm.ViewportHeight = H
        Dim before(W * H - 1) As UInteger
        _vm.RenderCurrentDocumentInto(before)
        ' Turning the card on adds one ColorOverlayEffect to the active layer, and the next render
        ' differs from the first.
        _vm.ColorOverlayEnabled = True
        Assert.IsType(Of ColorOverlayEffect)(_vm.ActiveLayer.Effects.Single())
        Dim after(W * H - 1) As UInteger
        _vm.RenderCurrentDocumentInto(after)
        Assert.NotEqual(before, after)
    End Sub
End Class
