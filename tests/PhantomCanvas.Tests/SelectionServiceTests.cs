/*
 * Tests SelectionService over a stub renderer that records the world point it is asked about. It
 * covers how screen clicks are mapped into world space, and that hits use the animated pose
 * without writing it back into the node. It also checks additive toggling, which calls raise
 * SelectionChanged, and how misses and removed nodes change what GetSelected returns.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class SelectionServiceTests
{
    /// <summary>Picks the first shape whose field is negative at the point handed in.</summary>
    private sealed class PickingRenderer : IRenderer
    {
        /// <summary>
        /// Lets a test check the world point that SelectionService computed from a screen point.
        /// </summary>
        public Vec2 LastPoint { get; private set; }

        /// <summary>
        /// Throws, so any test that needs a full frame fails here instead of silently passing.
        /// </summary>
        public uint[] Render(Document document, Viewport viewport, RenderSettings settings) =>
            throw new NotSupportedException();

        public HitTestResult HitTest(Document document, Vec2 worldPoint)
        {
            LastPoint = worldPoint;
            var node = document.Layers.SelectMany(l => l.Nodes).FirstOrDefault(n => n.EvaluateSdf(worldPoint) < 0);
            // On a miss the node is null and the distance is float.MaxValue.
            return new HitTestResult(node, node?.EvaluateSdf(worldPoint) ?? float.MaxValue);
        }
    }

    [Fact]
    public void Clicking_converts_screen_to_world_and_hits_the_animated_frame_while_previewing()
    {
        var doc = new Document { ViewportOffset = new Vec2(100, 50), ViewportZoom = 2 };
        var circle = new CircleNode { Position = new Vec2(100, 50), Radius = 10 };
        doc.Layers[0].AddNode(circle);
        var renderer = new PickingRenderer();
        var rendering = new RenderingService();
        rendering.SetRenderer(renderer);
        var selection = new SelectionService(rendering);

        // The centre of an 800 by 600 view, (400, 300), maps to the ViewportOffset (100, 50),
        // which is exactly where the circle sits.
        selection.SelectAtScreen(doc, new Vec2(400, 300), 800, 600);
        Assert.Equal(new Vec2(100, 50), renderer.LastPoint);
        Assert.True(selection.IsSelected(doc, circle.Id));

        var animation = new AnimationService();
        animation.AddKeyframe(doc, circle.Id, "Position", 0f, new Vec2(100, 50));
        animation.AddKeyframe(doc, circle.Id, "Position", 1f, new Vec2(300, 50));
        // At time 1 the animated circle stands at (300, 50).
        animation.Seek(doc, 1f);

        Assert.Null(selection.HitTest(doc, new Vec2(400, 300), 800, 600).Node);
        // Screen x 800 is 400 pixels right of centre; at zoom 2 that is 200 world units, so the
        // click lands at (300, 50) on the animated circle.
        Assert.Equal(circle.Id, selection.HitTest(doc, new Vec2(800, 300), 800, 600).Node?.Id);
        // The base Position is unchanged, so seeking and hit testing only read the animated value.
        Assert.Equal(new Vec2(100, 50), circle.Position);
    }

    [Fact]
    public void Adding_toggles_a_shape_and_a_plain_miss_clears_the_selection()
    {
        var doc = new Document();
        var a = new CircleNode { Radius = 10 };
        var b = new CircleNode { Position = new Vec2(50, 0), Radius = 10 };
        doc.Layers[0].AddNode(a);
        doc.Layers[0].AddNode(b);
        var rendering = new RenderingService();
        rendering.SetRenderer(new PickingRenderer());
        var selection = new SelectionService(rendering);
        int changes = 0;
        selection.SelectionChanged += _ => changes++;

        selection.SelectNode(doc, a.Id);
        selection.SelectNode(doc, b.Id, addToSelection: true);
        // Sorted by x because only membership is asserted, not selection order.
        Assert.Equal(new[] { a, b }, selection.GetSelected(doc).OrderBy(n => n.Position.X));
        // Adding a node that is already selected removes it instead.
        selection.SelectNode(doc, a.Id, addToSelection: true);
        Assert.Equal(new[] { b }, selection.GetSelected(doc));
        // Four calls give three changes: selecting an unknown id leaves b selected and raises no
        // event, which the count of 2 below also shows.
        selection.SelectNode(doc, Guid.NewGuid());
        Assert.Equal(3, changes);

        // (400, 300) is world (0, 0), on a; (0, 0) is far off every shape.
        selection.SelectAtScreen(doc, new Vec2(400, 300), 800, 600, addOrToggle: true);
        // A miss with addOrToggle keeps the current selection; the plain miss below clears it.
        selection.SelectAtScreen(doc, new Vec2(0, 0), 800, 600, addOrToggle: true);
        Assert.Equal(2, selection.GetSelected(doc).Count());
        selection.SelectAtScreen(doc, new Vec2(0, 0), 800, 600);
        Assert.Empty(selection.GetSelected(doc));

        // The document is selected directly, then the node is removed; GetSelected skips ids that
        // no longer resolve to a node.
        doc.SelectNode(a.Id, additive: false);
        doc.Layers[0].RemoveNode(a);
        Assert.Empty(selection.GetSelected(doc));
    }
}
