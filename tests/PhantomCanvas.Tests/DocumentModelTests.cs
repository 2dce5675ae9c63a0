/*
 * Tests for the document model and the DocumentService edits on it: where new shapes land, how
 * properties are set by name, how deleting and duplicating reach nodes nested in groups or whole
 * layers, and how a group's children combine into one signed distance. Each test builds a fresh
 * Document, either through DocumentService.CreateDocument or the constructor, and both are
 * expected to start with one layer at index 0. Results are checked through the layers' node lists,
 * FindNode, the selection set and IsDirty. The tests share no state.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class DocumentModelTests
{
    [Fact]
    public void Shapes_go_to_the_active_layer_and_can_be_moved_duplicated_and_deleted()
    {
        var service = new DocumentService();
        var doc = service.CreateDocument("Art");
        // CreateDocument is expected to start with exactly one layer, and AddLayer appends the
        // second one after it.
        var first = Assert.Single(doc.Layers);
        var second = doc.AddLayer("Layer 2");

        doc.ActiveLayerId = first.Id;
        service.AddCircle(doc, new Vec2(10, 10), 5);
        var circle = Assert.IsType<CircleNode>(Assert.Single(first.Nodes));
        Assert.Equal(first.Id, circle.LayerId);

        // With ActiveLayerId cleared, the new rectangle is expected in second, not in first.
        doc.ActiveLayerId = null;
        service.AddRectangle(doc, new Vec2(0, 0), new Vec2(10, 10));
        var rect = Assert.Single(second.Nodes);

        // Moving appends the circle to the end of the target list, after the rectangle, and
        // rewrites the node's LayerId to the new layer.
        service.MoveNodesToLayer(doc, [circle.Id], second.Id);
        Assert.Empty(first.Nodes);
        Assert.Equal(new SdfNode[] { rect, circle }, second.Nodes);
        Assert.Equal(second.Id, circle.LayerId);

        doc.SelectNode(circle.Id, additive: false);
        // The copy is expected at the end of the list, offset by (20, 20) from the circle's (10,
        // 10), and the selection moves to the copy alone.
        service.DuplicateSelectedNodes(doc);
        var copy = second.Nodes[2];
        Assert.NotEqual(circle.Id, copy.Id);
        Assert.Equal(new Vec2(30, 30), copy.Position);
        Assert.Equal([copy.Id], doc.SelectedNodes);

        // Only the selected copy is removed; the selection is then emptied and the document is
        // left dirty.
        service.DeleteSelectedNodes(doc);
        Assert.Equal(new SdfNode[] { rect, circle }, second.Nodes);
        Assert.Empty(doc.SelectedNodes);
        Assert.True(doc.IsDirty);
    }

    [Fact]
    public void A_new_shape_is_placed_in_the_frame_of_the_isolated_group_or_else_the_layer()
    {
        var doc = new Document();
        var layer = doc.Layers[0];
        // Here the layer frame is a pure shift, so a layer-local point is the world point minus
        // (100, 0).
        layer.Transform = new Vec2(100, 0);
        var group = new GroupNode { Position = new Vec2(10, 0), Rotation = 90, Scale = 2 };
        layer.AddNode(group);
        var inGroup = new CircleNode { Position = new Vec2(110, 20), Rotation = 30 };
        var inLayer = new CircleNode { Position = new Vec2(150, 0) };

        // Trace for inGroup: world (110, 20) minus the layer shift gives (10, 20), minus the group
        // position gives (0, 20), undoing the 90° turn gives (20, 0), and dividing by scale 2
        // gives (10, 0). Rotation 30 − 90 = −60 and scale 1 / 2 = 0.5 follow the same inverse.
        NodePlacement.Place(doc, layer, group.Id, inGroup);
        // With no group id, inLayer only loses the layer shift, (150, 0) − (100, 0) = (50, 0), and
        // it is appended after the group.
        NodePlacement.Place(doc, layer, null, inLayer);

        Assert.Same(inGroup, Assert.Single(group.Children));
        Assert.Equal(10f, inGroup.Position.X, 3);
        Assert.Equal(0f, inGroup.Position.Y, 3);
        Assert.Equal(-60f, inGroup.Rotation);
        Assert.Equal(0.5f, inGroup.Scale);
        Assert.Equal(layer.Id, inGroup.LayerId);
        Assert.Equal(new SdfNode[] { group, inLayer }, layer.Nodes);
        Assert.Equal(new Vec2(50, 0), inLayer.Position);
    }

    [Fact]
    public void Shape_properties_are_set_by_name_and_bad_names_or_values_are_refused()
    {
        var service = new DocumentService();
        var doc = new Document();
        var circle = new CircleNode();
        doc.Layers[0].AddNode(circle);

        Assert.True(service.UpdateNodeProperty(doc, circle.Id, "Radius", 20f));
        Assert.Equal(20f, circle.Radius);
        // UpdateNodeProperty returns false rather than throwing in three cases: a value of the
        // wrong type, a property this node kind lacks, or an unknown node id.
        Assert.False(service.UpdateNodeProperty(doc, circle.Id, "Radius", "big"));
        Assert.False(service.UpdateNodeProperty(doc, circle.Id, "Sides", 5));
        Assert.False(service.UpdateNodeProperty(doc, Guid.NewGuid(), "Radius", 1f));

        // A locked node keeps its position. SetNodePosition leaves it at the default (0, 0) and
        // does not throw.
        circle.Locked = true;
        service.SetNodePosition(doc, circle.Id, new Vec2(5, 5));
        Assert.Equal(new Vec2(0, 0), circle.Position);
    }

    [Fact]
    public void Deleting_a_shape_inside_a_group_removes_it_from_the_group()
    {
        var doc = new Document();
        var child = new CircleNode();
        var group = new GroupNode();
        group.Children.Add(child);
        doc.Layers[0].AddNode(group);

        // FindNode reaches into group children, and AddNode stamps the layer id onto the nested
        // child as well.
        Assert.Same(child, doc.FindNode(child.Id));
        Assert.Equal(doc.Layers[0].Id, child.LayerId);

        doc.SelectNode(child.Id, additive: false);
        // Deleting takes the child out of its parent group's list and leaves the now empty group
        // in place on the layer.
        new DocumentService().DeleteSelectedNodes(doc);

        Assert.Empty(group.Children);
        Assert.Null(doc.FindNode(child.Id));
        Assert.Same(group, Assert.Single(doc.Layers[0].Nodes));
    }

    [Fact]
    public void Duplicating_a_layer_inserts_a_deep_copy_with_fresh_ids_after_it()
    {
        var doc = new Document();
        var layer = doc.Layers[0];
        var top = doc.AddLayer("Top");
        var child = new CircleNode();
        var group = new GroupNode();
        group.Children.Add(child);
        layer.AddNode(group);
        layer.AddEffect(new DropShadowEffect());

        // The copy is inserted directly after its source, pushing top to index 2. It is named from
        // the source with " Copy" added, and the default first layer is expected to be called
        // "Layer 1".
        new DocumentService().DuplicateLayer(doc, layer.Id);

        Assert.Equal(3, doc.Layers.Count);
        var copy = doc.Layers[1];
        Assert.Same(top, doc.Layers[2]);
        Assert.Equal("Layer 1 Copy", copy.Name);
        Assert.NotEqual(layer.Id, copy.Id);
        // AllNodesDeep yields the copied group and its child. Both have new ids and carry the
        // copy's LayerId, and the copy's effect is a separate object.
        var copies = copy.AllNodesDeep().ToList();
        Assert.Equal(2, copies.Count);
        Assert.DoesNotContain(copies, n => n.Id == group.Id || n.Id == child.Id);
        Assert.All(copies, n => Assert.Equal(copy.Id, n.LayerId));
        Assert.NotSame(layer.Effects[0], Assert.Single(copy.Effects));

        // With the source layer gone, the old child id no longer resolves but the copied child's
        // id does, so the copy holds none of the source's nodes.
        doc.Layers.Remove(layer);
        Assert.Null(doc.FindNode(child.Id));
        Assert.NotNull(doc.FindNode(copies[1].Id));
    }

    [Fact]
    public void A_group_combines_its_children_in_list_order_by_blend_mode()
    {
        // Distances are negative inside a shape: the disc covers radius 50 about the origin and
        // the hole radius 20.
        var disc = new CircleNode { Radius = 50 };
        var hole = new CircleNode { Radius = 20, BlendMode = BlendMode.Subtract };
        var group = new GroupNode();
        group.Children.AddRange([disc, hole]);

        // Subtract cuts the hole out of the disc, so the centre is outside and x = 35, between the
        // two radii, is inside.
        Assert.True(group.EvaluateSdf(new Vec2(0, 0)) > 0);
        Assert.True(group.EvaluateSdf(new Vec2(35, 0)) < 0);

        hole.BlendMode = BlendMode.Intersect;
        // Intersect keeps only the overlap, which is the inner disc of radius 20, so x = 35 now
        // falls outside.
        Assert.True(group.EvaluateSdf(new Vec2(0, 0)) < 0);
        Assert.True(group.EvaluateSdf(new Vec2(35, 0)) > 0);

        // Carve keeps the child, cut out of the disc with a gap of CarveOffset around it.
        hole.BlendMode = BlendMode.Carve;
        hole.CarveOffset = 5;
        Assert.True(group.EvaluateSdf(new Vec2(0, 0)) < 0);
        // x = 22 lies in the 5-unit gap beyond the hole's edge at 20, so it is outside; x = 30 is
        // past the gap and back inside the disc.
        Assert.True(group.EvaluateSdf(new Vec2(22, 0)) > 0);
        Assert.True(group.EvaluateSdf(new Vec2(30, 0)) < 0);

        // Moved to the front, the subtracting shape has nothing yet to cut.
        hole.BlendMode = BlendMode.Subtract;
        group.Children.Reverse();
        Assert.True(group.EvaluateSdf(new Vec2(0, 0)) < 0);
    }
}
