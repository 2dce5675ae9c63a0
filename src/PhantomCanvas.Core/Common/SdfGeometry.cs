namespace PhantomCanvas.Core.Common;

/// <summary>
/// Signed distance helpers for shapes evaluated on the CPU.
/// </summary>
public static class SdfGeometry
{
    /// <summary>
    /// Samples per cubic segment when a path is flattened.
    /// </summary>
    public const int CurveSteps = 10;

    /// <summary>
    /// The document-pixel point expressed in the node's own space, so every shape then reduces to a
    /// centred signed field divided back by the scale the caller multiplies out.
    /// </summary>
    public static Vec2 ToLocal(Vec2 worldPoint, Vec2 position, float rotation, float scale)
    {
        Vec2 d = worldPoint - position;
        const float DegToRad = MathF.PI / 180f;
        float c = MathF.Cos(-rotation * DegToRad), s = MathF.Sin(-rotation * DegToRad);
        return new Vec2(d.X * c - d.Y * s, d.X * s + d.Y * c) / scale;
    }

    /// <summary>One cubic Bezier segment evaluated at <paramref name="t"/>, in Bernstein form.</summary>
    public static Vec2 Cubic(Vec2 start, Vec2 control1, Vec2 control2, Vec2 end, float t)
    {
        float u = 1f - t;
        return start * (u * u * u)
            + control1 * (3f * u * u * t)
            + control2 * (3f * u * t * t)
            + end * (t * t * t);
    }

    /// <summary>
    /// Signed distance to a closed polygon; negative inside.
    /// </summary>
    public static float PolygonDistance(Vec2 point, IReadOnlyList<Vec2> vertices)
    {
        if (vertices.Count < 3)
        {
            return float.PositiveInfinity;
        }

        float bestSquared = float.PositiveInfinity;
        bool inside = false;
        Vec2 previous = vertices[vertices.Count - 1];
        foreach (Vec2 current in vertices)
        {
            AccumulateEdge(point, previous, current, ref bestSquared, ref inside);
            previous = current;
        }
        return MathF.Sqrt(bestSquared) * (inside ? -1f : 1f);
    }

    /// <summary>One flattened sample of a path, following <see cref="CurveSteps"/>.</summary>
    public static Vec2 CurvePoint(IReadOnlyList<Vec2> points, int sample)
    {
        int segment = sample / CurveSteps;
        float t = sample % CurveSteps / (float)CurveSteps;
        int i = segment * 3;
        return Cubic(points[i], points[i + 1], points[i + 2], points[(i + 3) % points.Count], t);
    }

    /// <summary>Distance to the closed, flattened Bezier path, signed by its crossing count.</summary>
    public static float CurveDistance(Vec2 point, IReadOnlyList<Vec2> points)
    {
        int n = points.Count / 3 * CurveSteps;
        if (n < 3)
        {
            return float.PositiveInfinity;
        }

        float bestSquared = float.PositiveInfinity;
        bool inside = false;
        Vec2 previous = CurvePoint(points, n - 1);
        for (int i = 0; i < n; i++)
        {
            Vec2 current = CurvePoint(points, i);
            AccumulateEdge(point, previous, current, ref bestSquared, ref inside);
            previous = current;
        }
        return MathF.Sqrt(bestSquared) * (inside ? -1f : 1f);
    }

    /// <summary>Folds the segment <c>[a, b]</c> into the running squared distance and flips the inside flag on a ray crossing.</summary>
    private static void AccumulateEdge(Vec2 point, Vec2 a, Vec2 b, ref float squared, ref bool inside)
    {
        Vec2 edge = b - a;
        Vec2 offset = point - a;
        float t = edge.LengthSquared > 0f ? Math.Clamp((offset.X * edge.X + offset.Y * edge.Y) / edge.LengthSquared, 0f, 1f) : 0f;
        squared = MathF.Min(squared, (offset - edge * t).LengthSquared);
        if (a.Y > point.Y != b.Y > point.Y && point.X < a.X + (point.Y - a.Y) * edge.X / edge.Y)
        {
            inside = !inside;
        }
    }
}
