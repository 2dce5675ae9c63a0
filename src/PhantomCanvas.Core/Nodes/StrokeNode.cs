/*
 * Signed distance field for a stroke made of straight segments in local coordinates, each drawn as
 * a capsule of the same Thickness. EvaluateSdf converts the point to local space and keeps the
 * smallest capsule distance over all segments. GetBounds rotates and scales each segment's end
 * points, pads them by the scaled radius, and moves the result by Position. Clone copies every
 * segment into the clone's own list.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class StrokeNode : SdfNode
{
    /// <summary>
    /// Segment end points are in local units, before Scale, Rotation and Position are applied.
    /// </summary>
    public struct Segment
    {
        public Vec2 A;
        public Vec2 B;

        public Segment(Vec2 a, Vec2 b)
        {
            A = a;
            B = b;
        }
    }

    /// <summary>
    /// The list has no setter, so callers edit it in place; segments do not have to connect to each
    /// other.
    /// </summary>
    public List<Segment> Segments { get; } = new();
    public float Thickness { get; set; } = 10f;

    /// <summary>
    /// Projects p onto the segment, clamps the parameter to 0..1 so the nearest point stays between
    /// the ends, and subtracts r. The squared length is floored at 1e-6, so a zero-length segment
    /// acts as a disc around a.
    /// </summary>
    private static float SdCapsuleLocal(in Vec2 p, in Vec2 a, in Vec2 b, float r)
    {
        Vec2 ba = b - a;
        Vec2 pa = p - a;
        float h = MathF.Max(1e-6f, ba.X * ba.X + ba.Y * ba.Y);
        // For a = (0, 0), b = (10, 0) and p = (15, 0), the raw parameter 1.5 clamps to 1, the
        // nearest point is (10, 0), and with r = 5 the result is 5 - 5 = 0.
        float t = MathF.Max(0f, MathF.Min(1f, (pa.X * ba.X + pa.Y * ba.Y) / h));

        Vec2 ptSeg = new Vec2(a.X + t * ba.X, a.Y + t * ba.Y);
        float dx = p.X - ptSeg.X;
        float dy = p.Y - ptSeg.Y;
        return MathF.Sqrt(dx * dx + dy * dy) - r;
    }

    public override float EvaluateSdf(Vec2 worldPoint)
    {
        Vec2 p = worldPoint - Position;
        if (System.Math.Abs(Rotation) > 0.001f)
        {
            float rad = Rotation * MathF.PI / 180f;
            float c = MathF.Cos(-rad);
            float s = MathF.Sin(-rad);
            p = new Vec2(p.X * c - p.Y * s, p.X * s + p.Y * c);
        }

        if (System.Math.Abs(Scale - 1f) > 0.001f)
        {
            p = new Vec2(p.X / Scale, p.Y / Scale);
        }

        // Half the thickness is the capsule radius, floored at 0.0005, so a zero or negative
        // thickness still leaves a hairline.
        float r = MathF.Max(0.0005f, Thickness * 0.5f);
        // With no segments, d stays infinite, so an empty stroke draws nothing.
        float d = float.PositiveInfinity;

        foreach (var seg in Segments)
        {
            float sdSeg = SdCapsuleLocal(in p, seg.A, seg.B, r);
            d = MathF.Min(d, sdSeg);
        }

        return d * MathF.Abs(Scale);
    }

    public override Aabb GetBounds()
    {
        // An empty stroke gets a zero-size box at Position.
        if (Segments.Count == 0) return new Aabb(Position, Position);

        // The padding uses |Scale|, so a negative scale still grows the box outward.
        float r = MathF.Max(0.0005f, Thickness * 0.5f) * MathF.Abs(Scale);
        float rad = Rotation * MathF.PI / 180f;
        float c = MathF.Cos(rad);
        float s = MathF.Sin(rad);
        float minX = float.PositiveInfinity;
        float minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity;
        float maxY = float.NegativeInfinity;

        foreach (var seg in Segments)
        {
            // End points are rotated and then scaled; since rotation and uniform scale commute,
            // the order does not change the result. Padding each end by r covers the rounded caps.
            float ax = (seg.A.X * c - seg.A.Y * s) * Scale;
            float ay = (seg.A.X * s + seg.A.Y * c) * Scale;
            float bx = (seg.B.X * c - seg.B.Y * s) * Scale;
            float by = (seg.B.X * s + seg.B.Y * c) * Scale;

            minX = MathF.Min(minX, MathF.Min(ax, bx) - r);
            minY = MathF.Min(minY, MathF.Min(ay, by) - r);
            maxX = MathF.Max(maxX, MathF.Max(ax, bx) + r);
            maxY = MathF.Max(maxY, MathF.Max(ay, by) + r);
        }

        float px = Position.X;
        float py = Position.Y;
        return new Aabb(minX + px, minY + py, maxX + px, maxY + py);
    }

    public override SdfNode Clone()
    {
        var clone = new StrokeNode
        {
            Name = Name,
            Visible = Visible,
            Locked = Locked,
            LayerId = LayerId,
            Position = Position,
            Rotation = Rotation,
            Scale = Scale,
            BlendMode = BlendMode,
            Smoothing = Smoothing,
            CarveOffset = CarveOffset,
            FillColor = FillColor,
            StrokeColor = StrokeColor,
            StrokeEnabled = StrokeEnabled,
            Thickness = Thickness
        };
        // Segments is get-only, so the clone's list is filled here rather than in the initializer.
        foreach (var seg in Segments)
        {
            clone.Segments.Add(new Segment(seg.A, seg.B));
        }
        return clone;
    }
}
