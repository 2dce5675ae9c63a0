/*
 * Tests GroupingService.Group and Ungroup on a document. Grouping puts a new GroupNode where its
 * members stood and selects it. Ungrouping folds the group's position, rotation and scale into
 * each child and into its keyframes, then selects the children. The second test covers cases that
 * throw InvalidOperationException.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class GroupingServiceTests
{
    [Fact]
    public void Group_takes_the_members_place_and_ungroup_keeps_their_world_placement_and_keys()
    {
        var doc = new Document();
        var layer = doc.Layers[0];
        var a = new CircleNode();
        var b = new CircleNode { Position = new Vec2(10, 0), BlendMode = BlendMode.Subtract };
        var c = new RectNode();
        foreach (var node in new SdfNode[] { a, b, c }) layer.AddNode(node);

        // The group takes the list slot of its first member, gets a numbered name and takes the
        // blend mode of b, its first member.
        var group = GroupingService.Group(doc, [b.Id, c.Id]);

        Assert.Equal(new SdfNode[] { a, group }, layer.Nodes);
        Assert.Equal(new SdfNode[] { b, c }, group.Children);
        Assert.Equal("Group 1", group.Name);
        Assert.Equal(BlendMode.Subtract, group.BlendMode);
        Assert.Equal([group.Id], doc.SelectedNodes);

        group.Position = new Vec2(100, 0);
        group.Rotation = 90;
        group.Scale = 2;
        new AnimationService().AddKeyframe(doc, b.Id, "Position", 0f, new Vec2(10, 0));

        // Trace for b: local (10, 0) scaled by 2 is (20, 0), turned 90° is (0, 20), and plus (100,
        // 0) gives (100, 20). Rotation 0 + 90 and scale 1 × 2 follow the same way, and b's
        // Position keyframe at (10, 0) is mapped the same way to y = 20.
        var children = GroupingService.Ungroup(doc, group.Id);

        Assert.Equal(new SdfNode[] { b, c }, children);
        Assert.Equal(new SdfNode[] { a, b, c }, layer.Nodes);
        Assert.Equal(100f, b.Position.X, 3);
        Assert.Equal(20f, b.Position.Y, 3);
        Assert.Equal(90f, b.Rotation);
        Assert.Equal(2f, b.Scale);
        var key = (Vec2)Assert.Single(doc.Timeline.Tracks).GetKeyframes()[0].Value;
        Assert.Equal(20f, key.Y, 3);
        Assert.True(doc.SelectedNodes.SetEquals([b.Id, c.Id]));
    }

    [Fact]
    public void Grouping_is_refused_across_containers_when_locked_too_deep_or_when_the_group_is_animated()
    {
        var doc = new Document();
        var a = new CircleNode();
        var other = doc.AddLayer("Other");
        var d = new CircleNode();
        doc.Layers[0].AddNode(a);
        other.AddNode(d);

        // a and d sit in different layers, so they cannot share one group.
        Assert.Throws<InvalidOperationException>(() => GroupingService.Group(doc, [a.Id, d.Id]));

        other.Locked = true;
        // A node in a locked layer cannot be grouped.
        Assert.Throws<InvalidOperationException>(() => GroupingService.Group(doc, [d.Id]));

        SdfNode nested = new CircleNode();
        // MaxNestingDepth groups wrapped around the circle reach the depth limit, so putting the
        // outermost into one more group is refused.
        for (int i = 0; i < GroupNode.MaxNestingDepth; i++)
        {
            var g = new GroupNode();
            g.Children.Add(nested);
            nested = g;
        }
        doc.Layers[0].AddNode(nested);
        Assert.Throws<InvalidOperationException>(() => GroupingService.Group(doc, [nested.Id]));

        var group = GroupingService.Group(doc, [a.Id]);
        // A group with keyframes of its own cannot be ungrouped, and neither can a node that is
        // not a group.
        new AnimationService().AddKeyframe(doc, group.Id, "Rotation", 0f, 45f);
        Assert.Throws<InvalidOperationException>(() => GroupingService.Ungroup(doc, group.Id));
        Assert.Throws<InvalidOperationException>(() => GroupingService.Ungroup(doc, d.Id));
    }
}
