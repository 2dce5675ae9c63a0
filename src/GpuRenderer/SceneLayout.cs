/*
 * Holds only integer constants for a flat scene encoding: a node stride, the offset of each field
 * within a node, the codes for node kinds, and strides and limits for related tables.
 */
using ComputeSharp;

namespace GpuRenderer;

public static class SceneLayout
{
    /// <summary>
    /// The eleven field offsets below run from 0 to 10 and so fill this stride exactly; a new field
    /// needs a larger stride.
    /// </summary>
    public const int NodeStride = 11;

    public const int FieldKind = 0;
    public const int FieldBlend = 1;
    public const int FieldX = 2;
    public const int FieldY = 3;
    public const int FieldA = 4;
    public const int FieldB = 5;
    public const int FieldRotation = 6;
    public const int FieldSmoothing = 7;
    public const int FieldCarveOffset = 8;
    public const int FieldExtra = 9;
    public const int FieldScale = 10;

    /// <summary>
    /// Kind codes 0 to 9 are distinct and contiguous, and include two group markers.
    /// </summary>
    public const int KindCircle = 0;
    public const int KindRect = 1;
    public const int KindEllipse = 2;
    public const int KindCapsule = 3;
    public const int KindAnnulus = 4;
    public const int KindRegularPolygon = 5;
    public const int KindText = 6;
    public const int KindPolygon = 7;
    public const int KindGroupStart = 8;
    public const int KindGroupEnd = 9;
    public const int MaxBlend = 3;
    public const int MaxGroupDepth = 8;
    public const int PolygonPointStride = 2;
    public const int TextRangeStride = 2;
    public const int GlyphTableStride = 4;
    public const int GlyphSegmentStride = 4;
    public const int LayerTransformStride = 3;
    public const int EffectStride = 8;
}
