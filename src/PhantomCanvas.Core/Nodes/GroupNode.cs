using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

/// <summary>
/// A signed-distance sample at a point.
///
/// <see cref="Distance"/> is negative inside and positive outside.
///
/// <see cref="Fill"/> and <see cref="Stroke"/> are the colors and <see cref="StrokeEnabled"/> is the
/// per-pixel stroke flag. They travel with the shape they came from so that combining two shapes can
/// hand each pixel the color and stroke setting of whichever shape owns it.
/// </summary>
public struct SdfSample
{
    public float Distance;
    public ColorRgba Fill;
    public ColorRgba Stroke;
    public bool StrokeEnabled;

    /// <summary>
    /// Whether any shape contributed at all. Treat <see cref="Distance"/> as meaningless when this
    /// is false.
    /// </summary>
    public readonly bool HasShape => Distance != float.MaxValue;

    public static SdfSample Empty => new()
    {
        Distance = float.MaxValue,
        Fill = ColorRgba.White,
        Stroke = ColorRgba.Black,
        StrokeEnabled = true
    };
}

/// <summary>
/// Combines the signed-distance samples of several nodes.
/// </summary>
public static class SdfCompositor
{
    /// <summary>
    /// Evaluates child nodes in order, combining each visible node's sample with the
    /// accumulated one using that node's blend mode.
    /// </summary>
    public static SdfSample Evaluate(IReadOnlyList<SdfNode> nodes, Vec2 point)
    {
        SdfSample acc = SdfSample.Empty;

        for (int i = 0; i < nodes.Count; i++)
        {
            SdfNode node = nodes[i];
            if (!node.Visible)
            {
                continue;
            }

            SdfSample operand = node.Sample(point);
            if (!operand.HasShape)
            {
                continue;
            }

            Combine(ref acc, in operand, node.BlendMode, node.Smoothing, node.CarveOffset);
        }

        return acc;
    }

    /// <summary>
    /// Combines two samples with the given boolean mode, writing the result into
    /// <paramref name="acc"/>.
    /// </summary>
    public static void Combine(
        ref SdfSample acc, in SdfSample operand, BlendMode mode, float k, float carveOffset)
    {
        if (!acc.HasShape)
        {
            acc = operand;
            return;
        }

        float a = acc.Distance;
        float b = operand.Distance;

        switch (mode)
        {
            case BlendMode.Union:
                if (k > 0f)
                {
                    float h = Math.Clamp(0.5f + 0.5f * (b - a) / (k + 1e-6f), 0f, 1f);
                    acc.Distance = Lerp(b, a, h) - k * h * (1f - h);
                    TakeBlend(ref acc, in operand, h);
                }
                else if (b < a)
                {
                    TakeColors(ref acc, in operand, b);
                }
                break;

            case BlendMode.Intersect:
                if (k > 0f)
                {
                    acc.Distance = SmoothMax(a, b, k, out float h);
                    TakeBlend(ref acc, in operand, h);
                }
                else if (b > a)
                {
                    TakeColors(ref acc, in operand, b);
                }
                break;

            case BlendMode.Subtract:
                acc.Distance = k > 0f ? SmoothMax(a, -b, k, out _) : MathF.Max(a, -b);
                break;

            case BlendMode.Carve:
                // Cut the child's outline back inward by a constant before the
                // subtraction, leaving a constant-width rim of the accumulated geometry.
                float cut = -(b - carveOffset);
                acc.Distance = k > 0f
                    ? SmoothMax(a, cut, k, out _)
                    : MathF.Max(a, cut);
                if (b < acc.Distance)
                {
                    TakeColors(ref acc, in operand, b);
                }
                break;
        }
    }

    // Polynomial smooth maximum, taken as the negated smooth minimum of the negated distances.
    private static float SmoothMax(float a, float b, float k, out float h)
    {
        float p = -a;
        float q = -b;
        h = Math.Clamp(0.5f + 0.5f * (q - p) / (k + 1e-6f), 0f, 1f);
        return -(Lerp(q, p, h) - k * h * (1f - h));
    }

    private static float Lerp(float from, float to, float t) =>
        from + (to - from) * t;

    /// <summary>
    /// A pixel taken outright from the operand owns that operand's colors and stroke
    /// setting. The colors are not blended alongside the distances.
    /// </summary>
    private static void TakeColors(ref SdfSample acc, in SdfSample operand, float distance)
    {
        acc.Distance = distance;
        acc.Fill = operand.Fill;
        acc.Stroke = operand.Stroke;
        acc.StrokeEnabled = operand.StrokeEnabled;
    }

    /// <summary>
    /// Inside the smooth transition band both shapes genuinely overlap and neither
    /// owns the pixel, so the colors are interpolated there and only there. The
    /// stroke flag holds rather than interpolating, since a stroke toggled off on
    /// one side of a blend should not ghost across the band.
    /// </summary>
    private static void TakeBlend(ref SdfSample acc, in SdfSample operand, float h)
    {
        acc.Fill = LerpColor(operand.Fill, acc.Fill, h);
        acc.Stroke = LerpColor(operand.Stroke, acc.Stroke, h);
        acc.StrokeEnabled = h >= 0.5f ? acc.StrokeEnabled : operand.StrokeEnabled;
    }

    private static ColorRgba LerpColor(ColorRgba from, ColorRgba to, float t)
    {
        static byte Channel(byte f, byte s, float a) =>
            (byte)Math.Clamp(Lerp(f / 255f, s / 255f, a) * 255f + 0.5f, 0, 255);

        return new ColorRgba(Channel(from.R, to.R, t), Channel(from.G, to.G, t),
                              Channel(from.B, to.B, t), Channel(from.A, to.A, t));
    }
}

