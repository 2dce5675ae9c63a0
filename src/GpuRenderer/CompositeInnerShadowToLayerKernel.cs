/*
 * Paints an inner shadow into a layer of packed colors, one thread per pixel. Only pixels inside
 * the original shape, where insideMask is above zero, are touched. For each one, the blurred
 * inside mask is read at the pixel minus the offset. The shadow alpha is the mask value minus that
 * blurred value, times opacity clamped to 0..1. The shadow is blended as an opaque copy of color
 * with CompositeHelpers.StraightOver. All three buffers are indexed row-major over width by
 * height.
 */
using ComputeSharp;

namespace GpuRenderer;

[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct CompositeInnerShadowToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> blurredInside;
    public readonly ReadWriteBuffer<float> insideMask;
    public readonly int width;
    public readonly int height;
    public readonly int offsetX;
    public readonly int offsetY;
    public readonly float opacity;
    public readonly uint color;

    public CompositeInnerShadowToLayerKernel(
        ReadWriteBuffer<uint> layer,
        ReadWriteBuffer<float> blurredInside,
        ReadWriteBuffer<float> insideMask,
        int width,
        int height,
        int offsetX,
        int offsetY,
        float opacity,
        uint color)
    {
        this.layer = layer;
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
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        // The unsigned casts reject negative and too-large thread ids in one test each.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;

        float inVal = insideMask[idx];
        if (inVal <= 0f) return;                // original outside the shape: no inner-shadow contribution

        // The blurred inside mask, sampled at (x - offset); zero where that falls off the layer.
        int sx = x - offsetX;
        int sy = y - offsetY;
        float blurred = 0f;
        // The unsigned casts also catch negative sx or sy, which are off the layer.
        if ((uint)sx < (uint)width && (uint)sy < (uint)height)
        {
            blurred = blurredInside[sy * width + sx];
        }

        // No further clip to the shape.
        float a = Hlsl.Saturate((inVal - blurred) * Hlsl.Clamp(opacity, 0f, 1f));
        // Example: inVal 1, blurred 0.4 and opacity 0.5 give a of 0.3. Deep inside, blurred
        // reaches inVal, so a is 0 and the pixel is left untouched.
        if (a <= 0f) return;

        uint bg = layer[idx];
        // The alpha of color is replaced by full opacity, so coverage comes only from a.
        uint fg = 0xFF000000u | (color & 0x00FFFFFFu);
        layer[idx] = CompositeHelpers.StraightOver(bg, fg, a);
    }
}
