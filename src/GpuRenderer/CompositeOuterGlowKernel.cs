/*
 * Blends a glow color over a packed-pixel buffer in place, one GPU thread per pixel, using the
 * blurred mask minus the inside mask as the glow's coverage.
 */
using ComputeSharp;

namespace GpuRenderer;

[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct CompositeOuterGlowKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<float> blurredMask;
    public readonly ReadWriteBuffer<float> insideMask;
    public readonly int width;
    public readonly int height;
    public readonly float intensity;
    public readonly uint color;

    public CompositeOuterGlowKernel(
        ReadWriteBuffer<uint> output,
        ReadWriteBuffer<float> blurredMask,
        ReadWriteBuffer<float> insideMask,
        int width,
        int height,
        float intensity,
        uint color)
    {
        this.output = output;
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
        // Casting to uint also rejects negative coordinates, so threads past either edge exit
        // before indexing.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;
        // The inner clamp zeroes pixels where the inside mask exceeds the blur; e.g. blurred 0.6,
        // inside 0.2, intensity 2 gives 0.8 coverage.
        float ring = Hlsl.Saturate(Hlsl.Saturate(blurredMask[idx] - insideMask[idx]) * intensity);
        // Zero coverage skips both the read and the write.
        if (ring <= 0f) return;
        uint bg = output[idx];
        output[idx] = AlphaOver(bg, color, ring);
    }

    private static uint AlphaOver(uint bg, uint fg, float a)
    {
        return CompositeHelpers.StraightOver(bg, fg, a);
    }
}
