/*
 * Splits each layer's packed node records into spans, each a single top-level record or a whole
 * group through its end marker, and gives each span a conservative bounding footprint; the spans
 * are cached by generation number. CullAndBin moves each footprint by its layer's translation and
 * rotation and tests the plain union spans against the viewport, widened by antialiasing, stroke,
 * smoothing and effect margins. Blend partners are kept without a test. If anything is dropped,
 * Compact copies the kept records and per-node tables, in order, into reused buffers. With a
 * positive tile size, Bin then builds a per-tile, per-layer table of node ranges from the reach
 * circles recorded during culling. The compacted arrays and the bin arrays are reused buffers, so
 * a returned scene or TileBins is overwritten by the next call that compacts or bins.
 */
using GpuRenderer;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// Removes offscreen primitives from a packed GPU submission before upload.  This is deliberately
/// conservative: a primitive is dropped only when its bounding circle contains no pixel inside the
/// current viewport (including half a screen pixel of antialiasing and half-width strokes).  The
/// output is compacted in original document order with exactly the same transformed node data and
/// style tables, so rendered pixels are unchanged.  The function is O(records) and performs no GPU
/// readback; the public packed scene is untouched.
/// </summary>
internal sealed class GpuSceneCuller
{
    /// <summary>
    /// Node records removed by the most recent CullAndBin call. It is reset first, so it also reads
    /// zero when the input is rejected.
    /// </summary>
    public int LastCulledRecords { get; private set; }

    /// <summary>
    /// A bounding circle in parent space, plus three terms for how reliably the gap past it proves
    /// invisibility. A point is off-screen only when Factor times its gap past Radius, minus Slack,
    /// reaches the required margin, and Cap minus Slack reaches that margin too.
    /// </summary>
    internal readonly record struct Footprint(float X, float Y, float Radius, float Factor, float Cap, float Slack)
        : IEquatable<Footprint>
    {
        /// <summary>
        /// Its zero Factor makes Usable false, so Invisible never drops it and Reach gives it an
        /// infinite reach that covers every tile.
        /// </summary>
        public static readonly Footprint Unbounded = new(0, 0, 0, 0, 0, 0);
        public float X { get; init; } = X;
        public float Y { get; init; } = Y;
        public float Radius { get; init; } = Radius;
        public float Factor { get; init; } = Factor;
        public float Cap { get; init; } = Cap;
        public float Slack { get; init; } = Slack;
        /// <summary>
        /// Negative radii are clamped to zero, and Slack starts at zero; scaling and group parsing
        /// add to it later.
        /// </summary>
        public static Footprint Circle(float x, float y, float radius, float factor = 1f,
            float cap = float.PositiveInfinity)
            => new(x, y, MathF.Max(0f, radius), factor, cap, 0f);
        /// <summary>
        /// Cap may be infinite; the other fields must be finite. A NaN Factor fails the comparison
        /// and so counts as unusable.
        /// </summary>
        public bool Usable => Factor > 0f && float.IsFinite(X) && float.IsFinite(Y) &&
            float.IsFinite(Radius) && float.IsFinite(Slack);
    }

    /// <summary>
    /// Blend and Smoothing come from the span's first record, even when the span covers a whole
    /// group.
    /// </summary>
    internal readonly record struct Span(int Start, int Count, int Blend, float Smoothing,
        Footprint Footprint);
    /// <summary>
    /// One reused list per layer. It is rebuilt only when the generation or the layer count
    /// changes.
    /// </summary>
    private List<Span>[] _spans = [];
    private int _generation = int.MinValue;
    /// <summary>
    /// The tile size Bin actually used, after clamping and doubling, or zero when no binning
    /// happened.
    /// </summary>
    public int LastTileSize { get; private set; }
    /// <summary>
    /// Indexed by span ordinal: layers in order, then spans within a layer. Culling, Compact,
    /// CountEntries and Bin all walk the spans in that same order.
    /// </summary>
    private bool[] _keep = [];
    /// <summary>
    /// _reach holds each kept span's world-space reach radius, and _reachX and _reachY its
    /// transformed center; they are written only when binning.
    /// </summary>
    private float[] _nodes = [], _reachX = [], _reachY = [], _reach = [];
    private uint[] _fill = [], _stroke = [];
    private int[] _strokeEnabled = [], _textRanges = [];
    private int[] _layerStarts = [], _layerCounts = [];
    /// <summary>
    /// These hold the bins in offset-table form: _binOffsets gives each tile-layer slot's start,
    /// and _binRanges holds one (start, count) pair of ints per entry.
    /// </summary>
    private int[] _binOffsets = [], _binCursor = [], _binRanges = [];

