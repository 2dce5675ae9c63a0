/*
 * Exports a document's timeline as an animated GIF, a JPEG-frame AVI, an H.264 MP4, numbered PNG
 * frames, a single PNG still, or a deduplicated sprite sheet with JSON metadata. Each public
 * method validates its arguments on the calling thread, copies the document with
 * CreateExportSnapshot, plans frame times with FramePlan, and then queues the file-writing work
 * through RunOnExportThreadAsync, which hands a renderer to that work. RenderPixels evaluates the
 * animation at each planned time into one reused pixel buffer, and RenderFrames copies that buffer
 * into one reused WriteableBitmap for the image encoders. Both buffers are overwritten on every
 * frame, so each callback must consume its frame before returning. Output is written through
 * AtomicFile helpers, and metadata files are written after the images they describe.
 */
using System.IO;
using System.Text.Json;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Renders a timeline to an animated GIF, AVI, H.264 MP4, PNG sequence or
/// sprite sheet by sampling <see cref="IAnimationService"/> at regular frame
/// intervals and rendering every frame through an <see cref="IRenderingService"/>.
/// </summary>
public class AnimationExportService : IAnimationExportService
{
    /// <summary>
    /// Called through ExportThread.RunAsync to obtain a renderer; the second constructor wraps one
    /// fixed instance in a lambda.
    /// </summary>
    private readonly Func<IRenderingService> _createRenderer;
    /// <summary>
    /// Set to true only by the factory constructor; the other constructor leaves it false. It is
    /// passed to ExportThread.RunAsync together with the factory.
    /// </summary>
    private readonly bool _ownsRenderers;
    private readonly IAnimationService _animationService;
    /// <summary>
    /// Gap in pixels added around each sprite, used in the area budget, by ShelfPacker, and in the
    /// sprite metadata.
    /// </summary>
    public const int SpriteSpacing = 2;
    /// <summary>
    /// Caps each export dimension in ValidateSize and also sets the sprite sheet area budget of
    /// 8192 × 8192 pixels.
    /// </summary>
    private const int MaxSheetSize = 8192;
    private static readonly JsonSerializerOptions MetadataJson = new()
    {
        WriteIndented = true,
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase
    };

    public AnimationExportService(Func<IRenderingService> createRenderer, IAnimationService animationService)
    {
        _createRenderer = createRenderer ?? throw new ArgumentNullException(nameof(createRenderer));
        _ownsRenderers = true;
        _animationService = animationService;
    }

    /// <summary>A supplied renderer cannot be recreated, so it must be used on its own export thread.</summary>
    public AnimationExportService(IRenderingService renderingService, IAnimationService animationService)
    {
        ArgumentNullException.ThrowIfNull(renderingService);
        // Every call returns the same instance, so all exports made by this service share one
        // renderer.
        _createRenderer = () => renderingService;
        _animationService = animationService;
    }

    public Task ExportGifAsync(Document document,
        string filePath,
        int width,
        int height,
        int fps,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default)
    {
        ValidateExport(document, width, height, fps);
        cancellationToken.ThrowIfCancellationRequested();

        // Frames are rendered against a SNAPSHOT: the export must not depend
        // on (or move) the live editor's playhead.
        var snapshot = CreateExportSnapshot(document);
        // GIF stores its frame delay in hundredths of a second, and browser engines
        // conventionally clamp smaller values. This remains a minimum, not an upper
        // limit on export fidelity.
        int delayCs = Math.Max(2, (int)Math.Round(100.0 / fps));
        // Frame times follow the rounded GIF delay rather than fps. At 30 fps, 100 / 30 rounds to
        // 3, so the step is 0.03 s and a 1 s timeline gets ceil(33.33 − 0.0001) = 34 frames, the
        // last at 0.99 s.
        var frames = FramePlan.Create(snapshot.Timeline.Duration, delayCs / 100f);
        // Read on the calling thread so that the worker only touches the snapshot.
        bool loop = snapshot.Timeline.Loop;

        return RunOnExportThreadAsync(renderer => AtomicFile.WriteAsync(filePath, stream =>
        {
            using var gif = new GifAnimationWriter(stream, (ushort)delayCs, loop: loop);

            // gif.AddFrame receives the shared WriteableBitmap, which the next frame overwrites.
            RenderFrames(renderer, snapshot, width, height, frames, gif.AddFrame, progress, cancellationToken);

            // Reached only after every frame has been added; a cancellation thrown by RenderFrames
            // skips it and propagates out of AtomicFile.WriteAsync.
            gif.Finish();
            return Task.CompletedTask;
        }));
    }

