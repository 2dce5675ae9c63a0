using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// Satin: the absolute difference of the blurred field sampled at <c>p + offset</c> and
/// <c>p − offset</c>, applied as a tint over the stroke.
/// <para><c>opacity</c> folds the Opacity effect: the tint takes the difference · opacity.</para>
/// <para><c>offsetX</c>/<c>offsetY</c> are the sample offsets; out-of-bounds samples read as
/// zero.</para>
/// </summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct SatinToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> blurred;
    public readonly int width;
    public readonly int height;
    public readonly int offsetX;
    public readonly int offsetY;
    public readonly float opacity;
    public readonly uint color;

    public SatinToLayerKernel(
        ReadWriteBuffer<uint> layer,
        ReadWriteBuffer<float> blurred,
        int width,
        int height,
        int offsetX,
        int offsetY,
        float opacity,
        uint color)
    {
        this.layer = layer;
        this.blurred = blurred;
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

        uint px = layer[idx];
        if (px >> 24 == 0) return; // outside the stroke — nothing to tint

        float a = Hlsl.Abs(Sample(x + offsetX, y + offsetY) - Sample(x - offsetX, y - offsetY))
                  * Hlsl.Saturate(opacity);
        if (a <= 0f) return;
        layer[idx] = TintHelpers.Tint(px, color, a);
    }

    private float Sample(int sx, int sy)
    {
        if ((uint)sx >= (uint)width || (uint)sy >= (uint)height) return 0f;
        return blurred[sy * width + sx];
    }
}
