/*
 * Blends a solid color into a packed pixel buffer, using a float mask read at a position shifted
 * by (offsetX, offsetY) as coverage, scaled by the clamped opacity. The mask is indexed with the
 * output's own width and height, so it shares the output's size and row layout. The blend itself
 * is delegated to CompositeHelpers.StraightOver.
 */
using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// 把指定遮罩对应区域上的遮罩值作为 alpha 直接合成 color（用于前景半透明时合成遮罩）。
/// 遮罩索引 = (x - offsetX) + (y - offsetY) * width。
/// </summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct CompositeMaskedColorKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<float> mask;
    public readonly int width;
    public readonly int height;
    public readonly int offsetX;
    public readonly int offsetY;
    public readonly float opacity;
    public readonly uint color;

    public CompositeMaskedColorKernel(
        ReadWriteBuffer<uint> output,
        ReadWriteBuffer<float> mask,
        int width, int height,
        int offsetX, int offsetY,
        float opacity,
        uint color)
    {
        this.output = output;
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
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        // The mask sample is shifted by the offsets: with offsetX 10, output x 25 reads mask
        // column 15. A shifted position outside the mask leaves a at 0, so that output pixel stays
        // unchanged.
        int sx = x - offsetX, sy = y - offsetY;
        float a = 0f;
        if ((uint)sx < (uint)width && (uint)sy < (uint)height)
        {
            a = mask[sy * width + sx] * Hlsl.Clamp(opacity, 0f, 1f);
        }
        if (a <= 0) return;
        uint bg = output[y * width + x];
        // alpha-over：mask 上 1.0 处按 opacity 叠加 solid 前景。mask 自身已是覆盖率，opacity 是额外的统一缩放。
        output[y * width + x] = AlphaOver(bg, color, a);
    }

    private static uint AlphaOver(uint bg, uint fg, float a)
    {
        return CompositeHelpers.StraightOver(bg, fg, a);
    }
}
