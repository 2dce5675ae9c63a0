/*
 * Turns a character in a named font into line segments that trace its outline, caching one result
 * per font name and character for the life of the process. Each Vector4 holds a segment's start X,
 * start Y, end X and end Y in units where the em size is 100, with 35 added to every Y. The
 * advance width uses the same units. If the named font has no glyph typeface, it falls back to
 * Arial and then Segoe UI. A missing glyph gives an empty list with an advance of 60, and that
 * result is cached too.
 */
using System.Collections.Concurrent;
using System.Numerics;
using System.Windows;
using System.Windows.Media;

namespace PhantomCanvas.Infrastructure.Services
{
    public static class FontGeometryService
    {
        /// <summary>
        /// Every caller asking for the same key receives the same List instance, so callers must
        /// not modify the list.
        /// </summary>
        private static readonly ConcurrentDictionary<
            (string FontName, char Character),
            (List<System.Numerics.Vector4> Lines, float AdvanceWidth)
        > _cache = new();

        public static (List<System.Numerics.Vector4> Lines, float AdvanceWidth) GetGlyph(
            string fontName,
            char c
        ) =>
            _cache.GetOrAdd(
                (fontName, c),
                key =>
                {
                    // Under concurrent calls the factory may run more than once for a key, but
                    // GetOrAdd stores and returns only one result.
                    var result = new List<System.Numerics.Vector4>();
                    float advanceWidth = 60f;

                    try
                    {
                        var typeface = new Typeface(
                            new System.Windows.Media.FontFamily(key.FontName),
                            FontStyles.Normal,
                            FontWeights.Normal,
                            FontStretches.Normal
                        );
                        // Fallback chain used when the named family resolves to no glyph typeface.
                        if (!typeface.TryGetGlyphTypeface(out var glyphTypeface))
                        {
                            var arial = new Typeface(
                                new System.Windows.Media.FontFamily("Arial"),
                                FontStyles.Normal,
                                FontWeights.Normal,
                                FontStretches.Normal
                            );
                            if (!arial.TryGetGlyphTypeface(out glyphTypeface))
                            {
                                var segoe = new Typeface(
                                    new System.Windows.Media.FontFamily("Segoe UI"),
                                    FontStyles.Normal,
                                    FontWeights.Normal,
                                    FontStretches.Normal
                                );
                                // If Segoe UI also fails, glyphTypeface stays null and the empty
                                // default is returned.
                                segoe.TryGetGlyphTypeface(out glyphTypeface);
                            }
                        }

                        // A character absent from the font's character map also yields the empty
                        // default.
                        if (
                            glyphTypeface != null
                            && glyphTypeface.CharacterToGlyphMap.TryGetValue(
                                key.Character,
                                out ushort glyphIndex
                            )
                        )
                        {
                            // The outline is built at 100 units per em, which fixes the scale of
                            // every coordinate and of the advance.
                            double emSize = 100.0;
                            var geometry = glyphTypeface.GetGlyphOutline(
                                glyphIndex,
                                emSize,
                                1.0
                            );
                            // Flattening with an absolute tolerance of 0.5 replaces curves with
                            // straight pieces. The loop below handles only PolyLineSegment and
                            // LineSegment; any other segment type adds nothing.
                            var flattened = geometry.GetFlattenedPathGeometry(
                                0.5,
                                ToleranceType.Absolute
                            );

                            foreach (var figure in flattened.Figures)
                            {
                                // current keeps the figure's start point for the closing segment,
                                // while lastPoint tracks where the next segment begins.
                                Point current = figure.StartPoint;
                                Point lastPoint = current;

                                foreach (var segment in figure.Segments)
                                {
                                    if (segment is PolyLineSegment poly)
                                    {
                                        // Each point becomes one segment from the previous point;
                                        // a polyline A, B, C after start S yields S-A, A-B and
                                        // B-C.
                                        foreach (var point in poly.Points)
                                        {
                                            float verticalOffset = 35.0f;
                                            result.Add(
                                                new Vector4(
                                                    (float)lastPoint.X,
                                                    (float)lastPoint.Y + verticalOffset,
                                                    (float)point.X,
                                                    (float)point.Y + verticalOffset
                                                )
                                            );
                                            lastPoint = point;
                                        }
                                    }
                                    else if (segment is LineSegment lineSeg)
                                    {
                                        float verticalOffset = 35.0f;
                                        result.Add(
                                            new Vector4(
                                                (float)lastPoint.X,
                                                (float)lastPoint.Y + verticalOffset,
                                                (float)lineSeg.Point.X,
                                                (float)lineSeg.Point.Y + verticalOffset
                                            )
                                        );
                                        lastPoint = lineSeg.Point;
                                    }
                                }

                                // Adds a closing segment back to the start; for a triangle S, A, B
                                // this adds B-S as the third segment.
                                if (figure.IsClosed)
                                {
                                    float verticalOffset = 35.0f;
                                    result.Add(
                                        new Vector4(
                                            (float)lastPoint.X,
                                            (float)lastPoint.Y + verticalOffset,
                                            (float)current.X,
                                            (float)current.Y + verticalOffset
                                        )
                                    );
                                }
                            }

                            // AdvanceWidths are in em units, so scaling by 100 matches the
                            // outline; an advance of 0.55 em becomes 55.
                            double advance = glyphTypeface.AdvanceWidths[glyphIndex];
                            advanceWidth = (float)advance * (float)emSize;
                        }
                    }
                    catch { }

                    return (result, advanceWidth);
                }
            );
    }
}
