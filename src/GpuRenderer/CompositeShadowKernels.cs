/*
 * Two GPU compute kernels paint effects over a packed-colour buffer, one thread per pixel, using a
 * per-pixel distance field that zoom converts to pixels. The long shadow kernel walks back from
 * each pixel along a direction, samples coverage from the distance field bilinearly, and keeps the
 * strongest value after a falloff weight. The ripple kernel picks the nearest ring from a pixel's
 * own distance and draws a soft band. Both ignore threads outside width by height, and blend with
 * CompositeHelpers.StraightOver only when the alpha is positive.
 */
using ComputeSharp;

namespace GpuRenderer;

// Composite effects sampling the composite's own distance field: a long shadow
// cast along a direction and repeated rings around the silhouette.

[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct CompositeLongShadowKernel(
    ReadWriteBuffer<uint> output,
    ReadWriteBuffer<float> distances,
    int width,
    int height,
    float zoom,
    float dirX,
    float dirY,
    float lengthPx,
    int steps,
    float opacity,
    float fade,
    uint color) : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output = output;
    public readonly ReadWriteBuffer<float> distances = distances;
    public readonly int width = width;
    public readonly int height = height;
    public readonly float zoom = zoom;
    public readonly float dirX = dirX;
    public readonly float dirY = dirY;
    public readonly float lengthPx = lengthPx;
    public readonly int steps = steps;
    public readonly float opacity = opacity;
    public readonly float fade = fade;
    public readonly uint color = color;

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height)
        {
            return;
        }
        // March back along the shadow direction and keep the strongest
        // coverage, weighted by a falloff along the shadow's length.
        float step = lengthPx / Hlsl.Max(1, steps);
        float best = 0;
        for (int k = 1; k <= steps; k++)
        {
            float along = k * step;
            float weight = 1 - Hlsl.Saturate(fade) * (along / lengthPx);
            // Weight only falls as k grows and coverage is at most 1, so once weight cannot beat
            // best, later samples cannot either.
            if (weight <= best)
            {
                break;
            }
            float qx = x - (dirX * along);
            float qy = y - (dirY * along);
            // The one-pixel margin lets samples near the edge still take partial bilinear taps.
            if (qx < -1 || qy < -1 || qx > width || qy > height)
            {
                break; // ray left the frame
            }
            best = Hlsl.Max(best, Coverage(qx, qy) * weight);
        }

        float a = best * Hlsl.Saturate(opacity);
        if (a <= 0)
        {
            return;
        }
        int idx = (y * width) + x;
        output[idx] = CompositeHelpers.StraightOver(output[idx], color, a);
    }

    /// <summary>
    /// Blends the four surrounding texels by the fractional position.
    /// </summary>
    private float Coverage(float qx, float qy)
    {
        int x0 = (int)Hlsl.Floor(qx), y0 = (int)Hlsl.Floor(qy);
        float fx = qx - x0, fy = qy - y0;
        float c00 = Cov(x0, y0), c10 = Cov(x0 + 1, y0), c01 = Cov(x0, y0 + 1), c11 = Cov(x0 + 1, y0 + 1);
        return Hlsl.Lerp(Hlsl.Lerp(c00, c10, fx), Hlsl.Lerp(c01, c11, fx), fy);
    }

    private float Cov(int sx, int sy)
    {
        // Taps outside the frame count as no coverage.
        if ((uint)sx >= (uint)width || (uint)sy >= (uint)height)
        {
            return 0;
        }
        // Gives a one-pixel soft edge: dPx -0.5 gives 1, 0 gives 0.5, +0.5 gives 0.
        return Hlsl.Saturate(0.5f - (distances[(sy * width) + sx] * zoom));
    }
}

[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct CompositeRippleKernel(
    ReadWriteBuffer<uint> output,
    ReadWriteBuffer<float> distances,
    int width,
    int height,
    float zoom,
    int count,
    float spacingPx,
    float halfWidthPx,
    float opacity,
    float fade,
    uint color) : IComputeShader
{
    public readonly ReadWriteBuffer<uint> output = output;
    public readonly ReadWriteBuffer<float> distances = distances;
    public readonly int width = width;
    public readonly int height = height;
    public readonly float zoom = zoom;
    public readonly int count = count;
    public readonly float spacingPx = spacingPx;
    public readonly float halfWidthPx = halfWidthPx;
    public readonly float opacity = opacity;
    public readonly float fade = fade;
    public readonly uint color = color;

    public void Execute()
    {
        int x = ThreadIds.X;
        int y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height)
        {
            return;
        }
        int idx = (y * width) + x;
        float d = distances[idx];
        // Written negated so NaN is skipped too, along with the huge empty-pixel sentinel.
        if (!(d < 1e30f))
        {
            return; // empty pixel: no ring here
        }
        float dPx = d * zoom;
        if (dPx <= 0)
        {
            return; // inside the silhouette
        }
        // Example: spacing 8 and dPx 13 round to ring 2, and the result is clamped into 1 to
        // count.
        float k = Hlsl.Clamp(Hlsl.Round(dPx / spacingPx), 1, count);
        // Continuing the example, halfWidthPx 3 gives 0.5 + 3 - |13 - 16| = 0.5.
        float band = Hlsl.Saturate(0.5f + halfWidthPx - Hlsl.Abs(dPx - (k * spacingPx)));
        // Fade dims outer rings linearly, with ring 1 at full strength.
        float a = band * (1 - Hlsl.Saturate(fade) * (k - 1) / count) * Hlsl.Saturate(opacity);
        if (a <= 0)
        {
            return;
        }
        output[idx] = CompositeHelpers.StraightOver(output[idx], color, a);
    }
}
