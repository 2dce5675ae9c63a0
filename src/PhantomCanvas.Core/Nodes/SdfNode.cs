/*
 * Abstract base for every shape node. It holds identity, layer, transform, colour and blend
 * settings, and leaves EvaluateSdf, GetBounds and Clone to each shape. Sample bundles the distance
 * at a point with the colours, and CloneForEvaluation makes a copy that keeps the same Id.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public abstract class SdfNode
{
    public Guid Id { get => _id; init => _id = value; }
    /// <summary>
    /// Each new node gets a fresh random Id, so every Clone in the derived shapes starts with a
    /// different Id.
    /// </summary>
    private Guid _id = Guid.NewGuid();
    public string Name { get; set; } = "";
    public bool Visible { get; set; } = true;
    public bool Locked { get; set; }
    public Guid LayerId { get; set; }

    public Vec2 Position { get; set; }
    public float Rotation { get; set; }
    public float Scale { get; set; } = 1.0f;

    public ColorRgba FillColor { get; set; } = ColorRgba.White;
    public ColorRgba StrokeColor { get; set; } = ColorRgba.Black;
    public bool StrokeEnabled { get; set; } = true;
    public BlendMode BlendMode { get; set; } = BlendMode.Union;
    public float Smoothing { get; set; }
    public float CarveOffset { get; set; }

    public float Opacity
    {
        get => FillColor.A / 255f;
        set
        {
            // One alpha is written to both fill and stroke. For example, 0.5 becomes (byte)127.5 =
            // 127, so reading Opacity back gives about 0.498.
            byte a = (byte)(Math.Clamp(value, 0f, 1f) * 255);
            FillColor = new ColorRgba(FillColor.R, FillColor.G, FillColor.B, a);
            StrokeColor = new ColorRgba(StrokeColor.R, StrokeColor.G, StrokeColor.B, a);
        }
    }

    public abstract float EvaluateSdf(Vec2 worldPoint);
    public abstract Aabb GetBounds();
    public abstract SdfNode Clone();

    public virtual SdfSample Sample(Vec2 point)
    {
        return new SdfSample
        {
            Distance = EvaluateSdf(point),
            Fill = FillColor,
            Stroke = StrokeColor,
            StrokeEnabled = StrokeEnabled
        };
    }

    public virtual SdfNode CloneForEvaluation()
    {
        var clone = Clone();
        // The copy receives this node's Id here, which the init-only Id setter would not allow
        // after construction.
        clone._id = this._id;
        return clone;
    }

}
