using System.IO;
using System.Text.Json;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Rasterizes a vector document into its signed distance field: a whole
/// image, or an atlas with a JSON entry per layer. Sampling is exact (the
/// analytic SDF), so the field is as smooth as the shapes and needs no
/// supersampling.
/// </summary>
public sealed class SdfImageExportService(IAnimationService animation)
{
    private readonly IAnimationService _animation = animation;

    private const string SingleDecode = "distancePixels = (0.5 - value) * 2 * distanceRangePixels; negative inside";

    private const string MedianDecode =
        "value = median(r, g, b); distancePixels = (0.5 - value) * 2 * distanceRangePixels; negative inside";

    private const string MedianNote =
        "msdfgen-style: each channel holds the pseudo-distance to the nearest edge of its color, " +
        "colors change at sharp corners; filter bilinearly, then take the median";

    /// <summary>
    /// One layer's rectangle within the atlas. <c>WorldOrigin</c> is the world
    /// point of the entry's pixel (0, 0) — the layer's bounds, padded by the
    /// distance range — so atlas pixel (x, y) samples
    /// <c>WorldOrigin + (x, y) / PixelsPerUnit</c>.
    /// <c>LayerOriginPixel</c> is where layer-space (0, 0) falls in the entry
    /// (negative when the layer extends left or below its own origin), which is
    /// what the shader needs together with the layer's transform/rotation to
    /// reconstruct layer-local coordinates.
    /// </summary>
    public sealed record AtlasEntry(
        int Layer,
        string Name,
        Guid LayerId,
        int X,
        int Y,
        int Width,
        int Height,
        Vec2 WorldOrigin,
        Vec2 LayerOriginPixel);

    /// <param name="range">Normalized field range in pixels, mapped to gray 0..1 around 0.5.</param>
    public Task ExportAsync(
        Document document,
        string filePath,
        float range = 8f,
        bool sixteenBit = false,
        CancellationToken cancellationToken = default,
        bool multiChannel = false)
    {
        ArgumentNullException.ThrowIfNull(document);
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        if (!float.IsFinite(range) || range <= 0f || range > 1024f)
        {
            throw new ArgumentOutOfRangeException(nameof(range), "Range must be between 0 and 1024 pixels.");
        }

        Camera camera = document.RenderCamera;
        int width = (int)camera.Size.X;
        int height = (int)camera.Size.Y;
        if (width is < 1 or > 8192 || height is < 1 or > 8192)
        {
            throw new ArgumentOutOfRangeException(nameof(document), "The render camera must be between 1 and 8192 pixels.");
        }

        // Snapshot on the caller's thread: nothing below touches the live
        // document from a background thread.
        Document scene = ShownFrame(document);
        Viewport viewport = new() { Width = width, Height = height, Offset = camera.Position, Zoom = Math.Max(0.0001f, camera.Zoom) };
        return ExportThread.RunAsync(() => WriteAsync(filePath,
            () =>
            {
                float[] channels = multiChannel
                    ? SampleMultiChannel(scene, viewport, range, cancellationToken).Channels
                    : Sample(scene, viewport, cancellationToken);
                return (Encode(channels, width, height, range, sixteenBit, multiChannel),
                    Metadata(width, height, range, sixteenBit, multiChannel, viewport));
            }, cancellationToken));
    }

