/*
 * Runs an interactive move, rotate or scale session over the nodes selected in a document. Begin
 * records a snapshot of each selected node's position, rotation and shape measures, with the pivot
 * converted into that node's parent frame. Each Update call then rebuilds node values from those
 * snapshots rather than from current values, so a delta is the total since Begin, not an
 * increment. Apply finds nodes by id and marks the document dirty, and every update raises
 * TransformPreviewed. Commit raises TransformCommitted, Cancel writes the snapshots back, and both
 * end the session by clearing the shared document and snapshot fields.
 */
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

public sealed class TransformService : ITransformService
{
    /// <summary>
    /// Supplies the node set that Begin snapshots; the selection is read once per session, so later
    /// selection changes do not reach an open session.
    /// </summary>
    private readonly ISelectionService _selection;
    
    public TransformService(ISelectionService selection)
    {
        _selection = selection;
    }
    /// <summary>
    /// Document of the open session; it is null between sessions, which makes every Update call
    /// return without effect.
    /// </summary>
    private Document? _doc;
    private TransformMode _mode;
    private Vec2 _pivot;
    /// <summary>
    /// One entry per node selected at Begin; these are the baseline values that every update and
    /// Cancel read from.
    /// </summary>
    private List<NodeSnapshot>? _snapshots;

    /// <summary>
    /// Raised after each update and after Cancel with the session document; Commit raises
    /// TransformCommitted instead.
    /// </summary>
    public event Action<Document>? TransformPreviewed;
    public event Action<Document>? TransformCommitted;

    /// <summary>
    /// Starts a session and replaces any open one without restoring it, so nodes changed by an
    /// earlier uncommitted session keep their preview values.
    /// </summary>
    public void Begin(Document document, TransformMode mode, Vec2 pivotWorld)
    {
        _doc = document;
        _mode = mode;
        _pivot = pivotWorld;

        // ToList reads the selection once, so the list capacity and the loop see the same nodes.
        var selected = _selection.GetSelected(document).ToList();
        _snapshots = new List<NodeSnapshot>(selected.Count);
        foreach (var node in selected)
        {
            // Position lives in the parent's coordinate frame, so the world pivot is converted
            // into that frame with InverseApply; rotate and scale then work entirely in parent
            // coordinates.
            var parentFrame = SceneCoordinates.GetParentFrame(document, node);
            // Each shape field is filled only when the node is of that type and stays null
            // otherwise; point lists are copied into new lists, so later edits to the node's own
            // lists leave the baseline unchanged.
            _snapshots.Add(new NodeSnapshot
            {
                Id = node.Id,
                Frame = parentFrame,
                Pivot = parentFrame.InverseApply(pivotWorld),
                Position = node.Position,
                Rotation = node.Rotation,
                GroupScale = node is GroupNode gn ? gn.Scale : null,
                CircleRadius = node is CircleNode c ? c.Radius : null,
                EllipseRadii = node is EllipseNode e ? (e.Radii.X, e.Radii.Y) : null,
                RectSize = node is RectNode r ? (r.Size.X, r.Size.Y) : null,
                CapsuleSize = node is CapsuleNode cap ? (cap.Size.X, cap.Size.Y) : null,
                AnnulusRadii = node is AnnulusNode ann ? (ann.OuterRadius, ann.InnerRadius) : null,
                RegularPolygonRadius = node is RegularPolygonNode rp ? rp.Radius : null,
                StrokeThickness = node is StrokeNode st ? st.Thickness : null,
                StrokeSegments = node is StrokeNode stk ? stk.Segments.Select(seg => (seg.A, seg.B)).ToList() : null,
                BezierPoints = node is BezierNode bz ? new List<Vec2>(bz.Points) : null,
                BezierThickness = node is BezierNode bzt ? bzt.Thickness : null,
                PolyVertices = node is PolyNode py ? new List<Vec2>(py.Vertices) : null,
                CurvePoints = node is PolyCurveNode pc ? new List<Vec2>(pc.Points) : null,
                TextFontSize = node is SdfTextNode tn ? tn.FontSize : null,
                TextLetterSpacing = node is SdfTextNode tn2 ? tn2.LetterSpacing : null,
            });
        }
    }

