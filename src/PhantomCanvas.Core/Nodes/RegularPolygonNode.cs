/*
 * Signed distance field for a regular polygon with Sides corners on a circle of Radius, centred on
 * Position and rotated by Rotation degrees. EvaluateSdf converts the point to local space and
 * calls SdRegularNgonLocal, which snaps the point's angle to the nearest edge direction. GetBounds
 * uses the square around the corner circle.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class RegularPolygonNode : SdfNode
{
    public int Sides { get; set; } = 3;
    public float Radius { get; set; } = 60f;

    public float Width { get => Radius * 2f; set => Radius = value * 0.5f; }
    public float Height { get => Radius * 2f; set => Radius = value * 0.5f; }

    private static float SdRegularNgonLocal(in Vec2 p, int n, float r)
    {
        // Fewer than three sides are raised to three; an is the angle of one sector and he is half
        // of it.
        float nf = MathF.Max(3f, n);
        float an = MathF.Tau / nf;
        float he = MathF.PI / nf;

        float bn = MathF.Atan2(p.Y, p.X);
        float len = p.Length;

        // The point's angle is rounded to the nearest edge-normal direction, its length is
        // projected onto that normal, and the apothem r·cos(π/n) is subtracted. For a square with
        // r = 60, the apothem is about 42.4, so point (50, 0) gives 50 - 42.4 ≈ 7.6.
        return MathF.Cos(MathF.Floor(0.5f + bn / an) * an - bn) * len - r * MathF.Cos(he);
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

        // Sides and Radius are clamped here as well, so a node with Sides 0 draws a triangle and a
        // non-positive radius draws a tiny shape.
        float d = SdRegularNgonLocal(in p, System.Math.Max(3, Sides), MathF.Max(0.0001f, Radius));

        return d * Scale;
    }

    public override Aabb GetBounds()
    {
        // A negative radius gives a zero-size box. The circle through the corners encloses the
        // shape at every angle, so Rotation is not needed.
        float ext = MathF.Max(0f, Radius) * Scale;
        return new Aabb(Position.X - ext, Position.Y - ext, Position.X + ext, Position.Y + ext);
    }

    public override SdfNode Clone()
    {
        return new RegularPolygonNode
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
            Sides = Sides,
            Radius = Radius
        };
    }
}
