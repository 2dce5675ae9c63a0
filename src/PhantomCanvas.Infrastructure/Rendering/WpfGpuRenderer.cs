using System;
using System.Linq;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Infrastructure.Services;
using GpuRenderer;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// GPU-backed <see cref="IRenderer"/> implementation mapping the C# Core domain model
/// onto ComputeShader SDF calculations and returning a raw <c>uint[]</c> BGRA buffer.
/// </summary>
public class WpfGpuRenderer : IRenderer, IDisposable
{
    private readonly ComputeSharpRenderer _gpuRenderer = new();
    private readonly GpuSceneCompiler _compiler = new();
    private readonly GpuSceneCuller _culler = new();

    /// <summary>
    /// Whether <see cref="PrepareCulledScene"/> drops records the viewport cannot
    /// reach. Exposed for tests and diagnostics; production always culls.
    /// </summary>
    internal bool CullingEnabled { get; set; } = true;

    /// <summary>
    /// Diagnostic: tile edge in pixels for the culling bins. Exposed so a soak
    /// can sweep it on real scenes; production uses the compile-time default.
    /// </summary>
    internal int TileSize { get; set; } = 16;

    /// <summary>
    /// Packed scene straight from the compiler, before culling -- for diagnostic
    /// harnesses only; production goes through <see cref="Render"/>.
    /// </summary>
    internal PackedScene PrepareScene(Document document) => _compiler.Prepare(document);

    /// <summary>Culled-record count from the last <see cref="PrepareCulledScene"/>.</summary>
    internal int LastCulledRecords => CullingEnabled ? _culler.LastCulledRecords : 0;

    /// <summary>Device-buffer allocations retained across renders (diagnostics).</summary>
    internal int RetainedAllocations => _gpuRenderer.RetainedAllocations;

    /// <summary>Diagnostics: (uploads, skippedUploads) since this renderer was created.</summary>
    internal (int Uploads, int SkippedUploads) UploadCounts => _gpuRenderer.UploadCounts;

    /// <summary>Diagnostics: host/GPU timing split of the LAST GPU render.</summary>
    internal GpuFrameTimings LastTimings => _gpuRenderer.LastTimings;

    /// <summary>Diagnostics: bin tile edge of the last culled pack (0 when culling is off).</summary>
    internal int LastTileSize => CullingEnabled ? _culler.LastTileSize : 0;

    /// <summary>Diagnostics: the last pack's tile bins (null when culling is off).</summary>
    internal TileBins? LastBins { get; private set; }

    /// <summary>
    /// Packed scene after compilation and culling, exactly as the kernel consumes
    /// it. Exposed for diagnostic harnesses that time kernel dispatch directly so
    /// host-side packaging can never be reported as GPU work.
    /// </summary>
    internal PackedScene PrepareCulledScene(Document document, Viewport viewport, RenderSettings settings)
    {
        var packed = PrepareScene(document);
        LastBins = null;
        if (CullingEnabled)
        {
            (packed, LastBins) = _culler.CullAndBin(
                packed, _compiler.Generation,
                viewport.Width, viewport.Height, viewport.Zoom, viewport.Offset.X, viewport.Offset.Y,
                settings.AntiAliasWidth, settings.StrokeEnabled ? settings.StrokeWidth : 0f, TileSize);
        }
        return packed;
    }

    /// <inheritdoc />
    public uint[] Render(Document document, Viewport viewport, RenderSettings settings)
    {
        return RenderCore(document, viewport, settings, null);
    }

    /// <inheritdoc />
    public void RenderInto(Document document, Viewport viewport, RenderSettings settings, uint[] destination)
    {
        RenderTarget.Validate(destination, viewport.Width, viewport.Height);
        var pixels = RenderCore(document, viewport, settings, destination);
        if (ReferenceEquals(pixels, destination))
        {
            return;
        }

        if (pixels.Length != destination.Length)
        {
            throw new InvalidOperationException("The GPU renderer returned a different frame size.");
        }

        pixels.CopyTo(destination, 0);
    }

    /// <summary>
    /// Packs and culls the scene once, then dispatches the packed kernel with
    /// <paramref name="destination"/> as the target when one is supplied.
    /// An empty scene is filled with the background colour without touching the GPU.
    /// </summary>
    private uint[] RenderCore(Document document, Viewport viewport, RenderSettings settings, uint[]? destination)
    {
        var packed = PrepareCulledScene(document, viewport, settings);
        if (packed.NodeCount == 0)
        {
            var empty = destination ?? new uint[viewport.Width * viewport.Height];
            var background = document.BackgroundColor.ToUInt32();
            Array.Fill(empty, background);
            return empty;
        }

        return _gpuRenderer.RenderPackedScoped(
            packed.Nodes,
            packed.NodeCount,
            packed.FillColors,
            packed.StrokeColors,
            packed.StrokeEnabled,
            packed.TextBuffer,
            packed.TextRanges,
            packed.GlyphTable,
            packed.GlyphSegments,
            packed.PolygonPoints,
            packed.LayerStarts,
            packed.LayerCounts,
            packed.LayerTransforms,
            packed.LayerBlendModes,
            document.Layers.Count,
            viewport.Width,
            viewport.Height,
            viewport.Zoom,
            viewport.Offset.X,
            viewport.Offset.Y,
            settings.AntiAliasWidth,
            settings.FillEnabled,
            settings.StrokeEnabled,
            settings.StrokeWidth,
            ColorRgba.White.ToUInt32(),
            ColorRgba.Black.ToUInt32(),
            document.BackgroundColor.ToUInt32(),
            packed.Effects,
            packed.EffectStarts,
            packed.EffectCounts,
            LastBins,
            destination,
            packed.LayerAuxStarts,
            settings.Quality == RenderQuality.Final
                ? EffectQuality.Final
                : EffectQuality.Interactive,
            packed.Textures);
    }

    /// <summary>Diagnostics: enables or disables the retained per-layer GPU cache.</summary>
    internal bool LayerCacheEnabled
    {
        get => _gpuRenderer.LayerCacheEnabled;
        set => _gpuRenderer.LayerCacheEnabled = value;
    }

    /// <summary>When true, heavy effects are computed at full resolution (pixel-exact).</summary>
    internal bool FullResolutionEffects
    {
        get => _gpuRenderer.FullResolutionEffects;
        set => _gpuRenderer.FullResolutionEffects = value;
    }

    /// <summary>Diagnostics: how the last render satisfied each layer (dispatch vs cache reuse).</summary>
    internal LayerReuse LastReuse => _gpuRenderer.LastReuse;

    /// <inheritdoc />
    public HitTestResult HitTest(Document document, Vec2 worldPoint)
    {
        return new WpfCpuRenderer().HitTest(document, worldPoint);
    }

    /// <summary>
    /// Releases the GPU renderer's resources.
    /// </summary>
    public void Dispose()
    {
        _gpuRenderer.Dispose();
    }
}