    /// <summary>
    /// Sets each node to its snapshot position shifted by deltaWorld, and TranslateInWorld uses the
    /// parent frame to map the world offset; calling it twice with (5,0) leaves nodes 5 units from
    /// the start, not 10.
    /// </summary>
    public void UpdateMove(Vec2 deltaWorld)
    {
        if (_doc is null || _snapshots is null)
            return;

        Apply(_doc, _snapshots, (node, snap) =>
        {
            node.Position = SceneCoordinates.TranslateInWorld(snap.Frame, snap.Position, deltaWorld.X, deltaWorld.Y);
        });

        TransformPreviewed?.Invoke(_doc);
    }

    public void UpdateRotate(float deltaDegrees)
    {
        if (_doc is null || _snapshots is null)
            return;

        // MathF trigonometry takes radians, so degrees are converted once and cos and sin are
        // shared by every node.
        float rad = deltaDegrees * MathF.PI / 180f;
        float cos = MathF.Cos(rad);
        float sin = MathF.Sin(rad);

        Apply(_doc, _snapshots, (node, snap) =>
        {
            // Rotates the position about the pivot in parent space; with the pivot at (0,0), the
            // position at (10,0) and 90 degrees, cos is about 0 and sin is 1, giving (0,10).
            Vec2 r = new(snap.Position.X - snap.Pivot.X, snap.Position.Y - snap.Pivot.Y);
            float x = r.X * cos - r.Y * sin;
            float y = r.X * sin + r.Y * cos;
            node.Position = new Vec2(snap.Pivot.X + x, snap.Pivot.Y + y);
            // The orientation is the baseline plus the delta, so it turns in step with the orbit
            // of the position.
            node.Rotation = snap.Rotation + deltaDegrees;
        });

        TransformPreviewed?.Invoke(_doc);
    }

