/*
 * Defines three compute shaders over row-major buffers indexed as y * width + x, each run on 8x8
 * thread groups. Threads that fall outside width or height do nothing. One shader fills a
 * packed-color buffer, one turns distances into a hard 0/1 mask, and one runs a single axis of a
 * separable Gaussian blur. A full 2D blur therefore takes two dispatches, one with horizontal true
 * and one with it false. Each pass needs separate input and output buffers, because other threads
 * read neighboring input values while this thread writes its own.
 */
using System.Runtime.CompilerServices;
using ComputeSharp;

namespace GpuRenderer;

// Clears the output buffer to a solid color.
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct ClearColorKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly int width;
    public readonly int height;
    public readonly uint color;

    public ClearColorKernel(ReadWriteBuffer<uint> output, int width, int height, uint color)
    {
        this.output = output;
        this.width = width;
        this.height = height;
        this.color = color;
    }

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        // The unsigned cast rejects negative and too-large coordinates in one compare. This
        // matters when the dispatch is rounded up to the group size, since width 100 still
        // launches threads at x 100..103.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        output[y * width + x] = color;
    }
}

// Writes a coverage mask from a signed distance field: inside (d <= 0) = 1.0, outside = 0.0.
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct BuildInsideMaskKernel : IComputeShader
{
    public readonly ReadWriteBuffer<float> mask;
    public readonly ReadWriteBuffer<float> distances;
    public readonly int width;
    public readonly int height;

    public BuildInsideMaskKernel(
        ReadWriteBuffer<float> mask,
        ReadWriteBuffer<float> distances,
        int width,
        int height)
    {
        this.mask = mask;
        this.distances = distances;
        this.width = width;
        this.height = height;
    }

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;
        float d = distances[idx];
        // A distance of exactly zero counts as inside. The edge is a hard step with no
        // antialiasing; blurring the mask afterward softens it.
        mask[idx] = d <= 0.0f ? 1.0f : 0.0f;
    }
}

// Separable Gaussian blur.
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct GaussianBlurKernel : IComputeShader
{
    public readonly ReadWriteBuffer<float> output;
    public readonly ReadWriteBuffer<float> input;
    public readonly int width;
    public readonly int height;
    public readonly int radius;
    public readonly float sigma;
    /// <summary>
    /// Selects the blur axis: true walks along the row, false along the column.
    /// </summary>
    public readonly bool horizontal;

    public GaussianBlurKernel(
        ReadWriteBuffer<float> output,
        ReadWriteBuffer<float> input,
        int width,
        int height,
        int radius,
        float sigma,
        bool horizontal)
    {
        this.output = output;
        this.input = input;
        this.width = width;
        this.height = height;
        this.radius = radius;
        this.sigma = sigma;
        this.horizontal = horizontal;
    }

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        // The epsilon keeps the divisor nonzero when sigma is 0. In that case every weight except
        // the center one is effectively zero, so the pixel passes through unchanged.
        float twoSigmaSq = 2.0f * sigma * sigma + 1e-6f;
        float sum = 0;
        float wsum = 0;

        if (horizontal)
        {
            for (int i = -radius; i <= radius; i++)
            {
                // Out-of-range samples repeat the border pixel, so radius 2 at x=0 reads columns
                // 0, 0, 0, 1, 2.
                int sx = Hlsl.Clamp(x + i, 0, width - 1);
                // Weights are computed per sample and are not prenormalized; dividing by wsum at
                // the end makes them sum to one.
                float w = Hlsl.Exp(-(i * i) / twoSigmaSq);
                float v = input[y * width + sx];
                sum += v * w;
                wsum += w;
            }
        }
        else
        {
            for (int i = -radius; i <= radius; i++)
            {
                int sy = Hlsl.Clamp(y + i, 0, height - 1);
                float w = Hlsl.Exp(-(i * i) / twoSigmaSq);
                float v = input[sy * width + x];
                sum += v * w;
                wsum += w;
            }
        }

        // The center weight is exp(0)=1, so wsum is positive whenever radius is at least 0. With a
        // negative radius the loop never runs and the output is 0.
        output[y * width + x] = wsum > 0 ? sum / wsum : 0;
    }
}
