/*
 * Rasterises a scene of signed-distance shapes into a packed 32-bit pixel buffer, one thread per
 * pixel. For each layer in the dispatched window, Execute maps the pixel into the layer's space
 * and walks only the node ranges binned to the pixel's tile. It evaluates each shape with the Sd*
 * helpers and merges distances and colors by the node's blend mode. Group start and end markers
 * push and pop an eight-slot stack held in vector locals, so a group's children are merged among
 * themselves before the group joins its parent. Each layer's merged distance becomes antialiased
 * fill and stroke coverage, which is composited over the earlier layers and packed to ARGB at the
 * end.
 */
using ComputeSharp;

namespace GpuRenderer;

[ThreadGroupSize(8, 8, 1)]
[GeneratedComputeShaderDescriptor]
public readonly partial struct SdfRenderKernel : IComputeShader
{
    public readonly ReadWriteBuffer<uint> pixels;
    /// <summary>
    /// Flat node records of NodeStride floats each, read through the SceneLayout Field offsets.
    /// Kinds, blend modes and counts are stored as floats and compared with 0.5 margins.
    /// </summary>
    public readonly ReadOnlyBuffer<float> nodes;
    public readonly int nodeCount;
    /// <summary>
    /// Per-node colors and stroke flag, indexed by node number rather than by record offset.
    /// </summary>
    public readonly ReadOnlyBuffer<uint> nodeFillColors;
    public readonly ReadOnlyBuffer<uint> nodeStrokeColors;
    public readonly ReadOnlyBuffer<int> nodeStrokeEnabled;
    /// <summary>
    /// For text nodes, textRanges holds a (start, length) pair per node into textBuffer's glyph
    /// indices. glyphTable holds, per glyph, its segment start, segment count and advance, and each
    /// segment is four endpoint floats in glyphSegments.
    /// </summary>
    public readonly ReadOnlyBuffer<uint> textBuffer;
    public readonly ReadOnlyBuffer<int> textRanges;
    public readonly ReadOnlyBuffer<float> glyphTable;
    public readonly ReadOnlyBuffer<float> glyphSegments;
    public readonly ReadOnlyBuffer<float> polygonPoints;
    /// <summary>
    /// layerCounts lets empty layers be skipped; layerTransforms holds each layer's x, y and
    /// rotation in degrees at LayerTransformStride.
    /// </summary>
    public readonly ReadOnlyBuffer<int> layerStarts, layerCounts;
    public readonly ReadOnlyBuffer<float> layerTransforms;
    public readonly ReadOnlyBuffer<int> layerBlendModes;
    /// <summary>
    /// Execute renders layers firstLayer through firstLayer + layerCount - 1, using these as
    /// absolute indices into the per-layer buffers.
    /// </summary>
    public readonly int layerCount, firstLayer;
    /// <summary>
    /// Tile bins: for bin (tile, layer), tileOffsets[bin] and tileOffsets[bin + 1] bound a run of
    /// (start, count) node-range pairs in tileRanges. binLayerCount is the number of layers per
    /// tile and tilesX the number of tiles per row.
    /// </summary>
    public readonly ReadOnlyBuffer<int> tileOffsets, tileRanges;
    public readonly int tileSize, tilesX, binLayerCount;
    public readonly int width, height;
    /// <summary>
    /// zoom and the offsets map pixels to world units around the viewport center; aaWorld is the
    /// width, in world units, of the antialiasing ramp outside each edge.
    /// </summary>
    public readonly float zoom, offsetX, offsetY, aaWorld;
    public readonly bool fillEnabled, strokeEnabled;
    public readonly float strokeWidth;
    /// <summary>
    /// fillColor and strokeColor seed each layer and each group scope before any node supplies its
    /// own colors.
    /// </summary>
    public readonly uint fillColor, strokeColor, bgColor;

    /// <summary>
    /// The tile-bin arguments come after the colors and firstLayer comes last, defaulting to 0.
    /// This argument order differs from the field order, so callers must follow this signature.
    /// </summary>
    public SdfRenderKernel(
        ReadWriteBuffer<uint> pixels, ReadOnlyBuffer<float> nodes, int nodeCount,
        ReadOnlyBuffer<uint> nodeFillColors, ReadOnlyBuffer<uint> nodeStrokeColors, ReadOnlyBuffer<int> nodeStrokeEnabled,
        ReadOnlyBuffer<uint> textBuffer, ReadOnlyBuffer<int> textRanges, ReadOnlyBuffer<float> glyphTable, ReadOnlyBuffer<float> glyphSegments,
        ReadOnlyBuffer<float> polygonPoints,
        ReadOnlyBuffer<int> layerStarts, ReadOnlyBuffer<int> layerCounts, ReadOnlyBuffer<float> layerTransforms, ReadOnlyBuffer<int> layerBlendModes, int layerCount,
        int width, int height, float zoom, float offsetX, float offsetY, float aaWorld,
        bool fillEnabled, bool strokeEnabled, float strokeWidth,
        uint fillColor, uint strokeColor, uint bgColor,
        ReadOnlyBuffer<int> tileOffsets, ReadOnlyBuffer<int> tileRanges,
        int tileSize, int tilesX, int binLayerCount,
        int firstLayer = 0)
    {
        this.pixels = pixels;
        this.nodes = nodes;
        this.nodeCount = nodeCount;
        this.nodeFillColors = nodeFillColors;
        this.nodeStrokeColors = nodeStrokeColors;
        this.nodeStrokeEnabled = nodeStrokeEnabled;
        this.textBuffer = textBuffer;
        this.textRanges = textRanges;
        this.glyphTable = glyphTable;
        this.glyphSegments = glyphSegments;
        this.polygonPoints = polygonPoints;
        this.layerStarts = layerStarts;
        this.layerCounts = layerCounts;
        this.layerTransforms = layerTransforms;
        this.layerBlendModes = layerBlendModes;
        this.layerCount = layerCount;
        this.width = width;
        this.height = height;
        this.zoom = zoom;
        this.offsetX = offsetX;
        this.offsetY = offsetY;
        this.aaWorld = aaWorld;
        this.fillEnabled = fillEnabled;
        this.strokeEnabled = strokeEnabled;
        this.strokeWidth = strokeWidth;
        this.fillColor = fillColor;
        this.strokeColor = strokeColor;
        this.bgColor = bgColor;
        this.firstLayer = firstLayer;
        this.tileOffsets = tileOffsets;
        this.tileRanges = tileRanges;
        this.tileSize = tileSize;
        this.tilesX = tilesX;
        this.binLayerCount = binLayerCount;
    }

    /// <summary>
    /// Interpolates all four 8-bit channels of two packed ARGB colors, rounding to nearest; t 0
    /// gives from and t 1 gives to. Example: 0xFF000000 to 0xFFFFFFFF at t 0.5 gives 127.5 + 0.5 =
    /// 128 per channel, so 0xFF808080.
    /// </summary>
    static uint LerpRgb(uint from, uint to, float t)
    {
        float fr = ((from >> 16) & 0xFF) / 255f, fg = ((from >> 8) & 0xFF) / 255f, fb = (from & 0xFF) / 255f, fa = ((from >> 24) & 0xFF) / 255f;
        float tr = ((to >> 16) & 0xFF) / 255f, tg = ((to >> 8) & 0xFF) / 255f, tb = (to & 0xFF) / 255f, ta = ((to >> 24) & 0xFF) / 255f;
        uint r = (uint)Hlsl.Clamp(Hlsl.Lerp(fr, tr, t) * 255f + 0.5f, 0f, 255f);
        uint g = (uint)Hlsl.Clamp(Hlsl.Lerp(fg, tg, t) * 255f + 0.5f, 0f, 255f);
        uint b = (uint)Hlsl.Clamp(Hlsl.Lerp(fb, tb, t) * 255f + 0.5f, 0f, 255f);
        uint a = (uint)Hlsl.Clamp(Hlsl.Lerp(fa, ta, t) * 255f + 0.5f, 0f, 255f);
        return (a << 24) | (r << 16) | (g << 8) | b;
    }

    /// <summary>
    /// Distance to a circle of radius r centered at the origin, negative inside.
    /// </summary>
    static float SdCircle(float x, float y, float r) => Hlsl.Sqrt(x * x + y * y) - r;

    /// <summary>
    /// Counter-clockwise rotation by radians; callers pass negated angles to move points into a
    /// shape's unrotated frame.
    /// </summary>
    static Float2 Rotate(float x, float y, float radians)
    {
        float c = Hlsl.Cos(radians), s = Hlsl.Sin(radians);
        return new Float2(x * c - y * s, x * s + y * c);
    }

    /// <summary>
    /// Rounded box centered at the origin, with full width w, full height h and corner radius r.
    /// Example: p (0, 0), w 4, h 2, r 0 gives q (-2, -1), so the result is -1, the distance to the
    /// nearer long edge.
    /// </summary>
    static float SdRoundedBox(Float2 p, float w, float h, float r)
    {
        var b = new Float2(w * 0.5f, h * 0.5f);
        var q = Hlsl.Abs(p) - b + new Float2(r, r);
        var maxq = Hlsl.Max(q, Float2.Zero);
        return Hlsl.Length(maxq) + Hlsl.Min(Hlsl.Max(q.X, q.Y), 0f) - r;
    }

    /// <summary>
    /// The 1e-6 keeps the division finite when edge1 equals edge0; with aaWorld 0 the ramp becomes
    /// a near hard step at x 0.
    /// </summary>
    static float SmoothStep(float edge0, float edge1, float x)
    {
        float t = Hlsl.Clamp((x - edge0) / (edge1 - edge0 + 1e-6f), 0f, 1f);
        return t * t * (3f - 2f * t);
    }

    /// <summary>
    /// Approximate ellipse distance: the normalized radius minus 1, scaled by the smaller radius.
    /// It is exact for circles, and the 1e-6 guards against zero radii.
    /// </summary>
    static float SdEllipse(Float2 p, float rx, float ry)
    {
        var q = new Float2(p.X / (rx + 1e-6f), p.Y / (ry + 1e-6f));
        float d = Hlsl.Length(q) - 1f;
        float k = Hlsl.Min(rx, ry);
        return d * k;
    }

    /// <summary>
    /// Pill along the X axis, where length is the straight part's full length and thickness the
    /// full diameter; |x| is clamped to the straight part before measuring.
    /// </summary>
    static float SdCapsule(Float2 p, float length, float thickness)
    {
        float hx = Hlsl.Max(0f, Hlsl.Abs(p.X) - length * 0.5f);
        var q = new Float2(hx, p.Y);
        return Hlsl.Length(q) - thickness * 0.5f;
    }

    /// <summary>
    /// Ring between the inner and outer radii. Example: outer 10 and inner 6 give rMid 8 and halfW
    /// 2, so a point at distance 8 scores -2 and points at 6 or 10 score 0.
    /// </summary>
    static float SdAnnulus(Float2 p, float outer, float inner)
    {
        float d = Hlsl.Length(p);
        float rMid = (outer + inner) * 0.5f;
        float halfW = (outer - inner) * 0.5f;
        return Hlsl.Abs(d - rMid) - halfW;
    }

    /// <summary>
    /// Regular polygon with circumradius r and at least 3 sides. The angle is snapped to the
    /// nearest sector center k * an, the point is projected onto that sector's direction, and the
    /// result is compared with the apothem r * cos(pi / n). Fractional side counts are used as
    /// given.
    /// </summary>
    static float SdRegularNgon(Float2 p, float r, float sides)
    {
        float n = Hlsl.Max(3f, sides);
        float an = 6.2831855f / n;
        float en = 3.1415927f / n;
        float ang = Hlsl.Atan2(p.Y, p.X);
        float len = Hlsl.Sqrt(p.X * p.X + p.Y * p.Y);
        float k = Hlsl.Floor(0.5f + ang / an);
        float ca = Hlsl.Cos(k * an - ang);
        return ca * len - r * Hlsl.Cos(en);
    }

    /// <summary>
    /// Lays a node's glyphs out on one line centered on x 0 and returns the nearest glyph distance,
    /// or 1000 for empty text. Glyph data is in units for size 100, so scale is fontSize / 100.
    /// Example: three glyphs of advance 60 at fontSize 50 with spacing 5 are 30 wide each, giving
    /// totalW 100, so the first glyph starts at -50.
    /// </summary>
    float SdText(Float2 p, float fontSize, float spacing, int nodeIndex, bool fillEnabled)
    {
        int start = textRanges[nodeIndex * GpuRenderer.SceneLayout.TextRangeStride];
        int length = textRanges[nodeIndex * GpuRenderer.SceneLayout.TextRangeStride + 1];
        if (length <= 0) return 1000.0f;

        float d = 1000.0f;
        float scale = fontSize / 100.0f;
        float cursorX = 0.0f;

        float totalW = 0.0f;
        // The first pass sums scaled advances plus the spacing between glyphs, not after the last
        // one, so the run can be centered.
        for (int i = 0; i < length; i++)
        {
            uint glyphIndex = textBuffer[start + i];
            float advance = glyphTable[(int)glyphIndex * GpuRenderer.SceneLayout.GlyphTableStride + 2];
            totalW += advance * scale;
            if (i < length - 1) totalW += spacing;
        }

        cursorX = -totalW * 0.5f;

        for (int i = 0; i < length; i++)
        {
            uint glyphIndex = textBuffer[start + i];
            int tableIdx = (int)glyphIndex * GpuRenderer.SceneLayout.GlyphTableStride;
            int segStart = (int)glyphTable[tableIdx];
            int segCount = (int)glyphTable[tableIdx + 1];
            float advance = glyphTable[tableIdx + 2];

            float glyphW = advance * scale;

            // Only glyphs whose span, widened by twice the font size on each side, contains p.X
            // are evaluated, which bounds the per-pixel work. Points farther than that from every
            // glyph keep 1000.
            float pad = fontSize * 2.0f;

            if (p.X >= cursorX - pad && p.X <= cursorX + glyphW + pad)
            {
                // Glyph distances are measured from the glyph's own left edge at cursorX; y is not
                // shifted.
                Float2 cp = new Float2(p.X - cursorX, p.Y);
                float gd = SdGlyphFromBuffer(cp, segStart, segCount, scale, fillEnabled);
                d = Hlsl.Min(d, gd);
            }

            cursorX += glyphW + spacing;
        }

        return d;
    }

    /// <summary>
    /// Works in glyph units by dividing p by scale, then multiplies the result back, so distances
    /// come out in the caller's units. Outline mode returns the unsigned distance to the nearest
    /// segment. Filled mode also counts crossings for an even-odd inside test and returns a
    /// negative distance inside.
    /// </summary>
    float SdGlyphFromBuffer(Float2 p, int start, int count, float scale, bool fillEnabled)
    {
        Float2 q = new Float2(p.X / scale, p.Y / scale);

        if (!fillEnabled)
        {
            float d = 1000.0f;
            for (int i = 0; i < count; i++)
            {
                int idx = (start + i) * GpuRenderer.SceneLayout.GlyphSegmentStride;
                float ax = glyphSegments[idx], ay = glyphSegments[idx + 1];
                float bx = glyphSegments[idx + 2], by = glyphSegments[idx + 3];
                d = Hlsl.Min(d, SdSegment(q, new Float2(ax, ay), new Float2(bx, by)));
            }
            return d * scale;
        }
        else
        {
            // Squared distances are compared, so only one square root is taken, at the end.
            float d = 1e20f;
            float s = 1.0f;
            for (int i = 0; i < count; i++)
            {
                int idx = (start + i) * GpuRenderer.SceneLayout.GlyphSegmentStride;
                Float2 a = new Float2(glyphSegments[idx], glyphSegments[idx + 1]);
                Float2 b = new Float2(glyphSegments[idx + 2], glyphSegments[idx + 3]);

                Float2 pa = q - a, ba = b - a;
                float h = Hlsl.Clamp(Hlsl.Dot(pa, ba) / Hlsl.Dot(ba, ba), 0.0f, 1.0f);
                Float2 dvec = pa - ba * h;
                float distSq = Hlsl.Dot(dvec, dvec);
                d = Hlsl.Min(d, distSq);

                // Half-open y intervals count a crossing once where two segments share an end
                // point. They also exclude horizontal segments, so the division below never has a
                // zero denominator.
                bool c1 = (q.Y >= a.Y) && (q.Y < b.Y);
                bool c2 = (q.Y >= b.Y) && (q.Y < a.Y);

                if (c1 || c2)
                {
                    float xInt = a.X + (q.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y);
                    // Each edge crossed to the right of the point flips the sign; an odd count
                    // leaves s at -1, marking the point as inside.
                    if (q.X < xInt)
                    {
                        s *= -1.0f;
                    }
                }
            }
            return s * Hlsl.Sqrt(d) * scale;
        }
    }

    /// <summary>
    /// Unsigned distance from p to segment a-b, with the projection clamped to the segment's ends.
    /// </summary>
    static float SdSegment(Float2 p, Float2 a, Float2 b)
    {
        Float2 pa = p - a, ba = b - a;
        float h = Hlsl.Clamp(Hlsl.Dot(pa, ba) / Hlsl.Dot(ba, ba), 0f, 1f);
        return Hlsl.Length(pa - ba * h);
    }

    /// <summary>
    /// Polygon of count vertices starting at point index start in polygonPoints, walked as edges
    /// (j, i) with j the previous vertex; fewer than 3 vertices give 1000. The distance is to the
    /// nearest edge and stays squared until the end. The sign flips at each edge that the point's
    /// horizontal line crosses with the point on the matching side, giving negative values inside.
    /// </summary>
    float SdPolygon(Float2 p, int start, int count)
    {
        if (count < 3) return 1000.0f;
        int idx0 = start * GpuRenderer.SceneLayout.PolygonPointStride;
        Float2 v0 = new Float2(polygonPoints[idx0], polygonPoints[idx0 + 1]);
        float d = Hlsl.Dot(p - v0, p - v0);
        float s = 1.0f;
        for (int i = 0, j = count - 1; i < count; j = i, i++)
        {
            int idxI = (start + i) * GpuRenderer.SceneLayout.PolygonPointStride;
            int idxJ = (start + j) * GpuRenderer.SceneLayout.PolygonPointStride;
            var vi = new Float2(polygonPoints[idxI], polygonPoints[idxI + 1]);
            var vj = new Float2(polygonPoints[idxJ], polygonPoints[idxJ + 1]);
            Float2 e = vj - vi, w = p - vi;
            Float2 b = w - e * Hlsl.Clamp(Hlsl.Dot(w, e) / Hlsl.Dot(e, e), 0.0f, 1.0f);
            d = Hlsl.Min(d, Hlsl.Dot(b, b));
            bool c1 = p.Y >= vi.Y, c2 = p.Y < vj.Y, c3 = e.X * w.Y > e.Y * w.X;
            if ((c1 && c2 && c3) || (!c1 && !c2 && !c3)) s *= -1.0f;
        }
        return s * Hlsl.Sqrt(d);
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        if (x >= width || y >= height) return;
        // Maps the pixel to world space around the viewport center. Example: width 800, zoom 2 and
        // offsetX 10 map x 600 to (600 - 400) / 2 + 10 = 110.
        float cx = width * 0.5f, cy = height * 0.5f;
        float wx = (x - cx) / zoom + offsetX;
        float wy = (y - cy) / zoom + offsetY;
        float outR = 0.0f, outG = 0.0f, outB = 0.0f, outA = 0.0f;

        // Each layer is merged and shaded on its own, then composited over the earlier ones, so
        // later layers draw on top.
        for (int li = firstLayer; li < firstLayer + layerCount; li++)
        {
            int count = layerCounts[li]; if (count <= 0) continue;

            int tIdx = li * GpuRenderer.SceneLayout.LayerTransformStride;
            float ltx = layerTransforms[tIdx + 0];
            float lty = layerTransforms[tIdx + 1];
            float lrot = layerTransforms[tIdx + 2];
            float lx = wx - ltx;
            float ly = wy - lty;
            // Undoes the layer's translation, then its rotation; 0.017453292 is pi / 180, which
            // converts degrees to radians.
            Float2 p = Rotate(lx, ly, -lrot * 0.017453292f);

            // float.MaxValue marks a scope in which nothing has been drawn yet; every blend branch
            // checks for it and takes the first shape as is.
            float dCur = 3.4028235E+38f;
            uint cFill = fillColor, cStroke = strokeColor;
            int cStrokeEn = 1;
            Float2 currentP = p;

            // The group stack: slot n lives in component n of the _0 vectors for slots 0 to 3 and
            // of the _1 vectors for slots 4 to 7. Each slot saves the parent's distance, colors,
            // stroke flag and point, plus the group node's blend, smoothing and carve offset.
            Float4 stackD_0 = default, stackD_1 = default;
            UInt4 stackFill_0 = default, stackFill_1 = default, stackStroke_0 = default, stackStroke_1 = default;
            Int4 stackStrokeEn_0 = default, stackStrokeEn_1 = default;
            Float4 stackBlend_0 = default, stackBlend_1 = default, stackK_0 = default, stackK_1 = default,
                   stackCarveOffset_0 = default, stackCarveOffset_1 = default;
            Float4 stackPx_0 = default, stackPx_1 = default, stackPy_0 = default, stackPy_1 = default;
            int stackPtr = 0;

            // Bin index for this pixel's tile and layer. Example: tileSize 16, tilesX 10,
            // binLayerCount 3, pixel (35, 20) and layer 1 give tile row 1 and column 2, so ((1 *
            // 10 + 2) * 3) + 1 = 37. tileOffsets[37] to tileOffsets[38] then bound that bin's
            // range pairs.
            int tileBase = (((y / tileSize) * tilesX + (x / tileSize)) * binLayerCount) + li;
            int rangeEnd = tileOffsets[tileBase + 1];
            for (int rr = tileOffsets[tileBase]; rr < rangeEnd; rr++)
            {
                int rangeStart = tileRanges[rr * 2];
                int rangeCount = tileRanges[rr * 2 + 1];
                for (int j = 0; j < rangeCount; j++)
                {
                    int ni = rangeStart + j;
                    int idx = ni * GpuRenderer.SceneLayout.NodeStride;
                    float type = nodes[idx + GpuRenderer.SceneLayout.FieldKind];
                    float blend = nodes[idx + GpuRenderer.SceneLayout.FieldBlend];
                    float ncx = nodes[idx + GpuRenderer.SceneLayout.FieldX];
                    float ncy = nodes[idx + GpuRenderer.SceneLayout.FieldY];
                    float sx = nodes[idx + GpuRenderer.SceneLayout.FieldA];
                    float sy = nodes[idx + GpuRenderer.SceneLayout.FieldB];
                    float rotDeg = nodes[idx + GpuRenderer.SceneLayout.FieldRotation];
                    float k = nodes[idx + GpuRenderer.SceneLayout.FieldSmoothing];
                    float carveOffset = nodes[idx + GpuRenderer.SceneLayout.FieldCarveOffset];
                    float cornerR = nodes[idx + GpuRenderer.SceneLayout.FieldExtra];
                    float scale = nodes[idx + GpuRenderer.SceneLayout.FieldScale];

                    // Kinds above KindPolygon are group markers: a kind up to KindGroupStart opens
                    // a group, and anything higher closes one. No shape is evaluated for them.
                    if (type > GpuRenderer.SceneLayout.KindPolygon + 0.5f)
                    {
                        if (type < GpuRenderer.SceneLayout.KindGroupStart + 0.5f)
                        {
                            // A start past MaxGroupDepth saves nothing and leaves the point
                            // untouched, so its children merge into the enclosing scope.
                            if (stackPtr < GpuRenderer.SceneLayout.MaxGroupDepth)
                            {
                                if (stackPtr < 4)
                                {
                                    if (stackPtr == 0) { stackD_0.X = dCur; stackFill_0.X = cFill; stackStroke_0.X = cStroke; stackStrokeEn_0.X = cStrokeEn; stackBlend_0.X = blend; stackK_0.X = k; stackCarveOffset_0.X = carveOffset; stackPx_0.X = currentP.X; stackPy_0.X = currentP.Y; }
                                    else if (stackPtr == 1) { stackD_0.Y = dCur; stackFill_0.Y = cFill; stackStroke_0.Y = cStroke; stackStrokeEn_0.Y = cStrokeEn; stackBlend_0.Y = blend; stackK_0.Y = k; stackCarveOffset_0.Y = carveOffset; stackPx_0.Y = currentP.X; stackPy_0.Y = currentP.Y; }
                                    else if (stackPtr == 2) { stackD_0.Z = dCur; stackFill_0.Z = cFill; stackStroke_0.Z = cStroke; stackStrokeEn_0.Z = cStrokeEn; stackBlend_0.Z = blend; stackK_0.Z = k; stackCarveOffset_0.Z = carveOffset; stackPx_0.Z = currentP.X; stackPy_0.Z = currentP.Y; }
                                    else { stackD_0.W = dCur; stackFill_0.W = cFill; stackStroke_0.W = cStroke; stackStrokeEn_0.W = cStrokeEn; stackBlend_0.W = blend; stackK_0.W = k; stackCarveOffset_0.W = carveOffset; stackPx_0.W = currentP.X; stackPy_0.W = currentP.Y; }
                                }
                                else
                                {
                                    if (stackPtr == 4) { stackD_1.X = dCur; stackFill_1.X = cFill; stackStroke_1.X = cStroke; stackStrokeEn_1.X = cStrokeEn; stackBlend_1.X = blend; stackK_1.X = k; stackCarveOffset_1.X = carveOffset; stackPx_1.X = currentP.X; stackPy_1.X = currentP.Y; }
                                    else if (stackPtr == 5) { stackD_1.Y = dCur; stackFill_1.Y = cFill; stackStroke_1.Y = cStroke; stackStrokeEn_1.Y = cStrokeEn; stackBlend_1.Y = blend; stackK_1.Y = k; stackCarveOffset_1.Y = carveOffset; stackPx_1.Y = currentP.X; stackPy_1.Y = currentP.Y; }
                                    else if (stackPtr == 6) { stackD_1.Z = dCur; stackFill_1.Z = cFill; stackStroke_1.Z = cStroke; stackStrokeEn_1.Z = cStrokeEn; stackBlend_1.Z = blend; stackK_1.Z = k; stackCarveOffset_1.Z = carveOffset; stackPx_1.Z = currentP.X; stackPy_1.Z = currentP.Y; }
                                    else { stackD_1.W = dCur; stackFill_1.W = cFill; stackStroke_1.W = cStroke; stackStrokeEn_1.W = cStrokeEn; stackBlend_1.W = blend; stackK_1.W = k; stackCarveOffset_1.W = carveOffset; stackPx_1.W = currentP.X; stackPy_1.W = currentP.Y; }
                                }
                                // The child scope starts empty with default colors, and the point
                                // moves into the group's frame: translate, then rotate, then
                                // divide by scale.
                                stackPtr++;
                                dCur = 3.4028235E+38f;
                                cFill = fillColor;
                                cStroke = strokeColor;
                                cStrokeEn = 1;
                                currentP.X -= ncx;
                                currentP.Y -= ncy;
                                if (Hlsl.Abs(rotDeg) > 0.001f)
                                    currentP = Rotate(currentP.X, currentP.Y, -rotDeg * 0.017453292f);
                                if (Hlsl.Abs(scale - 1.0f) > 0.001f)
                                    currentP /= scale;
                            }
                        }
                        else
                        {
                            // An end marker with no open group is ignored.
                            if (stackPtr > 0)
                            {
                                stackPtr--;
                                float pD; uint pFill; uint pStroke; int pStrokeEn; float pBlend; float pK; float pCarveOffset; float pPx; float pPy;
                                if (stackPtr < 4)
                                {
                                    if (stackPtr == 0) { pD = stackD_0.X; pFill = stackFill_0.X; pStroke = stackStroke_0.X; pStrokeEn = stackStrokeEn_0.X; pBlend = stackBlend_0.X; pK = stackK_0.X; pCarveOffset = stackCarveOffset_0.X; pPx = stackPx_0.X; pPy = stackPy_0.X; }
                                    else if (stackPtr == 1) { pD = stackD_0.Y; pFill = stackFill_0.Y; pStroke = stackStroke_0.Y; pStrokeEn = stackStrokeEn_0.Y; pBlend = stackBlend_0.Y; pK = stackK_0.Y; pCarveOffset = stackCarveOffset_0.Y; pPx = stackPx_0.Y; pPy = stackPy_0.Y; }
                                    else if (stackPtr == 2) { pD = stackD_0.Z; pFill = stackFill_0.Z; pStroke = stackStroke_0.Z; pStrokeEn = stackStrokeEn_0.Z; pBlend = stackBlend_0.Z; pK = stackK_0.Z; pCarveOffset = stackCarveOffset_0.Z; pPx = stackPx_0.Z; pPy = stackPy_0.Z; }
                                    else { pD = stackD_0.W; pFill = stackFill_0.W; pStroke = stackStroke_0.W; pStrokeEn = stackStrokeEn_0.W; pBlend = stackBlend_0.W; pK = stackK_0.W; pCarveOffset = stackCarveOffset_0.W; pPx = stackPx_0.W; pPy = stackPy_0.W; }
                                }
                                else
                                {
                                    if (stackPtr == 4) { pD = stackD_1.X; pFill = stackFill_1.X; pStroke = stackStroke_1.X; pStrokeEn = stackStrokeEn_1.X; pBlend = stackBlend_1.X; pK = stackK_1.X; pCarveOffset = stackCarveOffset_1.X; pPx = stackPx_1.X; pPy = stackPy_1.X; }
                                    else if (stackPtr == 5) { pD = stackD_1.Y; pFill = stackFill_1.Y; pStroke = stackStroke_1.Y; pStrokeEn = stackStrokeEn_1.Y; pBlend = stackBlend_1.Y; pK = stackK_1.Y; pCarveOffset = stackCarveOffset_1.Y; pPx = stackPx_1.Y; pPy = stackPy_1.Y; }
                                    else if (stackPtr == 6) { pD = stackD_1.Z; pFill = stackFill_1.Z; pStroke = stackStroke_1.Z; pStrokeEn = stackStrokeEn_1.Z; pBlend = stackBlend_1.Z; pK = stackK_1.Z; pCarveOffset = stackCarveOffset_1.Z; pPx = stackPx_1.Z; pPy = stackPy_1.Z; }
                                    else { pD = stackD_1.W; pFill = stackFill_1.W; pStroke = stackStroke_1.W; pStrokeEn = stackStrokeEn_1.W; pBlend = stackBlend_1.W; pK = stackK_1.W; pCarveOffset = stackCarveOffset_1.W; pPx = stackPx_1.W; pPy = stackPy_1.W; }
                                }
                                // Restores the parent's point before merging, so sibling nodes
                                // after the group are evaluated in the parent's frame.
                                currentP.X = pPx;
                                currentP.Y = pPy;

                                // Post-processes the group's merged distance with the end node's
                                // fields. sx grows the shape outward by sx, an sy above 0 turns it
                                // into a shell of thickness sy around the edge, and scale rescales
                                // the distances. An empty group keeps the float.MaxValue sentinel.
                                float dGroup = dCur;
                                if (dGroup != 3.4028235E+38f) 
                                {
                                    dGroup -= sx;
                                    if (sy > 0) dGroup = Hlsl.Abs(dGroup) - sy * 0.5f;
                                    if (Hlsl.Abs(scale - 1.0f) > 0.001f) dGroup *= scale;
                                }

                                uint nfGroup = cFill;
                                uint nsGroup = cStroke;
                                int nStrokeEnGroup = cStrokeEn;

                                // Back in the parent's accumulators, the group now merges like a
                                // single node, using the blend, smoothing and carve offset saved
                                // from its start node.
                                dCur = pD; 
                                cFill = pFill; 
                                cStroke = pStroke; 
                                cStrokeEn = pStrokeEn;

                                // Union: with smoothing pK a polynomial smooth minimum is used. h
                                // weights the parent side, so colors and the stroke flag follow
                                // whichever side dominates.
                                if (pBlend < 0.5f)
                                {
                                    if (dCur == 3.4028235E+38f) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                    else if (pK > 0) { float a = dCur, b = dGroup;
                                        float h = Hlsl.Clamp(0.5f + 0.5f * (b - a) / (pK + 1e-6f), 0.0f, 1.0f);
                                        dCur = Hlsl.Lerp(b, a, h) - pK * h * (1.0f - h);
                                        cFill = LerpRgb(nfGroup, cFill, h); cStroke = LerpRgb(nsGroup, cStroke, h); cStrokeEn = (h >= 0.5f) ? cStrokeEn : nStrokeEnGroup; }
                                    else if (dGroup < dCur) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                }
                                else if (pBlend < 1.5f)
                                {
                                    // Intersection: the smooth maximum is the smooth minimum of
                                    // the negated distances, negated back; without smoothing the
                                    // farther side wins.
                                    if (dCur == 3.4028235E+38f) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                    else if (pK > 0) { float a = dCur, b = dGroup;
                                        float na = -a, nb = -b;
                                        float h = Hlsl.Clamp(0.5f + 0.5f * (nb - na) / (pK + 1e-6f), 0.0f, 1.0f);
                                        float dsm = Hlsl.Lerp(nb, na, h) - pK * h * (1.0f - h);
                                        dCur = -dsm;
                                        cFill = LerpRgb(nfGroup, cFill, h); cStroke = LerpRgb(nsGroup, cStroke, h); cStrokeEn = (h >= 0.5f) ? cStrokeEn : nStrokeEnGroup; }
                                    else if (dGroup > dCur) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                }
                                else if (pBlend < 2.5f)
                                {
                                    // Subtraction removes the group from the parent as max(parent,
                                    // -group) and keeps the parent's colors.
                                    if (dCur == 3.4028235E+38f) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                    else { float dB = -dGroup; 
                                        if (pK > 0) {
                                            float a = dCur, b = dB;
                                            float na = -a, nb = -b;
                                            float h = Hlsl.Clamp(0.5f + 0.5f * (nb - na) / (pK + 1e-6f), 0.0f, 1.0f);
                                            float dsm = Hlsl.Lerp(nb, na, h) - pK * h * (1.0f - h);
                                            dCur = -dsm;
                                        } else dCur = Hlsl.Max(dCur, dB); }
                                }
                                else
                                {
                                    // Carve cuts the group, grown by pCarveOffset, out of the
                                    // parent, then unions the group itself back in, leaving a gap
                                    // of pCarveOffset around it.
                                    float dB = -(dGroup - pCarveOffset);
                                    if (dCur == 3.4028235E+38f) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                    else { 
                                        float dSub;
                                        if (pK > 0) {
                                            float a = dCur, b = dB;
                                            float na = -a, nb = -b;
                                            float h = Hlsl.Clamp(0.5f + 0.5f * (nb - na) / (pK + 1e-6f), 0.0f, 1.0f);
                                            float dsm = Hlsl.Lerp(nb, na, h) - pK * h * (1.0f - h);
                                            dSub = -dsm;
                                        } else dSub = Hlsl.Max(dCur, dB);
                                        if (dGroup < dSub) { dCur = dGroup; cFill = nfGroup; cStroke = nsGroup; cStrokeEn = nStrokeEnGroup; }
                                        else { dCur = dSub; }
                                    }
                                }
                            }
                        }
                        continue;
                    }

                    // Shapes are evaluated in their local frame: translate by the node center,
                    // rotate (except circles, which are symmetric) and divide by scale. The
                    // distance is multiplied back by scale afterwards so it stays in the layer's
                    // units.
                    Float2 q = (type < GpuRenderer.SceneLayout.KindCircle + 0.5f) ? new Float2(currentP.X - ncx, currentP.Y - ncy) : Rotate(currentP.X - ncx, currentP.Y - ncy, -rotDeg * 0.017453292f);
                    if (Hlsl.Abs(scale - 1.0f) > 0.001f) q /= scale;
                    // The kind is matched by the first threshold it falls under, so this chain
                    // relies on the Kind constants ascending in this order, with polygon last.
                    // Text reads its fill flag from the extra field (above 0.5), and polygons take
                    // their point start and count from sx and sy.
                    float dN = (type < GpuRenderer.SceneLayout.KindCircle + 0.5f) ? SdCircle(q.X, q.Y, sx) :
                        (type < GpuRenderer.SceneLayout.KindRect + 0.5f ? SdRoundedBox(q, sx, sy, cornerR) :
                        (type < GpuRenderer.SceneLayout.KindEllipse + 0.5f ? SdEllipse(q, sx, sy) :
                        (type < GpuRenderer.SceneLayout.KindCapsule + 0.5f ? SdCapsule(q, sx, sy) :
                        (type < GpuRenderer.SceneLayout.KindAnnulus + 0.5f ? SdAnnulus(q, sx, sy) :
                        (type < GpuRenderer.SceneLayout.KindRegularPolygon + 0.5f ? SdRegularNgon(q, sx, sy) :
                        (type < GpuRenderer.SceneLayout.KindText + 0.5f ? SdText(q, sx, sy, ni, cornerR > 0.5f) :
                        SdPolygon(q, (int)sx, (int)sy)))))));
                    
                    if (Hlsl.Abs(scale - 1.0f) > 0.001f) dN *= scale;
                    uint nf = nodeFillColors[ni], ns = nodeStrokeColors[ni]; int nStrokeEn = nodeStrokeEnabled[ni];
                    // Merging a node into the scope mirrors the group merge, using the node's own
                    // blend, smoothing k and carve offset. Example for smooth union: k 2, current
                    // 0 and node 1 give h 0.75 and 0.25 - 2 * 0.75 * 0.25 = -0.125, slightly
                    // inside both, with colors 75 percent from the current side.
                    if (blend < 0.5f)
                    {
                        if (dCur == 3.4028235E+38f) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                        else if (k > 0) { float a = dCur, b = dN; float h = Hlsl.Clamp(0.5f + 0.5f * (b - a) / (k + 1e-6f), 0.0f, 1.0f); dCur = Hlsl.Lerp(b, a, h) - k * h * (1.0f - h); cFill = LerpRgb(nf, cFill, h); cStroke = LerpRgb(ns, cStroke, h); cStrokeEn = (h >= 0.5f) ? cStrokeEn : nStrokeEn; }
                        else if (dN < dCur) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                    }
                    else if (blend < 1.5f)
                    {
                        if (dCur == 3.4028235E+38f) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                        else if (k > 0) { float a = dCur, b = dN; float na = -a, nb = -b; float h = Hlsl.Clamp(0.5f + 0.5f * (nb - na) / (k + 1e-6f), 0.0f, 1.0f); float dsm = Hlsl.Lerp(nb, na, h) - k * h * (1.0f - h); dCur = -dsm; cFill = LerpRgb(nf, cFill, h); cStroke = LerpRgb(ns, cStroke, h); cStrokeEn = (h >= 0.5f) ? cStrokeEn : nStrokeEn; }
                        else if (dN > dCur) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                    }
                    else if (blend < 2.5f)
                    {
                        // Subtraction leaves the colors and stroke flag as they are; only the
                        // distance changes.
                        if (dCur == 3.4028235E+38f) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                        else { float dB = -dN; if (k > 0) { float a = dCur, b = dB; float na = -a, nb = -b; float h = Hlsl.Clamp(0.5f + 0.5f * (nb - na) / (k + 1e-6f), 0.0f, 1.0f); float dsm = Hlsl.Lerp(nb, na, h) - k * h * (1.0f - h); dCur = -dsm; } else dCur = Hlsl.Max(dCur, dB); }
                    }
                    else
                    {
                        // Example: carveOffset 2 removes everything within 2 units of the node's
                        // surface from the current shape, then draws the node, so a 2-unit gap
                        // surrounds it.
                        float dB = -(dN - carveOffset);
                        if (dCur == 3.4028235E+38f) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                        else {
                            float dSub;
                            if (k > 0) { float a = dCur, b = dB; float na = -a, nb = -b; float h = Hlsl.Clamp(0.5f + 0.5f * (nb - na) / (k + 1e-6f), 0.0f, 1.0f); float dsm = Hlsl.Lerp(nb, na, h) - k * h * (1.0f - h); dSub = -dsm; }
                            else dSub = Hlsl.Max(dCur, dB);
                            if (dN < dSub) { dCur = dN; cFill = nf; cStroke = ns; cStrokeEn = nStrokeEn; }
                            else { dCur = dSub; }
                        }
                    }
                }
            }

            // Turns the merged distance into coverage: fill is full for d at or below 0 and fades
            // to 0 across aaWorld outside. An empty scope's float.MaxValue yields 0 for both fill
            // and stroke.
            float dFinal = dCur; uint fFinal = cFill, sFinal = cStroke; int sEnFinal = cStrokeEn;
            float aFill = 0.0f;
            if (fillEnabled) aFill = 1.0f - SmoothStep(0.0f, aaWorld, dFinal);
            float aStroke = 0.0f;
            // The stroke is a band of strokeWidth centered on the edge and needs the global
            // switch, a positive width and the winning node's flag. Example: width 2, d 1.5 and
            // aaWorld 1 give ds 0.5 and a coverage of 0.5.
            if (strokeEnabled && strokeWidth > 0 && sEnFinal != 0)
            {
                float ds = Hlsl.Abs(dFinal) - strokeWidth * 0.5f;
                aStroke = 1.0f - SmoothStep(0.0f, aaWorld, ds);
            }
            // Coverage is scaled by each color's alpha, then the fill and then the stroke are laid
            // over the accumulators, which hold premultiplied color, so the stroke sits on top of
            // the fill.
            float fA = ((fFinal >> 24) & 0xFF) / 255f, sA = ((sFinal >> 24) & 0xFF) / 255f; aFill *= fA; aStroke *= sA;
            if (aFill > 0.0f) { float fr = ((fFinal >> 16) & 0xFF) / 255f; float fg = ((fFinal >> 8) & 0xFF) / 255f; float fb = (fFinal & 0xFF) / 255f; outR = fr * aFill + outR * (1 - aFill); outG = fg * aFill + outG * (1 - aFill); outB = fb * aFill + outB * (1 - aFill); outA = aFill + outA * (1 - aFill); }
            if (aStroke > 0.0f) { float sr = ((sFinal >> 16) & 0xFF) / 255f; float sg = ((sFinal >> 8) & 0xFF) / 255f; float sb = (sFinal & 0xFF) / 255f; outR = sr * aStroke + outR * (1 - aStroke); outG = sg * aStroke + outG * (1 - aStroke); outB = sb * aStroke + outB * (1 - aStroke); outA = aStroke + outA * (1 - aStroke); }
        }
        // Divides out alpha to store straight color; fully transparent pixels keep 0 RGB.
        if (outA > 0) { outR /= outA; outG /= outA; outB /= outA; }

        // Rounds each channel to 0..255 and packs it as ARGB with alpha in the top byte, the same
        // layout LerpRgb reads.
        uint R = (uint)Hlsl.Clamp(outR * 255.0f + 0.5f, 0f, 255f), G = (uint)Hlsl.Clamp(outG * 255.0f + 0.5f, 0f, 255f), B = (uint)Hlsl.Clamp(outB * 255.0f + 0.5f, 0f, 255f), A = (uint)Hlsl.Clamp(outA * 255.0f + 0.5f, 0f, 255f);
        pixels[y * width + x] = (A << 24) | (R << 16) | (G << 8) | B;
    }
}