    public void UpdateScale(float scaleX, float scaleY)
    {
        if (_doc is null || _snapshots is null)
            return;

        float sx = scaleX;
        float sy = scaleY;
        // su is the mean absolute factor, used for measures with a single size such as radii,
        // thickness and font size; for sx = 2 and sy = -1 it gives 1.5, and taking absolute values
        // keeps those measures from turning negative.
        float su = (MathF.Abs(sx) + MathF.Abs(sy)) * 0.5f;  // 假设是各向同性缩放，使用平均缩放比例

        Apply(_doc, _snapshots, (node, snap) =>
        {
            // Position scales per axis about the pivot; with the pivot at (5,5), the position at
            // (7,5) and sx = 3, rel is (2,0), local is (6,0) and newPos is (11,5).
            Vec2 rel = new(snap.Position.X - snap.Pivot.X, snap.Position.Y - snap.Pivot.Y);
            Vec2 local = new(rel.X * sx, rel.Y * sy);
            Vec2 newPos = new(snap.Pivot.X + local.X, snap.Pivot.Y + local.Y);
            node.Position = newPos;

            // The first matching case wins, so a node whose type matches more than one case takes
            // only the earliest.
            switch (node)
            {
                case GroupNode gnode:
                    // Group scale has a floor of 0.001, so a zero factor leaves a tiny group
                    // rather than a zero scale.
                    gnode.Scale = MathF.Max(0.001f, (snap.GroupScale ?? gnode.Scale) * su);
                    break;
                case CircleNode c:
                    c.Radius = MathF.Max(0f, (snap.CircleRadius ?? c.Radius) * su);
                    break;
                case EllipseNode e:
                {
                    var r = snap.EllipseRadii ?? (e.Radii.X, e.Radii.Y);
                    // Ellipse, rect and capsule sizes scale per axis, and a negative factor is
                    // clamped to a zero size instead of mirroring.
                    e.Radii = new Vec2(MathF.Max(0f, r.Item1 * sx), MathF.Max(0f, r.Item2 * sy));
                    break;
                }
                case RectNode r:
                {
                    var sz = snap.RectSize ?? (r.Size.X, r.Size.Y);
                    r.Size = new Vec2(MathF.Max(0f, sz.Item1 * sx), MathF.Max(0f, sz.Item2 * sy));
                    break;
                }
                case CapsuleNode cp:
                {
                    var sz = snap.CapsuleSize ?? (cp.Size.X, cp.Size.Y);
                    cp.Size = new Vec2(MathF.Max(0f, sz.Item1 * sx), MathF.Max(0f, sz.Item2 * sy));
                    break;
                }
                case AnnulusNode ann:
                {
                    var r = snap.AnnulusRadii ?? (ann.OuterRadius, ann.InnerRadius);
                    // Both annulus radii take the same factor su, so the ratio of inner to outer
                    // radius is kept.
                    ann.OuterRadius = MathF.Max(0f, r.Item1 * su);
                    ann.InnerRadius = MathF.Max(0f, r.Item2 * su);
                    break;
                }
                case RegularPolygonNode rp:
                    rp.Radius = MathF.Max(0f, (snap.RegularPolygonRadius ?? rp.Radius) * su);
                    break;
                case BezierNode bz:
                {
                    if (snap.BezierThickness.HasValue)
                        bz.Thickness = MathF.Max(0f, snap.BezierThickness.Value * su);
                    // Points are rebuilt from the snapshot copy, each coordinate multiplied by its
                    // axis factor with no offset, so they scale about the node's local origin
                    // while the node's position moves about the pivot.
                    if (snap.BezierPoints is not null)
                        for (int i = 0; i < bz.Points.Count; i++)
                        {
                            var bp = snap.BezierPoints[i];
                            bz.Points[i] = new Vec2(bp.X * sx, bp.Y * sy);
                        }
                    break;
                }
                case PolyNode py:
                    if (snap.PolyVertices is not null)
                        for (int i = 0; i < py.Vertices.Count; i++)
                        {
                            var pv = snap.PolyVertices[i];
                            py.Vertices[i] = new Vec2(pv.X * sx, pv.Y * sy);
                        }
                    break;
                case PolyCurveNode pc:
                    if (snap.CurvePoints is not null)
                        for (int i = 0; i < pc.Points.Count; i++)
                            pc.Points[i] = new Vec2(snap.CurvePoints[i].X * sx, snap.CurvePoints[i].Y * sy);
                    break;
                case SdfTextNode tn:
                    // Font size has a floor of 1; letter spacing is scaled with no floor.
                    tn.FontSize = MathF.Max(1f, (snap.TextFontSize ?? tn.FontSize) * su);
                    tn.LetterSpacing = (snap.TextLetterSpacing ?? tn.LetterSpacing) * su;
                    break;
                case StrokeNode stk:
                    if (snap.StrokeThickness.HasValue)
                        stk.Thickness = MathF.Max(0f, snap.StrokeThickness.Value * su);
                    if (snap.StrokeSegments is not null)
                    {
                        // Stroke segments are node-local, so the baseline rotation and its inverse
                        // are built once for the round trip through parent space below.
                        float rad = snap.Rotation * MathF.PI / 180f;
                        float rc = MathF.Cos(rad);
                        float rs = MathF.Sin(rad);
                        float inRc = MathF.Cos(-rad);
                        float inRs = MathF.Sin(-rad);

                        // Segments are rebuilt from the snapshot, so clearing first keeps them
                        // from being appended to the previous preview's segments.
                        stk.Segments.Clear();
                        foreach (var seg in snap.StrokeSegments)
                        {
                            Vec2 lA = seg.Item1;
                            Vec2 lB = seg.Item2;
                            // Maps each endpoint from node-local space to parent space using the
                            // baseline rotation and position.
                            Vec2 wA = new(snap.Position.X + (lA.X * rc - lA.Y * rs),
                                         snap.Position.Y + (lA.X * rs + lA.Y * rc));
                            Vec2 wB = new(snap.Position.X + (lB.X * rc - lB.Y * rs),
                                         snap.Position.Y + (lB.X * rs + lB.Y * rc));

                            Vec2 relA = new(wA.X - snap.Pivot.X, wA.Y - snap.Pivot.Y);
                            Vec2 relB = new(wB.X - snap.Pivot.X, wB.Y - snap.Pivot.Y);
                            // Scaling runs along parent axes about the pivot, which differs from
                            // the node's own axes when the node is rotated.
                            Vec2 scaledRelA = new(relA.X * sx, relA.Y * sy);
                            Vec2 scaledRelB = new(relB.X * sx, relB.Y * sy);
                            Vec2 noRotA = new(snap.Pivot.X + scaledRelA.X, snap.Pivot.Y + scaledRelA.Y);
                            Vec2 noRotB = new(snap.Pivot.X + scaledRelB.X, snap.Pivot.Y + scaledRelB.Y);

                            // Offsets are taken from the node's new position and rotated by the
                            // inverse angle, which puts the segment back in node-local space under
                            // the unchanged rotation; with rotation 0, position and pivot at the
                            // origin and factors (2,3), endpoint (1,2) becomes (2,6).
                            float offAX = noRotA.X - newPos.X;
                            float offAY = noRotA.Y - newPos.Y;
                            float offBX = noRotB.X - newPos.X;
                            float offBY = noRotB.Y - newPos.Y;

                            Vec2 targetA = new(offAX * inRc - offAY * inRs, offAX * inRs + offAY * inRc);
                            Vec2 targetB = new(offBX * inRc - offBY * inRs, offBX * inRs + offBY * inRc);
                            stk.Segments.Add(new StrokeNode.Segment(targetA, targetB));
                        }
                    }
                    break;
            }
        });

        TransformPreviewed?.Invoke(_doc);
    }