    /// <summary>Cap given to text and polygon footprints; a required margin beyond it keeps them drawn.</summary>
    private const float TextFallbackDistance = 1000f;
    /// <summary>Blend kinds: plain union and smooth carve.</summary>
    private const int Union = 0;
    private const int Carve = 3;
    /// <summary>Cap on per-span bin entries.  Past this the build retries with a doubled tile size so the bin arrays
    /// stay bounded.</summary>
    private const long MaxBinEntries = 2_097_152L;

    public GpuSceneCuller()
    {
    }

    /// <summary>
    /// Returns the widest drawn footprint outside the scene's own hull for one rendered layer's effects,
    /// before its accumulated transform is known.  Non-finite reaches are skipped.
    /// </summary>
    internal static float OutsideEffectReach(PackedScene scene, int layer)
    {
        // A layer with no entry in EffectCounts adds no reach.
        if (layer >= scene.EffectCounts.Length)
            return 0f;
        float reach = 0f;
        // EffectStarts counts effects, so multiplying by the stride gives a float offset into
        // Effects.
        int start = scene.EffectStarts[layer] * SceneLayout.EffectStride;
        for (int i = 0; i < scene.EffectCounts[layer]; i++)
        {
            float value = GpuRenderer.ComputeSharpRenderer.OutsideReach(scene.Effects, start + i * SceneLayout.EffectStride);
            if (float.IsFinite(value))
                reach = MathF.Max(reach, value);
        }
        return reach;
    }

    internal IReadOnlyList<Span> SpansOf(PackedScene scene, int generation, int layer)
    {
        // The returned list is the live cached one; it is cleared and refilled when a later call
        // sees a new generation.
        EnsureSpans(scene, generation);
        return _spans[layer];
    }

    /// <summary>
    /// A tile size of zero skips binning, so only the scene is returned, compacted or not.
    /// </summary>
    public PackedScene Cull(PackedScene scene, int generation, int width, int height,
        float zoom, float offsetX, float offsetY, float aaWorld, float strokeWidth)
        => CullAndBin(scene, generation, width, height, zoom, offsetX, offsetY, aaWorld, strokeWidth, 0).scene;

    /// <summary>
    /// Culls the scene against the viewport and, for a positive tile size, bins each kept span into the
    /// screen tiles its reach covers.
    /// </summary>
    public (PackedScene scene, GpuRenderer.TileBins? bins) CullAndBin(PackedScene scene, int generation, int width, int height,
        float zoom, float offsetX, float offsetY, float aaWorld, float strokeWidth,
        int tileSize)
    {
        LastCulledRecords = 0;
        LastTileSize = 0;
        // The !(zoom > 0f) form also rejects NaN. A rejected input comes back unchanged with no
        // bins, even when a tile size was asked for.
        if (scene.NodeCount == 0 || width <= 0 || height <= 0 || !(zoom > 0f) ||
            !float.IsFinite(zoom) || !float.IsFinite(offsetX) || !float.IsFinite(offsetY))
        {
            return (scene, null);
        }

        EnsureSpans(scene, generation);
        // The offset is the world point at the viewport center. Example: width 800 at zoom 2 gives
        // halfX 200, so offsetX 100 spans -100 to 300.
        float halfX = width * 0.5f / zoom, halfY = height * 0.5f / zoom;
        float minX = offsetX - halfX, maxX = offsetX + halfX;
        float minY = offsetY - halfY, maxY = offsetY + halfY;
        // The base margin is antialiasing plus half the stroke plus half a pixel, all in world
        // units; non-finite or negative inputs count as zero. Example: aaWorld 0.5, stroke 2, zoom
        // 2 gives 0.5 + 1 + 0.25 = 1.75.
        float margin = MathF.Max(0f, float.IsFinite(aaWorld) ? aaWorld : 0f) +
            MathF.Max(0f, float.IsFinite(strokeWidth) ? strokeWidth : 0f) * 0.5f +
            0.5f / zoom;
        int layers = scene.LayerStarts.Length;
        int totalSpans = 0; foreach (var layerSpans in _spans) totalSpans += layerSpans.Count;
        int culled = 0;
        // The work arrays grow to at least double size and keep stale data. Every ordinal below
        // totalSpans gets its keep flag written before it is read, and reach is read only for kept
        // spans.
        if (_keep.Length < totalSpans)
            _keep = new bool[Math.Max(totalSpans, _keep.Length * 2)];
        if (_reach.Length < totalSpans)
        {
            int n = Math.Max(totalSpans, _reach.Length * 2);
            _reach = new float[n];
            _reachX = new float[n];
            _reachY = new float[n];
        }

        // Blend partners (every non-union span, and a carved run's first span) are always kept and get
        // an unbounded reach; only plain union spans are tested against the viewport.
        {
            int pos = 0;
            for (int layer = 0; layer < layers; layer++)
            {
                var runSpans = _spans[layer];
                bool hasCarver = false;
                float partnerReach = 0f;
                foreach (var span in runSpans)
                {
                    // Any non-union span marks the layer as carved. Each union span adds its
                    // smoothing plus a tiny epsilon to the reach that blending can add.
                    if (span.Blend != Union) hasCarver = true;
                    else partnerReach += MathF.Max(0f, span.Smoothing) + 1e-6f;
                }
                // Example: union smoothings of 4 and 0 give partnerReach ≈ 4.000002, which adds 5
                // to the margin, plus the layer's widest effect reach.
                float layerMargin = margin + 1.25f * partnerReach +
                    OutsideEffectReach(scene, layer);
                // Only translation and rotation (in degrees) come from the layer transform;
                // footprints are not scaled here.
                int tb = layer * SceneLayout.LayerTransformStride;
                float ltx = scene.LayerTransforms[tb], lty = scene.LayerTransforms[tb + 1];
                float lrot = scene.LayerTransforms[tb + 2];
                for (int s = 0; s < runSpans.Count; s++)
                {
                    var span = runSpans[s];
                    // Non-union spans, and the first span of a layer that has a carver, are kept
                    // without a test and bin to every tile.
                    bool drawn = span.Blend != Union || (s == 0 && hasCarver);
                    bool keep = drawn || !Invisible(span.Footprint, ltx, lty, lrot,
                        minX, maxX, minY, maxY, layerMargin);
                    _keep[pos] = keep;
                    if (!keep)
                    {
                        culled += span.Count;
                    }
                    else if (tileSize > 0)
                    {
                        // Reach is computed only when binning, because only TileBox reads it.
                        _reach[pos] = drawn ? float.PositiveInfinity
                            : Reach(span.Footprint, ltx, lty, lrot,
                                layerMargin, out _reachX[pos], out _reachY[pos]);
                    }
                    pos++;
                }
            }
        }

        // With nothing culled, the input arrays pass through unchanged, and Bin reads the spans'
        // original starts.
        if (culled > 0) { LastCulledRecords = culled; scene = Compact(scene); }

        return tileSize <= 0 ? (scene, null) : (scene, Bin(scene, culled > 0, width, height, zoom, offsetX, offsetY, tileSize, totalSpans));
    }

