/*
 * Blends a texture into the visible pixels of a layer. For each layer pixel, the code maps the
 * screen position through the view's zoom and offset into world space, and then through the
 * texture's origin and scale into texel space. It filters four texels from `Texel` and
 * un-premultiplies the result. It then blends that colour over the pixel and mixes by the
 * texture's alpha times `opacity`. Each thread reads and writes only its own pixel, and that
 * pixel's alpha byte is kept.
 */
using ComputeSharp;
using static ComputeSharp.Hlsl;

namespace GpuRenderer;

/// Samples a packed ARGB texture (bilinear, tiled or clamped) into the visible pixels of a layer, keeping the
/// layer's alpha. `start` is the offset into the textures buffer;
/// blend: 0 replace, 1 multiply, 2 screen, 3 overlay.
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct TextureToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly ReadOnlyBuffer<uint> textures;
    public readonly int width;
    public readonly int height;
    public readonly float zoom;
    public readonly float offsetX;
    public readonly float offsetY;
    public readonly int start;
    public readonly int texWidth;
    public readonly int texHeight;
    public readonly float originX;
    public readonly float originY;
    public readonly float scaleX;
    public readonly float scaleY;
    public readonly int tile;
    public readonly int blend;
    public readonly float opacity;

    public TextureToLayerKernel(
        ReadWriteBuffer<uint> layer, ReadOnlyBuffer<uint> textures,
        int width, int height, float zoom, float offsetX, float offsetY,
        int start, int texWidth, int texHeight, float originX, float originY, float scaleX, float scaleY,
        int tile, int blend, float opacity)
    {
        this.layer = layer;
        this.textures = textures;
        this.width = width;
        this.height = height;
        this.zoom = zoom;
        this.offsetX = offsetX;
        this.offsetY = offsetY;
        this.start = start;
        this.texWidth = texWidth;
        this.texHeight = texHeight;
        this.originX = originX;
        this.originY = originY;
        this.scaleX = scaleX;
        this.scaleY = scaleY;
        this.tile = tile;
        this.blend = blend;
        this.opacity = opacity;
    }

    static float Overlay(float d, float s) => d < 0.5f ? 2f * d * s : 1f - 2f * (1f - d) * (1f - s);

    Float4 Texel(int tx, int ty)
    {
        // Tiling wraps the index; C# `%` keeps the dividend's sign, so -1 % 4 gives -1, and adding
        // `texWidth` turns it into 3. Otherwise edge texels repeat.
        if (tile != 0) { tx %= texWidth; if (tx < 0) tx += texWidth; ty %= texHeight; if (ty < 0) ty += texHeight; }
        else { tx = Clamp(tx, 0, texWidth - 1); ty = Clamp(ty, 0, texHeight - 1); }
        uint t = textures[start + ty * texWidth + tx];
        // Premultiplying keeps transparent texels from bleeding their colour into the bilinear
        // mix.
        float ta = ((t >> 24) & 255) / 255f;
        return new Float4(((t >> 16) & 255) / 255f * ta, ((t >> 8) & 255) / 255f * ta, (t & 255) / 255f * ta, ta);
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        // The unsigned casts reject negative and too-large ids with one compare each, because
        // thread groups can overrun the canvas.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;
        uint px = layer[idx];
        // Pixels with zero alpha are left untouched.
        if (px >> 24 == 0) return;
        // The screen centre maps to the offset; for example, width 100, zoom 2 and x 60 give 5 +
        // offsetX.
        float wx = (x - width * 0.5f) / zoom + offsetX, wy = (y - height * 0.5f) / zoom + offsetY;
        // Subtracting 0.5 puts texel centres on whole numbers, so u = 0.5 samples texel 0 exactly.
        float u = (wx - originX) / scaleX - 0.5f, v = (wy - originY) / scaleY - 0.5f;
        int x0 = (int)Floor(u), y0 = (int)Floor(v);
        float fx = u - x0, fy = v - y0;
        Float4 c00 = Texel(x0, y0), c10 = Texel(x0 + 1, y0), c01 = Texel(x0, y0 + 1), c11 = Texel(x0 + 1, y0 + 1);
        Float4 c = Lerp(Lerp(c00, c10, (Float4)fx), Lerp(c01, c11, (Float4)fx), (Float4)fy);
        float a = c.W;
        if (a <= 0f) return;
        // Dividing by `a` un-premultiplies the colour; `a` is positive here.
        Float3 s = c.XYZ / (Float3)a, d = new Float3(((px >> 16) & 255) / 255f, ((px >> 8) & 255) / 255f, (px & 255) / 255f);
        Float3 b;
        if (blend == 1) b = d * s;
        else if (blend == 2) b = (Float3)1f - ((Float3)1f - d) * ((Float3)1f - s);
        else if (blend == 3) b = new Float3(Overlay(d.X, s.X), Overlay(d.Y, s.Y), Overlay(d.Z, s.Z));
        else b = s;
        Float3 o = Lerp(d, b, (Float3)Saturate(a * opacity));
        // Adding 0.5 rounds to the nearest value, so 0.5 becomes 128.
        uint R = (uint)Clamp(o.X * 255f + 0.5f, 0f, 255f), G = (uint)Clamp(o.Y * 255f + 0.5f, 0f, 255f), B = (uint)Clamp(o.Z * 255f + 0.5f, 0f, 255f);
        layer[idx] = (px & 0xFF000000) | (R << 16) | (G << 8) | B;
    }
}