    public void Commit()
    {
        if (_doc is null)
            return;

        // Listeners receive the document before the session is cleared, and the nodes keep their
        // last preview values.
        TransformCommitted?.Invoke(_doc);
        ClearSession();
    }

    /// <summary>
    /// Writes the baseline values back to each node that is still found and skips nodes removed
    /// since Begin; it raises TransformPreviewed, not TransformCommitted.
    /// </summary>
    public void Cancel()
    {
        // With no open session it only clears state, so a second Cancel does nothing more.
        if (_doc is null || _snapshots is null)
        {
            ClearSession();
            return;
        }

        foreach (var snap in _snapshots)
        {
            var node = _doc.FindNode(snap.Id);
            if (node is null)
                continue;
            node.Position = snap.Position;
            node.Rotation = snap.Rotation;
            switch (node)
            {
                case GroupNode gn:
                    if (snap.GroupScale.HasValue) gn.Scale = snap.GroupScale.Value;
                    break;
                case CircleNode c:
                    if (snap.CircleRadius.HasValue) c.Radius = snap.CircleRadius.Value;
                    break;
                case EllipseNode e:
                    if (snap.EllipseRadii.HasValue) e.Radii = new Vec2(snap.EllipseRadii.Value.Item1, snap.EllipseRadii.Value.Item2);
                    break;
                case RectNode r:
                    if (snap.RectSize.HasValue) r.Size = new Vec2(snap.RectSize.Value.Item1, snap.RectSize.Value.Item2);
                    break;
                case CapsuleNode cap:
                    if (snap.CapsuleSize.HasValue) cap.Size = new Vec2(snap.CapsuleSize.Value.Item1, snap.CapsuleSize.Value.Item2);
                    break;
                case AnnulusNode ann:
                    if (snap.AnnulusRadii.HasValue) { ann.OuterRadius = snap.AnnulusRadii.Value.Item1; ann.InnerRadius = snap.AnnulusRadii.Value.Item2; }
                    break;
                case RegularPolygonNode rp:
                    if (snap.RegularPolygonRadius.HasValue) rp.Radius = snap.RegularPolygonRadius.Value;
                    break;
                case BezierNode bz:
                    if (snap.BezierThickness.HasValue) bz.Thickness = snap.BezierThickness.Value;
                    // Lists are refilled with Clear and AddRange, so each node keeps its own list
                    // instance.
                    if (snap.BezierPoints is not null) { bz.Points.Clear(); bz.Points.AddRange(snap.BezierPoints); }
                    break;
                case PolyNode py:
                    if (snap.PolyVertices is not null) { py.Vertices.Clear(); py.Vertices.AddRange(snap.PolyVertices); }
                    break;
                case PolyCurveNode pc:
                    if (snap.CurvePoints is not null) { pc.Points.Clear(); pc.Points.AddRange(snap.CurvePoints); }
                    break;
                case SdfTextNode tn:
                    if (snap.TextFontSize.HasValue) tn.FontSize = snap.TextFontSize.Value;
                    if (snap.TextLetterSpacing.HasValue) tn.LetterSpacing = snap.TextLetterSpacing.Value;
                    break;
                case StrokeNode stk:
                    if (snap.StrokeThickness.HasValue) stk.Thickness = snap.StrokeThickness.Value;
                    if (snap.StrokeSegments is not null)
                    {
                        stk.Segments.Clear();
                        foreach (var seg in snap.StrokeSegments)
                        {
                            stk.Segments.Add(new StrokeNode.Segment(seg.Item1, seg.Item2));
                        }
                    }
                    break;
            }
        }
        TransformPreviewed?.Invoke(_doc);
        ClearSession();
    }