    /// <summary>
    /// Solves the Invisible test for distance: beyond the returned radius around (cx, cy), nothing
    /// can be drawn. Example: Radius 10, Factor 0.5, Slack 1 and a margin of 2 give 10 + 3 / 0.5 =
    /// 16, then inflated slightly.
    /// </summary>
    private static float Reach(Footprint footprint, float ltx, float lty, float lrot, float required,
        out float cx, out float cy)
    {
        (cx, cy) = Rotate(footprint.X, footprint.Y, lrot);
        cx += ltx; cy += lty;
        if (!footprint.Usable)
            return float.PositiveInfinity;
        // A tolerance that grows with coordinate size absorbs float rounding. It uses the same
        // formula as Invisible, so culling and binning agree.
        float maxDevice = required + 0.0001f * (1f + MathF.Abs(cx) + MathF.Abs(cy) + footprint.Radius);
        // Where Cap cannot cover the margin, culling keeps the span, and here it bins to every
        // tile.
        if (footprint.Cap - footprint.Slack < maxDevice)
            return float.PositiveInfinity;
        float distance = footprint.Radius + (maxDevice + footprint.Slack) / footprint.Factor;
        return float.IsFinite(distance) ? distance * 1.00001f + 0.00001f : float.PositiveInfinity;
    }