    public Task ExportVideoAsync(Document document,
        string filePath,
        int width,
        int height,
        int fps,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default)
    {
        ValidateExport(document, width, height, fps);
        cancellationToken.ThrowIfCancellationRequested();

        var snapshot = CreateExportSnapshot(document);
        // For example, 2.5 s at 24 fps gives ceil(60 − 0.0001) = 60 frames at times 0, 1/24, …
        // 59/24.
        var frames = FramePlan.ForRate(snapshot.Timeline.Duration, fps);

        return RunOnExportThreadAsync(renderer => AtomicFile.WriteAsync(filePath, stream =>
        {
            // JPEG frames are well handled by Media Foundation and avoid the
            // considerable cost of lossless PNG compression for every frame.
            using var avi = new AviWriter(stream, width, height, fps, true);
            // A single MemoryStream serves every frame. SetLength(0) empties it before each
            // encode, and GetBuffer exposes its internal array, which can be longer than the data,
            // so only the first Length bytes are passed on.
            using var jpeg = new MemoryStream();

            RenderFrames(renderer, snapshot, width, height, frames, bitmap =>
            {
                var encoder = new JpegBitmapEncoder
                {
                    QualityLevel = 90
                };
                encoder.Frames.Add(BitmapFrame.Create(bitmap));
                jpeg.SetLength(0);
                encoder.Save(jpeg);
                // The span points into the reused stream buffer, which the next frame's encode
                // overwrites.
                avi.AddFrame(jpeg.GetBuffer().AsSpan(0, (int)jpeg.Length));
            }, progress, cancellationToken);
            return Task.CompletedTask;
        }));
    }

    public Task ExportMp4Async(Document document, string filePath, int width, int height, int fps,
        IProgress<float>? progress = null, CancellationToken cancellationToken = default)
    {
        ValidateExport(document, width, height, fps);
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        cancellationToken.ThrowIfCancellationRequested();
        var snapshot = CreateExportSnapshot(document);
        var frames = FramePlan.ForRate(snapshot.Timeline.Duration, fps);

        return RunOnExportThreadAsync(renderer =>
        {
            // MediaFoundation chooses the MP4 container from its ".mp4" extension,
            // so the temporary file keeps that name (and is still swapped in
            // atomically by AtomicFile.WriteToPath).
            AtomicFile.WriteToPath(filePath, ".mp4", temporary =>
            {
                using var mp4 = new H264Mp4Writer(temporary, width, height, fps);
                // RenderPixels is used instead of RenderFrames because this writer takes the raw
                // BGRA buffer, so no WriteableBitmap copy is made.
                RenderPixels(renderer, snapshot, width, height, frames, pixels =>
                {
                    mp4.WriteFrame(pixels);
                }, progress, cancellationToken);
                // RenderPixels checks cancellation only before each render, so a cancel that
                // arrives during the last frame is caught here, before Finish runs.
                cancellationToken.ThrowIfCancellationRequested();
                mp4.Finish();
            });
            return Task.CompletedTask;
        });
    }