/// <summary>
/// A group node: a container for child SDF nodes, with its own transform, blend mode, and
/// optional offset/outline post-processing.
/// </summary>
public class GroupNode : SdfNode
{
    /// <summary>
    /// Maximum allowed group nesting depth, counting the group itself.
    /// </summary>
    public const int MaxNestingDepth = 7;

    /// <summary>
    /// Outward displacement of the combined shape, in unscaled local units. Positive values
    /// grow the shape; negative values erode it.
    /// </summary>
    public float Offset { get; set; } = 0;

    /// <summary>
    /// Width of an outline band around the combined shape, in unscaled local units. Zero or
    /// a negative value means no band.
    /// </summary>
    public float Outline { get; set; } = 0;

    /// <summary>Applies this group's offset and/or band to a distance already in this node's local units.</summary>
    public float Modify(float distance)
    {
        distance -= Offset;

        if (Outline > 0)
        {
            distance = MathF.Abs(distance) - Outline * 0.5f;
        }

        return distance;
    }

    /// <summary>
    /// Gets the nesting level of the node.
    /// </summary>
    public int NestingDepth
    {
        get
        {
            int maxDepth = Children.OfType<GroupNode>()
                                   .Select(g => g.NestingDepth)
                                   .DefaultIfEmpty(0)
                                   .Max();
            return 1 + maxDepth;
        }
    }

    /// <summary>
    /// Enumerates all descendant nodes.
    /// </summary>
    public IEnumerable<SdfNode> Descendants()
    {
        foreach (var child in Children)
        {
            yield return child;
            if (child is GroupNode group)
            {
                foreach (var desc in group.Descendants())
                    yield return desc;
            }
        }
    }

    /// <summary>
    /// A point in the containing space carried into this group's own local units, undoing
    /// <see cref="Position"/>, <see cref="Rotation"/>, and <see cref="Scale"/>.
    /// </summary>
    public Vec2 ToLocal(Vec2 parentPoint)
    {
        Vec2 local = parentPoint - Position;

        if (MathF.Abs(Rotation) > 0.001f)
        {
            float r = -Rotation * MathF.PI / 180.0f;
            float cos = MathF.Cos(r);
            float sin = MathF.Sin(r);
            local = new Vec2(
                local.X * cos - local.Y * sin,
                local.X * sin + local.Y * cos);
        }

        if (MathF.Abs(Scale - 1.0f) > 0.001f)
        {
            local /= Scale;
        }

        return local;
    }

    /// <summary>
    /// Samples every visible child combined with its blend mode, carrying the winning
    /// child's colors and stroke setting, then applies this group's own offset/outline on top.
    /// </summary>
    public override SdfSample Sample(Vec2 point)
    {
        Vec2 local = ToLocal(point);

        SdfSample composed = SdfCompositor.Evaluate(Children, local);
        if (!composed.HasShape)
        {
            return composed;
        }

        composed.Distance = Modify(composed.Distance);

        if (MathF.Abs(Scale - 1.0f) > 0.001f)
        {
            composed.Distance *= Scale;
        }

        return composed;
    }

    public override float EvaluateSdf(Vec2 worldPoint) => Sample(worldPoint).Distance;

    /// <summary>
    /// Computes bounds enclosing the visible children, padded for smoothing, offset and outline.
    /// </summary>
    public override Aabb GetBounds()
    {
        Aabb? combined = null;
        float padding = 0;

        foreach (var child in Children)
        {
            if (!child.Visible) continue;

            Aabb cb = child.GetBounds();
            combined = combined is { } c ? Aabb.Union(c, cb) : cb;
            padding = MathF.Max(padding, child.Smoothing * 0.25f);
        }

        // Only a positive outward Offset grows the shape; negative Offset (erosion) shrinks
        // it, so treating it as growth would only over-pad the bounds. A positive Outline's
        // band extends half its width to each side of the edge.
        padding += MathF.Max(0, Offset) + MathF.Max(0, Outline) * 0.5f;

        if (combined is not Aabb inner) return new Aabb(Position, Position);

        float s = Scale;
        var scaled = new Aabb(
            (inner.Min.X - padding) * s,
            (inner.Min.Y - padding) * s,
            (inner.Max.X + padding) * s,
            (inner.Max.Y + padding) * s);
        return scaled.Transformed(Position, Rotation);
    }

    /// <summary>
    /// Clones the group with fresh IDs, carrying over its transform, style, and modules.
    /// </summary>
    public override SdfNode Clone() => CloneCore(preserveIds: false);

    /// <summary>
    /// Duplicates the group without replacing its own or any descendant's ID.
    /// </summary>
    public override SdfNode CloneForEvaluation() => CloneCore(preserveIds: true);

    /// <summary>Clones this group's full transform, blend mode, and modules onto <see cref="Clone"/> or <see cref="CloneForEvaluation"/>'s result.</summary>
    private GroupNode CloneCore(bool preserveIds)
    {
        var clone = new GroupNode
        {
            Id = preserveIds ? Id : Guid.NewGuid(),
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
            Offset = Offset,
            Outline = Outline,
            FillColor = FillColor,
            StrokeColor = StrokeColor,
            StrokeEnabled = StrokeEnabled
        };

        foreach (var child in Children)
        {
            var copy = preserveIds ? child.CloneForEvaluation() : child.Clone();
            copy.LayerId = LayerId;
            clone.Children.Add(copy);
        }

        return clone;
    }

    /// <summary>The group's child nodes, in evaluation order.</summary>
    public List<SdfNode> Children { get; } = new();
}