    private TileBins? Bin(PackedScene scene, bool compacted, int width,
        int height, float zoom, float offsetX, float offsetY, int tileSize, int spanCount)
    {
        int layers = scene.LayerStarts.Length;
        int maxDimension = Math.Max(width, height);
        // The tile size is clamped to 1 through the larger viewport side. At that upper bound the
        // grid is a single tile, so the doubling loop always ends.
        tileSize = Math.Clamp(tileSize, 1, maxDimension);
        // The tile size doubles until the pre-merge entry count is at most MaxBinEntries or a
        // single tile remains.
        while (tileSize < maxDimension &&
            CountEntries(width, height, zoom, offsetX, offsetY, tileSize, spanCount) > MaxBinEntries)
        {
            tileSize = Math.Min(maxDimension, tileSize * 2);
        }
        int tilesX = (width + tileSize - 1) / tileSize, tilesY = (height + tileSize - 1) / tileSize;
        // Slots are indexed (tileY * tilesX + tileX) * layers + layer, so one tile's layers sit
        // side by side.
        int tileLayers = tilesX * tilesY * layers;
        if (_binOffsets.Length < tileLayers + 1) { int n = Math.Max(tileLayers + 1, _binOffsets.Length * 2); _binOffsets = new int[n]; _binCursor = new int[n]; }
        // _binCursor first counts entries per slot, then serves as each slot's write cursor.
        Array.Clear(_binCursor, 0, tileLayers); int pos = 0;
        // Count pass: each kept span makes one entry in every tile its reach covers.
        for (int layer = 0; layer < layers; layer++)
        {
            for (int s = 0; s < _spans[layer].Count; s++, pos++)
            {
                if (!_keep[pos]) continue;
                var (minX, maxX, minY, maxY) = TileBox(pos, width, height, zoom, offsetX, offsetY,
                    tileSize, tilesX, tilesY);
                for (int y = minY; y <= maxY; y++)
                    for (int x = minX; x <= maxX; x++)
                        _binCursor[(y * tilesX + x) * layers + layer]++;
            }
        }
        int fill = 0;
        // Exclusive prefix sum. Example: counts 2, 0, 3 give offsets 0, 2, 2 and fill 5, and each
        // cursor is reset to its slot's start.
        for (int i = 0; i < tileLayers; i++) { _binOffsets[i] = fill; fill += _binCursor[i]; _binCursor[i] = _binOffsets[i]; }
        // Ranges take two ints per entry, with at least two ints allocated.
        if (_binRanges.Length < Math.Max(2, fill * 2)) _binRanges = new int[Math.Max(fill * 2, _binRanges.Length * 2)];
        // Fill pass: writes each kept span's node range into its tile slices, merging a range that
        // directly continues the slice's previous one.
        {
            pos = 0;
            for (int layer = 0; layer < layers; layer++)
            {
                // After compaction, a kept span's new start is its layer's compacted start plus
                // the counts of earlier kept spans in that layer. This matches the order in which
                // Compact copies them.
                int runStart = compacted ? scene.LayerStarts[layer] : 0;
                foreach (var span in _spans[layer])
                {
                    int srcIndex = pos++;
                    if (_keep[srcIndex])
                    {
                        int copyStart = compacted ? runStart : span.Start;
                        runStart += span.Count;
                        var (minX, maxX, minY, maxY) = TileBox(
                            srcIndex, width, height, zoom, offsetX, offsetY,
                            tileSize, tilesX, tilesY);
                        for (int y = minY; y <= maxY; y++)
                        {
                            for (int x = minX; x <= maxX; x++)
                            {
                                int index = (y * tilesX + x) * layers + layer, entry = _binCursor[index];
                                // Example: a slot whose last entry is (10, 4) receives a span
                                // starting at 14 with count 2 and becomes (10, 6). Merging can
                                // leave a slot with fewer entries than it reserved.
                                if (entry > _binOffsets[index] &&
                                    _binRanges[entry * 2 - 2] + _binRanges[entry * 2 - 1] == copyStart)
                                    _binRanges[entry * 2 - 1] += span.Count;
                                else
                                {
                                    _binRanges[entry * 2] = copyStart;
                                    _binRanges[entry * 2 + 1] = span.Count;
                                    _binCursor[index] = entry + 1;
                                }
                            }
                        }
                    }
                }
            }
        }
        // Packs the slots left to right, closing the gaps that merges left. Destination never
        // passes source, so copying within the same array is sound.
        int written = 0;
        for (int i = 0; i < tileLayers; i++)
        {
            int start = _binOffsets[i], end = _binCursor[i]; _binOffsets[i] = written;
            if (start != written)
                Array.Copy(_binRanges, start * 2, _binRanges, written * 2, (end - start) * 2);
            written += end - start;
        }
        // The final offset closes the table, so slot i spans offsets[i] to offsets[i + 1].
        _binOffsets[tileLayers] = written;
        LastTileSize = tileSize;
        // TileBins wraps the reused arrays along with the used lengths; the arrays may be longer
        // than that.
        return new TileBins(tileSize, tilesX, tilesY, layers, _binOffsets, tileLayers + 1, _binRanges, written);
    }

    /// <summary>
    /// Counts the entries the fill pass would reserve before merging. It uses long so large grids
    /// cannot overflow.
    /// </summary>
    private long CountEntries(int width, int height, float zoom, float offsetX, float offsetY, int tileSize,
        int spanCount)
    {
        int tilesX = (width + tileSize - 1) / tileSize, tilesY = (height + tileSize - 1) / tileSize;
        long entries = 0;
        for (int i = 0; i < spanCount; i++)
        {
            if (!_keep[i]) continue;
            var (minX, maxX, minY, maxY) = TileBox(
                i, width, height, zoom, offsetX, offsetY, tileSize, tilesX, tilesY);
            // The clamp to zero makes the empty box (1, 0, 1, 0) from TileBox count nothing.
            entries += (long)Math.Max(0, maxX - minX + 1) * Math.Max(0, maxY - minY + 1);
        }
        return entries;
    }

