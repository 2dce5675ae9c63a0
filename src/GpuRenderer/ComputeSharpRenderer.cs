/*
 * Renders a packed vector scene on the GPU through ComputeSharp kernels and returns the frame as
 * 0xAARRGGBB pixels. There are two paths. Render allocates fresh buffers for one whole-scene pass
 * with a small set of effects, and RenderPacked clamps the caller's counts before delegating to
 * it. RenderPackedScoped instead draws layer by layer on buffers kept in RetainedGpuResources and
 * applies each layer's effect chain. The retained path remembers a frame key, a prefix snapshot
 * and copies of the effect tables, so a later frame whose lower layers are unchanged restores the
 * snapshot and redraws only from the first changed layer. One lock serializes rendering,
 * diagnostics and device-loss release.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Threading;
using ComputeSharp;

namespace GpuRenderer;

/// <summary>
/// Owns one set of retained GPU buffers and the cache state tied to them. It is tracked for device
/// loss from construction and releases its buffers on Dispose.
/// </summary>
public sealed class ComputeSharpRenderer : IDisposable
{
    // The render is serialized on one lock, so a single field can carry the last frame's profile
    // without ever exposing a half-written record.
    GpuFrameTimings _lastTimings;
    /// <summary>
    /// Holds which layer the latest scoped frame began drawing at and whether it drew nothing. It
    /// is replaced whole under the lock, at the end of each frame that completes.
    /// </summary>
    LayerReuse _lastReuse;

    // What the retained prefix holds was produced for the coming frame, or it must not be resumed.
    // A mismatch on any used field discards the prefix.
    FrameKey _cacheKey;
    /// <summary>
    /// False from the start of a frame until its read-back succeeds, so a frame that throws midway
    /// leaves nothing resumable. After a successful frame it equals whether that frame was
    /// cacheable.
    /// </summary>
    bool _cacheValid;
    // The layer whose snapshot the prefix holds — base colour already composited in.
    int _prefixLayer;

    /// <summary>The longest long-shadow reach honoured, in pixels.</summary>
    public const float MaxLongShadowPx = 2048f;

    /// <summary>The ring count honoured.</summary>
    public const int MaxRippleCount = 64;

    // ---- Back-compat entry point: raw packed buffers, rendered in one whole-scene pass. ----
    public uint[] RenderPacked(
        float[] nodes, int nodeCount,
        uint[] nodeFillColors, uint[] nodeStrokeColors, int[]? nodeStrokeEnabled,
        int[] layerStarts, int[] layerCounts, float[] layerTransforms, int[] layerBlendModes, int layerCount,
        int width, int height, float zoom, float offsetX, float offsetY, float aaWorld,
        bool fillEnabled, bool strokeEnabled, float strokeWidth,
        uint fillColorFallback, uint strokeColorFallback, uint bgColor,
        float[]? effects)
    {
        // Zero or negative sizes become 1, so the pixel buffers below always hold at least one
        // element.
        width = width <= 0 ? 1 : width;
        height = height <= 0 ? 1 : height;

        // Clamp by the actual array lengths so a stale `nodeCount`/`layerCount` from the caller
        // can't push the kernel past a supplied buffer.
        int availNodes = Math.Min(nodeFillColors?.Length ?? 0, nodeStrokeColors?.Length ?? 0) ;
        // Each node takes ten floats. A 95-float array holds 9 whole nodes, and the partial tail
        // is ignored.
        int availNodesFromArray = (nodes?.Length ?? 0) / 10;
        // The usable count is the smallest of the requested count (floored at 0) and what every
        // node array can supply. For example, a request of 12 with 9 nodes in the float array and
        // 11 colours gives 9.
        int safeNodeCount = Math.Min(Math.Max(0, nodeCount), Math.Min(availNodesFromArray, availNodes));
        int availLayers = Math.Min(layerStarts?.Length ?? 0, layerCounts?.Length ?? 0);
        // A layer counts only if its start, its count, its whole transform slice and its blend
        // mode are all present.
        int availLayersFromTransforms = (layerTransforms?.Length ?? 0) / SceneLayout.LayerTransformStride;
        int availLayersFromBlends = layerBlendModes?.Length ?? 0;
        int safeLayerCount = Math.Min(Math.Max(0, layerCount), Math.Min(availLayers, Math.Min(availLayersFromTransforms, availLayersFromBlends)));

        // Only whole effect entries are counted, and a trailing partial entry is dropped. This
        // count, not the layer tables, drives the one-shot effect loops in Render.
        int availEffects = (effects?.Length ?? 0) / SceneLayout.EffectStride;

        // With no node or no layer to draw, the frame is just the background colour, and no GPU
        // work is started.
        if (safeNodeCount == 0 || safeLayerCount == 0)
        {
            var bg = new uint[width * height];
            for (int i = 0; i < bg.Length; i++) bg[i] = bgColor;
            return bg;
        }

        // Null stroke flags and null effects become empty arrays. Render then treats the flags as
        // all-ones and binds a one-float buffer for the effects.
        return Render(nodes, safeNodeCount, nodeFillColors, nodeStrokeColors, nodeStrokeEnabled ?? Array.Empty<int>(),
            layerStarts, layerCounts, layerTransforms, layerBlendModes, safeLayerCount,
            width, height, zoom, offsetX, offsetY, aaWorld,
            fillEnabled, strokeEnabled, strokeWidth,
            fillColorFallback, strokeColorFallback, bgColor,
            effects ?? Array.Empty<float>(), availEffects);
    }

    /// <summary>
    /// Serializes every render and every read of retained state, so the cache fields and _resources
    /// are never observed mid-frame.
    /// </summary>
    readonly object _gate = new();
    /// <summary>
    /// Holds the GPU buffers kept across scoped frames. They are bound to the default device at the
    /// start of each frame and disposed on Dispose or device loss.
    /// </summary>
    readonly RetainedGpuResources _resources = new();

    /// <summary>
    /// When false, no frame is cacheable: each scoped frame clears and redraws every layer, though
    /// FirstChangedLayer still refreshes the effect copies.
    /// </summary>
    public bool LayerCacheEnabled { get; set; } = true;

    // -------------------- Retained, scoped render entry --------------------

    float[] _effectShadow = Array.Empty<float>();
    /// <summary>
    /// Copies of the previous scoped frame's effect floats and per-layer effect starts and counts.
    /// FirstChangedLayer compares the next frame against them and then overwrites them.
    /// </summary>
    int[] _effectStartShadow = Array.Empty<int>();
    int[] _effectCountShadow = Array.Empty<int>();

    public ComputeSharpRenderer()
    {
        // Registered so that a lost device can make this renderer let go of its buffers.
        GpuDeviceLoss.Track(this);
    }

    /// <summary>How many times this process has rebuilt the compute device.</summary>
    public static int DeviceRecoveries => GpuDeviceLoss.Recoveries;

    /// <summary>Lets go of the retained buffers when the device they belong to has ceased to exist,
    /// without blocking on a frame that is in flight on it.</summary>
    internal void ReleaseDevice(GraphicsDevice device, TimeSpan wait)
    {
        // Waits at most `wait` for a frame that holds the lock. If the lock does not free up in
        // time, the buffers are left alone and the call simply returns.
        if (!Monitor.TryEnter(_gate, wait)) return;
        try
        {
            // Disposes only buffers bound to the device that was lost; buffers already rebound to
            // a newer device are kept.
            if (ReferenceEquals(_resources.BoundDevice, device)) _resources.Dispose();
        }
        finally { Monitor.Exit(_gate); }
    }

    /// <summary>How many GPU buffers are currently held against future reuse.</summary>
    public int RetainedAllocations { get { lock (_gate) return _resources.Allocations; } }

    /// <summary>
    /// Taking the lock makes a frame in progress finish before its buffers are disposed.
    /// </summary>
    public void Dispose() { lock (_gate) _resources.Dispose(); }
    /// <summary>(uploads, skippedUploads) from the retained pipeline — for profiling.</summary>
    public (int uploads, int skipped) UploadCounts { get { lock (_gate) return (_resources.Uploads, _resources.SkippedUploads); } }

    /// <summary>The CPU/upload/dispatch split of the most recent frame, for diagnosis.</summary>
    public GpuFrameTimings LastTimings { get { lock (_gate) return _lastTimings; } }

    /// <summary>
    /// Blurs effects at full resolution instead of downsampling them by
    /// <see cref="BlurDownsampleFactor"/>.
    /// </summary>
    public bool FullResolutionEffects { get; set; }

    /// <summary>
    /// Which layers the most recent frame redrew and which it resumed.
    /// </summary>
    public LayerReuse LastReuse { get { lock (_gate) return _lastReuse; } }

    /// <summary>
    /// Draws the scene layer by layer on retained buffers, with per-layer effect chains and
    /// optional reuse of the previous frame's lower layers. Returns an empty array if any layer
    /// table is null; otherwise returns `destination`, or a new array, filled by the read-back.
    /// </summary>
    public uint[] RenderPackedScoped(
        float[] nodes, int nodeCount,
        uint[] nodeFillColors, uint[] nodeStrokeColors, int[]? nodeStrokeEnabled,
        uint[]? textBuffer, int[]? textRanges, float[]? glyphTable, float[]? glyphSegments, float[]? polygonPoints,
        int[] layerStarts, int[] layerCounts, float[] layerTransforms, int[] layerBlendModes, int layerCount,
        int width, int height, float zoom, float offsetX, float offsetY, float aaWorld,
        bool fillEnabled, bool strokeEnabled, float strokeWidth,
        uint fillColorFallback, uint strokeColorFallback, uint bgColor,
        float[]? effects, int[]? effectStarts, int[]? effectCounts,
        TileBins? bins = null,
        uint[]? destination = null,
        int[]? layerAuxStarts = null,
        EffectQuality quality = EffectQuality.Final,
        GpuTextures? textures = null)
    {
        // Null textures and effects are replaced with empty ones, so later uploads and indexing
        // need no null checks.
        textures ??= GpuTextures.Empty;
        effects ??= Array.Empty<float>();
        width = width <= 0 ? 1 : width;
        height = height <= 0 ? 1 : height;
        if (layerStarts is null || layerCounts is null || layerTransforms is null || layerBlendModes is null)
            return Array.Empty<uint>();
        // Caller bins are used only if they match the layer count and their tiles cover the whole
        // frame. Otherwise a whole-layer table is built. For example, 64-pixel tiles with TilesX
        // 15 reach 960 pixels and cannot cover a width of 1000.
        if (bins is null || bins.LayerCount != layerCount
            || bins.TilesX * bins.TileSize < width || bins.TilesY * bins.TileSize < height)
            bins = TileBins.Whole(layerStarts, layerCounts, layerCount, width, height);

        // Effect tables that do not give exactly one start and one count per layer are replaced
        // with zeros, which renders every layer without effects.
        if (effectStarts is null || effectCounts is null || effectStarts.Length != layerCount || effectCounts.Length != layerCount)
        {
            effectStarts = new int[layerCount];
            effectCounts = new int[layerCount];
        }

        int pixels = width * height;

        // A caller that admits a frame against a budget owns the memory that frame costs, so they
        // own the buffer and this path only renders into it. The fallback keeps this usable
        // as a plain renderer.
        if (destination is not null && destination.Length != pixels)
            throw new ArgumentException(
                $"The destination holds {destination.Length} pixels; the frame needs {pixels}.", nameof(destination));

        // Returned raw — the caller converts. Every element is overwritten by the read-back at the
        // end of the frame, so it may be handed out uninitialized.
        var result = destination ?? GC.AllocateUninitializedArray<uint>(pixels);

        lock (_gate)
        {
            // RenderMotion writes into `result`, captured from this method, and updates the cache
            // fields, all while the lock is held.
            try { RenderMotion(); }
            catch (Exception) when (_resources.BoundDevice is { } dev && GpuDeviceLoss.IsLost(dev))
            {
                // Rebuild the device and render the frame again on it.
                GpuDeviceLoss.Recover(dev);
                // This is the second and last attempt, on the rebuilt device; if it fails too, the
                // exception propagates. Because of the filter, only failures whose bound device
                // GpuDeviceLoss reports as lost are retried.
                RenderMotion();
            }
        }
        return result;

        // Uploads the scene, resumes from the retained prefix when the frame key matches and nothing
        // below the first changed layer differs, and renders the remaining layers into the output.
        void RenderMotion()
        {
            var r = _resources;
            long started = Stopwatch.GetTimestamp();
            // Rebinding every frame lets the resources follow a device rebuilt by recovery.
            r.BindDevice(GraphicsDevice.GetDefault());
            // UploadScene reports which records and tables changed. Stroke flags shorter than
            // nodeCount become all-ones, and text ranges shorter than nodeCount × TextRangeStride
            // become a zero-filled array of that size (at least 1).
            SceneChanges changes = r.UploadScene(nodes, nodeFillColors, nodeStrokeColors,
                nodeStrokeEnabled is not null && nodeStrokeEnabled.Length >= nodeCount ? nodeStrokeEnabled : FillOnes(nodeCount),
                textBuffer,
                textRanges is not null && textRanges.Length >= nodeCount * SceneLayout.TextRangeStride ? textRanges : new int[Math.Max(1, nodeCount * SceneLayout.TextRangeStride)],
                glyphTable, glyphSegments, polygonPoints,
                layerStarts, layerCounts, layerTransforms, layerBlendModes);
            r.UploadBins(bins);
            r.UploadTextures(textures);
            r.EnsureFrame(pixels);
            // These timestamps split the frame into upload, dispatch and read-back spans, which
            // are reported through LastTimings.
            long uploaded = Stopwatch.GetTimestamp();

            // The key holds every setting that changes pixels without changing uploaded data, plus
            // the resources' FrameEpoch. A difference on any field makes keyMatches false, and the
            // frame then starts from layer 0.
            var key = new FrameKey(width, height, zoom, offsetX, offsetY, aaWorld,
                fillEnabled, strokeEnabled, strokeWidth, fillColorFallback, strokeColorFallback, bgColor,
                quality, FullResolutionEffects, bins.TileSize, bins.TilesX, bins.TilesY, layerCount, r.FrameEpoch);
            // Reuse needs four auxiliary starts per layer to place text, glyph and polygon
            // changes. Without them, the frame is never cached.
            bool cacheable = LayerCacheEnabled && layerAuxStarts is not null && layerAuxStarts.Length >= layerCount * 4;
            // This call also refreshes the effect copies, so it runs every frame, whether the
            // frame is cacheable or not.
            int firstChanged = FirstChangedLayer(changes, layerStarts, layerCounts, layerCount, layerAuxStarts,
                effects, effectStarts, effectCounts);
            bool keyMatches = cacheable && _cacheValid && key == _cacheKey;
            // Worked example with 10 layers, a matching key and a prefix at layer 3. If
            // firstChanged is 6, resumeFrom is 3 and snapshotAt is 6: the prefix is restored,
            // layers 3–9 are drawn, and a new snapshot is taken before layer 6. If firstChanged is
            // 2, it lies below the prefix, so resumeFrom is 0 and the snapshot moves down to layer
            // 2.
            int resumeFrom = keyMatches && _prefixLayer <= firstChanged ? _prefixLayer : 0;
            // firstChanged at or past layerCount means nothing changed. firstLayer then becomes
            // layerCount, no layer is drawn, and Output, which still holds the last frame, is read
            // back as it is.
            bool unchanged = keyMatches && firstChanged >= layerCount;
            int snapshotAt = keyMatches && firstChanged > resumeFrom && firstChanged < layerCount ? firstChanged : -1;
            int firstLayer = unchanged ? layerCount : resumeFrom;
            int restoreFrom = unchanged ? 0 : resumeFrom;
            // Cleared before any GPU work, so an exception during dispatch or read-back leaves no
            // prefix that could be resumed.
            _cacheValid = false;
            _prefixLayer = 0;

            using (var ctx = r.Device.CreateComputeContext())
            {
                // Restoring the prefix takes the place of the clear, since the snapshot already
                // holds the background and every layer below resumeFrom.
                if (restoreFrom > 0)
                {
                    ctx.For(width, height, new CopyPixelsKernel(r.Output, r.Prefix, width, height));
                    // Sync does not cover Prefix, so its barrier is issued separately here and
                    // after each snapshot.
                    ctx.Barrier(r.Prefix);
                    Sync(in ctx, r);
                }
                else if (!unchanged)
                {
                    // A full redraw starts from a background fill. An unchanged frame skips both
                    // the restore and the fill, so Output keeps the previous frame.
                    ctx.For(width, height, new ClearColorKernel(r.Output, width, height, bgColor));
                    Sync(in ctx, r);
                }

                for (int l = firstLayer; l < layerCount; l++)
                {
                    // The snapshot is taken before the empty-layer skip, so a snapshot falling on
                    // an empty layer is still recorded. At this point Output holds every layer
                    // below l, composited.
                    if (l == snapshotAt)
                    {
                        ctx.For(width, height, new CopyPixelsKernel(r.Prefix, r.Output, width, height));
                        ctx.Barrier(r.Prefix);
                    }
                    if (layerCounts[l] <= 0) continue;

                    // Both the distance field and the layer colour are computed for this layer
                    // alone. The effects below read Distance and may repaint LayerColor before it
                    // is composited.
                    ctx.For(width, height, new SdfDistanceKernel(r.Distance,
                        r.Nodes, nodeCount, r.LayerStarts, r.LayerCounts, r.LayerTransforms, r.LayerBlends, 1,
                        width, height, zoom, offsetX, offsetY,
                        r.Text, r.TextRanges, r.GlyphTable, r.GlyphSegments, r.PolygonPoints,
                        r.TileOffsets, r.TileRanges, bins.TileSize, bins.TilesX, layerCount, l));
                    ctx.For(width, height, new SdfRenderKernel(r.LayerColor,
                        r.Nodes, nodeCount, r.Fill, r.Stroke, r.StrokeEnabled,
                        r.Text, r.TextRanges, r.GlyphTable, r.GlyphSegments, r.PolygonPoints,
                        r.LayerStarts, r.LayerCounts, r.LayerTransforms, r.LayerBlends, 1,
                        width, height, zoom, offsetX, offsetY, aaWorld,
                        fillEnabled, strokeEnabled, strokeWidth,
                        fillColorFallback, strokeColorFallback, bgColor,
                        r.TileOffsets, r.TileRanges, bins.TileSize, bins.TilesX, layerCount, l));
                    Sync(in ctx, r);

                    // Each entry is EffectStride floats long, and this layer's entries start at
                    // entry effectStarts[l]. A layer beyond the tables gets no effects.
                    int eBase = (effectStarts.Length > l ? effectStarts[l] : 0) * SceneLayout.EffectStride;
                    int eCount = effectCounts.Length > l ? effectCounts[l] : 0;

                    // Effects drawn under the layer: drop shadow, outer glow, long shadow, ripple, outer stroke.
                    for (int e = 0; e < eCount; e++)
                    {
                        int o = eBase + e * SceneLayout.EffectStride;
                        float type = effects[o];
                        // Type codes are float bands around integers. Anything under 1.5,
                        // including 0 or a negative value, is a drop shadow: the mask is blurred,
                        // offset in whole pixels and composited under the shape.
                        if (type < 1.5f)
                        {
                            BlurInsideMask(in ctx, r, width, height, effects[o + 3] * zoom, 2.5f, quality);
                            float opacity = effects[o + 4];
                            uint colC = PackRgb(effects[o + 5], effects[o + 6], effects[o + 7]);
                            ctx.For(width, height, new CompositeMaskedColorKernel(r.Output, r.Work0, width, height,
                                OffsetPixels(effects[o + 1], zoom), OffsetPixels(effects[o + 2], zoom), opacity, colC));
                            Sync(in ctx, r);
                        }
                        else if (type < 2.5f)
                        {
                            float sizePx = effects[o + 1] * zoom;
                            // Glow sigma is three quarters of the size in pixels, blurred over two
                            // sigmas.
                            BlurInsideMask(in ctx, r, width, height, sizePx * 0.75f, 2f, quality);
                            float opacity = effects[o + 2];
                            uint colG = PackRgb(effects[o + 3], effects[o + 4], effects[o + 5]);
                            // The unblurred mask is built only after the blur has finished,
                            // because the blur uses Work1 as scratch and would overwrite it.
                            ctx.For(width, height, new BuildInsideMaskKernel(r.Work1, r.Distance, width, height));
                            Sync(in ctx, r);
                            ctx.For(width, height, new CompositeOuterGlowKernel(r.Output, r.Work0, r.Work1, width, height, opacity, colG));
                            Sync(in ctx, r);
                        }
                        else if (type > 9.5f && type < 10.5f)
                        {
                            // Reach is capped at MaxLongShadowPx, and under half a pixel nothing
                            // is drawn. For example, 300 world units at zoom 8 is 2400 px, capped
                            // to 2048, with a sample bound of 2048.
                            float distPx = MathF.Min(effects[o + 1] * zoom, MaxLongShadowPx);
                            if (distPx >= 0.5f)
                            {
                                float angRad = effects[o + 2] * (MathF.PI / 180f);
                                ctx.For(width, height, new CompositeLongShadowKernel(
                                    r.Output, r.Distance, width, height, zoom, MathF.Cos(angRad), MathF.Sin(angRad),
                                    distPx, (int)MathF.Ceiling(distPx), effects[o + 3], effects[o + 7],
                                    PackRgb(effects[o + 4], effects[o + 5], effects[o + 6])));
                                Sync(in ctx, r);
                            }
                        }
                        else if (type > 10.5f && type < 11.5f)
                        {
                            // The ring count is rounded and capped at MaxRippleCount. If the ring
                            // width in pixels is not finite or not above a quarter pixel, the
                            // ripple is skipped.
                            int ringCount = (int)MathF.Round(effects[o + 1]);
                            float ringW = effects[o + 2] * zoom;
                            if (ringCount >= 1 && ringW > 0.25f && float.IsFinite(ringW))
                            {
                                ctx.For(width, height, new CompositeRippleKernel(r.Output, r.Distance,
                                    width, height, zoom, Math.Min(ringCount, MaxRippleCount), ringW,
                                    MathF.Max(0f, effects[o + 3]) * zoom * 0.5f, effects[o + 4], effects[o + 6],
                                    UnpackRgb(effects[o + 5])));
                                Sync(in ctx, r);
                            }
                        }
                        else if (type > 4.5f && type < 5.5f)
                        {
                            // Only the outside part of the stroke is drawn here, under the shape;
                            // RecolorLayer draws the inside part.
                            float strokeWPx = StrokeWidths(effects, o).outside;
                            if (strokeWPx > 0f)
                            {
                                ctx.For(width, height, new CompositeOuterStrokeKernel(r.Output, r.Distance,
                                    width, height, zoom, strokeWPx * zoom, effects[o + 3],
                                    PackRgb(effects[o + 4], effects[o + 5], effects[o + 6])));
                                Sync(in ctx, r);
                            }
                        }
                    }

                    // Recolor effects repaint LayerColor before it is composited, so their result
                    // goes through the layer's blend mode along with the shape.
                    if (eCount > 0)
                        RecolorLayer(in ctx, r, effects, eBase, eCount, width, height, zoom, offsetX, offsetY, quality, textures);

                    // Composites the layer, using its own blend mode, over whatever the
                    // under-effects left in Output.
                    ctx.For(width, height, new CompositeBaseShapeKernel(r.Output, r.LayerColor, width, height, layerBlendModes[l]));
                    Sync(in ctx, r);

                    // Effects drawn over the layer: inner glow and inner shadow.
                    for (int e = 0; e < eCount; e++)
                    {
                        int o = eBase + e * SceneLayout.EffectStride;
                        float type = effects[o];
                        // Inner glow reads the distance field directly and needs no blur.
                        if (type >= 2.5f && type < 3.5f)
                        {
                            uint colI = PackRgb(effects[o + 3], effects[o + 4], effects[o + 5]);
                            ctx.For(width, height, new CompositeInnerGlowKernel(r.Output, r.Distance, width, height,
                                effects[o + 1] * zoom, effects[o + 2], zoom, colI));
                            Sync(in ctx, r);
                        }
                        else if (type >= 3.5f && type < 4.5f)
                        {
                            // Inner shadow blurs the mask into Work0, then rebuilds the unblurred
                            // mask into Work1 once the blur has finished using it.
                            BlurInsideMask(in ctx, r, width, height, effects[o + 3] * zoom, 2.5f, quality);
                            float i_opacity = effects[o + 4];
                            uint i_colC = PackRgb(effects[o + 5], effects[o + 6], effects[o + 7]);
                            ctx.For(width, height, new BuildInsideMaskKernel(r.Work1, r.Distance, width, height));
                            Sync(in ctx, r);
                            ctx.For(width, height, new CompositeInnerShadowKernel(r.Output, r.Work0, r.Work1, width, height,
                                OffsetPixels(effects[o + 1], zoom), OffsetPixels(effects[o + 2], zoom), i_opacity, i_colC));
                            Sync(in ctx, r);
                        }
                    }
                }
            }

            long dispatched = Stopwatch.GetTimestamp();
            r.ReadOutput(result);
            // Cache state is committed only after the read-back has succeeded.
            _cacheKey = key;
            _cacheValid = cacheable;
            // The new prefix is the fresh snapshot if one was taken, and otherwise the restored
            // one. snapshotAt is either -1 or greater than resumeFrom (which is at least 0), so ">
            // 0" holds exactly when a snapshot was taken.
            _prefixLayer = snapshotAt > 0 ? snapshotAt : resumeFrom;
            _lastReuse = new LayerReuse(firstLayer, unchanged);
            _lastTimings = new GpuFrameTimings(
                Stopwatch.GetElapsedTime(started, uploaded).TotalMilliseconds,
                Stopwatch.GetElapsedTime(uploaded, dispatched).TotalMilliseconds,
                Stopwatch.GetElapsedTime(dispatched).TotalMilliseconds);
        }
    }

    /// <summary>The outside and inside widths of a stroke effect, split by its position
    /// (0 outside, 1 centered, otherwise inside).</summary>
    public static (float outside, float inside) StrokeWidths(float[] effects, int i)
    {
        // Negative widths become 0. For example, width 4 at position 1 gives (2, 2), at position
        // 0.4 gives (4, 0), and at position 2 gives (0, 4).
        float w = MathF.Max(0f, effects[i + 1]);
        float position = effects[i + 2];
        if (position < 0.5f) return (w, 0f);
        if (position < 1.5f) return (w * 0.5f, w * 0.5f);
        return (0f, w);
    }

    /// <summary>How far past the shape's outline an effect draws, in world units.</summary>
    public static float OutsideReach(float[] effects, int i)
    {
        // The type is rounded to the nearest integer. Only outer stroke (5) and ripple (11) report
        // a reach; every other type reports 0.
        switch ((int)MathF.Round(effects[i]))
        {
            case 5:
                return StrokeWidths(effects, i).outside;
            case 11:
                float rings = MathF.Min(MathF.Round(effects[i + 1]), MaxRippleCount);
                if (rings < 1f) return 0f;
                // The reach is the ring count times the ring width, plus half the value at offset
                // 3. For example, 3 rings of width 2 with 4 there gives 6 + 2 = 8 world units. The
                // ring count is capped here just as when drawing.
                return rings * MathF.Max(0f, effects[i + 2]) + MathF.Max(0f, effects[i + 3]) * 0.5f;
            default:
                return 0f;
        }
    }

    /// <summary>A colour carried as a float-encoded 0xRRGGBB integer, made opaque.</summary>
    static uint UnpackRgb(float packed) =>
        0xFF000000u | ((uint)Math.Clamp(packed, 0f, 16777215f) & 0xFFFFFFu);

    /// <summary>The recolor effects of one layer, generated into LayerColor in a fixed order.</summary>
    void RecolorLayer(in ComputeContext ctx, RetainedGpuResources r, float[] effects, int eStart, int eCount,
        int width, int height, float zoom, float offsetX, float offsetY, EffectQuality quality, GpuTextures textures)
    {
        // The outer loop fixes the order by kind, and the inner loop finds the matching entries,
        // so two entries of the same kind apply in the order they are listed.
        foreach (int kind in RecolorOrder)
        {
            for (int e = 0; e < eCount; e++)
            {
                int o = eStart + e * SceneLayout.EffectStride;
                if ((int)MathF.Round(effects[o]) != kind) continue;

                // A `continue` inside this switch moves on to the next entry without a Sync, since
                // no kernel was queued for it.
                switch (kind)
                {
                    case 6:
                        ctx.For(width, height, new ColorOverlayToLayerKernel(r.LayerColor, width, height,
                            effects[o + 1], PackRgb(effects[o + 2], effects[o + 3], effects[o + 4])));
                        break;
                    case 7:
                    {
                        float angRad = effects[o + 1] * (MathF.PI / 180f);
                        // For a radial gradient, the angle slot is passed through unchanged and
                        // the second direction component is 0. For a linear gradient, the angle in
                        // degrees becomes a unit vector.
                        bool radial = effects[o + 5] > 0.5f;
                        ctx.For(width, height, new GradientOverlayToLayerKernel(r.LayerColor, width, height,
                            zoom, offsetX, offsetY,
                            radial ? effects[o + 1] : MathF.Cos(angRad), radial ? 0f : MathF.Sin(angRad),
                            effects[o + 6], effects[o + 7], effects[o + 2],
                            UnpackRgb(effects[o + 3]), UnpackRgb(effects[o + 4]), radial ? 1 : 0));
                        break;
                    }
                    case 9:
                    {
                        float angRad = effects[o + 2] * (MathF.PI / 180f);
                        float distance = effects[o + 1];
                        // Satin blurs the inside mask into Work0; a negative size at offset 3 is
                        // treated as 0.
                        BlurInsideMask(in ctx, r, width, height, MathF.Max(0f, effects[o + 3]) * zoom, 2.5f, quality);
                        ctx.For(width, height, new SatinToLayerKernel(r.LayerColor, r.Work0, width, height,
                            OffsetPixels(distance * MathF.Cos(angRad), zoom), OffsetPixels(distance * MathF.Sin(angRad), zoom),
                            effects[o + 4], PackRgb(effects[o + 5], effects[o + 6], effects[o + 7])));
                        break;
                    }
                    case 13:
                    {
                        // The texture id is truncated to an int, and an id the texture set does
                        // not hold skips the entry.
                        if (!textures.TryFind((int)effects[o + 6], out int texOffset, out int texWidth, out int texHeight))
                            continue;
                        float scaleX = effects[o + 2];
                        float scaleY = effects[o + 7];
                        // Both scales must be finite and larger than 1e-6 in magnitude; the
                        // negated comparisons also reject NaN.
                        if (!(MathF.Abs(scaleX) > 1e-6f) || !(MathF.Abs(scaleY) > 1e-6f)
                            || !float.IsFinite(scaleX) || !float.IsFinite(scaleY))
                            continue;
                        // If bit 0 of the flags is clear, the kernel gets 1; if it is set, the
                        // kernel gets 0. Bits 1 and 2 are passed as a value from 0 to 3.
                        int flags = (int)MathF.Round(effects[o + 5]);
                        ctx.For(width, height, new TextureToLayerKernel(r.LayerColor, r.Textures, width, height,
                            zoom, offsetX, offsetY, texOffset, texWidth, texHeight,
                            effects[o + 3], effects[o + 4], scaleX, scaleY,
                            (flags & 1) == 0 ? 1 : 0, (flags >> 1) & 3, effects[o + 1]));
                        break;
                    }
                    case 12:
                    {
                        float scale = effects[o + 2];
                        // Noise needs a positive, finite scale and a positive value at offset 1.
                        // The value at offset 3 is truncated to an int and reinterpreted as uint.
                        if (!(scale > 0f) || !float.IsFinite(scale) || !(effects[o + 1] > 0f))
                            continue;
                        ctx.For(width, height, new NoiseToLayerKernel(r.LayerColor, width, height,
                            zoom, offsetX, offsetY, effects[o + 1], scale, (uint)(int)effects[o + 3]));
                        break;
                    }
                    case 8:
                    {
                        // A depth under a quarter pixel, or a NaN depth, is skipped.
                        float depthPx = effects[o + 1] * zoom;
                        if (!(depthPx > 0.25f))
                            continue;
                        float angRad = effects[o + 2] * (MathF.PI / 180f);
                        ctx.For(width, height, new BevelToLayerKernel(r.LayerColor, r.Distance, width, height,
                            zoom, depthPx, MathF.Cos(angRad), MathF.Sin(angRad), effects[o + 3],
                            UnpackRgb(effects[o + 4]), UnpackRgb(effects[o + 5])));
                        break;
                    }
                    // Only kind 5, the one kind in RecolorOrder without its own case, reaches this
                    // branch: the inside part of a stroke effect.
                    default:
                    {
                        float insidePx = StrokeWidths(effects, o).inside;
                        if (!(insidePx > 0f))
                            continue;
                        ctx.For(width, height, new InnerStrokeToLayerKernel(r.LayerColor, r.Distance, width, height,
                            zoom, insidePx * zoom, effects[o + 3], PackRgb(effects[o + 4], effects[o + 5], effects[o + 6])));
                        break;
                    }
                }
                // Each queued kernel gets one Sync, so the next recolor sees this one's writes.
                Sync(in ctx, r);
            }
        }
    }

    /// <summary>
    /// MathF.Round rounds half to even. For example, 1.25 world units at zoom 2 is 2.5 and gives 2,
    /// while at zoom 3 it is 3.75 and gives 4.
    /// </summary>
    static int OffsetPixels(float world, float zoom) => (int)MathF.Round(world * zoom);

    /// <summary>Builds the inside mask into Work0 and blurs it there, downsampled unless
    /// <see cref="FullResolutionEffects"/> is set.</summary>
    void BlurInsideMask(in ComputeContext ctx, RetainedGpuResources r, int width, int height,
        float sigmaPx, float extent, EffectQuality quality)
    {
        // The mask comes from Distance, and the result always ends in Work0. The full-resolution
        // path goes Work0→Work1→Work0; the downsampled path goes Work0→Work1→Work0→Work1→Work0.
        ctx.For(width, height, new BuildInsideMaskKernel(r.Work0, r.Distance, width, height));
        Sync(in ctx, r);
        // Sigma is floored at 0.5 px, so with extent 2.5 the smallest radius is (int)(1.25 + 0.5)
        // = 1.
        float sigma = Math.Max(0.5f, sigmaPx);
        int factor = FullResolutionEffects ? 1 : BlurDownsampleFactor(sigma, quality);
        if (factor == 1)
        {
            int radius = (int)(sigma * extent + 0.5f);
            if (radius <= 0) return;
            ctx.For(width, height, new GaussianBlurKernel(r.Work1, r.Work0, width, height, radius, sigma, horizontal: true));
            Sync(in ctx, r);
            ctx.For(width, height, new GaussianBlurKernel(r.Work0, r.Work1, width, height, radius, sigma, horizontal: false));
            Sync(in ctx, r);
            return;
        }

        // Rounded up so the small grid covers every pixel; for example, width 1001 at factor 8
        // gives 126 columns.
        int smallW = (width + factor - 1) / factor;
        int smallH = (height + factor - 1) / factor;
        float smallSigma = sigma / factor;
        // Sigma and radius shrink with the grid, but the radius never drops below one texel.
        int smallRadius = Math.Max(1, (int)(smallSigma * extent + 0.5f));
        ctx.For(smallW, smallH, new DownsampleMaskKernel(r.Work1, r.Work0, width, height, factor, smallW, smallH));
        Sync(in ctx, r);
        ctx.For(smallW, smallH, new GaussianBlurKernel(r.Work0, r.Work1, smallW, smallH, smallRadius, smallSigma, horizontal: true));
        Sync(in ctx, r);
        ctx.For(smallW, smallH, new GaussianBlurKernel(r.Work1, r.Work0, smallW, smallH, smallRadius, smallSigma, horizontal: false));
        Sync(in ctx, r);
        ctx.For(width, height, new UpsampleMaskKernel(r.Work0, r.Work1, width, height, factor, smallW, smallH));
        Sync(in ctx, r);
    }

    /// <summary>The power-of-two factor a blur of the given sigma is downsampled by.</summary>
    public static int BlurDownsampleFactor(float sigmaPx, EffectQuality quality)
    {
        // The factor keeps doubling while the halved sigma stays at or above the minimum, and
        // never exceeds 64. For sigma 20 at Final (minimum 2.5), it goes 1→2→4→8 and stops because
        // 20/16 = 1.25; at Interactive (minimum 8), it stops at 2 because 20/4 = 5.
        float minSigma = quality == EffectQuality.Interactive ? 8f : 2.5f;
        int factor = 1;
        while (factor < MaxRippleCount && sigmaPx / (factor * 2) >= minSigma) factor *= 2;
        return factor;
    }

    int FirstChangedLayer(SceneChanges changes, int[] layerStarts, int[] layerCounts,
        int layerCount, int[]? auxStarts, float[] effects, int[] effectStarts, int[] effectCounts)
    {
        // A changed record or auxiliary table entry marks the first layer that reads it; without the
        // auxiliary starts every layer counts as changed.
        int first = Math.Min(layerCount, changes.Layer);
        // int.MaxValue marks a table with no change.
        if (changes.Record != int.MaxValue)
        {
            // Finds the first layer whose record range reaches past the changed record. For
            // example, starts [0, 5, 9] and counts [5, 4, 3] with a change at record 7 stop at
            // layer 1.
            int l = 0;
            while (l < layerCount && layerStarts[l] + layerCounts[l] <= changes.Record) l++;
            first = Math.Min(first, l);
        }
        if (auxStarts is not null && auxStarts.Length >= layerCount * 4)
        {
            // The columns are text, glyph table, glyph segments and polygon points, four per
            // layer. The search picks the last layer whose start in that column is at or below the
            // changed index; for example, starts 0, 10, 20 with a change at 15 give layer 1.
            int[] changed = [changes.Text, changes.GlyphTable, changes.GlyphSegments, changes.PolygonPoints];
            for (int a = 0; a < 4; a++)
            {
                if (changed[a] == int.MaxValue) continue;
                int l = 0;
                while (l < layerCount - 1 && auxStarts[(l + 1) * 4 + a] <= changed[a]) l++;
                first = Math.Min(first, l);
            }
        }
        else
        {
            // Without the auxiliary starts, a text, glyph or polygon change cannot be placed, so
            // reuse is ruled out from layer 0.
            first = 0;
        }

        // A layer may resume only when it has the same effect chain over byte-for-byte equal floats.
        bool known = _effectStartShadow.Length == layerCount && _effectCountShadow.Length == layerCount;
        // Only layers below `first` are checked; a differing count or differing bytes in any of
        // them move `first` down to that layer. Comparing bytes treats NaN as equal to itself and
        // 0 and -0 as different.
        for (int l = 0; l < first; l++)
        {
            if (!known || effectCounts[l] != _effectCountShadow[l]) { first = l; break; }
            int n = effectCounts[l] * SceneLayout.EffectStride;
            if (n == 0) continue;
            int s = effectStarts[l] * SceneLayout.EffectStride;
            int c = _effectStartShadow[l] * SceneLayout.EffectStride;
            if (s + n > effects.Length || c + n > _effectShadow.Length
                || !MemoryMarshal.AsBytes<float>(effects.AsSpan(s, n)).SequenceEqual(
                    MemoryMarshal.AsBytes<float>(_effectShadow.AsSpan(c, n))))
            { first = l; break; }
        }

        // The copy grows to at least double its size, so a slowly growing effect array does not
        // reallocate every frame.
        if (_effectShadow.Length < effects.Length)
            _effectShadow = new float[Math.Max(effects.Length, _effectShadow.Length * 2)];
        effects.CopyTo(_effectShadow, 0);
        if (!known)
        {
            _effectStartShadow = new int[layerCount];
            _effectCountShadow = new int[layerCount];
        }
        // Exactly layerCount entries are copied; the tables were checked, or rebuilt, to that
        // length earlier.
        Array.Copy(effectStarts, _effectStartShadow, layerCount);
        Array.Copy(effectCounts, _effectCountShadow, layerCount);
        return first;
    }

    /// <summary>The barriers one compute pass over the working buffers needs.</summary>
    static void Sync(in ComputeContext ctx, RetainedGpuResources r)
    {
        // Each pass reads buffers that the previous pass wrote, so all five working buffers get a
        // barrier between consecutive passes. Prefix is not included here.
        ctx.Barrier(r.Output);
        ctx.Barrier(r.LayerColor);
        ctx.Barrier(r.Distance);
        ctx.Barrier(r.Work0);
        ctx.Barrier(r.Work1);
    }

    /// <summary>
    /// Renders all layers in one distance pass and one colour pass, on buffers allocated for this
    /// call alone, then applies effect entries as if the whole scene were one shape. Only drop
    /// shadow, outer glow, inner glow and inner shadow types are acted on; any other type is passed
    /// over.
    /// </summary>
    public uint[] Render(
        // geometry / layers
        float[] nodes, int nodeCount,
        uint[] nodeFillColors, uint[] nodeStrokeColors, int[] nodeStrokeEnabled,
        int[] layerStarts, int[] layerCounts, float[] layerTransforms, int[] layerBlendModes, int layerCount,
        // viewport
        int width, int height, float zoom, float offsetX, float offsetY, float aaWorld,
        // node style fallback / frame
        bool fillEnabled, bool strokeEnabled, float strokeWidth,
        uint fillColorFallback, uint strokeColorFallback, uint bgColor,
        // effects
        float[] effects, int effectCount)
    {
        width = width <= 0 ? 1 : width;
        height = height <= 0 ? 1 : height;

        var device = GraphicsDevice.GetDefault();
        using var rwFill = device.AllocateReadWriteBuffer<uint>(width * height);
        using var rwDist = device.AllocateReadWriteBuffer<float>(width * height);
        using var bNodes = device.AllocateReadOnlyBuffer(nodes);
        using var bFill = device.AllocateReadOnlyBuffer(nodeFillColors);
        using var bStroke = device.AllocateReadOnlyBuffer(nodeStrokeColors);
        // Stroke flags are used only when present for every node; otherwise each node gets 1.
        using var bStrokeEn = device.AllocateReadOnlyBuffer(nodeStrokeEnabled is { Length: >= 1 } && nodeStrokeEnabled.Length >= nodeCount ? nodeStrokeEnabled : FillOnes(nodeCount));
        using var bLayStart = device.AllocateReadOnlyBuffer(layerStarts);
        using var bLayCount = device.AllocateReadOnlyBuffer(layerCounts);
        using var bLayXform = device.AllocateReadOnlyBuffer(layerTransforms);
        using var bLayBlend = device.AllocateReadOnlyBuffer(layerBlendModes);

        // Effect schema: 8 floats per entry. An empty effect array still needs a valid buffer to bind.
        using var bEffects = device.AllocateReadOnlyBuffer(effects is { Length: > 0 } ? effects : new float[1]);

        // Text, glyph and polygon resources: always bound, here as placeholders.
        using var bText = device.AllocateReadOnlyBuffer(new uint[1]);
        // Text ranges are zero-filled, sized per node, and at least one element long.
        using var bTextR = device.AllocateReadOnlyBuffer(new int[Math.Max(1, nodeCount * SceneLayout.TextRangeStride)]);
        using var bGlyphT = device.AllocateReadOnlyBuffer(new float[4]);
        using var bGlyphS = device.AllocateReadOnlyBuffer(new float[4]);
        using var bPolyP = device.AllocateReadOnlyBuffer(new float[2]);

        // The render kernel indexes the segment and curve tables through a per-(tileX, tileY, layer)
        // offsets+ranges table. This entry point receives raw buffers, so it builds a whole-layer
        // table itself.
        var bins = TileBins.Whole(layerStarts, layerCounts, layerCount, width, height);
        using var bTileOffsets = device.AllocateReadOnlyBuffer(bins.UsedOffsets.ToArray());
        using var bTileRanges = device.AllocateReadOnlyBuffer(bins.UsedRanges.ToArray());
        var distKernel = new SdfDistanceKernel(rwDist,
            bNodes, nodeCount, bLayStart, bLayCount, bLayXform, bLayBlend, layerCount,
            width, height, zoom, offsetX, offsetY, bText, bTextR, bGlyphT, bGlyphS, bPolyP,
            bTileOffsets, bTileRanges, bins.TileSize, bins.TilesX, layerCount,
            0);
        device.For(width, height, distKernel);

        var renderKernel = new SdfRenderKernel(rwFill,
            bNodes, nodeCount, bFill, bStroke, bStrokeEn,
            bText, bTextR, bGlyphT, bGlyphS, bPolyP,
            bLayStart, bLayCount, bLayXform, bLayBlend, layerCount,
            width, height, zoom, offsetX, offsetY, aaWorld,
            fillEnabled, strokeEnabled, strokeWidth,
            fillColorFallback, strokeColorFallback, bgColor,
            bTileOffsets, bTileRanges, bins.TileSize, bins.TilesX, layerCount,
            0);
        device.For(width, height, renderKernel);

        // Output is allocated outside a using block and released after the copy-out at the end.
        var rwOut = device.AllocateReadWriteBuffer<uint>(width * height);
        device.For(width, height, new ClearColorKernel(rwOut, width, height, bgColor));

        // Effects: drop shadow and outer glow are composited under the shape, inner glow and inner
        // shadow over it.
        int safeEffect0LayBlend = layerCount > 0 ? layerBlendModes[0] : 0;
        if (effectCount > 0 && effects != null)
        {
            using var rwWork = device.AllocateReadWriteBuffer<float>(width * height);
            using var rwOut2 = device.AllocateReadWriteBuffer<float>(width * height);
            for (int ei = 0; ei < effectCount; ei++)
            {
                int o = ei * SceneLayout.EffectStride;
                float type = effects[o];
                if (type < 1.5f)
                {
                    device.For(width, height, new BuildInsideMaskKernel(rwWork, rwDist, width, height));
                    float offX = effects[o + 1];
                    float offY = effects[o + 2];
                    float blurPx = effects[o + 3];
                    float opacity = effects[o + 4];
                    uint colC = PackRgb(effects[o + 5], effects[o + 6], effects[o + 7]);
                    // For example, a blur of 4 world units at zoom 3 gives sigma 12 px and radius
                    // (int)(30 + 0.5) = 30. The radius is capped at 128 whatever the sigma.
                    float blurSigmaPx = blurPx * zoom;
                    // Rounded, never truncated, so adjacent sigmas land on adjacent radii.
                    int blurRadius = Math.Clamp((int)(blurSigmaPx * 2.5f + 0.5f), 0, 128);
                    float sigma = Math.Max(0.5f, blurSigmaPx);
                    if (blurRadius > 0)
                    {
                        device.For(width, height, new GaussianBlurKernel(rwOut2, rwWork, width, height, blurRadius, sigma, horizontal: true));
                        device.For(width, height, new GaussianBlurKernel(rwWork, rwOut2, width, height, blurRadius, sigma, horizontal: false));
                    }
                    int offsetXPx = OffsetPixels(offX, zoom);
                    int offsetYPx = OffsetPixels(offY, zoom);
                    device.For(width, height, new CompositeMaskedColorKernel(rwOut, rwWork, width, height, offsetXPx, offsetYPx, opacity, colC));
                }
                else if (type < 2.5f)
                {
                    device.For(width, height, new BuildInsideMaskKernel(rwWork, rwDist, width, height));
                    float size = effects[o + 1];
                    float opacity = effects[o + 2];
                    uint colG = PackRgb(effects[o + 3], effects[o + 4], effects[o + 5]);
                    float sizePx = size * zoom;
                    // The glow radius is 1.5 × the size in pixels, clamped to 128. For example,
                    // size 10 at zoom 2 is 20 px, which gives radius 30 and sigma 15.
                    int glowRadius = Math.Clamp((int)(sizePx * 1.5f + 0.5f), 0, 128);
                    float sigma = Math.Max(0.5f, sizePx * 0.75f);
                    if (glowRadius > 0)
                    {
                        device.For(width, height, new GaussianBlurKernel(rwOut2, rwWork, width, height, glowRadius, sigma, horizontal: true));
                        device.For(width, height, new GaussianBlurKernel(rwWork, rwOut2, width, height, glowRadius, sigma, horizontal: false));
                    }
                    // The un-blurred mask, so the glow is kept off the shape itself.
                    device.For(width, height, new BuildInsideMaskKernel(rwOut2, rwDist, width, height));
                    device.For(width, height, new CompositeOuterGlowKernel(rwOut, rwWork, rwOut2, width, height, opacity, colG));
                }
            }

            // The shape is composited after the under-effects and before the over-effects, in the
            // same order as the scoped path.
            device.For(width, height, new CompositeBaseShapeKernel(rwOut, rwFill, width, height, safeEffect0LayBlend));

            for (int ei = 0; ei < effectCount; ei++)
            {
                int o = ei * SceneLayout.EffectStride;
                float type = effects[o];
                if (type >= 2.5f && type < 3.5f)
                {
                    uint colI = PackRgb(effects[o + 3], effects[o + 4], effects[o + 5]);
                    device.For(width, height, new CompositeInnerGlowKernel(rwOut, rwDist, width, height,
                        effects[o + 1], effects[o + 2], zoom, colI));
                }
                else if (type >= 3.5f && type < 4.5f)
                {
                    float i_offX = effects[o + 1];
                    float i_offY = effects[o + 2];
                    float i_blurPx = effects[o + 3];
                    float i_opacity = effects[o + 4];
                    uint i_colC = PackRgb(effects[o + 5], effects[o + 6], effects[o + 7]);
                    device.For(width, height, new BuildInsideMaskKernel(rwWork, rwDist, width, height));
                    float i_blurSigmaPx = i_blurPx * zoom;
                    int i_blurRadius = Math.Clamp((int)(i_blurSigmaPx * 2.5f + 0.5f), 0, 128);
                    float i_sigma = Math.Max(0.5f, i_blurSigmaPx);
                    if (i_blurRadius > 0)
                    {
                        device.For(width, height, new GaussianBlurKernel(rwOut2, rwWork, width, height, i_blurRadius, i_sigma, horizontal: true));
                        device.For(width, height, new GaussianBlurKernel(rwWork, rwOut2, width, height, i_blurRadius, i_sigma, horizontal: false));
                    }
                    device.For(width, height, new BuildInsideMaskKernel(rwOut2, rwDist, width, height));
                    device.For(width, height, new CompositeInnerShadowKernel(rwOut, rwWork, rwOut2, width, height,
                        OffsetPixels(i_offX, zoom), OffsetPixels(i_offY, zoom), i_opacity, i_colC));
                }
            }
        }
        else
        {
            device.For(width, height, new CompositeBaseShapeKernel(rwOut, rwFill, width, height, safeEffect0LayBlend));
        }

        // A fresh array is made on each call, and the whole GPU result is copied into it.
        var pixels = new uint[width * height];
        rwOut.CopyTo(pixels);
        rwOut.Dispose();
        return pixels;
    }

    static int[] FillOnes(int count)
    {
        // Zero or negative counts give an empty array.
        if (count <= 0) return Array.Empty<int>();
        var a = new int[count];
        for (int i = 0; i < count; i++) a[i] = 1;
        return a;
    }

    /// <summary>
    /// Packs components in [0,1] to the `0xAARRGGBB` form, alpha forced opaque.
    /// </summary>
    static uint PackRgb(float r, float g, float b)
    {
        // Each component is rounded to the nearest step and clamped. For example, r = 1, g = 0.5,
        // b = 0 gives 255, 128, 0, which packs to 0xFFFF8000.
        uint ur = (uint)Math.Clamp((int)(r * 255f + 0.5f), 0, 255);
        uint ug = (uint)Math.Clamp((int)(g * 255f + 0.5f), 0, 255);
        uint ub = (uint)Math.Clamp((int)(b * 255f + 0.5f), 0, 255);
        return 0xFF000000u | (ur << 16) | (ug << 8) | ub;
    }

    // The order recolor effects are generated in, whatever order the layer lists them.
    static readonly int[] RecolorOrder = { 6, 7, 13, 9, 8, 5, 12 };

    /// <summary>
    /// Record equality compares every field, so `key == _cacheKey` is false as soon as any one
    /// setting differs from the cached frame.
    /// </summary>
    readonly record struct FrameKey(
        int Width, int Height, float Zoom, float OffsetX, float OffsetY, float Aa,
        bool Fill, bool Stroke, float StrokeWidth,
        uint FillFallback, uint StrokeFallback, uint Background,
        EffectQuality Quality, bool FullResolutionEffects,
        int TileSize, int TilesX, int TilesY, int LayerCount, int FrameEpoch);
}
