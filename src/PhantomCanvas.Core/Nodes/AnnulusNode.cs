/*
 * Describes a ring as a signed distance field. The ring is stored as two radii around Position,
 * and EvaluateSdf measures how far a canvas point lies from the band between them, negative inside
 * the band. GetBounds returns a square around the scaled outer radius, and Clone copies every
 * shared node setting plus both radii.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class AnnulusNode : SdfNode
{
    public float OuterRadius { get; set; } = 60f;
    public float InnerRadius { get; set; } = 30f;

    /// <summary>
    /// Width and Height both map onto OuterRadius alone, so setting either one changes the other
    /// and leaves InnerRadius untouched; for example, Width = 100 gives OuterRadius 50.
    /// </summary>
    public float Width { get => OuterRadius * 2f; set => OuterRadius = value * 0.5f; }
    public float Height { get => OuterRadius * 2f; set => OuterRadius = value * 0.5f; }

    public override float EvaluateSdf(Vec2 worldPoint)
    {
        Vec2 p = worldPoint - Position;
        // Note: Annulus is rotationally symmetric so rotation does not impact the SDF curve,
        // but we apply scale for consistency.
        if (System.Math.Abs(Scale - 1f) > 0.001f)
        {
            p = new Vec2(p.X / Scale, p.Y / Scale);
        }

        float len = p.Length;
        float centerRad = (OuterRadius + InnerRadius) * 0.5f;
        // The ring is treated as a thickened circle. With the defaults 60 and 30, the centre line
        // sits at radius 45 with half-thickness 15, so a point at distance 45 gives -15 and a
        // point at distance 70 gives |70 - 45| - 15 = 10.
        float width = (OuterRadius - InnerRadius) * 0.5f;

        return (MathF.Abs(len - centerRad) - width) * Scale;
    }

    public override Aabb GetBounds()
    {
        float ext = OuterRadius * Scale;
        return new Aabb(Position.X - ext, Position.Y - ext, Position.X + ext, Position.Y + ext);
    }

    public override SdfNode Clone()
    {
        return new AnnulusNode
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
            OuterRadius = OuterRadius,
            InnerRadius = InnerRadius
        };
    }
}