    public Task ExportPngSequenceAsync(Document document, string filePath, int width, int height, int fps,
        IProgress<float>? progress = null, CancellationToken cancellationToken = default)
    {
        ValidateExport(document, width, height, fps);
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        cancellationToken.ThrowIfCancellationRequested();

        var snapshot = CreateExportSnapshot(document);
        // Resolves the directory, stem and digit count on the calling thread, so a path without a
        // file name throws an ArgumentException before any work is queued.
        var sequence = PngSequence.Create(filePath, snapshot.Timeline.Duration, fps);

        return RunOnExportThreadAsync(renderer =>
        {
            // Frames stream through one shared bitmap into PNG files inside a
            // hidden staging directory, so a failed or cancelled export never
            // reaches a consumer as an incomplete numbered run.
            string staging = Path.Combine(sequence.Directory, $".{sequence.Stem}.{Guid.NewGuid():N}.tmp");
            Directory.CreateDirectory(staging);
            try
            {
                // The index is incremented in callback order, which is frame order because
                // RenderPixels renders sequentially.
                int index = 0;
                RenderFrames(renderer, snapshot, width, height, sequence.Frames, bitmap =>
                {
                    var png = new PngBitmapEncoder();
                    png.Frames.Add(BitmapFrame.Create(bitmap));
                    // CreateNew throws if the name already exists, which inside a fresh staging
                    // directory can only happen for a repeated index.
                    using var frame = new FileStream(Path.Combine(staging, sequence.FileName(index++)),
                        FileMode.CreateNew, FileAccess.Write, FileShare.None);
                    png.Save(frame);
                    // Flushing to disk before publishing means the moved file already holds its
                    // complete contents.
                    frame.Flush(flushToDisk: true);
                }, progress, cancellationToken);

                // The metadata file is the synchronization point for watchers, so
                // it is written last, after every frame. Nothing is
                // overwritten until all destination names are known to be free of
                // read-only files.
                AtomicFile.EnsureReplaceable(Enumerable.Range(0, sequence.Frames.Count)
                    .Select(i => Path.Combine(sequence.Directory, sequence.FileName(i)))
                    .Append(sequence.MetadataPath));
                // Frames are published in index order. If a publish throws partway through, the
                // finally block still removes the staging directory and the metadata file is never
                // written.
                for (int i = 0; i < sequence.Frames.Count; i++)
                {
                    AtomicFile.Publish(Path.Combine(staging, sequence.FileName(i)),
                        Path.Combine(sequence.Directory, sequence.FileName(i)));
                }
                AtomicFile.Write(sequence.MetadataPath,
                    stream => JsonSerializer.Serialize(stream, sequence.Metadata(width, height), MetadataJson));
            }
            finally
            {
                // Runs after success as well, removing the staging directory and anything left in
                // it.
                if (Directory.Exists(staging)) Directory.Delete(staging, recursive: true);
            }
            return Task.CompletedTask;
        });
    }

    public Task ExportPngAsync(Document document, string filePath, int width, int height,
        CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(document);
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        ValidateSize(width, height);
        cancellationToken.ThrowIfCancellationRequested();

        // While an animated timeline is being previewed, the still is sampled
        // at the playhead; otherwise the document is rendered as it is.
        bool animate = document.Timeline.IsPreviewing && document.Timeline.Tracks.Count > 0;
        float still = document.Timeline.CurrentTime;
        // The live document keeps mutating while the worker frames it; every
        // render must see one coherent state, never a half-applied stroke.
        var source = CreateExportSnapshot(document);
        // Evaluation happens on the calling thread before the work is queued, so the worker
        // renders a fixed scene.
        Document scene = animate ? _animationService.Evaluate(source, still) : source;

        return RunOnExportThreadAsync(renderer => AtomicFile.WriteAsync(filePath, stream =>
        {
            cancellationToken.ThrowIfCancellationRequested();
            // Not zeroed before rendering; width × height is at most 32 Mi by ValidateSize.
            uint[] pixels = GC.AllocateUninitializedArray<uint>(width * height);
            renderer.RenderDocumentInto(scene, width, height, pixels);
            // Stride is width × 4 because Bgra32 uses four bytes per pixel.
            var bitmap = BitmapSource.Create(width, height, 96, 96,
                PixelFormats.Bgra32, null, pixels, width * 4);
            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            encoder.Save(stream);
            return Task.CompletedTask;
        }));
    }

    /// Renders the document frame by frame, handing each completed bitmap to
    /// <paramref name="writeFrame"/> before the next render begins.
    private void RenderFrames(IRenderingService renderer,
        Document snapshot,
        int width,
        int height,
        FramePlan frames,
        Action<BitmapSource> writeFrame,
        IProgress<float>? progress,
        CancellationToken cancellationToken)
    {
        // One bitmap is allocated for the whole export and handed to writeFrame on every frame.
        var bitmap = new WriteableBitmap(width, height, 96, 96, PixelFormats.Bgra32, null);
        var rect = new Int32Rect(0, 0, width, height);
        RenderPixels(renderer, snapshot, width, height, frames, pixels =>
        {
            // Copies the entire buffer, using a stride of width × 4 and no offset.
            bitmap.WritePixels(rect, pixels, width * 4, 0);
            writeFrame(bitmap);
        }, progress, cancellationToken);
    }

