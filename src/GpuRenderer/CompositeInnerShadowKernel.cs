using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// Composites shadow color into inside region where blurred inside mask is less than
/// the sharp mask: shadow = max(0, inside - blurredInside), weighted by color/opacity.
/// </summary>
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct CompositeInnerShadowKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<float> blurredInside;  // blurred inside mask
    public readonly ReadWriteBuffer<float> insideMask;     // full-res inside mask
    public readonly int width, height;
    /// <summary>
    /// Offset from the blurred buffer space to the output space.
    /// Applied as: blurredInside[(y - offsetY) * width + (x - offsetX)]
    /// </summary>
    public readonly int offsetX, offsetY;
    public readonly float opacity;
    public readonly uint color;  // ARGB

    public CompositeInnerShadowKernel(
        ReadWriteBuffer<uint> output, ReadWriteBuffer<float> blurredInside, ReadWriteBuffer<float> insideMask,
        int width, int height, int offsetX, int offsetY, float opacity, uint color)
    {
        this.output = output;
        this.blurredInside = blurredInside;
        this.insideMask = insideMask;
        this.width = width;
        this.height = height;
        this.offsetX = offsetX;
        this.offsetY = offsetY;
        this.opacity = opacity;
        this.color = color;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        int idx = y * width + x;
        float inVal = insideMask[idx];
        if (inVal <= 0) return;

        // Map output pixel to the offset blurred buffer
        int sx = x - offsetX, sy = y - offsetY;
        float blurred = 0f;
        if ((uint)sx < (uint)width && (uint)sy < (uint)height)
        {
            blurred = blurredInside[sy * width + sx];
        }

        float a = Hlsl.Saturate((inVal - blurred) * Hlsl.Clamp(opacity, 0f, 1f));
        if (a <= 0) return;

        uint bg = output[idx];
        output[idx] = AlphaOver(bg, color, a);
    }

    static uint AlphaOver(uint bg, uint fg, float a) =>
        CompositeHelpers.StraightOver(bg, fg, a);
}
