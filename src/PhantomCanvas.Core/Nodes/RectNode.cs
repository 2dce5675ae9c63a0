/*
 * Signed distance field for a box of Size with optional rounded corners, centred on Position and
 * rotated by Rotation degrees. EvaluateSdf applies the rounded-box formula in local space.
 * GetBounds returns the axis-aligned box around the rotated rectangle, and Clone copies the
 * settings, Size and CornerRadius.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class RectNode : SdfNode
{
    public Vec2 Size { get; set; } = new Vec2(100f, 60f);
    public float CornerRadius { get; set; } = 0f;

    public float Width { get => Size.X; set => Size = new Vec2(value, Size.Y); }
    public float Height { get => Size.Y; set => Size = new Vec2(Size.X, value); }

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

        Vec2 halfSize = Size * 0.5f;
        // The half-size is shrunk by CornerRadius and the radius subtracted again below, which
        // rounds the corners while keeping the straight edges in place. With Size (100, 60) and
        // radius 10, point (60, 0) gives d = (20, -20) and a distance of 20 - 10 = 10.
        Vec2 d = new Vec2(System.Math.Abs(p.X), System.Math.Abs(p.Y)) - halfSize + new Vec2(CornerRadius, CornerRadius);

        Vec2 outD = new Vec2(System.Math.Max(d.X, 0f), System.Math.Max(d.Y, 0f));
        // Outside, outD carries the distance past the nearest edge or corner. Inside, outD is zero
        // and the larger of the negative components gives the distance to the nearest edge.
        return (outD.Length + System.Math.Min(System.Math.Max(d.X, d.Y), 0f) - CornerRadius) * Scale;
    }

    public override Aabb GetBounds()
    {
        Vec2 ext = Size * 0.5f * Scale;
        float rad = Rotation * MathF.PI / 180f;
        float c = System.Math.Abs(MathF.Cos(rad));
        float s = System.Math.Abs(MathF.Sin(rad));
        // At 0 degrees c is 1 and s is 0, so ext is unchanged; at 90 degrees the default
        // half-extent (50, 30) becomes (30, 50).
        ext = new Vec2(ext.X * c + ext.Y * s, ext.X * s + ext.Y * c);
        return new Aabb(Position.X - ext.X, Position.Y - ext.Y, Position.X + ext.X, Position.Y + ext.Y);
    }

    public override SdfNode Clone()
    {
        return new RectNode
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
            Size = Size,
            CornerRadius = CornerRadius
        };
    }
}
