// CPU stand-in for the ComputeSharp GPU library (see GraphicsDevice.cs): the HLSL vector types and
// intrinsics that GpuRenderer's shaders use, following GPU rules where they differ from .NET
// (min/max ignore a NaN operand, saturate maps NaN to 0, clamp never throws, round is half to even).
namespace ComputeSharp;

public struct Float2
{
    public float X, Y;

    public Float2(float x, float y) { X = x; Y = y; }

    public static Float2 Zero => default;

    public static implicit operator Float2(float s) => new(s, s);
    public static Float2 operator +(Float2 a, Float2 b) => new(a.X + b.X, a.Y + b.Y);
    public static Float2 operator -(Float2 a, Float2 b) => new(a.X - b.X, a.Y - b.Y);
    public static Float2 operator *(Float2 a, Float2 b) => new(a.X * b.X, a.Y * b.Y);
    public static Float2 operator /(Float2 a, Float2 b) => new(a.X / b.X, a.Y / b.Y);
}

public struct Float3
{
    public float X, Y, Z;

    public Float3(float x, float y, float z) { X = x; Y = y; Z = z; }

    public static implicit operator Float3(float s) => new(s, s, s);
    public static Float3 operator -(Float3 a, Float3 b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    public static Float3 operator *(Float3 a, Float3 b) => new(a.X * b.X, a.Y * b.Y, a.Z * b.Z);
    public static Float3 operator /(Float3 a, Float3 b) => new(a.X / b.X, a.Y / b.Y, a.Z / b.Z);
}

public struct Float4
{
    public float X, Y, Z, W;

    public Float4(float x, float y, float z, float w) { X = x; Y = y; Z = z; W = w; }

    public readonly Float3 XYZ => new(X, Y, Z);

    public static implicit operator Float4(float s) => new(s, s, s, s);
}

public struct Int4
{
    public int X, Y, Z, W;
}

public struct UInt4
{
    public uint X, Y, Z, W;
}

/// <summary>
/// Each intrinsic here computes its result on the CPU, whereas ComputeSharp's Hlsl methods are for
/// shader code only and throw when called outside a shader.
/// </summary>
public static class Hlsl
{
    public static float Abs(float x) => MathF.Abs(x);
    public static Float2 Abs(Float2 v) => new(MathF.Abs(v.X), MathF.Abs(v.Y));
    public static float Atan2(float y, float x) => MathF.Atan2(y, x);
    public static float Cos(float x) => MathF.Cos(x);
    public static float Sin(float x) => MathF.Sin(x);
    public static float Exp(float x) => MathF.Exp(x);
    public static float Floor(float x) => MathF.Floor(x);
    public static float Sqrt(float x) => MathF.Sqrt(x);
    public static float Round(float x) => MathF.Round(x, MidpointRounding.ToEven);
    public static float Dot(Float2 a, Float2 b) => a.X * b.X + a.Y * b.Y;
    public static float Length(Float2 v) => MathF.Sqrt(Dot(v, v));

    public static float Min(float a, float b) => a < b || float.IsNaN(b) ? a : b;
    public static float Max(float a, float b) => a > b || float.IsNaN(b) ? a : b;
    public static int Min(int a, int b) => a < b ? a : b;
    public static int Max(int a, int b) => a > b ? a : b;
    public static Float2 Max(Float2 a, Float2 b) => new(Max(a.X, b.X), Max(a.Y, b.Y));

    public static float Clamp(float x, float min, float max) => Min(Max(x, min), max);
    public static int Clamp(int x, int min, int max) => Min(Max(x, min), max);
    public static float Saturate(float x) => x > 0f ? (x < 1f ? x : 1f) : 0f;

    public static float Lerp(float x, float y, float s) => x + s * (y - x);
    public static Float3 Lerp(Float3 x, Float3 y, Float3 s) => new(Lerp(x.X, y.X, s.X), Lerp(x.Y, y.Y, s.Y), Lerp(x.Z, y.Z, s.Z));
    public static Float4 Lerp(Float4 x, Float4 y, Float4 s) =>
        new(Lerp(x.X, y.X, s.X), Lerp(x.Y, y.Y, s.Y), Lerp(x.Z, y.Z, s.Z), Lerp(x.W, y.W, s.W));
}
