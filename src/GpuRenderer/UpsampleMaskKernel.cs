/*
 * Expands a low-resolution mask to full resolution by bilinear sampling, one thread per output
 * pixel, using the same factor-sized block layout as DownsampleMaskKernel so the two can be
 * paired.
 */
using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// Upsamples a float[] mask by a factor using bilinear interpolation.
/// </summary>
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct UpsampleMaskKernel : IComputeShader
{
    public readonly ReadWriteBuffer<float> output;
    public readonly ReadWriteBuffer<float> input;
    public readonly int width, height;
    public readonly int factor;
    public readonly int lowWidth, lowHeight;

    public UpsampleMaskKernel(ReadWriteBuffer<float> output, ReadWriteBuffer<float> input,
        int width, int height, int factor, int lowWidth, int lowHeight)
    {
        this.output = output; this.input = input;
        this.width = width; this.height = height;
        this.factor = factor; this.lowWidth = lowWidth; this.lowHeight = lowHeight;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        // Map output pixel to low-res space.
        float u = (x + 0.5f) / factor - 0.5f;
        // Pixel centres map to cell centres: with factor 4, x 5 gives u = 5.5 / 4 - 0.5 = 0.875,
        // so it blends cells 0 and 1 with weight 0.875 toward cell 1.
        float v = (y + 0.5f) / factor - 0.5f;

        float fu = Hlsl.Floor(u), fv = Hlsl.Floor(v);
        float tx = u - fu, ty = v - fv;
        // Clamping repeats edge cells, so a pixel before the first cell centre (x 0, factor 4: u
        // -0.375, floor -1) reads cell 0 for both neighbours instead of leaving the input.
        int ix0 = Hlsl.Clamp((int)fu, 0, lowWidth - 1), ix1 = Hlsl.Clamp((int)fu + 1, 0, lowWidth - 1);
        int iy0 = Hlsl.Clamp((int)fv, 0, lowHeight - 1), iy1 = Hlsl.Clamp((int)fv + 1, 0, lowHeight - 1);

        float top = Hlsl.Lerp(input[iy0 * lowWidth + ix0], input[iy0 * lowWidth + ix1], tx);
        float bottom = Hlsl.Lerp(input[iy1 * lowWidth + ix0], input[iy1 * lowWidth + ix1], tx);
        output[y * width + x] = Hlsl.Lerp(top, bottom, ty);
    }
}
