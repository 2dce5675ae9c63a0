/*
 * Tests ObjectLayoutService aligning and distributing the selected shapes by their world bounds,
 * and GetSelectionProblem, which reports why a selection cannot be arranged. Rect adds a 10-high
 * rectangle of the given width, centred on its position, to a layer.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class ObjectLayoutServiceTests
{
    private static RectNode Rect(Layer layer, float x, float y, float width)
    {
        var rect = new RectNode { Position = new Vec2(x, y), Size = new Vec2(width, 10) };
        layer.AddNode(rect);
        return rect;
    }

    [Fact]
    public void Align_moves_shapes_by_their_world_bounds_whatever_layer_frame_holds_them()
    {
        var doc = new Document();
        var turned = doc.AddLayer("Turned");
        // A layer turned 180° maps local (x, y) to world (−x, −y), which is how b's centre reaches
        // (100, 50).
        turned.Rotation = 180;
        var a = Rect(doc.Layers[0], 0, 0, 20);
        var b = Rect(turned, -100, -50, 40);          // world centre (100, 50), left edge 80
        doc.SelectNode(a.Id, false);
        doc.SelectNode(b.Id, true);

        // Left alignment uses the leftmost world edge, a's at −10. b's world centre therefore
        // moves to x = 10, which is local x = −10 in the turned layer. Align returns false when
        // nothing would move, so repeating it returns false.
        Assert.True(ObjectLayoutService.Align(doc, ObjectAlignment.Left));
        Assert.Equal(new Vec2(0, 0), a.Position);
        Assert.Equal(-10f, b.Position.X, 3);           // world left edge now -10
        Assert.Equal(-50f, b.Position.Y, 3);
        Assert.False(ObjectLayoutService.Align(doc, ObjectAlignment.Left));

        // A height of 600 at zoom 2 spans 300 world units. a, which is 10 high, is set with its
        // bottom edge on the view's bottom, so its centre lands 5 above it.
        doc.RenderCamera = new Camera { Position = new Vec2(500, 500), Size = new Vec2(800, 600), Zoom = 2 };
        doc.SelectNode(a.Id, false);
        Assert.True(ObjectLayoutService.Align(doc, ObjectAlignment.Bottom, toCamera: true));
        Assert.Equal(645f, a.Position.Y);              // camera shows y 350..650
    }

    [Fact]
    public void Distribute_gaps_evens_the_space_between_the_outer_shapes()
    {
        var doc = new Document();
        var layer = doc.Layers[0];
        var left = Rect(layer, 0, 0, 20);
        var middle = Rect(layer, 30, 0, 20);
        var right = Rect(layer, 100, 0, 20);
        foreach (var n in new[] { right, left, middle }) doc.SelectNode(n.Id, true);

        // The outer shapes stay put. They span −10..110, which is 120; the three widths take 60,
        // leaving two gaps of 30. middle therefore runs from 40 to 60 and is centred at 50.
        Assert.True(ObjectLayoutService.Distribute(doc, ObjectDistribution.HorizontalGaps));

        Assert.Equal(0f, left.Position.X);
        Assert.Equal(50f, middle.Position.X, 3);
        Assert.Equal(100f, right.Position.X);

        foreach (var n in new[] { left, middle, right }) n.Size = new Vec2(100, 10);
        // Once widened to 100 the shapes overlap and leave no room for gaps, so distributing
        // throws.
        Assert.Throws<InvalidOperationException>(() => ObjectLayoutService.Distribute(doc, ObjectDistribution.HorizontalGaps));
    }

    [Fact]
    public void Arranging_is_refused_for_too_few_locked_or_hidden_shapes_and_during_preview()
    {
        var doc = new Document();
        var a = Rect(doc.Layers[0], 0, 0, 20);
        var b = Rect(doc.Layers[0], 50, 0, 20);
        doc.SelectNode(a.Id, false);

        // Each problem comes back as a message string, or null when the selection can be arranged;
        // the 2 is the minimum number of shapes required.
        Assert.Contains("at least 2", ObjectLayoutService.GetSelectionProblem(doc, 2));
        doc.SelectNode(b.Id, true);
        Assert.Null(ObjectLayoutService.GetSelectionProblem(doc, 2));

        b.Locked = true;
        Assert.Contains("Unlock", ObjectLayoutService.GetSelectionProblem(doc, 2));
        b.Locked = false;
        doc.Layers[0].Visible = false;
        Assert.Contains("Show", ObjectLayoutService.GetSelectionProblem(doc, 2));
        doc.Layers[0].Visible = true;
        // A problem is also reported during timeline preview, and Align then throws, leaving
        // positions unchanged.
        doc.Timeline.IsPreviewing = true;
        Assert.NotNull(ObjectLayoutService.GetSelectionProblem(doc, 2));

        Assert.Throws<InvalidOperationException>(() => ObjectLayoutService.Align(doc, ObjectAlignment.Top));
        Assert.Equal(new Vec2(50, 0), b.Position);
    }
}
