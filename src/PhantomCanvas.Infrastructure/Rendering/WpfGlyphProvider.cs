using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Numerics;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Infrastructure.Services;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// <see cref="SdfGlyphLibrary.IGlyphProvider"/> backed by
/// <see cref="FontGeometryService"/>. Cached per (font, char) for the process
/// lifetime.
/// </summary>
/// <remarks>
/// Each outline segment's x coordinates are shifted left by half the glyph
/// advance, so the glyph is centred horizontally on its origin.
/// </remarks>
public class WpfGlyphProvider : SdfGlyphLibrary.IGlyphProvider
{
    private readonly ConcurrentDictionary<(string font, char c), (List<(Vec2 A, Vec2 B)> segments, float advance)> _cache = new();

    /// <inheritdoc />
    public (List<(Vec2 p1, Vec2 p2)> segments, float advanceWidth) GetGlyph(string fontName, char c)
    {
        return _cache.GetOrAdd((fontName, c), key => BuildGlyph(key.font, key.c));
    }

    private static (List<(Vec2 A, Vec2 B)> segments, float advance) BuildGlyph(string fontName, char c)
    {
        var (flatSegments, advance) = FontGeometryService.GetGlyph(fontName, c);
        var segments = new List<(Vec2 A, Vec2 B)>(flatSegments.Count);
        var half = advance * 0.5f;
        foreach (var seg in flatSegments)
        {
            // (ax, ay, bx, by) -> two endpoints, centred horizontally on the advance.
            segments.Add((new Vec2(seg.X - half, seg.Y), new Vec2(seg.Z - half, seg.W)));
        }
        return (segments, advance);
    }
}