    /// <summary>
    /// Maps a span's reach circle to an inclusive range of tiles, using screen x = (world - offset)
    /// * zoom + width / 2 in double precision.
    /// </summary>
    private (int minX, int maxX, int minY, int maxY) TileBox(int ordinal, int width, int height,
        float zoom, float offsetX, float offsetY, int tileSize, int tilesX, int tilesY)
    {
        float reach = _reach[ordinal];
        // An infinite reach covers the whole grid.
        if (!float.IsFinite(reach)) return (0, tilesX - 1, 0, tilesY - 1);
        double left = ((double)_reachX[ordinal] - reach - offsetX) * zoom + width * 0.5;
        double right = ((double)_reachX[ordinal] + reach - offsetX) * zoom + width * 0.5;
        double top = ((double)_reachY[ordinal] - reach - offsetY) * zoom + height * 0.5;
        double bottom = ((double)_reachY[ordinal] + reach - offsetY) * zoom + height * 0.5;
        // A box wholly outside the grid becomes an empty range whose minimum exceeds its maximum,
        // so loops skip it.
        if (right < 0 || bottom < 0 || left > (double)tilesX * tileSize || top > (double)tilesY * tileSize)
            return (1, 0, 1, 0);
        // Edges are widened by one tile on the low side. Example: with tile 16, a left edge at 32
        // gives Ceiling(1) = 1, so tile 1 is included; a left edge at 33 gives 2. A right edge at
        // 48 gives Floor(3) = 3.
        return (ClampTile(Math.Ceiling(left / tileSize - 1), tilesX),
            ClampTile(Math.Floor(right / tileSize), tilesX),
            ClampTile(Math.Ceiling(top / tileSize - 1), tilesY),
            ClampTile(Math.Floor(bottom / tileSize), tilesY));
    }

    /// <summary>
    /// NaN maps to tile 0. The clamp happens before the cast, so huge values cannot overflow int.
    /// </summary>
    private static int ClampTile(double tile, int tiles)
        => double.IsNaN(tile) ? 0 : (int)Math.Clamp(tile, 0, tiles - 1);

    /// <summary>
    /// A leaf can be hidden only by the lower bound on its distance from the two axis-aligned edges. The
    /// same conservative test covers circles and analytically bounded boxes (including rounded boxes);
    /// unusable footprints are never removed.
    /// </summary>
    private static bool Invisible(Footprint footprint, float ltx, float lty, float lrot,
        float minX, float maxX, float minY, float maxY, float required)
    {
        if (!footprint.Usable) return false;
        var (cx, cy) = Rotate(footprint.X, footprint.Y, lrot);
        cx += ltx; cy += lty;
        // Gap from the center to the viewport rectangle, zero inside it. Example: a viewport of x
        // from -100 to 300 with cx = 350 gives dx = 50.
        float dx = MathF.Max(0f, MathF.Max(minX - cx, cx - maxX));
        float dy = MathF.Max(0f, MathF.Max(minY - cy, cy - maxY));
        float distance = MathF.Sqrt(dx * dx + dy * dy);
        float maxDevice = required + 0.0001f * (1f + MathF.Abs(cx) + MathF.Abs(cy) + footprint.Radius);
        // Example: Radius 10, Factor 1, Slack 0, distance 50 and a margin of 1.75 give 40 ≥ ~1.76,
        // so the span is dropped.
        return footprint.Cap - footprint.Slack >= maxDevice &&
            footprint.Factor * (distance - footprint.Radius) - footprint.Slack >= maxDevice;
    }

    /// <summary>
    /// Copies the kept spans' node, color, stroke and text-range entries to the front of reused
    /// buffers. It rewrites the layer starts and counts; `with` keeps every other scene array, so
    /// text ranges still index the same TextBuffer.
    /// </summary>
    private PackedScene Compact(PackedScene scene)
    {
        int layers = scene.LayerStarts.Length;
        // Layer arrays are replaced only when the layer count changes.
        if (_layerStarts.Length != layers)
        {
            _layerStarts = new int[layers];
            _layerCounts = new int[layers];
        }
        int originalCount = scene.NodeCount;
        // Capacity is checked on _fill alone because every per-node buffer grows together.
        if (_fill.Length < originalCount)
        {
            int n = Math.Max(originalCount, _fill.Length * 2);
            _nodes = new float[n * SceneLayout.NodeStride]; _fill = new uint[n]; _stroke = new uint[n];
            _strokeEnabled = new int[n]; _textRanges = new int[n * SceneLayout.TextRangeStride];
        }
        int destination = 0, pos = 0;
        for (int layer = 0; layer < layers; layer++)
        {
            _layerStarts[layer] = destination;
            foreach (var span in _spans[layer])
            {
                if (!_keep[pos++]) continue;
                Array.Copy(scene.Nodes, span.Start * SceneLayout.NodeStride, _nodes, destination * SceneLayout.NodeStride, span.Count * SceneLayout.NodeStride);
                Array.Copy(scene.FillColors, span.Start, _fill, destination, span.Count);
                Array.Copy(scene.StrokeColors, span.Start, _stroke, destination, span.Count);
                Array.Copy(scene.StrokeEnabled, span.Start, _strokeEnabled, destination, span.Count);
                Array.Copy(scene.TextRanges, span.Start * SceneLayout.TextRangeStride, _textRanges, destination * SceneLayout.TextRangeStride, span.Count * SceneLayout.TextRangeStride);
                destination += span.Count;
            }
            _layerCounts[layer] = destination - _layerStarts[layer];
        }
        return scene with
        {
            Nodes = _nodes, NodeCount = destination, FillColors = _fill, StrokeColors = _stroke,
            StrokeEnabled = _strokeEnabled, TextRanges = _textRanges,
            LayerStarts = _layerStarts, LayerCounts = _layerCounts
        };
    }

