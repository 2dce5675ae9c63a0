/*
 * Signed distance field for an arbitrary polygon whose Vertices are in node-local coordinates.
 * EvaluateSdf hands the point to SdfGeometry.ToLocal and PolygonDistance and rescales the distance
 * by |Scale|. GetBounds transforms each vertex to canvas space and takes their extent, and Clone
 * copies the vertex list into the clone's own list.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class PolyNode : SdfNode
{
    public List<Vec2> Vertices { get; set; } = new();

    public override float EvaluateSdf(Vec2 worldPoint)
    {
        // Zero scale collapses the shape, so the method reports infinite distance before
        // converting the point into local space.
        if (Scale == 0f)
        {
            return float.PositiveInfinity;
        }

        Vec2 localPoint = SdfGeometry.ToLocal(worldPoint, Position, Rotation, Scale);
        // Multiplying by the absolute scale keeps inside negative and outside positive even when
        // Scale is negative.
        return SdfGeometry.PolygonDistance(localPoint, Vertices) * MathF.Abs(Scale);
    }

    public override Aabb GetBounds()
    {
        // No vertices gives a zero-size box at Position.
        if (Vertices.Count == 0) return new Aabb(Position, Position);

        float minX = float.PositiveInfinity;
        float minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity;
        float maxY = float.NegativeInfinity;

        // Each vertex is scaled, rotated by Rotation degrees, then moved by Position. For example,
        // vertex (10, 0) at Scale 2, Rotation 90 and Position (5, 5) lands at (5, 25).
        float rad = Rotation * MathF.PI / 180f;
        float c = MathF.Cos(rad);
        float s = MathF.Sin(rad);
        bool hasRot = System.Math.Abs(Rotation) > 0.001f;

        foreach (var v in Vertices)
        {
            float vx = v.X * Scale;
            float vy = v.Y * Scale;
            float px, py;
            if (hasRot)
            {
                px = vx * c - vy * s + Position.X;
                py = vx * s + vy * c + Position.Y;
            }
            else
            {
                px = vx + Position.X;
                py = vy + Position.Y;
            }

            minX = System.Math.Min(minX, px);
            minY = System.Math.Min(minY, py);
            maxX = System.Math.Max(maxX, px);
            maxY = System.Math.Max(maxY, py);
        }

        // No padding is added, because the polygon outline has no thickness.
        return new Aabb(minX, minY, maxX, maxY);
    }

    public override SdfNode Clone()
    {
        var clone = new PolyNode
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
        clone.Vertices.AddRange(Vertices);
        return clone;
    }
}
