using ComputeSharp;
namespace GpuRenderer;

// noise fill -> in-place perturbation of an already-resident layer. Overwriting only the
// colour channels leaves alpha untouched, so the ±amount fill stays inside the existing coverage.
[ThreadGroupSize(8, 8, 1)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct NoiseToLayerKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> layer;
    public readonly int width, height;
    public readonly float zoom, offsetX, offsetY, amount, grain;
    public readonly uint seed;

    public NoiseToLayerKernel(ReadWriteBuffer<uint> layer, int width, int height,
        float zoom, float offsetX, float offsetY, float amount, float grain, uint seed)
    {
        this.layer = layer; this.width = width; this.height = height;
        this.zoom = zoom; this.offsetX = offsetX; this.offsetY = offsetY;
        this.amount = amount; this.grain = grain; this.seed = seed;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;
        int idx = y * width + x;
        uint px = layer[idx];
        if (px >> 24 == 0) return;

        // world = (x - w/2)/zoom + offset ; cell = floor(world/grain).
        float wx = (x - width * 0.5f) / zoom + offsetX;
        float wy = (y - height * 0.5f) / zoom + offsetY;
        int cx = (int)Hlsl.Floor(wx / grain);
        int cy = (int)Hlsl.Floor(wy / grain);
        // cell hash, with the seed xor'd in.
        uint h = (uint)cx * 0x8DA6B343u ^ (uint)cy * 0xD8163841u ^ seed * 0xCB1AB31Fu;
        h ^= h >> 13;
        h *= 0x5BD1E995u;
        h ^= h >> 15;
        float n = ((h & 0xFFFFu) / 65535f * 2f - 1f) * Hlsl.Saturate(amount) * 255f;

        uint R = (uint)Hlsl.Clamp(((px >> 16) & 255) + n + 0.5f, 0f, 255f);
        uint G = (uint)Hlsl.Clamp(((px >> 8) & 255) + n + 0.5f, 0f, 255f);
        uint B = (uint)Hlsl.Clamp((px & 255) + n + 0.5f, 0f, 255f);
        layer[idx] = (px & 0xFF000000u) | (R << 16) | (G << 8) | B;
    }
}
