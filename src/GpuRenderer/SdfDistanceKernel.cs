/*
 * Computes a signed distance field for the scene on the GPU, one thread per pixel, and stores the
 * nearest signed distance in the distances buffer. Execute maps the pixel into world space and
 * then into each layer's frame. It walks only the node ranges binned for the pixel's tile and
 * layer, evaluating shape nodes with the Sd* helpers and merging them by blend mode. Group start
 * and end nodes push and pop parent state on a small register stack, so a group's shapes are
 * combined with each other before the result joins the parent. Layers are merged with a plain
 * minimum.
 */
using ComputeSharp;
using static ComputeSharp.Hlsl;

namespace GpuRenderer;

// Each thread evaluates layers[firstLayer .. firstLayer+layerCount) from the
// tile-binned scene buffers and writes one signed distance per pixel.
[GeneratedComputeShaderDescriptor]
[ThreadGroupSize(DefaultThreadGroupSizes.XY)]
public readonly partial struct SdfDistanceKernel : IComputeShader
{
    /// <summary>
    /// Output written once per in-bounds pixel at index y * width + x (row-major); pixels outside
    /// width by height are never written.
    /// </summary>
    public readonly ReadWriteBuffer<float> distances;
    /// <summary>
    /// Flat node records, NodeStride floats each, read through the SceneLayout field offsets; kinds
    /// and blend modes are stored as floats and compared with a 0.5 margin.
    /// </summary>
    public readonly ReadOnlyBuffer<float> nodes;
    public readonly int nodeCount;
    public readonly ReadOnlyBuffer<int> layerStarts;
    public readonly ReadOnlyBuffer<int> layerCounts;
    /// <summary>
    /// Per layer: translation x, translation y and rotation in degrees, at LayerTransformStride
    /// floats per layer.
    /// </summary>
    public readonly ReadOnlyBuffer<float> layerTransforms;
    public readonly ReadOnlyBuffer<int> layerBlendModes;
    public readonly int layerCount;
    public readonly int firstLayer;
    /// <summary>
    /// Prefix offsets into tileRanges, indexed by tile and absolute layer; entry i+1 marks the end
    /// of entry i's span, so one entry past the last tile-layer slot is also read.
    /// </summary>
    public readonly ReadOnlyBuffer<int> tileOffsets;
    /// <summary>
    /// Pairs of (first node index, node count) listing the nodes a tile must evaluate for one
    /// layer.
    /// </summary>
    public readonly ReadOnlyBuffer<int> tileRanges;
    public readonly int tileSize;
    public readonly int tilesX;
    public readonly int binLayerCount;
    public readonly int width;
    public readonly int height;
    public readonly float zoom;
    public readonly float offsetX;
    public readonly float offsetY;

    // Buffers for text glyphs
    public readonly ReadOnlyBuffer<uint> textBuffer;
    /// <summary>
    /// Per node index, at TextRangeStride: the start of the node's glyph indices in textBuffer,
    /// then their count.
    /// </summary>
    public readonly ReadOnlyBuffer<int> textRanges;
    /// <summary>
    /// Per glyph, at GlyphTableStride: first segment, segment count and advance width, in glyph
    /// units where a font size of 100 maps one to one.
    /// </summary>
    public readonly ReadOnlyBuffer<float> glyphTable;
    /// <summary>
    /// Line segments at GlyphSegmentStride: floats 0 and 1 are endpoint a, floats 2 and 3 endpoint
    /// b.
    /// </summary>
    public readonly ReadOnlyBuffer<float> glyphSegments;
    /// <summary>
    /// Vertices at PolygonPointStride, the first two floats of each being x and y.
    /// </summary>
    public readonly ReadOnlyBuffer<float> polygonPoints;

    /// <summary>
    /// Copies each argument into the field of the same name; firstLayer defaults to 0, so a
    /// dispatch that omits it starts at the first layer.
    /// </summary>
    public SdfDistanceKernel(
        ReadWriteBuffer<float> distances,
        ReadOnlyBuffer<float> nodes,
        int nodeCount,
        ReadOnlyBuffer<int> layerStarts,
        ReadOnlyBuffer<int> layerCounts,
        ReadOnlyBuffer<float> layerTransforms,
        ReadOnlyBuffer<int> layerBlendModes,
        int layerCount,
        int width,
        int height,
        float zoom,
        float offsetX,
        float offsetY,
        ReadOnlyBuffer<uint> textBuffer,
        ReadOnlyBuffer<int> textRanges,
        ReadOnlyBuffer<float> glyphTable,
        ReadOnlyBuffer<float> glyphSegments,
        ReadOnlyBuffer<float> polygonPoints,
        ReadOnlyBuffer<int> tileOffsets,
        ReadOnlyBuffer<int> tileRanges,
        int tileSize,
        int tilesX,
        int binLayerCount,
        int firstLayer = 0)
    {
        this.distances = distances;
        this.nodes = nodes;
        this.nodeCount = nodeCount;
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
        this.textBuffer = textBuffer;
        this.textRanges = textRanges;
        this.glyphTable = glyphTable;
        this.glyphSegments = glyphSegments;
        this.polygonPoints = polygonPoints;
        this.firstLayer = firstLayer;
        this.tileOffsets = tileOffsets;
        this.tileRanges = tileRanges;
        this.tileSize = tileSize;
        this.tilesX = tilesX;
        this.binLayerCount = binLayerCount;
    }

    /// <summary>
    /// Rotates counterclockwise by radians; callers pass the negated angle to bring a point into a
    /// rotated object's local frame.
    /// </summary>
    private static Float2 Rotate(float x, float y, float radians)
    {
        float c = Cos(radians), s = Sin(radians);
        return new Float2(x * c - y * s, x * s + y * c);
    }

    /// <summary>
    /// Exact distance to a circle of radius r at the origin, negative inside.
    /// </summary>
    private static float SdCircle(float x, float y, float r) => Sqrt(x * x + y * y) - r;

    /// <summary>
    /// Takes full width and height and halves them. The box is shrunk by r and the result lowered
    /// by r, which rounds the corners without changing the outer size. Example: p = (3, 0), w = 4,
    /// h = 2, r = 0 gives q = (1, -1), Length(maxq) = 1 and an inside term of 0, so the distance is
    /// 1.
    /// </summary>
    private static float SdRoundedBox(Float2 p, float w, float h, float r)
    {
        Float2 b = new(w * 0.5f, h * 0.5f);
        Float2 q = Abs(p) - b + new Float2(r, r);
        Float2 maxq = Max(q, (Float2)0.0f);
        return Length(maxq) + Min(Max(q.X, q.Y), 0.0f) - r;
    }

    // Polynomial smooth-min.
    private static float SmoothMin(float a, float b, float k)
    {
        // The 1e-6 keeps k = 0 from dividing by zero. Once |a - b| reaches k, h is clamped to 0 or
        // 1 and the result is exactly the plain min. Example: a = b = 0, k = 1 gives h = 0.5 and 0
        // - 0.25, so the blend dips up to k/4 below both inputs.
        float h = Clamp(0.5f + 0.5f * (b - a) / (k + 1e-6f), 0.0f, 1.0f);
        return Lerp(b, a, h) - k * h * (1.0f - h);
    }

    private static float SmoothMax(float a, float b, float k) => -SmoothMin(-a, -b, k);

    /// <summary>
    /// Approximate distance: the point is normalised by the radii, and (length - 1) is scaled by
    /// the smaller radius. It is zero on the boundary but not exact elsewhere. Example: rx = 4, ry
    /// = 2, p = (8, 0) gives 1 * 2 = 2, although the true gap is 4. The 1e-6 terms avoid division
    /// by a zero radius.
    /// </summary>
    private static float SdEllipse(Float2 p, float rx, float ry)
    {
        Float2 q = new(p.X / (rx + 1e-6f), p.Y / (ry + 1e-6f));
        float d = Length(q) - 1.0f;
        float k = Min(rx, ry);
        return d * k;
    }

    /// <summary>
    /// Segment from x = -length/2 to +length/2 with thickness as the full diameter. Example: length
    /// 10, thickness 2, p = (7, 0) gives hx = 2 and a distance of 2 - 1 = 1.
    /// </summary>
    private static float SdCapsule(Float2 p, float length, float thickness)
    {
        float hx = Max(0.0f, Abs(p.X) - length * 0.5f);
        Float2 q = new(hx, p.Y);
        return Length(q) - thickness * 0.5f;
    }

    /// <summary>
    /// Ring between the inner and outer radii, measured from the mid radius. Example: outer 5,
    /// inner 3, a point at radius 4 gives |4 - 4| - 1 = -1.
    /// </summary>
    private static float SdAnnulus(Float2 p, float outer, float inner)
    {
        float d = Length(p);
        float rMid = (outer + inner) * 0.5f;
        float halfW = (outer - inner) * 0.5f;
        return Abs(d - rMid) - halfW;
    }

    private float SdPolygon(Float2 p, int start, int count)
    {
        // Fewer than three vertices is treated as a shape 1000 units away rather than an error.
        if (count < 3) return 1000.0f;

        int idx0 = start * GpuRenderer.SceneLayout.PolygonPointStride;
        Float2 v0 = new Float2(polygonPoints[idx0], polygonPoints[idx0 + 1]);
        float d = Dot(p - v0, p - v0);
        float s = 1.0f;

        // Visits each edge (vj, vi), with j trailing i and wrapping from the last vertex to the
        // first. The minimum squared distance to any edge is kept, and the square root is taken
        // once at the end.
        for (int i = 0, j = count - 1; i < count; j = i, i++)
        {
            int idxI = (start + i) * GpuRenderer.SceneLayout.PolygonPointStride;
            int idxJ = (start + j) * GpuRenderer.SceneLayout.PolygonPointStride;
            Float2 vi = new Float2(polygonPoints[idxI], polygonPoints[idxI + 1]);
            Float2 vj = new Float2(polygonPoints[idxJ], polygonPoints[idxJ + 1]);

            Float2 e = vj - vi;
            Float2 w = p - vi;
            Float2 b = w - e * Clamp(Dot(w, e) / Dot(e, e), 0.0f, 1.0f);
            d = Min(d, Dot(b, b));

            // The sign flips for each edge that crosses the horizontal line through p in a way
            // that matches the side test c3, so points enclosed by the outline end up negative.
            bool c1 = p.Y >= vi.Y;
            bool c2 = p.Y < vj.Y;
            bool c3 = (e.X * w.Y) > (e.Y * w.X);
            if ((c1 && c2 && c3) || (!c1 && !c2 && !c3)) s *= -1.0f;
        }

        return s * Sqrt(d);
    }

    /// <summary>
    /// r is the circumradius and sides is clamped to at least 3. The angle is snapped to the
    /// nearest sector centre, the point is projected onto that sector's axis, and the apothem r *
    /// cos(pi/n) is subtracted. Example: n = 4, r = 1, p = (2, 0) gives 2 - 0.707 = 1.293.
    /// </summary>
    private static float SdRegularNgon(Float2 p, float r, float sides)
    {
        float n = Max(3.0f, sides);
        const float TwoPi = 6.28318530718f;
        float an = TwoPi / n;
        float en = 3.14159265359f / n; // π/n
        float ang = Atan2(p.Y, p.X);
        float len = Sqrt(p.X * p.X + p.Y * p.Y);
        float k = Floor(0.5f + ang / an);
        float ca = Cos(k * an - ang);
        return ca * len - r * Cos(en);
    }

    private float SdText(Float2 p, float fontSize, float spacing, int nodeIndex)
    {
        // Text ranges are looked up by the node's own index, so each text node owns one slot in
        // textRanges.
        int start = textRanges[nodeIndex * GpuRenderer.SceneLayout.TextRangeStride];
        int length = textRanges[nodeIndex * GpuRenderer.SceneLayout.TextRangeStride + 1];
        if (length <= 0) return 1000.0f;

        float d = 1000.0f;
        // Glyph data is authored at size 100; fontSize 20 gives a scale of 0.2.
        float scale = fontSize / 100.0f;

        float cursorX = 0.0f;
        float totalW = 0.0f;
        // The first pass measures the whole string, with spacing only between glyphs, so the
        // string can be centred on x = 0. Example: three glyphs with advance 50 at scale 0.2 and
        // spacing 2 give 10 + 2 + 10 + 2 + 10 = 34, and the cursor starts at -17.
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

            // Only glyphs whose horizontal span, widened by twice the font size, contains p.X are
            // evaluated. Points farther from every glyph keep the 1000 cap, so the field is only
            // meaningful near the text.
            float pad = fontSize * 2.0f;
            if (p.X >= cursorX - pad && p.X <= cursorX + glyphW + pad)
            {
                // Shifts only horizontally to the glyph's origin; p.Y is used unchanged, so text
                // is not centred vertically here.
                Float2 cp = new Float2(p.X - cursorX, p.Y);
                float gd = SdGlyphFromBuffer(cp, segStart, segCount, scale);
                d = Min(d, gd);
            }

            cursorX += glyphW + spacing;
        }

        return d;
    }

    private float SdGlyphFromBuffer(Float2 p, int start, int count, float scale)
    {
        // Works in glyph units by dividing by scale and converts the distance back by multiplying
        // by scale on return. With zero segments the result is the large positive 1e10 * scale.
        Float2 q = new Float2(p.X / scale, p.Y / scale);

        float d = 1e20f;
        float s = 1.0f;

        for (int i = 0; i < count; i++)
        {
            int idx = (start + i) * GpuRenderer.SceneLayout.GlyphSegmentStride;
            Float2 a = new Float2(glyphSegments[idx], glyphSegments[idx + 1]);
            Float2 b = new Float2(glyphSegments[idx + 2], glyphSegments[idx + 3]);

            Float2 pa = q - a, ba = b - a;
            float h = Clamp(Dot(pa, ba) / Dot(ba, ba), 0.0f, 1.0f);
            Float2 dvec = pa - ba * h;
            float distSq = Dot(dvec, dvec);
            d = Min(d, distSq);

            // Crossing-number test with half-open y intervals, so a vertex shared by two segments
            // is counted once. The division is safe because either condition implies a.Y != b.Y.
            // An odd count of crossings right of q leaves s negative (inside).
            bool c1 = (q.Y >= a.Y) && (q.Y < b.Y);
            bool c2 = (q.Y >= b.Y) && (q.Y < a.Y);
            if (c1 || c2)
            {
                float xInt = a.X + (q.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y);
                if (q.X < xInt) s *= -1.0f;
            }
        }

        return s * Sqrt(d) * scale;
    }

    public void Execute()
    {
        int x = ThreadIds.X, y = ThreadIds.Y;
        // The uint casts also reject negative ids, guarding against threads beyond the image in
        // partial thread groups.
        if ((uint)x >= (uint)width || (uint)y >= (uint)height) return;

        float cx = width * 0.5f, cy = height * 0.5f;
        // Pixel to world, centred on the image. Example: width 800, x = 500, zoom 2, offsetX 10
        // gives (500 - 400) / 2 + 10 = 60.
        float wx = (x - cx) / zoom + offsetX;
        float wy = (y - cy) / zoom + offsetY;

        // float.MaxValue marks a distance with no contribution yet; every blend path tests for it
        // so the first shape is taken as-is.
        float sceneD = 3.4028235E+38f;
        // li is an absolute layer index, used for the layer buffers and for the tile bins.
        for (int li = firstLayer; li < firstLayer + layerCount; li++)
        {
            int count = layerCounts[li];
            if (count <= 0) continue;

            int tIdx = li * GpuRenderer.SceneLayout.LayerTransformStride;
            float ltx = layerTransforms[tIdx], lty = layerTransforms[tIdx + 1], lrot = layerTransforms[tIdx + 2];

            float lx = wx - ltx, ly = wy - lty;
            // Inverse of the layer transform: translate, then rotate by minus the layer angle
            // converted from degrees.
            Float2 p = Rotate(lx, ly, -lrot * 0.017453292f);

            // A register-only stack of eight slots, held in the X..W components of the _0 and _1
            // vectors. Each slot saves the parent distance, the group's blend mode, smoothing,
            // carve offset and the parent's local point.
            float dCur = 3.4028235E+38f;
            Float2 currentP = p;
            Float4 stackD_0 = 0;
            Float4 stackD_1 = 0;
            Float4 stackBlend_0 = 0;
            Float4 stackBlend_1 = 0;
            Float4 stackK_0 = 0;
            Float4 stackK_1 = 0;
            Float4 stackCarveOffset_0 = 0;
            Float4 stackCarveOffset_1 = 0;
            Float4 stackPx_0 = 0;
            Float4 stackPx_1 = 0;
            Float4 stackPy_0 = 0;
            Float4 stackPy_1 = 0;
            int stackPtr = 0;
            // Selects this pixel's tile bin for this layer. Example: tileSize 16, x = 37, y = 20,
            // tilesX 10, binLayerCount 4, li 2 gives ((1 * 10 + 2) * 4 + 2) = 50.
            int tileBase = ((y / tileSize) * tilesX + (x / tileSize)) * binLayerCount + li;
            int rangeEnd = tileOffsets[tileBase + 1];

            for (int rr = tileOffsets[tileBase]; rr < rangeEnd; rr++)
            {
                int rangeStart = tileRanges[rr * 2];
                int rangeCount = tileRanges[rr * 2 + 1];
                // Nodes within a range are visited in ascending index order, which is the order
                // group start and end markers must nest in.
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

                    // Any kind above KindPolygon is a group marker: a group start if it is at most
                    // KindGroupStart, otherwise a group end.
                    if (type > SceneLayout.KindPolygon + 0.5f)
                    {
                        if (type < SceneLayout.KindGroupStart + 0.5f)
                        {
                            // A group start at full depth is not pushed, so its children merge
                            // into the current level.
                            if (stackPtr < GpuRenderer.SceneLayout.MaxGroupDepth)
                            {
                                if (stackPtr < 4)
                                {
                                    if (stackPtr == 0) { stackD_0.X = dCur; stackBlend_0.X = blend; stackK_0.X = k; stackCarveOffset_0.X = carveOffset; stackPx_0.X = currentP.X; stackPy_0.X = currentP.Y; }
                                    else if (stackPtr == 1) { stackD_0.Y = dCur; stackBlend_0.Y = blend; stackK_0.Y = k; stackCarveOffset_0.Y = carveOffset; stackPx_0.Y = currentP.X; stackPy_0.Y = currentP.Y; }
                                    else if (stackPtr == 2) { stackD_0.Z = dCur; stackBlend_0.Z = blend; stackK_0.Z = k; stackCarveOffset_0.Z = carveOffset; stackPx_0.Z = currentP.X; stackPy_0.Z = currentP.Y; }
                                    else { stackD_0.W = dCur; stackBlend_0.W = blend; stackK_0.W = k; stackCarveOffset_0.W = carveOffset; stackPx_0.W = currentP.X; stackPy_0.W = currentP.Y; }
                                }
                                else
                                {
                                    if (stackPtr == 4) { stackD_1.X = dCur; stackBlend_1.X = blend; stackK_1.X = k; stackCarveOffset_1.X = carveOffset; stackPx_1.X = currentP.X; stackPy_1.X = currentP.Y; }
                                    else if (stackPtr == 5) { stackD_1.Y = dCur; stackBlend_1.Y = blend; stackK_1.Y = k; stackCarveOffset_1.Y = carveOffset; stackPx_1.Y = currentP.X; stackPy_1.Y = currentP.Y; }
                                    else if (stackPtr == 6) { stackD_1.Z = dCur; stackBlend_1.Z = blend; stackK_1.Z = k; stackCarveOffset_1.Z = carveOffset; stackPx_1.Z = currentP.X; stackPy_1.Z = currentP.Y; }
                                    else { stackD_1.W = dCur; stackBlend_1.W = blend; stackK_1.W = k; stackCarveOffset_1.W = carveOffset; stackPx_1.W = currentP.X; stackPy_1.W = currentP.Y; }
                                }

                                stackPtr++;
                                // Resetting dCur makes the group's children combine only with each
                                // other. The point then moves into the group's frame, in the order
                                // translate, rotate, scale; near-zero rotation and unit scale are
                                // skipped.
                                dCur = 3.4028235E+38f;
                                currentP.X -= ncx; currentP.Y -= ncy;
                                if (Abs(rotDeg) > 0.001f)
                                    currentP = Rotate(currentP.X, currentP.Y, -rotDeg * 0.017453292f);
                                if (Abs(scale - 1.0f) > 0.001f)
                                    currentP /= scale;
                            }
                        }
                        else
                        {
                            // A group end with an empty stack is ignored.
                            if (stackPtr > 0)
                            {
                                stackPtr--;
                                float pD, pBlend, pK, pCarveOffset, pPx, pPy;
                                if (stackPtr < 4)
                                {
                                    if (stackPtr == 0) { pD = stackD_0.X; pBlend = stackBlend_0.X; pK = stackK_0.X; pCarveOffset = stackCarveOffset_0.X; pPx = stackPx_0.X; pPy = stackPy_0.X; }
                                    else if (stackPtr == 1) { pD = stackD_0.Y; pBlend = stackBlend_0.Y; pK = stackK_0.Y; pCarveOffset = stackCarveOffset_0.Y; pPx = stackPx_0.Y; pPy = stackPy_0.Y; }
                                    else if (stackPtr == 2) { pD = stackD_0.Z; pBlend = stackBlend_0.Z; pK = stackK_0.Z; pCarveOffset = stackCarveOffset_0.Z; pPx = stackPx_0.Z; pPy = stackPy_0.Z; }
                                    else { pD = stackD_0.W; pBlend = stackBlend_0.W; pK = stackK_0.W; pCarveOffset = stackCarveOffset_0.W; pPx = stackPx_0.W; pPy = stackPy_0.W; }
                                }
                                else
                                {
                                    if (stackPtr == 4) { pD = stackD_1.X; pBlend = stackBlend_1.X; pK = stackK_1.X; pCarveOffset = stackCarveOffset_1.X; pPx = stackPx_1.X; pPy = stackPy_1.X; }
                                    else if (stackPtr == 5) { pD = stackD_1.Y; pBlend = stackBlend_1.Y; pK = stackK_1.Y; pCarveOffset = stackCarveOffset_1.Y; pPx = stackPx_1.Y; pPy = stackPy_1.Y; }
                                    else if (stackPtr == 6) { pD = stackD_1.Z; pBlend = stackBlend_1.Z; pK = stackK_1.Z; pCarveOffset = stackCarveOffset_1.Z; pPx = stackPx_1.Z; pPy = stackPy_1.Z; }
                                    else { pD = stackD_1.W; pBlend = stackBlend_1.W; pK = stackK_1.W; pCarveOffset = stackCarveOffset_1.W; pPx = stackPx_1.W; pPy = stackPy_1.W; }
                                }

                                currentP.X = pPx;
                                currentP.Y = pPy;

                                // The group's distance is finalised with the end node's
                                // parameters: sx inflates it, and a positive sy turns it into a
                                // shell of thickness sy. The end node's scale restores world
                                // units. An empty group stays at the sentinel and skips this.
                                float dGroup = dCur;

                                if (dGroup != 3.4028235E+38f)
                                {
                                    dGroup -= sx;
                                    if (sy > 0) dGroup = Abs(dGroup) - sy * 0.5f;
                                    if (Abs(scale - 1.0f) > 0.001f) dGroup *= scale;
                                }

                                // The group merges into the restored parent with the blend,
                                // smoothing and carve offset saved from its start node, using the
                                // same four modes as single shapes.
                                dCur = pD;
                                if (pBlend < 0.5f) dCur = (dCur == 3.4028235E+38f) ? dGroup : ((pK > 0) ? SmoothMin(dCur, dGroup, pK) : Min(dCur, dGroup));
                                else if (pBlend < 1.5f) dCur = (dCur == 3.4028235E+38f) ? dGroup : ((pK > 0) ? SmoothMax(dCur, dGroup, pK) : Max(dCur, dGroup));
                                else if (pBlend < 2.5f)
                                {
                                    if (dCur == 3.4028235E+38f) dCur = dGroup;
                                    else { float dB = -dGroup; dCur = (pK > 0) ? SmoothMax(dCur, dB, pK) : Max(dCur, dB); }
                                }
                                else
                                {
                                    float dB = -(dGroup - pCarveOffset);
                                    if (dCur == 3.4028235E+38f) { dCur = dGroup; }
                                    else { float dSub = (pK > 0) ? SmoothMax(dCur, dB, pK) : Max(dCur, dB); dCur = Min(dSub, dGroup); }
                                }
                            }
                        }
                        // Markers never produce geometry of their own.
                        continue;
                    }

                    // Circles skip rotation since they are symmetric; every other kind is rotated
                    // into its own frame.
                    Float2 q = (type < SceneLayout.KindCircle + 0.5f)
                        ? new Float2(currentP.X - ncx, currentP.Y - ncy)
                        : Rotate(currentP.X - ncx, currentP.Y - ncy, -rotDeg * 0.017453292f);

                    // Uniform scaling: the point is divided by scale and the distance multiplied
                    // back. With scale 2, a point 6 units away in the frame is evaluated at 3, and
                    // the result is doubled.
                    if (Abs(scale - 1.0f) > 0.001f)
                        q /= scale;

                    // Each test catches its own kind only if the constants rise in the order
                    // written; anything past KindText is treated as a polygon. The meaning of sx
                    // and sy depends on the kind, for example a polygon's vertex start and count
                    // (truncated to int) or text's font size and spacing.
                    float dN =
                        (type < SceneLayout.KindCircle + 0.5f)     ? SdCircle(q.X, q.Y, sx)
                        : (type < SceneLayout.KindRect + 0.5f)       ? SdRoundedBox(q, sx, sy, cornerR)
                        : (type < SceneLayout.KindEllipse + 0.5f)    ? SdEllipse(q, sx, sy)
                        : (type < SceneLayout.KindCapsule + 0.5f)    ? SdCapsule(q, sx, sy)
                        : (type < SceneLayout.KindAnnulus + 0.5f)    ? SdAnnulus(q, sx, sy)
                        : (type < SceneLayout.KindRegularPolygon + 0.5f) ? SdRegularNgon(q, sx, sy)
                        : (type < SceneLayout.KindText + 0.5f)       ? SdText(q, sx, sy, ni)
                        : /* Polygon */                               SdPolygon(q, (int)sx, (int)sy);

                    if (Abs(scale - 1.0f) > 0.001f) dN *= scale;

                    // Blend below 0.5 is union, below 1.5 intersection and below 2.5 subtraction;
                    // anything higher carves. A positive k switches to the smooth variants.
                    if (blend < 0.5f)
                        dCur = (dCur == 3.4028235E+38f) ? dN : ((k > 0) ? SmoothMin(dCur, dN, k) : Min(dCur, dN));
                    else if (blend < 1.5f)
                        dCur = (dCur == 3.4028235E+38f) ? dN : ((k > 0) ? SmoothMax(dCur, dN, k) : Max(dCur, dN));
                    else if (blend < 2.5f)
                    {
                        if (dCur == 3.4028235E+38f) dCur = dN;
                        else { float dB = -dN; dCur = (k > 0) ? SmoothMax(dCur, dB, k) : Max(dCur, dB); }
                    }
                    else
                    {
                        // Carve cuts a gap of width carveOffset around the new shape and then adds
                        // the shape itself. Example: dCur = -5, dN = 1, carveOffset = 2 gives dB =
                        // 1, max = 1 and min(1, 1) = 1, so that point falls in the gap.
                        float dB = -(dN - carveOffset);
                        if (dCur == 3.4028235E+38f) dCur = dN;
                        else { float dSub = (k > 0) ? SmoothMax(dCur, dB, k) : Max(dCur, dB); dCur = Min(dSub, dN); }
                    }
                }
            }

            // Layers always combine by hard union. A pixel no layer touches keeps float.MaxValue.
            sceneD = Min(sceneD, dCur);
        }

        distances[y * width + x] = sceneD;
    }
}