    private void RenderPixels(IRenderingService renderer,
        Document snapshot,
        int width,
        int height,
        FramePlan frames,
        Action<uint[]> writeFrame,
        IProgress<float>? progress,
        CancellationToken cancellationToken)
    {
        // Allocated once and overwritten on every frame, so writeFrame must finish with it before
        // the loop continues.
        uint[] pixels = GC.AllocateUninitializedArray<uint>(width * height);

        for (int i = 0; i < frames.Count; i++)
        {
            cancellationToken.ThrowIfCancellationRequested();
            float t = frames.TimeAt(i);
            // Each frame is evaluated from the unchanged snapshot, so frames never depend on one
            // another.
            var scene = _animationService.Evaluate(snapshot, t);
            renderer.RenderDocumentInto(scene, width, height, pixels);
            writeFrame(pixels);
            // Progress reaches exactly 1 on the last frame; with 60 frames it reports 1/60, 2/60 …
            // 60/60.
            progress?.Report((float)(i + 1) / frames.Count);
        }
    }

    /// Runs the export work on the export thread with its renderer.
    private Task RunOnExportThreadAsync(Func<IRenderingService, Task> work)
        => ExportThread.RunAsync(_createRenderer, _ownsRenderers, work);

    /// <summary>
    /// The document state an export should reproduce: the render camera is the
    /// export viewport's camera, and no exported animation is still playing.
    /// </summary>
    private static Document CreateExportSnapshot(Document document)
    {
        var snapshot = PersistenceService.CreateSnapshot(document);
        // Copies the render camera into the viewport fields, so renders and the sprite sheet
        // Viewport use the camera's framing rather than the editor view.
        snapshot.ViewportOffset = snapshot.RenderCamera.Position;
        snapshot.ViewportZoom = snapshot.RenderCamera.Zoom;
        // Changes only the copy; the live document's playback state is left untouched.
        snapshot.Timeline.IsPlaying = false;
        return snapshot;
    }

    private static void ValidateExport(Document document, int width, int height, int fps)
    {
        ArgumentNullException.ThrowIfNull(document);
        ValidateSize(width, height);
        if (fps is < 1 or > 60)
            throw new ArgumentOutOfRangeException(nameof(fps), "Frame rate must be between 1 and 60.");
        // IsFinite rejects NaN and infinity. The 36,000-frame cap allows up to 600 s at 60 fps or
        // 1,500 s at 24 fps; GIF plans its frames from the rounded delay, so its actual count can
        // differ from duration × fps.
        if (!float.IsFinite(document.Timeline.Duration) ||
            document.Timeline.Duration <= 0 || document.Timeline.Duration * fps > 36000)
            throw new ArgumentOutOfRangeException(nameof(document),
                "Export duration must be positive and contain at most 36,000 frames.");
    }

    private static void ValidateSize(int width, int height)
    {
        // The limit is 32 × 1024 × 1024 = 33,554,432 pixels, so 8192 × 4096 passes while 8192 ×
        // 8192 fails even though each side is allowed.
        if (width < 1 || height < 1 || width > MaxSheetSize || height > MaxSheetSize ||
            (long)width * height > 32L * 1024 * 1024)
            throw new ArgumentOutOfRangeException(nameof(width),
                "Export dimensions must be between 1 and 8192 pixels and at most 32 megapixels.");
    }

    /// One distinct frame image, cropped when trimming; frames with identical
    /// pixels share the same sprite.
    private sealed class Sprite
    {
        /// <summary>
        /// Position of the crop's top-left corner inside the full frame; it is 0 when trimming is
        /// off.
        /// </summary>
        public required int OffsetX { get; init; }
        public required int OffsetY { get; init; }
        public required int Width { get; init; }
        public required int Height { get; init; }
        public required uint[] Pixels { get; init; }

        /// <summary>
        /// Offsets and size are hashed along with the pixels, so identical pixels at different
        /// positions become separate sprites. Hash collisions are resolved by SameAs.
        /// </summary>
        public int Hash()
        {
            var code = new HashCode();
            code.Add(OffsetX);
            code.Add(OffsetY);
            code.Add(Width);
            code.Add(Height);
            code.AddBytes(System.Runtime.InteropServices.MemoryMarshal.AsBytes(Pixels.AsSpan()));
            return code.ToHashCode();
        }

        /// <summary>
        /// Full comparison, used after a hash match to confirm that two sprites really are
        /// identical.
        /// </summary>
        public bool SameAs(Sprite other) => OffsetX == other.OffsetX && OffsetY == other.OffsetY
            && Width == other.Width && Height == other.Height
            && Pixels.AsSpan().SequenceEqual(other.Pixels);
    }

