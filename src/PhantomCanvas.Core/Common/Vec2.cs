/*
 * Immutable 2D float vector with length and component-wise arithmetic; record equality compares X
 * and Y exactly.
 */
namespace PhantomCanvas.Core.Common;

/// <summary>A 2D vector of floats.</summary>
public readonly record struct Vec2(float X, float Y)
{
    public float Length => MathF.Sqrt(LengthSquared);

    public float LengthSquared => X * X + Y * Y;

    public static Vec2 operator +(Vec2 a, Vec2 b) => new(a.X + b.X, a.Y + b.Y);

    public static Vec2 operator -(Vec2 a, Vec2 b) => new(a.X - b.X, a.Y - b.Y);

    public static Vec2 operator *(Vec2 v, float s) => new(v.X * s, v.Y * s);

    /// <summary>
    /// Float division: a zero s yields infinities or NaN, not an exception.
    /// </summary>
    public static Vec2 operator /(Vec2 v, float s) => new(v.X / s, v.Y / s);
}
