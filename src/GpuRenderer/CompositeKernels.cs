/*
 * Two GPU compute kernels that composite effect layers, in place, into a row-major buffer of
 * packed ARGB texels, with one thread per texel in 8x8 groups. The first reads a per-texel base
 * color buffer, mixes it with the existing texel through a blend mode, and weights the result by
 * both alphas. The second reads a per-texel distance buffer and lays one color over texels whose
 * distance is not positive, faded by a smoothstep of the inward depth. Both kernels index with y *
 * width + x, so each buffer needs at least width * height elements, and each thread touches only
 * its own texel.
 */
using ComputeSharp;

namespace GpuRenderer;

/// <summary>Composite an effect group whose accretion is background-shaped: every
/// texel's contribution starts from its own base color and lands on the running
/// composite with one even alpha. Texels where baseColor.a == 0 are skipped —
/// the effect contributes nothing there.</summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct CompositeBaseShapeKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<uint> baseColor;
    public readonly int width;
    public readonly int height;
    public readonly int blendMode;

    public CompositeBaseShapeKernel(
        ReadWriteBuffer<uint> output,
        ReadWriteBuffer<uint> baseColor,
        int width,
        int height,
        int blendMode)
    {
        this.output = output;
        this.baseColor = baseColor;
        this.width = width;
        this.height = height;
        this.blendMode = blendMode;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        // The unsigned casts catch negative coordinates too, so a dispatch larger than the image
        // has no effect outside it.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height)
            return;

        int idx = y * width + x;
        uint b = baseColor[idx];
        // A packed value of zero, which is transparent black, is skipped before the output buffer
        // is read.
        if (b == 0)
            return;

        uint bg = output[idx];
        float ba = ((b >> 24) & 0xFF) / 255.0f;
        if (ba <= 0)
            return;

        float br = ((b >> 16) & 0xFF) / 255.0f;
        float bgc = ((b >> 8) & 0xFF) / 255.0f;
        float bb = (b & 0xFF) / 255.0f;

        float or = ((bg >> 16) & 0xFF) / 255.0f;
        float og = ((bg >> 8) & 0xFF) / 255.0f;
        float ob = (bg & 0xFF) / 255.0f;

        // Modes 1 to 4 are multiply, screen, clamped add and clamped subtract; any other value
        // takes the source color unchanged.
        float rr, gg, bbv;
        if (blendMode == 1)
        {
            rr = or * br; gg = og * bgc; bbv = ob * bb;
        }
        else if (blendMode == 2)
        {
            rr = 1.0f - (1.0f - or) * (1.0f - br);
            gg = 1.0f - (1.0f - og) * (1.0f - bgc);
            bbv = 1.0f - (1.0f - ob) * (1.0f - bb);
        }
        else if (blendMode == 3)
        {
            rr = Hlsl.Saturate(or + br); gg = Hlsl.Saturate(og + bgc); bbv = Hlsl.Saturate(ob + bb);
        }
        else if (blendMode == 4)
        {
            rr = Hlsl.Saturate(or - br); gg = Hlsl.Saturate(og - bgc); bbv = Hlsl.Saturate(ob - bb);
        }
        else
        {
            rr = br; gg = bgc; bbv = bb;
        }

        float backdropAlpha = ((bg >> 24) & 0xFF) / 255.0f;
        // Because ba > 0 here, outAlpha is at least ba, so the divisions below never divide by
        // zero. For example, ba = 0.5 over an opaque backdrop gives outAlpha = 1, sourceOnly = 0,
        // and each channel = 0.5 * blended + 0.5 * backdrop.
        float outAlpha = ba + backdropAlpha * (1.0f - ba);
        float sourceOnly = ba * (1.0f - backdropAlpha);
        float overlap = ba * backdropAlpha;
        float backdropOnly = backdropAlpha * (1.0f - ba);
        float outR = (sourceOnly * br + overlap * rr + backdropOnly * or) / outAlpha;
        float outG = (sourceOnly * bgc + overlap * gg + backdropOnly * og) / outAlpha;
        float outB = (sourceOnly * bb + overlap * bbv + backdropOnly * ob) / outAlpha;

        // Adding 0.5 before truncation rounds to the nearest 8-bit level.
        uint R = (uint)Hlsl.Clamp(outR * 255.0f + 0.5f, 0.0f, 255.0f);
        uint G = (uint)Hlsl.Clamp(outG * 255.0f + 0.5f, 0.0f, 255.0f);
        uint B = (uint)Hlsl.Clamp(outB * 255.0f + 0.5f, 0.0f, 255.0f);
        uint A = (uint)Hlsl.Clamp(outAlpha * 255.0f + 0.5f, 0.0f, 255.0f);
        output[idx] = (A << 24) | (R << 16) | (G << 8) | B;
    }
}

/// <summary>Composite an inner-side effect: AlphaOver of the effect's singular color
/// onto the cumulative, weighted by a smoothstep falloff of the invariant
/// inward distance. Skips outside-the-shape texels (d > 0).</summary>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct CompositeInnerGlowKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output;
    public readonly ReadWriteBuffer<float> distances;
    public readonly int width;
    public readonly int height;
    public readonly float widthPx;
    public readonly float intensity;
    public readonly float zoom;
    public readonly uint color;

    public CompositeInnerGlowKernel(
        ReadWriteBuffer<uint> output,
        ReadWriteBuffer<float> distances,
        int width,
        int height,
        float widthPx,
        float intensity,
        float zoom,
        uint color)
    {
        this.output = output;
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
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height)
            return;
        int idx = y * width + x;

        float d = distances[idx];
        // Written as a negation so that NaN distances are skipped along with positive ones.
        if (!(d <= 0))
            return;

        // 1 at the contour, smoothly decreasing to 0 as the inward distance reaches widthPx.
        float dPx = -d * zoom;
        // For example, widthPx = 10, zoom = 1 and d = -5 give t = 0.5 and a = 0.5; intensity 2
        // then saturates a to 1.
        float a = 1.0f - SmoothStep(0.0f, Hlsl.Max(0.0f, widthPx), dPx);
        a = Hlsl.Saturate(a * intensity);
        if (a <= 0) return;

        uint bg = output[idx];
        output[idx] = AlphaOver(bg, color, a);
    }

    private static float SmoothStep(float e0, float e1, float x)
    {
        // The 1e-6 keeps the division finite when widthPx is 0. In that case only texels exactly
        // on the contour get a = 1.
        float t = Hlsl.Clamp((x - e0) / (e1 - e0 + 1e-6f), 0.0f, 1.0f);
        return t * t * (3.0f - 2.0f * t);
    }

    private static uint AlphaOver(uint bg, uint fg, float a)
    {
        // The falloff value a is passed as the foreground coverage.
        return CompositeHelpers.StraightOver(bg, fg, a);
    }
}
