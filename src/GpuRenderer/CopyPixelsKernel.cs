/*
 * Copies one packed pixel buffer into another element by element, one thread per pixel in 8x8
 * groups.
 */
using ComputeSharp;
using static ComputeSharp.Hlsl;

namespace GpuRenderer;

// Copies input -> output.
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct CopyPixelsKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<uint> input;
    public readonly int width, height;
    public CopyPixelsKernel(ReadWriteBuffer<uint> output, ReadWriteBuffer<uint> input, int width, int height)
    { this.output = output; this.input = input; this.width = width; this.height = height; }
    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        // Casting to uint folds negative and too-large coordinates into one test, so an oversized
        // dispatch writes nothing past the buffers.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        output[y * width + x] = input[y * width + x];
    }
}
