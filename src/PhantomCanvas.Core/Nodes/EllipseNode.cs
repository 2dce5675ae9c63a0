/*
 * Signed distance field for an ellipse with half-axes Radii, centred on Position and rotated by
 * Rotation degrees. EvaluateSdf divides the local point by the radii so the ellipse becomes a unit
 * circle, then rescales the result. GetBounds returns the axis-aligned box of the rotated ellipse.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class EllipseNode : SdfNode
{
    public Vec2 Radii { get; set; } = new Vec2(60f, 40f);

    public float Width { get => Radii.X * 2f; set => Radii = new Vec2(value * 0.5f, Radii.Y); }
    public float Height { get => Radii.Y * 2f; set => Radii = new Vec2(Radii.X, value * 0.5f); }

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

        // The radii are floored at 0.0001, so the divisions below never divide by zero and
        // negative radii do not flip the sign.
        float rx = MathF.Max(0.0001f, Radii.X);
        float ry = MathF.Max(0.0001f, Radii.Y);

        // Normalized ellipse point
        var P = new Vec2(p.X / rx, p.Y / ry);
        float len = MathF.Sqrt(P.X * P.X + P.Y * P.Y);

        // The normalised radius minus one is scaled by the smaller radius, which matches the true
        // distance only along the shorter axis. With Radii (60, 40), the point (80, 0) gives
        // (80/60 - 1) * 40 ≈ 13.3, while its true distance to the ellipse is 20.
        return (len - 1f) * MathF.Min(rx, ry) * Scale;
    }

    public override Aabb GetBounds()
    {
        float rx = MathF.Max(0.0001f, Radii.X) * MathF.Abs(Scale);
        float ry = MathF.Max(0.0001f, Radii.Y) * MathF.Abs(Scale);
        float rad = Rotation * MathF.PI / 180f;
        float c = MathF.Cos(rad);
        float s = MathF.Sin(rad);

        // These are the half-width and half-height of the rotated ellipse's box: at 0 degrees they
        // are rx and ry, and at 90 degrees they swap. Because |Scale| is used above, a negative
        // scale still gives a positive extent.
        float w = MathF.Sqrt(rx * rx * c * c + ry * ry * s * s);
        float h = MathF.Sqrt(rx * rx * s * s + ry * ry * c * c);

        return new Aabb(Position.X - w, Position.Y - h, Position.X + w, Position.Y + h);
    }

    public override SdfNode Clone()
    {
        return new EllipseNode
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
            Radii = Radii
        };
    }
}
