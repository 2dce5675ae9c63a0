namespace PhantomCanvas.Core.Common;

/// <summary>An axis-aligned bounding box.</summary>
public readonly record struct Aabb(Vec2 Min, Vec2 Max)
{
    public Aabb(float minX, float minY, float maxX, float maxY)
        : this(new Vec2(minX, minY), new Vec2(maxX, maxY))
    {
    }

    /// <summary>The smallest box holding both boxes.</summary>
    public static Aabb Union(Aabb a, Aabb b) =>
        new(MathF.Min(a.Min.X, b.Min.X), MathF.Min(a.Min.Y, b.Min.Y),
            MathF.Max(a.Max.X, b.Max.X), MathF.Max(a.Max.Y, b.Max.Y));

    /// <summary>
    /// The box around this box's corners rotated about the origin by <paramref name="rotationDegrees"/>
    /// and then moved by <paramref name="translation"/>.
    /// </summary>
    public Aabb Transformed(Vec2 translation, float rotationDegrees)
    {
        float r = rotationDegrees * MathF.PI / 180f;
        float c = MathF.Cos(r), s = MathF.Sin(r);
        float minX = float.PositiveInfinity, minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity, maxY = float.NegativeInfinity;
        Vec2[] corners = [Min, Max, new(Min.X, Max.Y), new(Max.X, Min.Y)];
        foreach (Vec2 p in corners)
        {
            float x = p.X * c - p.Y * s + translation.X;
            float y = p.X * s + p.Y * c + translation.Y;
            minX = MathF.Min(minX, x);
            minY = MathF.Min(minY, y);
            maxX = MathF.Max(maxX, x);
            maxY = MathF.Max(maxY, y);
        }

        return new Aabb(minX, minY, maxX, maxY);
    }
}
