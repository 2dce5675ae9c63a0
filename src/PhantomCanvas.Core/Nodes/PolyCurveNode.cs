using System;
using System.Collections.Generic;
using System.Linq;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

/// <summary>
/// Vector path node. Points hold a closed cubic Bezier path, three points per segment,
/// and the node's distance field is taken from that flattened curve.
/// </summary>
public class PolyCurveNode : SdfNode
{
    public List<Vec2> Points { get; } = new();

    /// <summary>
    /// Signed distance from a world-space point to this node's outline. Negative inside the shape.
    /// </summary>
    public override float EvaluateSdf(Vec2 worldPoint)
    {
        if (Scale == 0f) return float.PositiveInfinity;

        Vec2 local = SdfGeometry.ToLocal(worldPoint, Position, Rotation, Scale);
        return SdfGeometry.CurveDistance(local, Points) * MathF.Abs(Scale);
    }

    /// <summary>
    /// World-space bounding box covering the node's transformed points.
    /// </summary>
    public override Aabb GetBounds()
    {
        if (Points.Count == 0) return new Aabb(Position, Position);

        float minX = float.MaxValue, minY = float.MaxValue, maxX = float.MinValue, maxY = float.MinValue;
        foreach (var p in Points)
        {
            var transformed = TransformPoint(p);
            if (transformed.X < minX) minX = transformed.X;
            if (transformed.Y < minY) minY = transformed.Y;
            if (transformed.X > maxX) maxX = transformed.X;
            if (transformed.Y > maxY) maxY = transformed.Y;
        }

        return new Aabb(new Vec2(minX, minY), new Vec2(maxX, maxY));
    }

    private Vec2 TransformPoint(Vec2 p)
    {
        // Scale
        p = p * Scale;
        // Rotate
        if (Math.Abs(Rotation) > 0.001f)
        {
            float rad = Rotation * MathF.PI / 180f;
            float cosA = MathF.Cos(rad);
            float sinA = MathF.Sin(rad);
            p = new Vec2(p.X * cosA - p.Y * sinA, p.X * sinA + p.Y * cosA);
        }
        // Translate
        return p + Position;
    }

    public override SdfNode Clone()
    {
        var clone = new PolyCurveNode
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
            StrokeEnabled = StrokeEnabled
        };
        clone.Points.AddRange(Points);
        return clone;
    }
}