    /// <summary>
    /// One-shot move: a whole session with a single update, raising one preview and one commit
    /// event; the pivot is left at its default because moving ignores it, and calling this during
    /// an interactive session replaces that session.
    /// </summary>
    public void Move(Document document, Vec2 deltaWorld)
    {
        Begin(document, TransformMode.Move, default);
        UpdateMove(deltaWorld);
        Commit();
    }

    /// <summary>
    /// One-shot rotation about pivotWorld, with the same single-update session as Move.
    /// </summary>
    public void Rotate(Document document, float deltaDegrees, Vec2 pivotWorld)
    {
        Begin(document, TransformMode.Rotate, pivotWorld);
        UpdateRotate(deltaDegrees);
        Commit();
    }

    /// <summary>
    /// One-shot scale about pivotWorld; factors behave as in UpdateScale, including the clamps and
    /// the mean factor for single-size measures.
    /// </summary>
    public void Scale(Document document, float scaleX, float scaleY, Vec2 pivotWorld)
    {
        Begin(document, TransformMode.Scale, pivotWorld);
        UpdateScale(scaleX, scaleY);
        Commit();
    }

    /// <summary>
    /// Resolves each snapshot to its live node by id, skipping ids no longer in the document; it
    /// marks the document dirty even when no node is found.
    /// </summary>
    private static void Apply(Document doc, List<NodeSnapshot> snaps, Action<SdfNode, NodeSnapshot> action)
    {
        foreach (var snap in snaps)
        {
            var node = doc.FindNode(snap.Id);
            if (node is not null)
                action(node, snap);
        }

        doc.IsDirty = true;
    }

    /// <summary>
    /// Resets only the two fields that the update methods check; _mode and _pivot keep their last
    /// values.
    /// </summary>
    private void ClearSession()
    {
        _doc = null;
        _snapshots = null;
    }

    /// <summary>
    /// Baseline of one node taken at Begin; tuple fields hold X then Y, except AnnulusRadii, which
    /// holds the outer radius then the inner one, and stroke segments are stored as node-local
    /// endpoint pairs.
    /// </summary>
    private sealed class NodeSnapshot
    {
        public Guid Id { get; init; }
        public Vec2 Position { get; init; }
        public float Rotation { get; init; }
        public Frame2D Frame { get; init; }
        public Vec2 Pivot { get; init; }
        public float? GroupScale { get; init; }
        public float? CircleRadius { get; init; }
        public (float, float)? EllipseRadii { get; init; }
        public (float, float)? RectSize { get; init; }
        public (float, float)? CapsuleSize { get; init; }
        public (float, float)? AnnulusRadii { get; init; }
        public float? RegularPolygonRadius { get; init; }
        public float? StrokeThickness { get; init; }
        public List<(Vec2, Vec2)>? StrokeSegments { get; init; }
        public List<Vec2>? BezierPoints { get; init; }
        public float? BezierThickness { get; init; }
        public List<Vec2>? PolyVertices { get; init; }
        public List<Vec2>? CurvePoints { get; init; }
        public float? TextFontSize { get; init; }
        public float? TextLetterSpacing { get; init; }
    }
}
