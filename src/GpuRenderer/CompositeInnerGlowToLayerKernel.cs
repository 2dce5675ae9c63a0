/*
 * Paints an inner glow into a layer of packed colors, one thread per pixel. Only pixels with a
 * distance of zero or less get glow. Each such distance is scaled by zoom into canvas pixels and
 * turned into an alpha with a smoothstep that fades from 1 at the edge to 0 at widthPx. That alpha
 * is then scaled by intensity and used to blend an opaque copy of color over the pixel with
 * CompositeHelpers.StraightOver. Both buffers are indexed row-major over width by height.
 */
using ComputeSharp;

namespace GpuRenderer;

[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct CompositeInnerGlowToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> distances;
    public readonly int width;
    public readonly int height;
    public readonly float widthPx;
    public readonly float intensity;
    public readonly float zoom;
    public readonly uint color;

    public CompositeInnerGlowToLayerKernel(
        ReadWriteBuffer<uint> layer,
        ReadWriteBuffer<float> distances,
        int width,
        int height,
        float widthPx,
        float intensity,
        float zoom,
        uint color)
    {
        this.layer = layer;
        this.distances = distances;
        this.width = width;
        this.height = height;
        this.widthPx = widthPx;
        this.intensity = intensity;
        this.zoom = zoom;
        this.color = color;
    }

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        // The unsigned casts reject negative and too-large thread ids in one test each.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;

        float d = distances[idx];
        // Written as a negated test so that a NaN distance is skipped too.
        if (!(d <= 0f)) return;                // outside the shape: no inner-glow contribution

        float dPx = -d * zoom;                 // inside-positive distance, in canvas px
        // Example: widthPx 10 and dPx 5 give t 0.5, smoothstep 0.5, so a is 0.5 before intensity.
        float a = 1f - SmoothStep(0f, Hlsl.Max(0f, widthPx), dPx);
        a = Hlsl.Saturate(a * intensity);
        if (a <= 0f) return;

        uint bg = layer[idx];
        // The alpha of color is replaced by full opacity, so coverage comes only from a.
        uint fg = 0xFF000000u | (color & 0x00FFFFFFu);
        layer[idx] = CompositeHelpers.StraightOver(bg, fg, a);
    }

    static float SmoothStep(float e0, float e1, float x)
    {
        // The 1e-6 term keeps a zero widthPx from dividing by zero; then any positive x clamps t
        // to 1.
        float t = Hlsl.Clamp((x - e0) / (e1 - e0 + 1e-6f), 0f, 1f);
        return t * t * (3f - 2f * t);
    }
}