    /// Writes a sprite sheet and its JSON metadata.
    public Task ExportSpriteSheetAsync(Document document, string filePath, int width, int height, int fps,
        bool trim, IProgress<float>? progress = null, CancellationToken cancellationToken = default)
    {
        ValidateExport(document, width, height, fps);
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        cancellationToken.ThrowIfCancellationRequested();

        var snapshot = CreateExportSnapshot(document);
        var frames = FramePlan.ForRate(snapshot.Timeline.Duration, fps);
        // Resolved on the calling thread; only the file name part is recorded in the metadata.
        string imagePath = Path.GetFullPath(filePath);
        // Built from the camera values that CreateExportSnapshot copied, and used for the pivot
        // and the source fields in the metadata.
        var viewport = new Viewport { Width = width, Height = height, Offset = snapshot.ViewportOffset, Zoom = snapshot.ViewportZoom };

        return RunOnExportThreadAsync(renderer =>
        {
            var sprites = new List<Sprite>();
            // Maps a hash to the indices of all distinct sprites that share it.
            var byHash = new Dictionary<int, List<int>>();
            // For each frame, the index of the sprite that draws it.
            var frameSprite = new int[frames.Count];
            // Sum of padded areas of the distinct sprites, checked before packing. With 512 × 512
            // sprites each costs 514², so 254 of them fit (67,105,784) and the 255th throws.
            long area = 0;
            // Reused for every render; Crop always copies out of it, so stored sprites do not
            // change afterwards.
            uint[] full = GC.AllocateUninitializedArray<uint>(width * height);

            for (int f = 0; f < frames.Count; f++)
            {
                cancellationToken.ThrowIfCancellationRequested();
                var scene = _animationService.Evaluate(snapshot, frames.TimeAt(f));
                renderer.RenderDocumentInto(scene, width, height, full);

                var sprite = Crop(full, width, height, trim);
                int hash = sprite.Hash();
                if (!byHash.TryGetValue(hash, out var candidates))
                    byHash[hash] = candidates = new List<int>();

                // Linear search, limited to sprites that share this hash.
                int existing = candidates.FindIndex(c => sprites[c].SameAs(sprite));
                if (existing >= 0)
                    frameSprite[f] = candidates[existing];
                else
                {
                    area += (long)(sprite.Width + SpriteSpacing) * (sprite.Height + SpriteSpacing);
                    if (area > (long)MaxSheetSize * MaxSheetSize)
                        throw new InvalidOperationException(
                            $"The frames do not fit in a {MaxSheetSize}×{MaxSheetSize} sprite sheet. Lower the frame rate or the render camera size, or turn on trimming.");
                    frameSprite[f] = sprites.Count;
                    candidates.Add(sprites.Count);
                    sprites.Add(sprite);
                }
                // Rendering accounts for the first 90 % of progress; packing and writing fill the
                // rest, up to the final report of 1.
                progress?.Report(0.9f * (f + 1) / frames.Count);
            }

            var sizes = sprites.Select(s => (s.Width, s.Height)).ToArray();
            // Returns an (x, y) position for each sprite along with the sheet size.
            var placed = ShelfPacker.Pack(sizes, SpriteSpacing, MaxSheetSize, out int sheetWidth, out int sheetHeight);
            cancellationToken.ThrowIfCancellationRequested();

            // When every frame is empty and trimmed, all sprites have zero size; Math.Max gives a
            // 1 × 1 sheet, and zero-height sprites copy no rows.
            var sheet = new uint[Math.Max(1, sheetWidth) * Math.Max(1, sheetHeight)];
            for (int s = 0; s < sprites.Count; s++)
                for (int y = 0; y < sprites[s].Height; y++)
                    Array.Copy(sprites[s].Pixels, y * sprites[s].Width,
                        sheet, (placed[s].Item2 + y) * sheetWidth + placed[s].Item1, sprites[s].Width);

            // Screen position of the world origin in full-frame pixels, which serves as the
            // sheet's pivot.
            var pivot = viewport.WorldToScreen(new Vec2(0, 0));
            var metadata = SpriteMetadata(Path.GetFileName(imagePath), Math.Max(1, sheetWidth), Math.Max(1, sheetHeight),
                width, height, fps, frames, trim, viewport, pivot, frameSprite, sprites, placed);

            BitmapSource bitmap = BitmapSource.Create(Math.Max(1, sheetWidth), Math.Max(1, sheetHeight), 96, 96,
                PixelFormats.Bgra32, null, sheet, Math.Max(1, sheetWidth) * 4);
            cancellationToken.ThrowIfCancellationRequested();

            // Both destination names are checked before either file is written.
            AtomicFile.EnsureReplaceable(new[] { imagePath, SpriteMetadataPath(imagePath) });
            AtomicFile.Write(imagePath, s =>
            {
                var png = new PngBitmapEncoder();
                png.Frames.Add(BitmapFrame.Create(bitmap));
                png.Save(s);
            });
            // Written after the image, so the metadata never describes a sheet that has not yet
            // been written.
            AtomicFile.Write(SpriteMetadataPath(imagePath),
                s => JsonSerializer.Serialize(s, metadata, MetadataJson));
            progress?.Report(1f);
            return Task.CompletedTask;
        });
    }

