/*
 * Bundles a scene flattened into plain numeric arrays, plus optional GpuRenderer textures, into
 * one positional record.
 */
using GpuRenderer;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// Record equality compares these arrays by reference, so two scenes holding equal contents in
/// separate arrays are not equal.
/// </summary>
internal sealed record PackedScene(
    float[] Nodes,
    int NodeCount,
    uint[] FillColors,
    uint[] StrokeColors,
    int[] StrokeEnabled,
    uint[] TextBuffer,
    int[] TextRanges,
    float[] GlyphTable,
    float[] GlyphSegments,
    float[] PolygonPoints,
    int[] LayerStarts,
    int[] LayerCounts,
    float[] LayerTransforms,
    int[] LayerBlendModes,
    float[] Effects,
    int[] EffectStarts,
    int[] EffectCounts,
    int[]? LayerAuxStarts = null,
    GpuTextures? Textures = null);