    /// <summary>
    /// Packs every layer into one atlas: each layer is rasterized over its own
    /// bounds (padded by the range, so the field fades out past the layer
    /// instead of clipping), and one JSON entry per layer maps the rectangle
    /// back to world space and to the layer's origin within it.
    /// </summary>
    public Task ExportAtlasAsync(
        Document document,
        string filePath,
        float pixelsPerUnit,
        float range = 8f,
        bool sixteenBit = false,
        int spacing = 1,
        CancellationToken cancellationToken = default,
        bool multiChannel = false)
    {
        ArgumentNullException.ThrowIfNull(document);
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        if (!float.IsFinite(range) || range <= 0f || range > 1024f)
        {
            throw new ArgumentOutOfRangeException(nameof(range), "Range must be between 0 and 1024 pixels.");
        }

        if (!float.IsFinite(pixelsPerUnit) || pixelsPerUnit < 0.0001f || pixelsPerUnit > 10_000f)
        {
            throw new ArgumentOutOfRangeException(nameof(pixelsPerUnit));
        }

        if (spacing is < 0 or > 256)
        {
            throw new ArgumentOutOfRangeException(nameof(spacing));
        }

        Document scene = ShownFrame(document);
        IReadOnlyList<AtlasEntry> entries = PlanAtlas(scene, pixelsPerUnit, range, spacing,
            out int width, out int height);
        if (entries.Count == 0)
        {
            throw new InvalidOperationException("No visible layer has shapes to export.");
        }

        return ExportThread.RunAsync(() => WriteAsync(filePath,
            () =>
            {
                float[] channels = multiChannel
                    ? SampleAtlasMultiChannel(scene, entries, pixelsPerUnit, range, width, height, cancellationToken)
                    : SampleAtlas(scene, entries, pixelsPerUnit, width, height, cancellationToken);
                return (Encode(channels, width, height, range, sixteenBit, multiChannel),
                    AtlasMetadata(width, height, range, sixteenBit, multiChannel, pixelsPerUnit, spacing, entries));
            }, cancellationToken));
    }

    /// <summary>Lays every layer out in one atlas, <paramref name="spacing"/> pixels apart.</summary>
    public static IReadOnlyList<AtlasEntry> PlanAtlas(
        Document scene, float pixelsPerUnit, float range, int spacing,
        out int width, out int height)
    {
        float fieldRange = MathF.Ceiling(range) + 1f;
        List<(int Index, Layer Layer, Vec2 Origin, int Width, int Height)> layers = [];
        for (int index = 0; index < scene.Layers.Count; index++)
        {
            Layer layer = scene.Layers[index];
            if (!layer.Visible)
            {
                continue;
            }

            Aabb? bounds = LayerBounds(layer);
            if (bounds is not Aabb b)
            {
                continue;
            }

            double pixelWidth = Math.Ceiling((double)(b.Max.X - b.Min.X) * pixelsPerUnit + 2 * fieldRange);
            double pixelHeight = Math.Ceiling((double)(b.Max.Y - b.Min.Y) * pixelsPerUnit + 2 * fieldRange);
            if (!(pixelWidth <= 8192) || !(pixelHeight <= 8192))
            {
                throw new InvalidOperationException(
                    $"Layer \"{layer.Name}\" needs {pixelWidth}×{pixelHeight} pixels at this scale; the limit is {8192}.");
            }

            Vec2 origin = new(b.Min.X - fieldRange / pixelsPerUnit, b.Min.Y - fieldRange / pixelsPerUnit);
            layers.Add((index, layer, origin, (int)pixelWidth, (int)pixelHeight));
        }

        width = height = 0;
        if (layers.Count == 0)
        {
            return [];
        }

        (int X, int Y)[] placed;
        try
        {
            placed = ShelfPacker.Pack(
                layers.Select(e => (e.Width, e.Height)).ToArray(),
                spacing, 8192, out width, out height);
        }
        catch (InvalidOperationException)
        {
            throw new InvalidOperationException($"The layers do not fit in a {8192}×{8192} atlas at this scale.");
        }

        return layers.Select((e, i) => new AtlasEntry(
            e.Index, e.Layer.Name, e.Layer.Id, placed[i].X, placed[i].Y, e.Width, e.Height, e.Origin,
            (e.Layer.Transform - e.Origin) * pixelsPerUnit)).ToArray();
    }