    /// <summary>
    /// Path.ChangeExtension with null removes the extension, so "out/walk.png" becomes
    /// "out/walk.sprites.json".
    /// </summary>
    public static string SpriteMetadataPath(string imagePath)
        => Path.ChangeExtension(imagePath, null) + ".sprites.json";

    /// <summary>One frame's cropped pixels and where it belongs inside its frame.</summary>
    private static Sprite Crop(uint[] pixels, int width, int height, bool trim)
    {
        // Without trimming, the crop covers the whole frame starting at (0, 0).
        int left = 0, top = 0, right = width, bottom = height;
        if (trim)
        {
            // Bounds start inverted so that the first opaque row sets them through Min and Max.
            left = width; top = height; right = 0; bottom = 0;
            for (int y = 0; y < height; y++)
            {
                var row = pixels.AsSpan(y * width, width);
                int first = -1;
                for (int x = 0; x < width; x++)
                    if ((row[x] >> 24) != 0) { first = x; break; }
                if (first < 0) continue;
                // The backward scan always stops, because the pixel at first is known to be
                // non-transparent.
                int last = width - 1;
                while ((row[last] >> 24) == 0) last--;
                left = Math.Min(left, first);
                right = Math.Max(right, last + 1);
                top = Math.Min(top, y);
                // Rows are visited in increasing order, so the last non-empty row sets the bottom
                // edge.
                bottom = y + 1;
            }
            // An empty frame becomes a zero-size sprite.
            if (right <= left) return new Sprite { OffsetX = 0, OffsetY = 0, Width = 0, Height = 0, Pixels = [] };
        }

        // For example, in a 10 × 10 frame whose only opaque pixels are (3, 2) and (6, 5), the
        // bounds are left 3, right 7, top 2, bottom 6, giving a 4 × 4 sprite at offset (3, 2).
        int w = right - left, h = bottom - top;
        var crop = GC.AllocateUninitializedArray<uint>(w * h);
        for (int y = 0; y < h; y++)
            Array.Copy(pixels, (top + y) * width + left, crop, y * w, w);
        return new Sprite { OffsetX = left, OffsetY = top, Width = w, Height = h, Pixels = crop };
    }

    /// <summary>
    /// Sheet-level fields describe the whole export, and the sprites array has one entry per frame,
    /// not per distinct sprite.
    /// </summary>
    private static object SpriteMetadata(string image, int sheetWidth, int sheetHeight, int width, int height, int fps,
        FramePlan frames, bool trim, Viewport viewport, Vec2 pivot, int[] frameSprite, List<Sprite> sprites, ValueTuple<int, int>[] placed)
        => new
        {
            format = "sprite-sheet",
            version = 1,
            image,
            sheetWidth,
            sheetHeight,
            alphaMode = "straight",
            fps,
            frameCount = frames.Count,
            distinctSprites = sprites.Count,
            duration = frames.Duration,
            time = "index / framesPerSecond",
            frameSize = new { width, height },
            trimFrames = trim,
            spacing = SpriteSpacing,
            sourceScale = 1d / viewport.Zoom,
            sourceOffset = new { x = viewport.Offset.X, y = viewport.Offset.Y },
            sourcePivot = new { x = pivot.X, y = pivot.Y },
            sourcePivotCoordinates = "world origin (0, 0); sourcePivot is in source-frame pixels, each frame's pivot is relative to its rectangle",
            frameCoordinates = "draw the rectangle at offset inside a sourceSize frame; empty frames have zero size",
            sprites = Enumerable.Range(0, frameSprite.Length).Select(i =>
            {
                // Several frames can map to the same s. sharesSpriteFrame gives the first frame
                // that used that sprite, and is null for that first frame itself.
                int s = frameSprite[i];
                return new
                {
                    index = i,
                    time = frames.TimeAt(i),
                    x = placed[s].Item1,
                    y = placed[s].Item2,
                    width = sprites[s].Width,
                    height = sprites[s].Height,
                    sourceOffset = new { x = sprites[s].OffsetX, y = sprites[s].OffsetY },
                    sourcePivot = new { x = pivot.X - sprites[s].OffsetX, y = pivot.Y - sprites[s].OffsetY },
                    sharesSpriteFrame = Array.IndexOf(frameSprite, s) is var first && first != i ? first : (int?)null
                };
            }).ToArray()
        };

