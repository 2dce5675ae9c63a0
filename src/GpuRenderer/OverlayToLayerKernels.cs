using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Diagnostics.CodeAnalysis;
using ComputeSharp;
using static ComputeSharp.Hlsl;

namespace GpuRenderer;

/// <summary>
/// Tints every covered pixel of a layer buffer (alpha != 0) towards a solid
/// rgb color by opacity (0..1), keeping the pixel's own alpha. Uncovered
/// pixels are left untouched.
///
/// Threads outside width x height return early, so a dispatch may be larger
/// than the layer.
/// </summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct ColorOverlayToLayerKernel(
    ReadWriteBuffer<uint> layer,
    int width, int height,
    float opacity, uint color) : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer = layer;
    public readonly int width = width;
    public readonly int height = height;
    public readonly float opacity = opacity;
    public readonly uint color = color;

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height)
            return;   // tail-lane gate

        int idx = y * width + x;
        uint px = layer[idx];
        if ((px >> 24) == 0)
            return;   // pixel isn't covered at all
        layer[idx] = TintHelpers.Tint(px, color, opacity);
    }
}

/// <summary>
/// Linear or radial gradient tint between two colors with opacity (0..1)
/// over a layer buffer wherever the buffer is covered - alpha-masked like
/// ColorOverlayToLayerKernel above, keeping each pixel's own alpha.
///
/// Each pixel is mapped into world space through zoom and offset around the
/// layer's center. In linear mode the gradient position is the projection on
/// (dirX, dirY) between start and end; in radial mode (start, end) is the
/// center and dirX the radius.
///
/// Threads outside width x height return early, so a dispatch may be larger
/// than the layer.
/// </summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct GradientOverlayToLayerKernel(
    ReadWriteBuffer<uint> layer,
    int width, int height,   // layer dimensions in pixels
    float zoom, float offsetX, float offsetY,
    float dirX, float dirY,
    float start, float end, float opacity,
    uint startColor, uint endColor,
    int radial) : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer = layer;
    public readonly int width = width;
    public readonly int height = height;
    public readonly float zoom = zoom;
    public readonly float offsetX = offsetX;
    public readonly float offsetY = offsetY;
    public readonly float dirX = dirX;
    public readonly float dirY = dirY;
    public readonly float start = start;
    public readonly float end = end;
    public readonly float opacity = opacity;
    public readonly uint startColor = startColor;
    public readonly uint endColor = endColor;
    public readonly int radial = radial;   // != 0 selects the radial form

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height)
            return;   // tail-lane gate
        int idx = y * width + x;
        uint px = layer[idx];
        if ((px >> 24) == 0)
            return;

        // Pixel position mapped into world space around the layer's center.
        float wx = (x - width * 0.5f) / zoom + offsetX;
        float wy = (y - height * 0.5f) / zoom + offsetY;
        float t;
        if (radial != 0)
        {
            float rx = wx - start, ry = wy - end;
            t = dirX > 1e-6f ? Saturate(Sqrt(rx * rx + ry * ry) / dirX) : 0;   // dirX holds the radius
        }
        else
        {
            float span = end - start;
            t = span > 1e-6f
                ? Saturate((wx * dirX + wy * dirY - start) / span)
                : 0;
        }

        layer[idx] = TintHelpers.Tint(px, TintHelpers.Lerp(startColor, endColor, t), opacity);
    }
}
