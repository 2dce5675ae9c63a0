/*
 * Tests that each node kind's signed distance and bounds follow the node's position, rotation and
 * scale, and that GroupingService.HitTestInGroup finds children through the layer and group
 * frames. For each kind, the theory data give one point inside and one just outside, in the
 * shape's own space. Create builds a shape sized to fit those points, and the test maps them into
 * world space with its own copy of the transform.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class HitTestTests
{
    // Points in the shape's own unscaled, unrotated space: one on the shape, one just beside it.
    public static TheoryData<string, Vec2, Vec2> Kinds => new()
    {
        { "Circle", new(40, 0), new(60, 0) },
        { "Rect", new(45, 25), new(45, 35) },
        { "Ellipse", new(55, 0), new(0, 45) },
        { "Capsule", new(55, 0), new(0, 15) },
        { "Annulus", new(45, 0), new(0, 0) },
        { "RegularPolygon", new(25, 0), new(35, 0) },
        { "Bezier", new(0, 25), new(0, 35) },
        { "StraightBezier", new(0, 4), new(0, 6) },
        { "Stroke", new(0, 4), new(0, 6) },
        { "Poly", new(45, 0), new(55, 0) },
        { "PolyCurve", new(45, 0), new(55, 0) },
        { "Text", new(15, 0), new(25, 0) },
        { "Group", new(45, 0), new(60, 0) },
    };

    /// <summary>
    /// Any name not matched, here "Group", falls to the default: a group holding one circle of
    /// radius 20 at (30, 0). That circle covers x 10..50, so the points 45 and 60 lie either side
    /// of its edge.
    /// </summary>
    private static SdfNode Create(string kind)
    {
        Vec2[] square = [new(-50, -50), new(50, -50), new(50, 50), new(-50, 50)];
        switch (kind)
        {
            case "Circle": return new CircleNode { Radius = 50 };
            case "Rect": return new RectNode { Size = new(100, 60) };
            case "Ellipse": return new EllipseNode { Radii = new(60, 40) };
            case "Capsule": return new CapsuleNode { Size = new(120, 20) };
            case "Annulus": return new AnnulusNode { OuterRadius = 60, InnerRadius = 30 };
            case "RegularPolygon": return new RegularPolygonNode { Sides = 3, Radius = 60 };
            case "Bezier": return new BezierNode { Thickness = 10 };
            // The control points lie along the x axis, and the data put the surface at half the
            // thickness: y = 4 is inside and y = 6 is outside. The Stroke case uses the same
            // numbers.
            case "StraightBezier": return new BezierNode { Thickness = 10, Points = [new(-50, 0), new(0, 0), new(50, 0)] };
            case "Stroke":
                var stroke = new StrokeNode { Thickness = 10 };
                stroke.Segments.Add(new StrokeNode.Segment(new(-50, 0), new(50, 0)));
                return stroke;
            case "Poly": return new PolyNode { Vertices = [.. square] };
            case "PolyCurve":
                var curve = new PolyCurveNode();
                for (int i = 0; i < 4; i++)
                {
                    Vec2 a = square[i], b = square[(i + 1) % 4];
                    // Each square edge adds its start point and the points a third and two thirds
                    // along it, giving 12 points around the same square that Poly uses.
                    curve.Points.AddRange([a, a + (b - a) / 3, a + (b - a) * (2f / 3)]);
                }
                return curve;
            case "Text": return new SdfTextNode { Text = "#", FontSize = 100 };
            default:
                var group = new GroupNode();
                group.Children.Add(new CircleNode { Position = new(30, 0), Radius = 20 });
                return group;
        }
    }

    [Theory]
    [MemberData(nameof(Kinds))]
    public void Each_kind_is_hit_inside_and_missed_beside_it_after_move_rotate_and_scale(string kind, Vec2 inside, Vec2 outside)
    {
        var node = Create(kind);
        node.Position = new Vec2(100, 50);
        node.Rotation = 90;
        node.Scale = 2;
        // Position + R(90°)·(p·2)
        Vec2 World(Vec2 p) => new(100 - 2 * p.Y, 50 + 2 * p.X);

        // For the circle, inside (40, 0) maps to (100, 130) and outside (60, 0) maps to (100,
        // 170). These are 80 and 120 from the centre (100, 50), and the scaled radius is 100.
        Assert.True(node.EvaluateSdf(World(inside)) < 0, "inside");
        Assert.True(node.EvaluateSdf(World(outside)) > 0, "outside");
        var bounds = node.GetBounds();
        Vec2 at = World(inside);
        // Only the inside point is checked against GetBounds, which is expected in world space.
        Assert.True(at.X >= bounds.Min.X && at.X <= bounds.Max.X && at.Y >= bounds.Min.Y && at.Y <= bounds.Max.Y, "bounds");
    }

    [Fact]
    public void Hit_test_in_an_isolated_group_follows_layer_and_group_frames_and_skips_locked_children()
    {
        var doc = new Document();
        var layer = doc.Layers[0];
        layer.Transform = new Vec2(100, 0);
        layer.Rotation = 90;
        var near = new CircleNode { Radius = 5 };
        var far = new CircleNode { Position = new(20, 0), Radius = 5 };
        var group = new GroupNode { Position = new(10, 0), Scale = 2 };
        group.Children.AddRange([near, far]);
        layer.AddNode(group);

        // far's centre: group-local (20, 0) → layer (50, 0) → world (100, 50)
        Assert.Same(far, GroupingService.HitTestInGroup(doc, group.Id, new Vec2(100, 50)));
        // near: group-local (0, 0) → layer (10, 0) → world (100, 10).
        Assert.Same(near, GroupingService.HitTestInGroup(doc, group.Id, new Vec2(100, 10)));

        // A point over no child hits nothing, however near a child is.
        far.Locked = true;
        Assert.Null(GroupingService.HitTestInGroup(doc, group.Id, new Vec2(100, 50)));

        // Hiding the layer makes the hit test return null even for an unlocked child under the
        // point.
        layer.Visible = false;
        Assert.Null(GroupingService.HitTestInGroup(doc, group.Id, new Vec2(100, 10)));
    }
}
