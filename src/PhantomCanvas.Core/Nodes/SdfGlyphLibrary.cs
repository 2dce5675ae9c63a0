/*
 * Computes distances from a point to a line of text, and an axis-aligned bound for that text, so
 * text can be drawn as a distance field. EvaluateText lays characters out left to right, centred
 * on the origin. It uses MeasureWidth and GetCharWidth for the advances and asks EvaluateGlyph for
 * each character's distance in that character's own frame. Glyph outlines and advances come from
 * the static Provider when one is set. Otherwise a built-in table of straight strokes, two dots
 * and a fallback box is used, with a fixed 60-unit advance. Glyph geometry is kept at a base size
 * of 100 units, and lengths are converted to the requested size by multiplying by fontSize / 100.
 */
using System;
using System.Collections.Generic;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

/// <summary>
/// Provides SDF glyph shapes for text rendering.
/// Uses a provider to get actual font glyphs when available.
/// </summary>
public static class SdfGlyphLibrary
{
    /// <summary>
    /// Shared by every caller of this static class. When it is non-null, it supplies both the
    /// advance widths and the outlines for every character, and the built-in stroke table below is
    /// skipped entirely, including for spaces. Changing it between MeasureText and EvaluateText can
    /// make the computed bounds and the drawn shape disagree.
    /// </summary>
    public static IGlyphProvider? Provider { get; set; }

    /// <summary>
    /// Returns a glyph's outline as straight segments plus its advance, both in the 100-unit base
    /// size. EvaluateGlyph compares the segments to a point divided by fontSize / 100, and callers
    /// multiply the advance by that same factor. The inside/outside sign comes from counting
    /// crossings, so the segments need to form closed loops for the sign to mean anything.
    /// </summary>
    public interface IGlyphProvider
    {
        (List<(Vec2 p1, Vec2 p2)> segments, float advanceWidth) GetGlyph(string fontName, char c);
    }

    /// <summary>
    /// Returns the smallest distance from p to any character of text, with the whole string centred
    /// horizontally on x = 0 and each glyph's frame origin at the middle of its advance. With
    /// fillEnabled the signed glyph distances are kept, so negative means inside. With it off,
    /// absolute values are used, which turns every shape into its outline. An empty string returns
    /// positive infinity.
    /// </summary>
    public static float EvaluateText(Vec2 p, string text, float fontSize, float spacing, string fontName = "Arial", bool fillEnabled = true)
    {
        float minDist = float.PositiveInfinity;
        float x = 0;
        // fontSize is relative to the 100-unit base, so 50 gives a scale of 0.5. A fontSize of 0
        // gives a scale of 0, and EvaluateGlyph later divides by it.
        float scale = fontSize / 100.0f; // Base size is 100 units

        // Measure total width to center the text
        float width = MeasureWidth(text, fontSize, spacing, fontName);
        // Start at the left edge. Example with no provider, "AB", fontSize 50 and spacing 10: each
        // advance is 60 * 0.5 = 30 and the width is 30 + 30 + 10 = 70. So x starts at -35 and 'A'
        // is centred at -20; x then moves to 5 and 'B' is centred at 20.
        x = -width / 2.0f;

        foreach (char c in text)
        {
            // Advance of this character in output units, the same value MeasureWidth added up.
            float charWidth = GetCharWidth(c, fontName) * scale;
            // Moves p into the character's frame, whose origin is the centre of its advance cell.
            // Only x is shifted, so every glyph shares the text's y = 0 line.
            Vec2 charP = p - new Vec2(x + charWidth / 2.0f, 0);
            float charDist = EvaluateGlyph(charP, c, scale, fontName);
            // Taking the minimum unions the glyphs. The absolute value only changes points where a
            // glyph goes negative: inside provider outlines, inside the fallback box and inside
            // the small dots of 'i' and 'j'.
            minDist = Math.Min(minDist, fillEnabled ? charDist : System.MathF.Abs(charDist));
            // spacing is added as given, not multiplied by scale, so it is in output units;
            // MeasureWidth treats it the same way, which keeps the centring exact.
            x += charWidth + spacing;
        }

        return minDist;
    }

