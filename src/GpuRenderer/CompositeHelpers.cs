/*
 * Blends one packed ARGB color over another using straight (non-premultiplied) alpha, with
 * ComputeSharp's Hlsl helpers for clamping.
 */
using ComputeSharp;

namespace GpuRenderer;

internal static class CompositeHelpers
{
    /// <summary>
    /// The foreground alpha is scaled by a, which is clamped to 0..1. For example, opaque white
    /// under opaque black with a=0.5 gives fgA=0.5, outA=1 and each channel 0.5, which packs as
    /// 128.
    /// </summary>
    public static uint StraightOver(uint bg, uint fg, float a)
    {
        float bgA = (bg >> 24 & 0xFF) / 255.0f;
        float fgA = (fg >> 24 & 0xFF) / 255.0f * Hlsl.Clamp(a, 0, 1);
        fgA = Hlsl.Saturate(fgA);

        // Returning early avoids dividing by outA below, which would equal bgA and could be zero.
        if (fgA <= 0) return bg;

        float bgR = (bg >> 16 & 0xFF) / 255.0f;
        float bgG = (bg >> 8  & 0xFF) / 255.0f;
        float bgB = (bg       & 0xFF) / 255.0f;

        float fgR = (fg >> 16 & 0xFF) / 255.0f;
        float fgG = (fg >> 8  & 0xFF) / 255.0f;
        float fgB = (fg       & 0xFF) / 255.0f;

        float outA = fgA + bgA * (1.0f - fgA);
        // Blends premultiplied values, then divides by outA to return to straight color; outA is
        // at least fgA, so it is positive here.
        float outR = (fgR * fgA + bgR * bgA * (1.0f - fgA)) / outA;
        float outG = (fgG * fgA + bgG * bgA * (1.0f - fgA)) / outA;
        float outB = (fgB * fgA + bgB * bgA * (1.0f - fgA)) / outA;

        uint r = (uint)Hlsl.Clamp(outR * 255.0f + 0.5f, 0f, 255.0f);
        uint g = (uint)Hlsl.Clamp(outG * 255.0f + 0.5f, 0f, 255.0f);
        uint b = (uint)Hlsl.Clamp(outB * 255.0f + 0.5f, 0f, 255.0f);
        uint a2 = (uint)Hlsl.Clamp(outA * 255.0f + 0.5f, 0f, 255.0f);

        return (a2 << 24) | (r << 16) | (g << 8) | b;
    }
}