    /// <summary>
    /// The atlas field in world <c>distance * scale</c> units (so it encodes
    /// exactly like a whole-document export). Each entry's pixels take its own
    /// layer's field; colors, strokes and effects are ignored, like every
    /// shape export.
    /// </summary>
    public static float[] SampleAtlas(
        Document scene, IReadOnlyList<AtlasEntry> entries, float pixelsPerUnit,
        int width, int height, CancellationToken cancellationToken = default)
    {
        float[] result = new float[width * height];
        Array.Fill(result, float.PositiveInfinity);
        foreach (AtlasEntry entry in entries)
        {
            // Each entry only fills its own rectangle; the atlas is otherwise empty.
            Layer layer = scene.Layers[entry.Layer];
            Parallel.For(0, entry.Height, new ParallelOptions { CancellationToken = cancellationToken }, row =>
            {
                for (int column = 0; column < entry.Width; column++)
                {
                    result[(entry.Y + row) * width + entry.X + column] =
                        EntryDistance(layer, entry, pixelsPerUnit, column, row);
                }
            });
        }

        return result;
    }

    /// <summary>
    /// The atlas as a three-channel median field, generated over each entry's
    /// own rectangle and copied into place.
    /// </summary>
    public static float[] SampleAtlasMultiChannel(
        Document scene, IReadOnlyList<AtlasEntry> entries, float pixelsPerUnit, float range,
        int width, int height, CancellationToken cancellationToken = default)
    {
        float[] channels = new float[width * height * 3];
        Array.Fill(channels, float.PositiveInfinity);
        foreach (AtlasEntry entry in entries)
        {
            Layer layer = scene.Layers[entry.Layer];
            MsdfGenerator.Result generated = MsdfGenerator.Generate(
                (column, row) => EntryDistance(layer, entry, pixelsPerUnit, column, row),
                entry.Width, entry.Height, range, cancellationToken);
            for (int row = 0; row < entry.Height; row++)
            {
                Array.Copy(generated.Channels, row * entry.Width * 3,
                    channels, ((entry.Y + row) * width + entry.X) * 3, entry.Width * 3);
            }
        }

        return channels;
    }

    /// <summary>
    /// One atlas pixel's distance: the pixel mapped back to world space, then
    /// into its layer's own space, scaled to atlas pixels.
    /// </summary>
    private static float EntryDistance(Layer layer, AtlasEntry entry, float pixelsPerUnit, double column, double row)
    {
        Vec2 world = new(
            entry.WorldOrigin.X + (float)column / pixelsPerUnit,
            entry.WorldOrigin.Y + (float)row / pixelsPerUnit);
        return SdfCompositor.Evaluate(layer.Nodes, ToLayer(layer, world)) is { HasShape: true } sample
            ? sample.Distance * pixelsPerUnit
            : float.PositiveInfinity;
    }

    private static Aabb? LayerBounds(Layer layer)
    {
        Aabb? bounds = null;
        float pad = 0f;
        foreach (SdfNode node in layer.Nodes)
        {
            if (!node.Visible)
            {
                continue;
            }

            Aabb b = node.GetBounds();
            bounds = bounds is Aabb u ? Aabb.Union(u, b) : b;
            pad = MathF.Max(pad, node.Smoothing * 0.25f);
        }

        return bounds is not Aabb a
            ? null
            : new Aabb(a.Min.X - pad, a.Min.Y - pad, a.Max.X + pad, a.Max.Y + pad).Transformed(layer.Transform, layer.Rotation);
    }

    private Document ShownFrame(Document document) =>
        !document.Timeline.IsPreviewing || document.Timeline.Tracks.Count == 0
            ? PersistenceService.CreateSnapshot(document)
            : _animation.Evaluate(document, document.Timeline.CurrentTime);