    private void EnsureSpans(PackedScene scene, int generation)
    {
        // The cache is reused whenever the generation matches, so callers must pass a new
        // generation whenever the node data changes.
        if (generation == _generation && _spans.Length == scene.LayerStarts.Length) return;
        int layers = scene.LayerStarts.Length;
        // Resizing keeps the lists for existing layers; new slots start null and are filled by
        // ??=.
        if (_spans.Length != layers) Array.Resize(ref _spans, layers);
        for (int layer = 0; layer < layers; layer++)
        {
            var list = _spans[layer] ??= [];
            list.Clear();
            int start = scene.LayerStarts[layer], end = start + scene.LayerCounts[layer];
            // Parse always advances at least one record, so this loop ends.
            while (start < end)
            {
                var (footprint, next) = Parse(scene, start, end);
                int packed = start * SceneLayout.NodeStride;
                list.Add(new(start, next - start, (int)MathF.Round(scene.Nodes[packed + SceneLayout.FieldBlend]), scene.Nodes[packed + SceneLayout.FieldSmoothing], footprint));
                start = next;
            }
            _spans[layer] = list;
        }
        _generation = generation;
    }

    /// <summary>
    /// Recursive descent over group start and end markers. It returns the span's footprint in
    /// parent space and the index just past it.
    /// </summary>
    internal static (Footprint footprint, int next) Parse(PackedScene scene, int index, int end)
    {
        float[] nodes = scene.Nodes;
        int packed = index * SceneLayout.NodeStride;
        int kind = (int)MathF.Round(nodes[packed]);
        float x = nodes[packed + SceneLayout.FieldX], y = nodes[packed + SceneLayout.FieldY], rot = nodes[packed + SceneLayout.FieldRotation], scale = nodes[packed + SceneLayout.FieldScale];
        // A stray group end is its own one-record span and is never culled.
        if (kind == SceneLayout.KindGroupEnd) return (Footprint.Unbounded, index + 1);
        if (kind != SceneLayout.KindGroupStart)
        {
            // A leaf passes its scale as both point and distance scale; circles ignore rotation.
            return (GpuSceneCuller.Place(Leaf(scene, index, kind), x, y, kind == SceneLayout.KindCircle ? 0f : rot,
                scale, scale), index + 1);
        }

        int i = index + 1, contributors = 0;
        float minX = float.PositiveInfinity, minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity, maxY = float.NegativeInfinity;
        float factor = float.PositiveInfinity, cap = float.PositiveInfinity, slack = 0f, boundaryReach = 0f;
        bool usable = true;
        List<Footprint> hulls = [];
        while (i < end)
        {
            int record = i * SceneLayout.NodeStride;
            if ((int)MathF.Round(nodes[record]) == SceneLayout.KindGroupEnd) break;
            int blend = (int)MathF.Round(nodes[record + SceneLayout.FieldBlend]);
            float smoothing = nodes[record + SceneLayout.FieldSmoothing];
            var (child, next) = Parse(scene, i, end); i = next;
            // The first child always contributes. After it, children whose blend is neither union
            // nor carve are parsed only to advance and do not contribute.
            if (contributors != 0 && blend != Union && blend != Carve) continue;
            // Example: a later union child with smoothing 8 adds 2 to the slack.
            if (contributors > 0 && blend == Union && smoothing > 0f)
                boundaryReach += smoothing * 0.25f;
            if (!child.Usable)
                usable = false;
            hulls.Add(child);
            // The group takes the weakest bounds: the children's box, the minimum Factor and Cap,
            // and the maximum Slack.
            minX = MathF.Min(minX, child.X - child.Radius);
            maxX = MathF.Max(maxX, child.X + child.Radius);
            minY = MathF.Min(minY, child.Y - child.Radius);
            maxY = MathF.Max(maxY, child.Y + child.Radius);
            factor = MathF.Min(factor, child.Factor);
            cap = MathF.Min(cap, child.Cap);
            slack = MathF.Max(slack, child.Slack);
            contributors++;
        }
        // Without a closing record, the group is unbounded and consumes the rest of the layer.
        if (i >= end) return (Footprint.Unbounded, end);
        int close = i;
        if (!usable || contributors == 0)
            return (Footprint.Unbounded, close + 1);
        // The radius reaches past every child circle. Example: (0,0) r1 and (10,0) r2 give a box
        // from -1 to 12, center 5.5, radius max(6.5, 6.5) = 6.5.
        float cx = (minX + maxX) * 0.5f, cy = (minY + maxY) * 0.5f;
        float radius = 0f;
        foreach (var hull in hulls)
            radius = MathF.Max(radius, MathF.Sqrt((hull.X - cx) * (hull.X - cx) +
                (hull.Y - cy) * (hull.Y - cy)) + hull.Radius);
        float closeRadius = nodes[close * SceneLayout.NodeStride + SceneLayout.FieldA], closeSmoothing = nodes[close * SceneLayout.NodeStride + SceneLayout.FieldB];
        // The group end's A field adds directly to the slack, and half of a positive B field adds
        // too.
        slack += boundaryReach + MathF.Max(0f, closeRadius) + (closeSmoothing > 0f ? closeSmoothing * 0.5f : 0f);
        var union = new Footprint(cx, cy, radius, factor, cap, slack);
        float rotation = MathF.Abs(rot) > RotationEpsilon ? rot : 0f;
        // The point scale comes from the group start and the distance scale from the group end;
        // Place rejects them if they differ.
        return (Place(union, x, y, rotation, scale, nodes[close * SceneLayout.NodeStride + SceneLayout.FieldScale]), close + 1);
    }