    /// <summary>
    /// Returns the axis-aligned box around the text after rotating it by rotation degrees about its
    /// centre and then moving that centre to position. The unrotated box is the MeasureWidth width
    /// by fontSize (100 base units times scale), centred on the origin the same way EvaluateText
    /// lays the text out.
    /// </summary>
    public static Aabb MeasureText(string text, float fontSize, float spacing, Vec2 position, float rotation, string fontName = "Arial")
    {
        float width = MeasureWidth(text, fontSize, spacing, fontName);
        float scale = fontSize / 100.0f;
        float height = 100.0f * scale; // Approximate height

        // Rotating all four corners and taking their extremes gives the tight axis-aligned bound
        // of the rotated rectangle.
        var corners = new[]
        {
            new Vec2(-width / 2.0f, -height / 2.0f),
            new Vec2(width / 2.0f, -height / 2.0f),
            new Vec2(width / 2.0f, height / 2.0f),
            new Vec2(-width / 2.0f, height / 2.0f)
        };

        // Start at the infinities so the first rotated corner sets every bound.
        float minX = float.PositiveInfinity, minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity, maxY = float.NegativeInfinity;

        // Degrees to radians: 90 becomes π/2.
        float radians = rotation * System.MathF.PI / 180.0f;
        float cos = System.MathF.Cos(radians);
        float sin = System.MathF.Sin(radians);

        foreach (var corner in corners)
        {
            // Counter-clockwise rotation about the origin. Example with width 70, height 50 and
            // rotation 90: cos is about 0 and sin is 1, so (x, y) maps to about (-y, x). The bound
            // becomes x in [-25, 25] and y in [-35, 35], the box turned on its side.
            float rx = corner.X * cos - corner.Y * sin;
            float ry = corner.X * sin + corner.Y * cos;

            minX = Math.Min(minX, rx);
            minY = Math.Min(minY, ry);
            maxX = Math.Max(maxX, rx);
            maxY = Math.Max(maxY, ry);
        }

        // Only the rotated extents are offset by position; position itself is not rotated. The
        // arguments are minimum x, minimum y, maximum x, maximum y.
        return new Aabb(position.X + minX, position.Y + minY, position.X + maxX, position.Y + maxY);
    }

    /// <summary>
    /// Sum of scaled advances plus spacing between neighbours only. n characters get n - 1 gaps, so
    /// a single character gets none and an empty string measures 0.
    /// </summary>
    private static float MeasureWidth(string text, float fontSize, float spacing, string fontName)
    {
        float width = 0;
        float scale = fontSize / 100.0f;
        foreach (char c in text)
        {
            width += GetCharWidth(c, fontName) * scale;
        }
        if (text.Length > 1)
        {
            width += (text.Length - 1) * spacing;
        }
        return width;
    }

    /// <summary>
    /// Advance in base units, before scaling. Without a provider, every character, including spaces
    /// and unknown ones, is 60 units wide. With a provider, each call asks it again, so its answer
    /// needs to stay the same between the width pass and the layout pass for centring to hold.
    /// </summary>
    private static float GetCharWidth(char c, string fontName)
    {
        if (Provider != null)
        {
            // Only the advance is used here; the outline is discarded.
            var (_, advance) = Provider.GetGlyph(fontName, c);
            return advance;
        }
        return 60f; // Default
    }

