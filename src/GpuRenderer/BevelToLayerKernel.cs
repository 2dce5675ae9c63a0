using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// Bevel's light/shade pass: the stroke's emboss, computed from the distance field written to
/// <see cref="distances"/>. The slope along each axis is the difference between the two
/// neighbours. A neighbour that is out of bounds, or whose distance differs from the centre's by
/// more than <c>2 / zoom</c>, falls back to the centre's distance instead (slope zero). The
/// gradient is normalised. The highlight/shadow tint strength is its projection onto the light
/// direction, eased down smoothly across a band <c>sizePx</c> wide from the edge inward.
/// </summary>
/// <remarks>
/// Only where the stroke itself is present: a layer pixel with zero alpha, or whose distance is
/// not below the unreached sentinel, keeps whatever was there.
/// </remarks>
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(8, 8, 1)]
public readonly partial struct BevelToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadWriteBuffer<float> distances;
    public readonly int width;
    public readonly int height;
    public readonly float zoom;
    public readonly float sizePx;
    public readonly float lightX;
    public readonly float lightY;
    public readonly float opacity;
    public readonly uint highlight;
    public readonly uint shadow;

    public BevelToLayerKernel(
        ReadWriteBuffer<uint> layer,
        ReadWriteBuffer<float> distances,
        int width,
        int height,
        float zoom,
        float sizePx,
        float lightX,
        float lightY,
        float opacity,
        uint highlight,
        uint shadow)
    {
        this.layer = layer;
        this.distances = distances;
        this.width = width;
        this.height = height;
        this.zoom = zoom;
        this.sizePx = sizePx;
        this.lightX = lightX;
        this.lightY = lightY;
        this.opacity = opacity;
        this.highlight = highlight;
        this.shadow = shadow;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;

        uint px = layer[idx];
        if (px >> 24 == 0) return;

        float d = distances[idx];
        if (!(d < 1e30f))
            return; // not part of the stroke's region — nothing to light

        float depth = -d * zoom;
        if (depth >= sizePx) return; // beyond the band — no light or tint

        float limit = 2f / zoom;
        float dl = Neighbor(x - 1, y, d, limit);
        float dr = Neighbor(x + 1, y, d, limit);
        float du = Neighbor(x, y - 1, d, limit);
        float dd = Neighbor(x, y + 1, d, limit);

        float gx = dr - dl, gy = dd - du;
        float len = Hlsl.Sqrt(gx * gx + gy * gy);
        if (!(len > 1e-8f)) return; // flat ⇒ no slope ⇒ no tint

        float facing = (gx * lightX + gy * lightY) / len;
        float t = Hlsl.Saturate(depth / Hlsl.Max(sizePx, 0.001f));
        float band = 1f - t * t * (3f - 2f * t); // falls off from the edge inward
        float shade = facing * band * Hlsl.Saturate(opacity);
        if (shade > 0f)
            layer[idx] = TintHelpers.Tint(px, highlight, shade);
        else if (shade < 0f)
            layer[idx] = TintHelpers.Tint(px, shadow, -shade);
    }

    /// <summary>Neighbour distance, or the centre's when that neighbour is out of bounds or
    /// differs from the centre by more than <paramref name="limit"/>.</summary>
    private float Neighbor(int nx, int ny, float center, float limit)
    {
        if ((uint)nx >= (uint)width || (uint)ny >= (uint)height) return center;
        float n = distances[ny * width + nx];
        return Hlsl.Abs(n - center) <= limit ? n : center;
    }
}