    /// <summary>Applies one node's translation, rotation and uniform scale to a footprint; a non-uniform,
    /// non-positive or non-finite scale yields an unbounded footprint.</summary>
    private static Footprint Place(Footprint footprint,
        float x, float y, float rotation, float pointScale, float distanceScale)
    {
        if (!footprint.Usable) return Footprint.Unbounded;
        // Scales within 0.001 of 1 snap to 1, so 1.0005 and 1.0 count as equal.
        float point = MathF.Abs(pointScale - 1f) > 0.001f ? pointScale : 1f;
        float distance = MathF.Abs(distanceScale - 1f) > 0.001f ? distanceScale : 1f;
        if (!(point > 0f) || point != distance || !float.IsFinite(point)) return Footprint.Unbounded;
        var (rx, ry) = Rotate(footprint.X * point, footprint.Y * point, rotation);
        // Factor is unchanged; Radius, Cap and Slack all scale with the point scale.
        return new(x + rx, y + ry, footprint.Radius * point, footprint.Factor,
            footprint.Cap * point, footprint.Slack * point);
    }

    private static Footprint Leaf(PackedScene scene, int index, int kind)
    {
        float[] nodes = scene.Nodes;
        int packed = index * SceneLayout.NodeStride;
        float a = nodes[packed + SceneLayout.FieldA], b = nodes[packed + SceneLayout.FieldB], radius = nodes[packed + SceneLayout.FieldExtra];
        switch (kind)
        {
            // A circle's radius is field A.
            case SceneLayout.KindCircle: return Footprint.Circle(0, 0, a, 1f, float.PositiveInfinity);
            case SceneLayout.KindRect:
                if (radius < 0f) return Footprint.Unbounded;
                // Half the diagonal of A by B, plus the corner radius from the extra field.
                // Example: 6 by 8 with radius 1 gives 5 + 1 = 6.
                return Footprint.Circle(0, 0, MathF.Sqrt(a * a + b * b) * 0.5f + radius);
            case SceneLayout.KindEllipse:
                float minor = MathF.Min(a, b), major = MathF.Max(a, b) + 1e-6f;
                if (!(minor > 0f)) return Footprint.Unbounded;
                // The circle uses the larger axis, and Factor shrinks by the axis ratio. Example:
                // axes 2 and 4 give a Factor of about 0.5.
                return Footprint.Circle(0, 0, major, minor / major * 0.9999f);
            // Half of A plus half of B, with negative values clamped to zero.
            case SceneLayout.KindCapsule: return Footprint.Circle(0, 0, MathF.Max(0f, a) * 0.5f + MathF.Max(0f, b) * 0.5f);
            case SceneLayout.KindAnnulus: return Footprint.Circle(0, 0, MathF.Max(a, b));
            case SceneLayout.KindRegularPolygon:
                // The side count comes from B, at least 3. Example: 4 sides give a Factor of about
                // 0.707.
                return Footprint.Circle(0, 0, a, MathF.Cos(MathF.PI / MathF.Max(3f, b)) * 0.9999f);
            case SceneLayout.KindPolygon:
                // A is the first vertex in PolygonPoints and B the vertex count; fewer than three
                // vertices gives a zero circle capped at the fallback distance.
                int offset = (int)a, count = (int)b;
                if (count < 3) return Footprint.Circle(0, 0, 0, 1f, TextFallbackDistance);
                float minX = float.PositiveInfinity, minY = float.PositiveInfinity;
                float maxX = float.NegativeInfinity, maxY = float.NegativeInfinity;
                for (int p = 0; p < count; p++)
                {
                    float vx = scene.PolygonPoints[(offset + p) * SceneLayout.PolygonPointStride];
                    float vy = scene.PolygonPoints[(offset + p) * SceneLayout.PolygonPointStride + 1];
                    minX = MathF.Min(minX, vx); maxX = MathF.Max(maxX, vx);
                    minY = MathF.Min(minY, vy); maxY = MathF.Max(maxY, vy);
                }
                return BoxCircle(minX, minY, maxX, maxY);
            case SceneLayout.KindText: return Text(scene, index, a, b);
            default: return Footprint.Unbounded;
        }
    }

