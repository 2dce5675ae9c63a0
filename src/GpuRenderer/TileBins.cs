using System;

namespace GpuRenderer;

/// Tile binning result: the first OffsetCount entries of Offsets are used, and Ranges holds RangeCount
/// (start, count) pairs.
public sealed record TileBins(
    int TileSize, int TilesX, int TilesY, int LayerCount,
    int[] Offsets, int OffsetCount, int[] Ranges, int RangeCount)
{
    public ReadOnlySpan<int> UsedOffsets => Offsets.AsSpan(0, OffsetCount);
    public ReadOnlySpan<int> UsedRanges => Ranges.AsSpan(0, RangeCount * 2);

    /// Degenerate single-tile bins: one tile covering the whole canvas, with one (start, count) range per layer.
    public static TileBins Whole(int[] layerStarts, int[] layerCounts, int layerCount, int width, int height)
    {
        var offs = new int[layerCount + 1];
        var ranges = new int[Math.Max(1, layerCount) * 2];
        for (int i = 0; i < layerCount; i++) { offs[i] = i; ranges[i * 2] = layerStarts[i]; ranges[i * 2 + 1] = layerCounts[i]; }
        offs[layerCount] = layerCount;
        return new TileBins(Math.Max(1, Math.Max(width, height)), 1, 1, layerCount, offs, offs.Length, ranges, layerCount);
    }
}
