/*
 * Checks that the current selection can be arranged, then moves the selected nodes so their
 * world-space bounds line up or are spaced evenly along one axis. Align and Distribute both go
 * through Targets, which rejects the call with the GetSelectionProblem message before anything is
 * touched. Targets then captures each node's layer, parent frame and world bounds. Each mover
 * works out a world-space delta per node and turns it into a new local position through
 * TranslateInWorld. Publish writes only the positions that differ, then touches the affected
 * layers and document geometry and marks the document dirty.
 */
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

public static class ObjectLayoutService
{
    public static string? GetSelectionProblem(Document document, int minimum)
    {
        if (document.Timeline.IsPreviewing || document.Timeline.IsPlaying)
            return "Choose Edit base before arranging artwork.";
        if (document.SelectedNodes.Count < minimum)
            return $"Select at least {minimum} editable object{(minimum == 1 ? "" : "s")}.";

        // Counts the nodes actually yielded. Fewer than SelectedNodes.Count means some selected
        // entries did not resolve to nodes, which is reported as unavailable objects.
        var checkedCount = 0;
        foreach (var node in document.GetSelectedNodes())
        {
            var location = SceneCoordinates.Locate(document, node.Id);
            checkedCount++;
            // The lock test runs before the visibility test, so a node that is both locked and
            // hidden gets the unlock message. The first failing node decides the message.
            if (node.Locked || location.Layer.Locked || location.Ancestors.Any(group => group.Locked))
                return "Unlock selected objects and their layers before arranging.";
            if (!node.Visible || !location.Layer.Visible || location.Ancestors.Any(group => !group.Visible))
                return "Show selected objects and their layers before arranging.";
        }
        return checkedCount == document.SelectedNodes.Count
            ? null
            : "The selection contains unavailable objects. Select the artwork again.";
    }

    public static bool Align(Document document, ObjectAlignment alignment, bool toCamera = false)
    {
        if (!Enum.IsDefined(alignment)) throw new ArgumentOutOfRangeException(nameof(alignment));
        // Aligning to the camera needs one object, while aligning within the selection needs at
        // least two.
        var targets = Targets(document, toCamera ? 1 : 2);
        // The reference region is either the camera rectangle or the union of all target bounds.
        var region = toCamera ? CameraBounds(document.RenderCamera)
            : targets.Select(target => target.Bounds).Aggregate(Aabb.Union);
        bool horizontal = alignment is ObjectAlignment.Left or ObjectAlignment.CenterX or ObjectAlignment.Right;
        // For example, with Left and a union Min.X of 10, a target whose left edge is at 25 gets a
        // delta of -15.
        double destination = Coordinate(region, alignment);
        return Publish(document, targets.Select(target =>
        {
            double delta = destination - Coordinate(target.Bounds, alignment);
            // Rounding noise below the tolerance is snapped to zero, so already-aligned objects
            // are not nudged.
            if (Math.Abs(delta) < 0.00001) delta = 0;
            // The delta is in world space, and TranslateInWorld maps it through the parent frame
            // into a new local position.
            return (target, SceneCoordinates.TranslateInWorld(target.Frame, target.Node.Position,
                horizontal ? delta : 0, horizontal ? 0 : delta));
        }));
    }

    public static bool Distribute(Document document, ObjectDistribution distribution)
    {
        if (!Enum.IsDefined(distribution)) throw new ArgumentOutOfRangeException(nameof(distribution));
        bool horizontal = distribution is ObjectDistribution.HorizontalGaps or ObjectDistribution.HorizontalCenters;
        bool gaps = distribution is ObjectDistribution.HorizontalGaps or ObjectDistribution.VerticalGaps;
        // Targets are ordered by their centre on the chosen axis, so the outermost objects stay as
        // the anchors.
        var targets = Targets(document, 3)
            .OrderBy(t => AxisCenter(t.Bounds)).ToArray();
        double start = gaps ? AxisMin(targets[0].Bounds) : AxisCenter(targets[0].Bounds);
        double end = gaps ? AxisMax(targets[^1].Bounds) : AxisCenter(targets[^1].Bounds);
        // For gaps, the span minus the summed extents is split over n-1 gaps. With bounds [0,10],
        // [12,20] and [40,50] the span is 50, the extents sum to 28, and the step is 11.
        double step = (end - start - (gaps ? targets.Sum(t => AxisMax(t.Bounds) - AxisMin(t.Bounds)) : 0))
            / (targets.Length - 1);
        if (!double.IsFinite(step) || (gaps && step < -0.00001))
            throw new InvalidOperationException("Selected objects cannot fit between the outer bounds with nonnegative gaps. Move the outer objects or distribute centers.");
        if (gaps) step = Math.Max(0, step);

        var candidates = new List<(ObjectLayoutService.Target, PhantomCanvas.Core.Common.Vec2)>();
        double previousEdge = start;
        for (int i = 0; i < targets.Length; i++)
        {
            var t = targets[i];
            double desired = gaps ? previousEdge : start + i * step;
            // The first and last targets never move. In the example the middle one wants a min of
            // 21, so its delta is 21 - 12 = 9.
            double delta = i == 0 || i == targets.Length - 1 ? 0
                : desired - (gaps ? AxisMin(t.Bounds) : AxisCenter(t.Bounds));
            if (Math.Abs(delta) < 0.00001) delta = 0;
            candidates.Add((t, SceneCoordinates.TranslateInWorld(t.Frame, t.Node.Position,
                horizontal ? delta : 0, horizontal ? 0 : delta)));
            // The next edge advances by this target's own extent plus the step (0+10+11 = 21, then
            // 21+8+11 = 40). The extent is unchanged by a translation.
            if (gaps) previousEdge += AxisMax(t.Bounds) - AxisMin(t.Bounds) + step;
        }
        return Publish(document, candidates);

        double AxisMin(Aabb b) => horizontal ? b.Min.X : b.Min.Y;
        double AxisMax(Aabb b) => horizontal ? b.Max.X : b.Max.Y;
        double AxisCenter(Aabb b) => (AxisMin(b) + AxisMax(b)) * 0.5;
    }