    private static async Task WriteAsync(
        string filePath, Func<(BitmapSource Image, object Metadata)> build, CancellationToken cancellationToken)
    {
        (BitmapSource bitmap, object metadata) = build();
        byte[] json = JsonSerializer.SerializeToUtf8Bytes(metadata, MetadataJson);
        cancellationToken.ThrowIfCancellationRequested();
        // Validate the whole write: both files or neither.
        AtomicFile.EnsureReplaceable([filePath, MetadataPath(filePath)]);
        await AtomicFile.WriteAsync(filePath, stream =>
        {
            PngBitmapEncoder encoder = new();
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            encoder.Save(stream);
            return Task.CompletedTask;
        });
        await AtomicFile.WriteAsync(MetadataPath(filePath), stream =>
            stream.WriteAsync(json, cancellationToken).AsTask());
    }

    /// <summary>Per-pixel distances in world * scale units, row-major.</summary>
    public static float[] Sample(Document scene, Viewport viewport, CancellationToken cancellationToken = default)
    {
        int width = viewport.Width;
        int height = viewport.Height;
        Layer[] layers = ShapeLayers(scene);
        float[] distances = new float[width * height];
        Parallel.For(0, height, new ParallelOptions { CancellationToken = cancellationToken }, y =>
        {
            for (int x = 0; x < width; x++)
            {
                distances[(y * width) + x] = ScreenDistance(layers, viewport, x, y);
            }
        });
        return distances;
    }

    /// <summary>The three-channel median field at the camera.</summary>
    public static MsdfGenerator.Result SampleMultiChannel(
        Document scene, Viewport viewport, float range, CancellationToken cancellationToken = default)
    {
        Layer[] layers = ShapeLayers(scene);
        return MsdfGenerator.Generate(
            (x, y) => ScreenDistance(layers, viewport, x, y),
            viewport.Width, viewport.Height, range, cancellationToken);
    }

    private static Layer[] ShapeLayers(Document scene) =>
        [.. scene.Layers.Where(l => l.Visible && l.Nodes.Any(n => n.Visible))];

    /// <summary>
    /// The smallest screen-pixel distance across the layers, in world * scale
    /// units — each sampled through its own inverse transform. The field's
    /// distances are in its layer's units, so the camera zoom is folded in at
    /// the end.
    /// </summary>
    private static float ScreenDistance(Layer[] layers, Viewport viewport, double x, double y)
    {
        Vec2 world = viewport.ScreenToWorld(new Vec2((float)x, (float)y));
        float distance = float.PositiveInfinity;
        foreach (Layer layer in layers)
        {
            SdfSample sample = SdfCompositor.Evaluate(layer.Nodes, ToLayer(layer, world));
            if (sample.HasShape && sample.Distance < distance)
            {
                distance = sample.Distance;
            }
        }

        return distance * viewport.Zoom;
    }

    /// <summary>
    /// The renderer's encoding: 0.5 on the edge, saturating one range away,
    /// so the image carries only sign and display band.
    /// </summary>
    public static float Encode(float distance, float range) =>
        float.IsPositiveInfinity(distance) ? 0f : Math.Clamp(0.5f - (distance / (2f * range)), 0f, 1f);

    /// <summary>
    /// Grayscale for the single field; for the MSDF, RGB with one channel per
    /// edge color.
    /// </summary>
    private static BitmapSource Encode(float[] distances, int width, int height, float range, bool sixteenBit, bool multiChannel)
    {
        int channels = multiChannel ? 3 : 1;
        BitmapSource result;
        if (sixteenBit)
        {
            ushort[] pixels = new ushort[distances.Length];
            for (int i = 0; i < pixels.Length; i++)
            {
                pixels[i] = (ushort)MathF.Round(Encode(distances[i], range) * 65535f);
            }

            result = BitmapSource.Create(
                width, height, 96, 96, multiChannel ? PixelFormats.Rgb48 : PixelFormats.Gray16, null, pixels, width * channels * 2);
        }
        else
        {
            byte[] pixels = new byte[distances.Length];
            for (int i = 0; i < pixels.Length; i++)
            {
                pixels[i] = (byte)MathF.Round(Encode(distances[i], range) * 255f);
            }

            result = BitmapSource.Create(
                width, height, 96, 96, multiChannel ? PixelFormats.Rgb24 : PixelFormats.Gray8, null, pixels, width * channels);
        }

        result.Freeze();
        return result;
    }