    /// <summary>
    /// Returns the distance from p, already in the character's frame, to glyph c at output scale. p
    /// is divided by scale to reach the 100-unit glyph space, and the result is multiplied back, so
    /// distances stay in output units at any font size. Provider glyphs give a signed distance. The
    /// built-in strokes give an unsigned distance, and only the dots and the fallback box can go
    /// negative.
    /// </summary>
    private static float EvaluateGlyph(Vec2 p, char c, float scale, string fontName)
    {
        // With fontSize 50, an output point (10, 0) becomes (20, 0) in glyph space.
        p = new Vec2(p.X / scale, p.Y / scale);

        float d = float.PositiveInfinity;

        if (Provider != null)
        {
            // The advance is not needed here; only the outline is used.
            var (segments, advance) = Provider.GetGlyph(fontName, c);
            // Squared distances are compared, and the square root is taken once at the end.
            float minDistSq = float.PositiveInfinity;
            // Starts outside (+1). Each outline edge crossed by a ray from p toward +x flips the
            // sign, so an odd number of crossings ends at -1, meaning inside.
            float winding = 1.0f;

            foreach (var (p1, p2) in segments)
            {
                Vec2 pa = p - p1;
                Vec2 ba = p2 - p1;
                // Projects p onto the segment, clamped to its endpoints; a zero-length segment
                // skips the division and measures to p1. Example: p1 (0,0), p2 (10,0) and p (5,3)
                // give h 0.5, dVec (0,3) and distSq 9.
                float h = ba.LengthSquared > 0 ? Math.Clamp((pa.X * ba.X + pa.Y * ba.Y) / ba.LengthSquared, 0, 1) : 0;
                Vec2 dVec = pa - ba * h;
                float distSq = dVec.LengthSquared;
                minDistSq = Math.Min(minDistSq, distSq);

                // The half-open tests include the lower end and exclude the upper one. This counts
                // a vertex shared by two edges exactly once. A horizontal edge never matches, so
                // the division below never sees p2.Y equal to p1.Y.
                bool upIntersect = p.Y >= p1.Y && p.Y < p2.Y;
                bool downIntersect = p.Y >= p2.Y && p.Y < p1.Y;

                if (upIntersect || downIntersect)
                {
                    // x where the edge meets the horizontal line through p; only crossings to the
                    // right of p count.
                    float intersectX = p1.X + (p.Y - p1.Y) * (p2.X - p1.X) / (p2.Y - p1.Y);
                    if (p.X < intersectX)
                    {
                        winding *= -1.0f;
                    }
                }
            }

            // Returns here for every character, so the built-in table is not consulted while a
            // provider is set. An empty segment list gives positive infinity.
            return winding * System.MathF.Sqrt(minDistSq) * scale;
        }

        // A space draws nothing, because positive infinity never wins the minimum in EvaluateText.
        if (c == ' ') return float.PositiveInfinity;

        // Built-in strokes in base units with y pointing up, as the apex of 'A' at y 40 shows.
        // Capitals span x -20 to 20 and y -40 to 40. Each stroke contributes its segment distance,
        // zero on the centre line and positive elsewhere, and the glyph is the minimum over its
        // strokes.
        if (c == 'A')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, -10), new Vec2(10, -10)));
        }
        else if (c == 'B')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(10, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, 40), new Vec2(20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 20), new Vec2(-20, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(10, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, -40), new Vec2(-20, -40)));
        }
        else if (c == 'C')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, 30), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(-20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 20), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -30)));
        }
        else if (c == 'D')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(20, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -40)));
        }
        else if (c == 'E')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(20, -40)));
        }
        else if (c == 'F')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(10, 0)));
        }
        else if (c == 'G')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, 30), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(-20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 20), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -30)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -30), new Vec2(20, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(0, -10)));
        }
        else if (c == 'H')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -40), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(20, 0)));
        }
        else if (c == 'I')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 40), new Vec2(10, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, -40), new Vec2(10, -40)));
        }
        else if (c == 'J')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(10, 40), new Vec2(10, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-10, -30)));
        }
        else if (c == 'K')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(20, -40)));
        }
        else if (c == 'L')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(20, -40)));
        }
        else if (c == 'M')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -40), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(20, 40)));
        }
        else if (c == 'N')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -40), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(20, -40)));
        }
        else if (c == 'O')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 20), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 20), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(-20, 20)));
        }
        else if (c == 'P')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(10, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, 40), new Vec2(20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 20), new Vec2(10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, 0), new Vec2(-20, 0)));
        }
        else if (c == 'Q')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 20), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 20), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(-20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -20), new Vec2(20, -40)));
        }
        else if (c == 'R')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(-20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(10, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, 40), new Vec2(20, 20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 20), new Vec2(10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, 0), new Vec2(-20, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 0), new Vec2(20, -40)));
        }
        else if (c == 'S')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, 30), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(-20, 30)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 30), new Vec2(0, 10)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 10), new Vec2(20, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -30)));
        }
        else if (c == 'T')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(20, 40)));
        }
        else if (c == 'U')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(20, 40)));
        }
        else if (c == 'V')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, 40)));
        }
        else if (c == 'W')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(-10, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, -40), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(10, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, -40), new Vec2(20, 0)));
        }
        else if (c == 'X')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 40), new Vec2(-20, -40)));
        }
        else if (c == 'Y')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 40), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(0, -40)));
        }
        else if (c == 'Z')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(20, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 40), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(20, -40)));
        }
        else if (c == 'a')
        {
            // Lowercase letters mostly sit between y -40 and 0. Ascenders of b, d, f, h, k and l
            // reach y 40, and descenders of g, j, p, q and y reach y -60.
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(-10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 0), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -20)));
        }
        else if (c == 'b')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -40)));
        }
        else if (c == 'c')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -30)));
        }
        else if (c == 'd')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, 40), new Vec2(20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -40)));
        }
        else if (c == 'e')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -30)));
        }
        else if (c == 'f')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(10, 40), new Vec2(0, 40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(-10, 30)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 30), new Vec2(-10, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 10), new Vec2(10, 10)));
        }
        else if (c == 'g')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(20, -50)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -50), new Vec2(0, -60)));
        }
        else if (c == 'h')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(20, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(20, -40)));
        }
        else if (c == 'i')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(0, -40)));
            // SdCircle receives the point already offset, so this dot is centred at (0, 20) with
            // radius 2 and is negative inside.
            d = Math.Min(d, SdCircle(p.X, p.Y - 20, 2)); // Dot
        }
        else if (c == 'j')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(10, 0), new Vec2(10, -50)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, -50), new Vec2(0, -60)));
            // Dot centred at (10, 20), directly above the stem at x 10.
            d = Math.Min(d, SdCircle(p.X - 10, p.Y - 20, 2)); // Dot
        }
        else if (c == 'k')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 40), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(20, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, -5), new Vec2(20, -40)));
        }
        else if (c == 'l')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(0, 40), new Vec2(0, -40)));
        }
        else if (c == 'm')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(-10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 0), new Vec2(0, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -10), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -10), new Vec2(10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, 0), new Vec2(20, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(20, -40)));
        }
        else if (c == 'n')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(-10, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 0), new Vec2(20, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(20, -40)));
        }
        else if (c == 'o')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -20)));
        }
        else if (c == 'p')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(-20, -60)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -40)));
        }
        else if (c == 'q')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(20, -60)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(-20, -20)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -40)));
        }
        else if (c == 'r')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(0, 0)));
        }
        else if (c == 's')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(20, -10), new Vec2(0, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, 0), new Vec2(-20, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -10), new Vec2(20, -30)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -30), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(-20, -30)));
        }
        else if (c == 't')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(0, 20), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, 0), new Vec2(10, 0)));
        }
        else if (c == 'u')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(-20, -30)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -30), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, -30)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, -30), new Vec2(20, 0)));
        }
        else if (c == 'v')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -40), new Vec2(20, 0)));
        }
        else if (c == 'w')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(-10, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-10, -40), new Vec2(0, -10)));
            d = Math.Min(d, SdSegment(p, new Vec2(0, -10), new Vec2(10, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(10, -40), new Vec2(20, 0)));
        }
        else if (c == 'x')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(-20, -40)));
        }
        else if (c == 'y')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(0, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(-20, -60)));
        }
        else if (c == 'z')
        {
            d = Math.Min(d, SdSegment(p, new Vec2(-20, 0), new Vec2(20, 0)));
            d = Math.Min(d, SdSegment(p, new Vec2(20, 0), new Vec2(-20, -40)));
            d = Math.Min(d, SdSegment(p, new Vec2(-20, -40), new Vec2(20, -40)));
        }
        else
        {
            // Default box for missing chars
            d = SdBox(p, new Vec2(20, 30));
        }

        // Back to output units. Any character without a stroke entry, such as a digit or
        // punctuation mark, gets the fallback box: a signed 40 by 60 rectangle centred on the
        // origin.
        return d * scale;
    }

    /// <summary>
    /// Signed distance to a circle centred on the origin; callers subtract the centre from the
    /// point beforehand.
    /// </summary>
    private static float SdCircle(float x, float y, float r)
    {
        return (float)Math.Sqrt(x * x + y * y) - r;
    }

    /// <summary>
    /// Unsigned distance from p to segment ab: project p onto the line, clamp the parameter to 0 to
    /// 1, and measure to that point. The divisor is the squared length of ab, which is nonzero for
    /// every segment in the table above because each has distinct endpoints. Example: p (0,0)
    /// against the left leg of 'A', (-20,-40) to (0,40), gives h = 3600 / 6800 ≈ 0.53 and a
    /// distance of about 9.7.
    /// </summary>
    private static float SdSegment(Vec2 p, Vec2 a, Vec2 b)
    {
        Vec2 pa = p - a;
        Vec2 ba = b - a;
        float h = Math.Clamp((pa.X * ba.X + pa.Y * ba.Y) / (ba.X * ba.X + ba.Y * ba.Y), 0f, 1f);
        return (pa - ba * h).Length;
    }

    /// <summary>
    /// Signed distance to a box centred on the origin with half extents b. Taking absolute values
    /// folds p into one quadrant. Outside, the result is the length of the positive overshoot;
    /// inside, it is the largest, least negative overshoot. With b (20,30), p (0,0) gives -20 and p
    /// (25,0) gives 5.
    /// </summary>
    private static float SdBox(Vec2 p, Vec2 b)
    {
        Vec2 d = new Vec2(Math.Abs(p.X), Math.Abs(p.Y)) - b;
        return new Vec2(Math.Max(d.X, 0f), Math.Max(d.Y, 0f)).Length + Math.Min(Math.Max(d.X, d.Y), 0f);
    }
}
