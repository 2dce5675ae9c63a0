/*
 * Signed distance field for a stadium: a box of Size whose short ends are fully rounded, centred
 * on Position and turned by Rotation in degrees. EvaluateSdf brings the point into local space and
 * applies the rounded-box formula. GetBounds computes the rotated box's axis-aligned extent, and
 * Clone copies the shared settings and Size.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class CapsuleNode : SdfNode
{
    /// <summary>Canvas-space bounding size of the stadium/capsule. Half the height defines the rounded
    /// end radius; the width defines the overall length.</summary>
    public Vec2 Size { get; set; } = new Vec2(120f, 20f);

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

        var b = new Vec2(Size.X * 0.5f, Size.Y * 0.5f);
        // The corner radius equals half the height, so the ends are semicircles; with the default
        // 120 x 20, the half-size is (60, 10) and r is 10.
        float r = b.Y;

        // Shrinking the half-size by r and subtracting r at the end rounds the corners. For p =
        // (70, 0) with the defaults, d = (70 - 60 + 10, 0 - 10 + 10) = (20, 0), so the distance is
        // 20 - 10 = 10, which is 10 past the tip at x = 60.
        Vec2 d = new Vec2(MathF.Abs(p.X), MathF.Abs(p.Y)) - b + new Vec2(r, r);
        Vec2 outD = new Vec2(MathF.Max(d.X, 0f), MathF.Max(d.Y, 0f));
        return (outD.Length + MathF.Min(MathF.Max(d.X, d.Y), 0f) - r) * Scale;
    }

    public override Aabb GetBounds()
    {
        Vec2 ext = new Vec2(Size.X * 0.5f * Scale, Size.Y * 0.5f * Scale);
        if (System.Math.Abs(Rotation) > 0.001f)
        {
            float rad = Rotation * MathF.PI / 180f;
            float c = MathF.Abs(MathF.Cos(rad));
            float s = MathF.Abs(MathF.Sin(rad));
            // Each axis of the rotated rectangle's half-extent is the sum of its half-sides
            // weighted by |cos| and |sin|; at 90 degrees the default extent (60, 10) swaps to (10,
            // 60).
            ext = new Vec2(ext.X * c + ext.Y * s, ext.X * s + ext.Y * c);
        }
        return new Aabb(Position.X - ext.X, Position.Y - ext.Y, Position.X + ext.X, Position.Y + ext.Y);
    }

    public override SdfNode Clone()
    {
        return new CapsuleNode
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
            Size = Size
        };
    }
}