    /// <summary>PNG path with its extension swapped for the metadata JSON.</summary>
    public static string MetadataPath(string imagePath)
    {
        // "name.sdf.png" -> "name.sdf.json", so it travels with the image.
        string path = Path.ChangeExtension(imagePath, null);
        if (path.EndsWith(".msdf", StringComparison.OrdinalIgnoreCase))
        {
            path = path[..^5];
        }
        else if (path.EndsWith(".sdf", StringComparison.OrdinalIgnoreCase))
        {
            path = path[..^4];
        }

        return path + ".sdf.json";
    }

    /// <summary>Inverse of the renderer's forward transform, so layer geometry lands where it renders.</summary>
    private static Vec2 ToLayer(Layer layer, Vec2 world)
    {
        Vec2 offset = world - layer.Transform;
        if (MathF.Abs(layer.Rotation) <= 0.001f)
        {
            return offset;
        }

        float radians = -layer.Rotation * MathF.PI / 180f;
        float cos = MathF.Cos(radians), sin = MathF.Sin(radians);
        return new Vec2(offset.X * cos - offset.Y * sin, offset.X * sin + offset.Y * cos);
    }

    private static object Metadata(int width, int height, float range, bool sixteenBit, bool multiChannel, Viewport viewport) => new
    {
        format = multiChannel ? "multi-channel-signed-distance" : "signed-distance",
        width, height,
        channels = multiChannel ? 3 : 1,
        bitsPerChannel = sixteenBit ? 16 : 8,
        neutral = 0.5,
        inside = true,
        distanceRangePixels = range,
        decode = multiChannel ? MedianDecode : SingleDecode,
        note = multiChannel ? MedianNote : null,
        worldUnitsPerPixel = 1d / viewport.Zoom,
        worldOrigin = new { x = viewport.Offset.X, y = viewport.Offset.Y },
        frame = "pixel (x, y) samples screen point (x, y), as the canvas renderers do",
        geometry = "shape geometry of visible layers combined by union; colors, strokes and effects are ignored",
        outside = "pixels with no shape in any layer are 0",
    };

    private static object AtlasMetadata(int width, int height, float range, bool sixteenBit, bool multiChannel,
        float pixelsPerUnit, int spacing, IReadOnlyList<AtlasEntry> entries) => new
    {
        format = multiChannel ? "multi-channel-signed-distance-atlas" : "signed-distance-atlas",
        width, height,
        channels = multiChannel ? 3 : 1,
        bitsPerChannel = sixteenBit ? 16 : 8,
        neutral = 0.5,
        inside = true,
        distanceRangePixels = range,
        decode = multiChannel ? MedianDecode : SingleDecode,
        note = multiChannel ? MedianNote : null,
        worldUnitsPerPixel = 1d / pixelsPerUnit,
        spacing,
        worldMapping = "atlas pixel (x, y) inside an entry samples worldOrigin + (x - entry.x, y - entry.y) * worldUnitsPerPixel",
        geometry = "one entry per visible layer with shapes; its shape geometry as the canvas combines it; colors, strokes and effects are ignored",
        outside = "pixels outside every entry, and with no shape, are 0",
        entries = entries.Select(e => new
        {
            e.Name,
            layerId = e.LayerId,
            e.X,
            e.Y,
            e.Width,
            e.Height,
            worldOrigin = new { x = e.WorldOrigin.X, y = e.WorldOrigin.Y },
            layerOriginPixel = new { x = e.LayerOriginPixel.X, y = e.LayerOriginPixel.Y },
        }).ToArray(),
    };

    private static readonly JsonSerializerOptions MetadataJson = new()
    {
        WriteIndented = true,
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull,
    };
}
