/*
 * GPU compute passes that draw a soft stroke band from a per-pixel distance buffer. One pass
 * composites an outer stroke over the output image; the other tints the inner edge of the layer's
 * non-transparent pixels. Both run one thread per pixel in 8x8 groups and skip pixels whose
 * distance is a huge sentinel or NaN. They turn distance times zoom into a coverage that scales
 * the colour's weight, and Tint and Lerp mix packed pixels channel by channel.
 */
using ComputeSharp;
using static ComputeSharp.Hlsl;
#pragma warning disable CS1573,CS1574,CS1591

namespace GpuRenderer;

internal static class TintHelpers
{
    /// <summary>
    /// Moves each colour channel of px toward rgb by a, clamped to 0..1, and keeps px's top byte;
    /// e.g. channel 100 toward 200 at 0.5 gives 150.5, which truncates to 150.
    /// </summary>
    public static uint Tint(uint px, uint rgb, float a)
    {
        float t = Saturate(a);
        float r = ((px >> 16) & 255) / 255.0f, g = ((px >> 8) & 255) / 255.0f, b = (px & 255) / 255.0f;
        r += (((rgb >> 16) & 255) / 255.0f - r) * t;
        g += (((rgb >> 8) & 255) / 255.0f - g) * t;
        b += ((rgb & 255) / 255.0f - b) * t;
        uint R = (uint)Clamp(r * 255.0f + 0.5f, 0.0f, 255.0f);
        uint G = (uint)Clamp(g * 255.0f + 0.5f, 0.0f, 255.0f);
        uint B = (uint)Clamp(b * 255.0f + 0.5f, 0.0f, 255.0f);
        return (px & 0xFF000000u) | (R << 16) | (G << 8) | B;
    }

    /// <summary>
    /// The same channel mix on the 0..255 scale, but the result always has a top byte of 0xFF; e.g.
    /// 0 toward 255 at t 0.25 gives 63.75 + 0.5, so 64.
    /// </summary>
    public static uint Lerp(uint from, uint to, float t)
    {
        float s = Saturate(t);
        float fr = (from >> 16) & 255, fg = (from >> 8) & 255, fb = from & 255;
        float r = fr + (((to >> 16) & 255) - fr) * s, g = fg + (((to >> 8) & 255) - fg) * s, b = fb + ((to & 255) - fb) * s;
        uint R = (uint)Clamp(r + 0.5f, 0.0f, 255.0f);
        uint G = (uint)Clamp(g + 0.5f, 0.0f, 255.0f);
        uint B = (uint)Clamp(b + 0.5f, 0.0f, 255.0f);
        return 0xFF000000u | (R << 16) | (G << 8) | B;
    }
}

/// <summary>Outer soft stroke composited over the output.
/// a = sat(0.5 + outerPx - d*zoom) * sat(d*zoom + 1.5) * sat(opacity).</summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct CompositeOuterStrokeKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<float> distances;
    public readonly int width, height;
    public readonly float zoom, outerPx, opacity;
    public readonly uint color;

    public CompositeOuterStrokeKernel(ReadWriteBuffer<uint> output, ReadWriteBuffer<float> distances, int width, int height, float zoom, float outerPx, float opacity, uint color)
    { this.output = output; this.distances = distances; this.width = width; this.height = height; this.zoom = zoom; this.outerPx = outerPx; this.opacity = opacity; this.color = color; }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        // The uint casts also reject negative ids. Threads past the edge exist when width or
        // height is not a multiple of 8.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;
        float d = distances[idx];
        // Written as a negated less-than so that NaN is skipped along with the sentinel.
        if (!(d < 1e30f)) return;
        float dPx = d * zoom;
        // With outerPx 2 and opacity 1, dPx 2.2 gives 0.3, dPx 1 gives full cover, dPx -1 gives
        // 0.5, and dPx -1.5 or less gives 0.
        float a = Saturate(0.5f + outerPx - dPx) * Saturate(dPx + 1.5f) * Saturate(opacity);
        if (a <= 0) return;
        output[idx] = CompositeHelpers.StraightOver(output[idx], color, a);
    }
}

/// <summary>Inner stroke tinted onto the layer.
/// a = sat(0.5 + innerPx + d*zoom) * sat(opacity). Gated by layer.alpha > 0.</summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct InnerStrokeToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> distances;
    public readonly int width, height;
    public readonly float zoom, innerPx, opacity;
    public readonly uint color;

    public InnerStrokeToLayerKernel(ReadWriteBuffer<uint> layer, ReadWriteBuffer<float> distances, int width, int height, float zoom, float innerPx, float opacity, uint color)
    { this.layer = layer; this.distances = distances; this.width = width; this.height = height; this.zoom = zoom; this.innerPx = innerPx; this.opacity = opacity; this.color = color; }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;
        uint px = layer[idx];
        // Leaves pixels with a zero top byte untouched, so the tint stays on the layer's existing
        // coverage.
        if ((px >> 24) == 0) return;
        float d = distances[idx];
        if (!(d < 1e30f)) return;
        // With innerPx 3, d*zoom of 0 or more gives full cover, -3 gives 0.5, and -3.5 or less
        // gives 0.
        float a = Saturate(0.5f + innerPx + d * zoom) * Saturate(opacity);
        if (a <= 0) return;
        layer[idx] = TintHelpers.Tint(px, color, a);
    }
}
