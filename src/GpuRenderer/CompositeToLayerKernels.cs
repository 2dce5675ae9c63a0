/*
 * Two compute shaders blend a solid color, in place, into a packed uint layer, with one thread per
 * pixel. The first kernel takes its coverage from a float mask shifted by an offset and scaled by
 * clamped opacity. The second takes the mask difference blurred minus inside as a ring, scaled by
 * intensity. Both force the color opaque and pass that coverage to CompositeHelpers.StraightOver.
 * The layer and the masks share one row-major width-by-height layout.
 */
using ComputeSharp;

namespace GpuRenderer;

// =====================================================================
// Композит цвета по маске в слой.
// =====================================================================
//
// Накладывает однотонный цвет по маске, сдвинутой на offset,
// результат straight-over упаковывается в uint формата 0xAARRGGBB
// (см. CompositeHelpers.StraightOver).
//
// =====================================================================

/// <summary>
/// Композит однотонной маски в существующий слой.
/// </summary>
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct CompositeMaskedColorToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> mask;
    public readonly int width;
    public readonly int height;
    public readonly int offsetX;
    public readonly int offsetY;
    public readonly float opacity;
    public readonly uint color;

    public CompositeMaskedColorToLayerKernel(
        ReadWriteBuffer<uint> layer,
        ReadWriteBuffer<float> mask,
        int width, int height,
        int offsetX, int offsetY,
        float opacity, uint color)
    {
        this.layer = layer;
        this.mask = mask;
        this.width = width;
        this.height = height;
        this.offsetX = offsetX;
        this.offsetY = offsetY;
        this.opacity = opacity;
        this.color = color;
    }

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        // The unsigned casts reject negative coordinates and coordinates past the edge in one
        // compare each, so any threads dispatched beyond the image exit.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        // The mask is sampled at the pixel minus the offset. For example, offsetX 3 makes pixel
        // x=5 read mask column 2. A shifted position outside the mask leaves a at zero.
        int sx = x - offsetX;
        int sy = y - offsetY;
        float a = 0.0f;
        if ((uint)sx < (uint)width && (uint)sy < (uint)height)
        {
            // Only opacity is clamped, so the coverage keeps whatever range the mask values have.
            a = mask[sy * width + sx] * Hlsl.Clamp(opacity, 0.0f, 1.0f);
        }
        // Pixels with zero or negative coverage are left untouched, with no write-back.
        if (a <= 0) return;

        int idx = y * width + x;
        uint bg = layer[idx];
        // Only the RGB bytes of color are kept, because the coverage a supplies the transparency.
        uint fg = 0xFF000000u | (color & 0x00FFFFFFu);
        layer[idx] = CompositeHelpers.StraightOver(bg, fg, a);
    }
}

/// <summary>
/// Композит Outer Glow: кольцо (размытая маска минус внутренняя маска)
/// накладывается цветом поверх слоя.
/// </summary>
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct CompositeOuterGlowToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> blurredMask;
    public readonly ReadWriteBuffer<float> insideMask;
    public readonly int width;
    public readonly int height;
    public readonly float intensity;
    public readonly uint color;

    public CompositeOuterGlowToLayerKernel(
        ReadWriteBuffer<uint> layer,
        ReadWriteBuffer<float> blurredMask,
        ReadWriteBuffer<float> insideMask,
        int width, int height,
        float intensity, uint color)
    {
        this.layer = layer;
        this.blurredMask = blurredMask;
        this.insideMask = insideMask;
        this.width = width;
        this.height = height;
        this.intensity = intensity;
        this.color = color;
    }

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        int idx = y * width + x;
        // Saturate clips negative differences to zero, so pixels where the inside mask covers the
        // blur get no glow. For example, blurred 0.7 minus inside 0.2 gives 0.5, and intensity 1.5
        // then gives a = 0.75.
        float ring = Hlsl.Saturate(blurredMask[idx] - insideMask[idx]);
        float a = Hlsl.Saturate(ring * intensity);
        if (a <= 0) return;

        uint bg = layer[idx];
        uint fg = 0xFF000000u | (color & 0x00FFFFFFu);
        layer[idx] = CompositeHelpers.StraightOver(bg, fg, a);
    }
}
