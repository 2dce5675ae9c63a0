/*
 * Drives TransformService on the nodes held by a SelectionService. A transform runs Begin, then
 * any number of updates, then Commit or Cancel, and each update is measured from the state taken
 * at Begin, not from the previous update. The tests cover moves through rotated and scaled
 * containers, rotation about a pivot, and per-axis scaling of positions, sizes, radii and points.
 * They also check that Cancel restores every node kind exactly.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class TransformServiceTests
{
    /// <summary>
    /// No renderer is set, because these tests select only by id and never hit-test.
    /// </summary>
    private static (SelectionService Selection, TransformService Transform) Services()
    {
        var selection = new SelectionService(new RenderingService());
        return (selection, new TransformService(selection));
    }

    /// <summary>
    /// Allows three decimal places, since rotated positions carry float rounding.
    /// </summary>
    private static void Near(Vec2 expected, Vec2 actual)
    {
        Assert.Equal(expected.X, actual.X, 3);
        Assert.Equal(expected.Y, actual.Y, 3);
    }

    [Fact]
    public void Move_follows_the_pointer_through_rotated_and_scaled_containers_and_commits()
    {
        var doc = new Document();
        doc.Layers[0].Rotation = 90;
        var child = new CircleNode { Position = new Vec2(1, 1) };
        var group = new GroupNode { Scale = 2 };
        group.Children.Add(child);
        doc.Layers[0].AddNode(group);
        var (selection, transform) = Services();
        selection.SelectNode(doc, child.Id);
        int commits = 0;
        transform.TransformCommitted += _ => commits++;

        transform.Begin(doc, TransformMode.Move, default);
        transform.UpdateMove(new Vec2(4, 0));
        transform.UpdateMove(new Vec2(10, 0));
        transform.Commit();

        // A world step of (10, 0) is (0, -5) in a frame turned 90° and scaled 2; updates are not cumulative.
        Assert.Equal(new Vec2(1, -4), child.Position);
        // Two updates and one Commit raise a single commit event, and the commit marks the
        // document dirty.
        Assert.Equal(1, commits);
        Assert.True(doc.IsDirty);
    }

    [Fact]
    public void Rotate_turns_shapes_about_the_pivot()
    {
        var doc = new Document();
        var circle = new CircleNode { Position = new Vec2(10, 0), Rotation = 5 };
        doc.Layers[0].AddNode(circle);
        var (selection, transform) = Services();
        selection.SelectNode(doc, circle.Id);

        transform.Begin(doc, TransformMode.Rotate, new Vec2(0, 0));
        transform.UpdateRotate(30);
        // The second angle replaces the first rather than adding to it: (10, 0) turned 90° about
        // the origin is (0, 10), and Rotation goes from 5 to 95.
        transform.UpdateRotate(90);
        transform.Commit();

        Near(new Vec2(0, 10), circle.Position);
        Assert.Equal(95f, circle.Rotation);
    }

    [Fact]
    public void Scale_resizes_shapes_and_their_offsets_from_the_pivot()
    {
        var doc = new Document();
        var rect = new RectNode { Position = new Vec2(10, 10), Size = new Vec2(10, 10) };
        var circle = new CircleNode { Radius = 4 };
        var path = new PolyCurveNode();
        path.Points.AddRange([new(1, 1), new(2, 0), new(0, 2)]);
        doc.Layers[0].AddNode(rect);
        doc.Layers[0].AddNode(circle);
        doc.Layers[0].AddNode(path);
        var (selection, transform) = Services();
        selection.SelectNode(doc, rect.Id);
        selection.SelectNode(doc, circle.Id, addToSelection: true);
        selection.SelectNode(doc, path.Id, addToSelection: true);

        // Scale applies in one call, with no Begin or Commit. Factors 2 and 3 take the rect from
        // (10, 10) to (20, 30) and stretch its size the same way. The circle's radius 4 becomes
        // 10, a factor of 2.5, the mean of the two axes. Each path point is scaled per axis.
        transform.Scale(doc, 2, 3, new Vec2(0, 0));

        Assert.Equal(new Vec2(20, 30), rect.Position);
        Assert.Equal(new Vec2(20, 30), rect.Size);
        Assert.Equal(10f, circle.Radius);
        Assert.Equal([new(2, 3), new(4, 0), new(0, 6)], path.Points);
    }

    [Fact]
    public void Cancel_restores_every_kind_of_shape_and_commits_nothing()
    {
        var doc = new Document();
        var stroke = new StrokeNode { Position = new Vec2(3, 4), Rotation = 20 };
        stroke.Segments.Add(new StrokeNode.Segment(new(0, 0), new(10, 5)));
        var group = new GroupNode();
        group.Children.Add(new CircleNode());
        var path = new PolyCurveNode();
        path.Points.AddRange([new(0, 0), new(10, 0), new(0, 10)]);
        // Includes one of each node kind, a stroke with a segment, a group with a child and a path
        // with points, so the restore must cover each kind's own geometry.
        SdfNode[] nodes =
        [
            new CircleNode(), new RectNode(), new EllipseNode(), new CapsuleNode(), new AnnulusNode(),
            new RegularPolygonNode(), new BezierNode(), stroke, new SdfTextNode(),
            new PolyNode { Vertices = [new(0, 0), new(10, 0), new(0, 10)] }, group, path,
        ];
        foreach (var node in nodes) doc.Layers[0].AddNode(node);
        var (selection, transform) = Services();
        foreach (var node in nodes) selection.SelectNode(doc, node.Id, addToSelection: true);
        // The serialized project text serves as an exact snapshot to compare against after Cancel.
        string before = PersistenceService.SerializeProject(doc);
        int previews = 0, commits = 0;
        transform.TransformPreviewed += _ => previews++;
        transform.TransformCommitted += _ => commits++;

        // The mode is Scale, yet a rotate update is accepted too; both updates change the document
        // before Cancel.
        transform.Begin(doc, TransformMode.Scale, new Vec2(5, 5));
        transform.UpdateRotate(30);
        transform.UpdateScale(2, 3);
        Assert.NotEqual(before, PersistenceService.SerializeProject(doc));
        transform.Cancel();

        Assert.Equal(before, PersistenceService.SerializeProject(doc));
        // The sequence of Begin, two updates and Cancel raises three previews and no commit.
        Assert.Equal(3, previews);
        Assert.Equal(0, commits);
    }
}