    public static PhantomCanvas.Core.Common.Aabb CameraBounds(Camera camera)
    {
        if (!float.IsFinite(camera.Zoom) || camera.Zoom <= 0 || !float.IsFinite(camera.Size.X)
            || !float.IsFinite(camera.Size.Y) || camera.Size.X <= 0 || camera.Size.Y <= 0)
            throw new ArgumentException("The export camera needs positive finite size and zoom.");
        // The world half extents are size/(2*zoom), so an 800x600 camera at zoom 2 centred on the
        // origin gives the bounds (-200,-150) to (200,150).
        double halfW = camera.Size.X / (2.0 * camera.Zoom), halfH = camera.Size.Y / (2.0 * camera.Zoom);
        var bounds = new PhantomCanvas.Core.Common.Aabb((float)(camera.Position.X - halfW), (float)(camera.Position.Y - halfH),
            (float)(camera.Position.X + halfW), (float)(camera.Position.Y + halfH));
        SceneCoordinates.Validate(bounds);
        return bounds;
    }

    private static Target[] Targets(Document document, int minimum)
    {
        var problem = GetSelectionProblem(document, minimum);
        if (problem != null) throw new InvalidOperationException(problem);
        return document.GetSelectedNodes().Select(n =>
        {
            var location = SceneCoordinates.Locate(document, n.Id);
            var frame = location.ParentFrame;
            // The bounds are snapshotted in world space through the parent frame, before any node
            // moves.
            return new Target(n, location.Layer, frame, SceneCoordinates.GetWorldBounds(n, frame));
        }).ToArray();
    }

    /// <summary>
    /// The centres are summed in double, not float.
    /// </summary>
    private static double Coordinate(PhantomCanvas.Core.Common.Aabb b, ObjectAlignment alignment) => alignment switch
    {
        ObjectAlignment.Left => b.Min.X,
        ObjectAlignment.CenterX => (b.Min.X + (double)b.Max.X) * 0.5,
        ObjectAlignment.Right => b.Max.X,
        ObjectAlignment.Top => b.Min.Y,
        ObjectAlignment.CenterY => (b.Min.Y + (double)b.Max.Y) * 0.5,
        ObjectAlignment.Bottom => b.Max.Y,
        _ => throw new ArgumentOutOfRangeException(nameof(alignment))
    };

    private static bool Publish(Document document,
        IEnumerable<(ObjectLayoutService.Target Target, PhantomCanvas.Core.Common.Vec2 Position)> candidates)
    {
        // Evaluates the lazy sequence once, before any node is modified.
        var moves = candidates.ToArray();
        bool changed = false;
        var layers = new HashSet<Layer>();
        foreach (var (target, position) in moves)
        {
            // Unchanged nodes are skipped, so their layers are not touched.
            if (position.Equals(target.Node.Position)) continue;
            target.Node.Position = position;
            layers.Add(target.Layer);
            changed = true;
        }
        // When nothing moved, the method returns false without touching layers or the document.
        // The HashSet means each layer is touched once.
        if (changed)
        {
            foreach (var layer in layers) layer.Touch();
            document.TouchGeometry();
            document.IsDirty = true;
        }
        return changed;
    }

    private sealed record Target(PhantomCanvas.Core.Nodes.SdfNode Node, PhantomCanvas.Core.Scene.Layer Layer,
        PhantomCanvas.Core.Scene.Frame2D Frame, PhantomCanvas.Core.Common.Aabb Bounds);
}
