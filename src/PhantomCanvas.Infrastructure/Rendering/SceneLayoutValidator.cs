namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// Structural validation of a packed scene's record table, independent of
/// ComputeSharp.
/// </summary>
/// <remarks>
/// Validates the layout the scene compiler emits -- layer partitioning, kind
/// and boolean codes, and in-bounds polygon and text references -- which the
/// GPU kernel assumes without checking. Geometry contents are not judged;
/// <see cref="PackedScene.NodeCount"/> zero is valid.
/// </remarks>
internal static class SceneLayoutValidator
{
    // Packed record and glyph table layout. Keep aligned with the GPU kernel.
    private const int FloatsPerRecord = 11;
    private const int FieldKind = 0;
    private const int FieldOp = 1;
    private const int MaxNestingDepth = 8;
    private const int GlyphRecordFloats = 4;
    private const int GlyphFieldSegmentOffset = 0;
    private const int GlyphFieldSegmentCount = 1;
    private const int GlyphSegmentFloats = 4;

    // Field offsets within each eleven-float record. Keep aligned with the GPU kernel.
    private const int FieldRef = 4;
    private const int FieldAux = 5;

    // Record kinds take whole-valued float codes. Keep aligned with the packed scene format.
    private const int KindPolygon = 7;
    private const int KindText = 6;
    private const int KindGroupStart = 8;
    private const int KindGroupEnd = 9;

    /// <summary>Returns null for a usable layout, or the first fault.</summary>
    public static string? Validate(PackedScene scene)
    {
        // NodeCount must describe whole records, and the buffers must cover them.
        if (scene.NodeCount < 0 ||
            scene.NodeCount * FloatsPerRecord > scene.Nodes.Length ||
            scene.NodeCount > scene.FillColors.Length ||
            scene.NodeCount > scene.StrokeColors.Length ||
            scene.NodeCount > scene.StrokeEnabled.Length)
        {
            return $"{scene.NodeCount} records exceed the node buffers.";
        }

        // Layers must tile the record table exactly, in order, with no gap.
        var expectedStart = 0;
        for (var layer = 0; layer < scene.LayerStarts.Length; layer++)
        {
            var start = scene.LayerStarts[layer];
            var count = scene.LayerCounts[layer];
            if (start != expectedStart || count < 0 || start + count > scene.NodeCount)
            {
                return $"Layer {layer} covers records {start}..{start + count}, expected to start at {expectedStart}.";
            }

            expectedStart += count;
            var recordFault = ValidateRecords(scene, layer, start, count);
            if (recordFault != null)
            {
                return recordFault;
            }
        }

        if (expectedStart != scene.NodeCount)
        {
            return $"Layers cover {expectedStart} of {scene.NodeCount} records.";
        }

        return null;
    }

    /// <summary>Validates the records of one layer's slice.</summary>
    private static string? ValidateRecords(PackedScene scene, int layer, int start, int count)
    {
        // Track open groups across the slice; an end with no start is malformed.
        var depth = 0;
        for (var index = start; index < start + count; index++)
        {
            var recordBase = index * FloatsPerRecord;
            for (var field = 0; field < FloatsPerRecord; field++)
            {
                if (!float.IsFinite(scene.Nodes[recordBase + field]))
                {
                    return Describe(layer, index, $"field {field} is not finite");
                }
            }

            var kindValue = scene.Nodes[recordBase + FieldKind];
            var booleanValue = scene.Nodes[recordBase + FieldOp];
            var kind = (int)kindValue;
            // The kernel decodes these floats with an integer compare, so a
            // non-integral or out-of-range code would be silently misread.
            if (kindValue != kind || kind < 0 || kind > KindGroupEnd)
            {
                return Describe(layer, index, $"unknown record kind {kindValue}");
            }

            if (booleanValue != (int)booleanValue || booleanValue < 0 || booleanValue > 3)
            {
                return Describe(layer, index, $"unknown boolean operation {booleanValue}");
            }

            var reference = scene.Nodes[recordBase + FieldRef];
            var aux = scene.Nodes[recordBase + FieldAux];
            switch (kind)
            {
                case KindGroupStart:
                    if (++depth > MaxNestingDepth)
                    {
                        return Describe(layer, index, $"groups nest deeper than the GPU limit of {MaxNestingDepth}");
                    }

                    break;
                case KindGroupEnd:
                    if (--depth < 0)
                    {
                        return Describe(layer, index, "group end without a matching start");
                    }

                    if (aux < 0f)
                    {
                        return Describe(layer, index, "negative group outline");
                    }

                    break;
                case KindPolygon:
                    if (reference != (int)reference || aux != (int)aux || reference < 0 ||
                        aux < 3 || ((long)reference + (long)aux) * 2L > scene.PolygonPoints.Length)
                    {
                        return Describe(layer, index, $"polygon points {reference}+{aux} are outside the point buffer");
                    }

                    break;
                case KindText:
                    var textFault = ValidateText(scene, index);
                    if (textFault != null)
                    {
                        return Describe(layer, index, textFault);
                    }

                    break;
            }
        }

        if (depth != 0)
        {
            return $"Layer {layer} leaves {depth} group(s) open.";
        }

        return null;
    }

    /// <summary>Validates a text record's range and its referenced glyph outlines.</summary>
    private static string? ValidateText(PackedScene scene, int index)
    {
        if ((index + 1) * 2 > scene.TextRanges.Length)
        {
            return "no text range";
        }

        var offset = scene.TextRanges[index * 2];
        var length = scene.TextRanges[index * 2 + 1];
        if (offset < 0 || length < 0 || (long)offset + length > scene.TextBuffer.Length)
        {
            return "text range is outside the text buffer";
        }

        for (var characterIndex = offset; characterIndex < offset + length; characterIndex++)
        {
            var glyphBase = (long)scene.TextBuffer[characterIndex] * GlyphRecordFloats;
            if (glyphBase + GlyphRecordFloats > scene.GlyphTable.Length)
            {
                return $"glyph {scene.TextBuffer[characterIndex]} is outside the glyph table";
            }

            var segmentOffset = scene.GlyphTable[glyphBase + GlyphFieldSegmentOffset];
            var segmentCount = scene.GlyphTable[glyphBase + GlyphFieldSegmentCount];
            if (segmentOffset < 0f || segmentCount < 0f ||
                ((long)segmentOffset + (long)segmentCount) * GlyphSegmentFloats > scene.GlyphSegments.Length)
            {
                return $"glyph {scene.TextBuffer[characterIndex]} outline is outside the segment buffer";
            }
        }

        return null;
    }

    /// <summary>Formats a fault with its position.</summary>
    private static string Describe(int layer, int index, string problem) =>
        $"Layer {layer}, record {index}: {problem}.";
}