    private static Footprint Text(PackedScene scene, int index, float fontSize, float spacing)
    {
        // A zero, negative or NaN font size is unbounded.
        if (!(fontSize > 0f)) return Footprint.Unbounded;
        int start = scene.TextRanges[index * SceneLayout.TextRangeStride], count = scene.TextRanges[index * SceneLayout.TextRangeStride + 1];
        if (count <= 0) return Footprint.Circle(0f, 0f, 0f, 1f, TextFallbackDistance);
        // Glyph metrics are scaled by fontSize / 100, with the advance at tuple offset 2. The
        // first pass sums advances plus spacing to center the line on x = 0. Example: two 50-unit
        // glyphs at size 20 give 10 + spacing + 10.
        float scale = fontSize / 100f, width = 0f;
        for (int i = 0; i < count; i++)
        {
            width += scene.GlyphTable[(int)scene.TextBuffer[start + i] * SceneLayout.GlyphTableStride + 2] * scale;
            if (i < count - 1) width += spacing;
        }
        float cursor = -width * 0.5f;
        float minX = float.PositiveInfinity, minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity, maxY = float.NegativeInfinity;
        for (int i = 0; i < count; i++)
        {
            int glyph = (int)scene.TextBuffer[start + i], tuple = glyph * SceneLayout.GlyphTableStride;
            int begin = (int)scene.GlyphTable[tuple];
            int segments = (int)scene.GlyphTable[tuple + 1];
            for (int segment = 0; segment < segments; segment++)
            {
                int offset = (begin + segment) * SceneLayout.GlyphSegmentStride;
                // Reads the first two points of each segment, offset by the cursor.
                for (int p = 0; p < 4; p += 2)
                {
                    float x = cursor + scene.GlyphSegments[offset + p] * scale;
                    float y = scene.GlyphSegments[offset + p + 1] * scale;
                    minX = MathF.Min(minX, x); maxX = MathF.Max(maxX, x);
                    minY = MathF.Min(minY, y); maxY = MathF.Max(maxY, y);
                }
            }
            cursor += scene.GlyphTable[tuple + 2] * scale + spacing;
        }
        // With no segment points, the footprint is a zero circle; otherwise the glyph box is used,
        // capped at the fallback distance.
        return minX > maxX ? Footprint.Circle(0f, 0f, 0f, 1f, TextFallbackDistance) : BoxCircle(minX, minY, maxX, maxY, TextFallbackDistance);
    }

    private static Footprint BoxCircle(float minX, float minY, float maxX, float maxY,
        float cap = float.PositiveInfinity)
    {
        // A circle through the box's corners, centered on the box.
        float x = (minX + maxX) * 0.5f, y = (minY + maxY) * 0.5f;
        float halfWidth = (maxX - minX) * 0.5f, halfHeight = (maxY - minY) * 0.5f;
        return Footprint.Circle(x, y, MathF.Sqrt(halfWidth * halfWidth + halfHeight * halfHeight), 1f, cap);
    }

    private static (float x, float y) Rotate(float x, float y, float degrees)
    {
        // An exact zero skips the trigonometry; angles are in degrees.
        if (degrees == 0f) return (x, y);
        float c = MathF.Cos(degrees * DegToRad), s = MathF.Sin(degrees * DegToRad);
        return (x * c - y * s, x * s + y * c);
    }
    private const float ScaleEpsilon = 1e-3f, RotationEpsilon = 1e-3f, DegToRad = MathF.PI / 180f;
}
