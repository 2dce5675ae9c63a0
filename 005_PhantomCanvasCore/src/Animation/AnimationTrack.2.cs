using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Animation;

public partial class AnimationTrack<T>
{
    /// <summary>
    /// The value a fraction <paramref name="t"/> of the way from <paramref name="a"/> to
    /// <paramref name="b"/>: numbers and vectors linearly, colours per channel, anything else in a step.
    /// </summary>
    private static T Interpolate(T a, T b, float t) => (a, b) switch
    {
        (float x, float y) => (T)(object)(x + (y - x) * t),
        (Vec2 x, Vec2 y) => (T)(object)(x + (y - x) * t),
        (ColorRgba x, ColorRgba y) => (T)(object)new ColorRgba(
            Channel(x.R, y.R, t), Channel(x.G, y.G, t), Channel(x.B, y.B, t), Channel(x.A, y.A, t)),
        _ => t < 1f ? a : b,
    };

    private static byte Channel(byte from, byte to, float t) =>
        (byte)Math.Clamp(from + (to - from) * t + 0.5f, 0f, 255f);
}
