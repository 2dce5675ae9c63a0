/*
 * Tests keyframe animation: how each easing shapes a value, how vectors and colours interpolate,
 * playback with and without looping, keys captured from a shape's current state, and copying,
 * pasting, retiming and deleting keys. Evaluate is expected to return an animated copy and to
 * leave the document's own nodes unchanged. The last test checks that invalid keys are refused and
 * that a refused call adds nothing.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class AnimationTests
{
    private static (Document Doc, CircleNode Circle) Scene()
    {
        var doc = new Document();
        var circle = new CircleNode();
        doc.Layers[0].AddNode(circle);
        return (doc, circle);
    }

    [Theory]
    [InlineData(EasingType.Linear, 25f)]
    [InlineData(EasingType.EaseInQuad, 6.25f)]
    [InlineData(EasingType.EaseOutQuad, 43.75f)]
    [InlineData(EasingType.EaseInOutQuad, 12.5f)]
    [InlineData(EasingType.Hold, 0f)]
    public void Each_easing_shapes_the_value_between_two_keys(EasingType easing, float expected)
    {
        var (doc, circle) = Scene();
        var animation = new AnimationService();
        animation.AddKeyframe(doc, circle.Id, "Rotation", 0f, 0f, easing);
        animation.AddKeyframe(doc, circle.Id, "Rotation", 2f, 100f);

        // At time 0.5 in the 0..2 segment the progress p is 0.25. Linear gives 25, p² gives 6.25,
        // 1 - (1 - p)² gives 43.75, and 2p² in the first half gives 12.5, while Hold keeps the
        // first value, 0. The easing set on the first key shapes the segment after it.
        Assert.Equal(expected, animation.Evaluate(doc, 0.5f).FindNode(circle.Id)!.Rotation, 3);
        Assert.Equal(100f, animation.Evaluate(doc, 2f).FindNode(circle.Id)!.Rotation);
        // Evaluating leaves the circle itself at its unanimated rotation.
        Assert.Equal(0f, circle.Rotation);
    }

    [Fact]
    public void Vectors_and_colours_interpolate_and_values_hold_outside_the_keys()
    {
        var (doc, circle) = Scene();
        var animation = new AnimationService();
        animation.AddKeyframe(doc, circle.Id, "Position", 1f, new Vec2(0, 0));
        animation.AddKeyframe(doc, circle.Id, "Position", 2f, new Vec2(10, 20));
        animation.AddKeyframe(doc, circle.Id, "FillColor", 1f, new ColorRgba(0, 0, 0, 255));
        animation.AddKeyframe(doc, circle.Id, "FillColor", 2f, new ColorRgba(255, 100, 0, 255));

        var mid = animation.Evaluate(doc, 1.5f).FindNode(circle.Id)!;
        Assert.Equal(new Vec2(5, 10), mid.Position);
        // Halfway between the keys, red 127.5 is expected to round to 128.
        Assert.Equal(new ColorRgba(128, 50, 0, 255), mid.FillColor);
        // Before the first key and after the last one, the nearest key's value holds.
        Assert.Equal(new Vec2(0, 0), animation.Evaluate(doc, 0f).FindNode(circle.Id)!.Position);
        Assert.Equal(new Vec2(10, 20), animation.Evaluate(doc, 9f).FindNode(circle.Id)!.Position);
    }

    [Fact]
    public void Playback_advances_loops_and_stops_at_the_end_without_loop()
    {
        var (doc, _) = Scene();
        var animation = new AnimationService();
        doc.Timeline.Duration = 2f;

        animation.Play(doc);
        animation.Update(doc, 1.5f);
        animation.Update(doc, 1f);
        // With a duration of 2, 1.5 + 1 = 2.5 wraps to 0.5, so looping is on by default.
        Assert.Equal(0.5f, doc.Timeline.CurrentTime, 3);
        Assert.True(doc.Timeline.IsPlaying);

        doc.Timeline.Loop = false;
        animation.Update(doc, 5f);
        // Without looping, 0.5 + 5 clamps to the duration and playback stops.
        Assert.Equal(2f, doc.Timeline.CurrentTime);
        Assert.False(doc.Timeline.IsPlaying);

        animation.Stop(doc);
        Assert.Equal(0f, doc.Timeline.CurrentTime);
        Assert.False(doc.Timeline.IsPreviewing);
    }

    [Fact]
    public void Capture_keys_the_default_channels_with_hold_and_reuses_their_tracks()
    {
        var (doc, circle) = Scene();
        var animation = new AnimationService();
        circle.Radius = 30;

        animation.CaptureKeyframes(doc, [circle.Id], 0f);
        circle.Radius = 60;
        animation.CaptureKeyframes(doc, [circle.Id], 1f);

        // A circle gets five channels keyed, and the second capture adds its keys to the same five
        // tracks rather than creating new ones.
        Assert.Equal(["Opacity", "Position", "Radius", "Rotation", "Scale"],
            doc.Timeline.Tracks.Select(t => t.TargetProperty).Order());
        var radius = doc.Timeline.Tracks.Single(t => t.TargetProperty == "Radius").GetKeyframes();
        Assert.Equal([30f, 60f], radius.Select(k => (float)k.Value));
        Assert.All(radius, k => Assert.Equal(EasingType.Hold, k.Easing));
        // Hold keeps 30 until the key at 1, so time 0.9 still shows 30.
        Assert.Equal(30f, ((CircleNode)animation.Evaluate(doc, 0.9f).FindNode(circle.Id)!).Radius);
    }

    [Fact]
    public void Keys_copy_paste_and_retime_keeping_spacing_and_refuse_collisions()
    {
        var (doc, circle) = Scene();
        var other = new CircleNode();
        doc.Layers[0].AddNode(other);
        var animation = new AnimationService();
        animation.AddKeyframe(doc, circle.Id, "Rotation", 1f, 10f, EasingType.EaseInQuad);
        animation.AddKeyframe(doc, circle.Id, "Rotation", 3f, 30f);
        var track = doc.Timeline.Tracks[0];

        var clipboard = AnimationEditingService.CopyKeyframes(doc, track, track.GetKeyframes());
        var pasted = AnimationEditingService.PasteKeyframes(doc, other.Id, "Rotation", clipboard, 5f);
        // Keys at 1 and 3 pasted at 5 keep their spacing of 2, and the first key brings its easing
        // with it.
        Assert.Equal([5f, 7f], pasted.SelectedTimes);
        Assert.Equal(EasingType.EaseInQuad, pasted.Track.GetKeyframes()[0].Easing);
        Assert.Equal(other.Id, pasted.Track.TargetNodeId);

        var retimed = AnimationEditingService.RetimeKeyframes(doc, track, [track.GetKeyframes()[0]], 0.5f);
        Assert.Equal([1.5f], retimed.SelectedTimes);

        var keys = track.GetKeyframes();
        // Moving the key now at 1.5 by another 1.5 would land it on the key at 3, so the call
        // throws and the track stays as it was.
        Assert.Throws<ArgumentException>(() => AnimationEditingService.RetimeKeyframes(doc, track, [keys[0]], 1.5f));
        Assert.Equal(keys, track.GetKeyframes());
        // Pasting at 9 would put the keys at 9 and 11, which is expected to be refused as out of
        // range.
        Assert.Throws<ArgumentOutOfRangeException>(() => AnimationEditingService.PasteKeyframes(doc, other.Id, "Rotation", clipboard, 9f));

        AnimationEditingService.DeleteKeyframes(doc, track, track.GetKeyframes());
        // Deleting every key on a track removes the track itself.
        Assert.DoesNotContain(track, doc.Timeline.Tracks);
    }

    [Fact]
    public void Keys_are_refused_for_channels_the_shape_lacks_wrong_types_and_non_finite_values()
    {
        var (doc, circle) = Scene();
        var rect = new RectNode();
        doc.Layers[0].AddNode(rect);
        var animation = new AnimationService();
        animation.AddKeyframe(doc, circle.Id, "Rotation", 0f, 10f);

        // A rect has no Radius channel. The calls after it pass a Vec2 to a float channel, a NaN
        // value, a negative time, and an id that matches no node.
        Assert.Throws<ArgumentException>(() => animation.AddKeyframe(doc, rect.Id, "Radius", 0f, 5f));
        Assert.Throws<ArgumentException>(() => animation.AddKeyframe(doc, circle.Id, "Rotation", 1f, new Vec2(1, 1)));
        Assert.Throws<ArgumentException>(() => animation.AddKeyframe(doc, circle.Id, "Rotation", 1f, float.NaN));
        Assert.Throws<ArgumentOutOfRangeException>(() => animation.AddKeyframe(doc, circle.Id, "Rotation", -1f, 1f));
        Assert.Throws<ArgumentException>(() => animation.AddKeyframe(doc, Guid.NewGuid(), "Rotation", 0f, 1f));
        // Only the first key remains, so none of the refused calls changed the track.
        Assert.Single(doc.Timeline.Tracks[0].GetKeyframes());
    }
}