    /// <summary>
    /// Numbered PNG frames at a fixed frame rate. The directory and numbering
    /// are derived once from the requested file path; the metadata lives next
    /// to them as <c>&lt;stem&gt;.sequence.json</c>.
    /// </summary>
    private sealed record PngSequence(string Directory, string Stem, int Digits, int Fps, FramePlan Frames)
    {
        /// <summary>
        /// Runs on the calling thread so that naming errors surface before rendering begins.
        /// </summary>
        public static PngSequence Create(string filePath, float duration, int fps)
        {
            string path = Path.GetFullPath(filePath);
            string stem = Path.GetFileNameWithoutExtension(path);
            if (stem.Length == 0)
                throw new ArgumentException("The sequence needs a file name.", nameof(filePath));
            var frames = FramePlan.ForRate(duration, fps);
            // At least four digits; 36,000 frames end at index 35999 and need 5 digits, while 120
            // frames use 0000 to 0119.
            int digits = Math.Max(4, (frames.Count - 1).ToString(System.Globalization.CultureInfo.InvariantCulture).Length);
            return new(Path.GetDirectoryName(path)!, stem, digits, fps, frames);
        }

        /// <summary>
        /// With stem "walk" and four digits, index 7 becomes walk_0007.png; invariant culture keeps
        /// the digits ASCII.
        /// </summary>
        public string FileName(int index) => Stem + "_" + index.ToString("D" + Digits,
            System.Globalization.CultureInfo.InvariantCulture) + ".png";

        public string MetadataPath => Path.Combine(Directory, Stem + ".sequence.json");

        /// <summary>
        /// The pattern uses one '#' per digit, for example walk_####.png.
        /// </summary>
        public object Metadata(int width, int height) => new
        {
            format = "png-sequence",
            version = 1,
            width,
            height,
            fps = Fps,
            frameCount = Frames.Count,
            firstFrame = 0,
            duration = Frames.Duration,
            time = "index / framesPerSecond",
            alphaMode = "straight",
            pattern = $"{Stem}_{new string('#', Digits)}.png",
            first = FileName(0),
            last = FileName(Frames.Count - 1)
        };
    }

    /// <summary>
    /// The timeline sampled at a fixed rate: frame times are the index times
    /// the delay or <c>1 / fps</c>, clamped to the duration.
    /// </summary>
    private readonly record struct FramePlan(int Count, float Step, float Duration)
    {
        public static FramePlan Create(float duration, float step)
        {
            // A duration of zero or less is treated as one second, so there is always at least one
            // frame.
            if (duration <= 0) duration = 1f;
            return new(Math.Max(1, (int)Math.Ceiling((double)duration / step - 0.0001)), step, duration);
        }

        /// Fixed encoder frame rate. The small tolerance keeps values such as
        /// 0.3 s at 60 fps from yielding 19 frames through binary
        /// floating-point error; ceiling still covers a genuine fraction.
        public static FramePlan ForRate(float duration, int fps)
        {
            if (duration <= 0) duration = 1f;
            // For example, 2 s at 30 fps gives 60 frames at 0 … 59/30 s. Rate is set only here;
            // Create leaves it at 0.
            int count = Math.Max(1, (int)Math.Ceiling((double)duration * fps - 0.0001));
            return new(count, 1f / fps, duration) { Rate = fps };
        }

        public int Rate { get; init; }
        /// <summary>
        /// When Rate is set, times are computed as index / Rate in double precision instead of
        /// index × Step, and every time is clamped to Duration.
        /// </summary>
        public float TimeAt(int index) => Math.Min(
            Rate > 0 ? (float)((double)index / Rate) : index * Step, Duration);
    }

}
