/*
 * Averages each factor-by-factor block of a full-resolution mask into one low-resolution cell, one
 * GPU thread per cell; lowWidth and lowHeight come from the caller and set both the thread bounds
 * and the output row stride.
 */
using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// Downsamples a float[] mask by a factor using box filtering (average).
/// </summary>
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct DownsampleMaskKernel : IComputeShader
{
    public readonly ReadWriteBuffer<float> output;
    public readonly ReadWriteBuffer<float> input;
    public readonly int width, height;
    public readonly int factor;
    public readonly int lowWidth, lowHeight;

    public DownsampleMaskKernel(ReadWriteBuffer<float> output, ReadWriteBuffer<float> input,
        int width, int height, int factor, int lowWidth, int lowHeight)
    {
        this.output = output; this.input = input;
        this.width = width; this.height = height;
        this.factor = factor; this.lowWidth = lowWidth; this.lowHeight = lowHeight;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)lowWidth || (uint)y >= (uint)lowHeight) return;

        int x0 = x * factor, y0 = y * factor;
        // Blocks on the right or bottom edge are clipped to the input size, e.g. width 10, factor
        // 4, x 2 gives x0 8 and x1 10, so only two columns are read.
        int x1 = Hlsl.Min(x0 + factor, width), y1 = Hlsl.Min(y0 + factor, height);

        float sum = 0f;
        for (int sy = y0; sy < y1; sy++)
            for (int sx = x0; sx < x1; sx++)
                sum += input[sy * width + sx];

        int n = (x1 - x0) * (y1 - y0);
        // Dividing by the real sample count keeps clipped edge blocks true averages; a block lying
        // wholly outside the input writes 0.
        output[y * lowWidth + x] = n > 0 ? sum / n : 0f;
    }
}
