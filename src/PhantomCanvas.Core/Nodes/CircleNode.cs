/*
 * Signed distance field for a disc of Radius centred on Position. EvaluateSdf maps the point into
 * local space and returns its distance from the centre minus the radius. GetBounds returns the
 * square around the scaled radius, and Clone copies the settings and Radius.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class CircleNode : SdfNode
{
    public float Radius { get; set; } = 50f;

    /// <summary>
    /// Width and Height both set Radius to half the given value, so they always read back equal.
    /// </summary>
    public float Width { get => Radius * 2f; set => Radius = value * 0.5f; }
    public float Height { get => Radius * 2f; set => Radius = value * 0.5f; }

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

        // The point is divided by Scale and the distance multiplied back; with Radius 50 and Scale
        // 2, a point 130 away gives (65 - 50) * 2 = 30.
        if (System.Math.Abs(Scale - 1f) > 0.001f)
        {
            p = new Vec2(p.X / Scale, p.Y / Scale);
        }

        // Exact circle SDF.
        return (p.Length - Radius) * Scale;
    }

    public override Aabb GetBounds()
    {
        float extR = Radius * Scale;
        return new Aabb(Position.X - extR, Position.Y - extR, Position.X + extR, Position.Y + extR);
    }

    public override SdfNode Clone()
    {
        return new CircleNode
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
            Radius = Radius
        };
    }
}
