/*
 * Declares the asynchronous export operations for a scene document: a single PNG, a PNG sequence,
 * a sprite sheet, a GIF, an MP4 and a general video. Each one takes the document, an output path,
 * and a pixel width and height. All but the single PNG also take a frame rate and an optional
 * IProgress<float> reporter, and every method accepts a cancellation token.
 */
namespace PhantomCanvas.Application.Services;

public interface IAnimationExportService
{
    Task ExportGifAsync(
        PhantomCanvas.Core.Scene.Document document,
        string filePath,
        int width,
        int height,
        int fps,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default);

    Task ExportMp4Async(
        PhantomCanvas.Core.Scene.Document document,
        string filePath,
        int width,
        int height,
        int fps,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default);

    Task ExportVideoAsync(
        PhantomCanvas.Core.Scene.Document document,
        string filePath,
        int width,
        int height,
        int fps,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default);

    Task ExportPngAsync(
        PhantomCanvas.Core.Scene.Document document,
        string filePath,
        int width,
        int height,
        CancellationToken cancellationToken = default);

    Task ExportPngSequenceAsync(
        PhantomCanvas.Core.Scene.Document document,
        string filePath,
        int width,
        int height,
        int fps,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default);

    /// <summary>
    /// Takes the same parameters as the sequence exports, plus a required trim flag placed before
    /// the optional progress reporter and token.
    /// </summary>
    Task ExportSpriteSheetAsync(
        PhantomCanvas.Core.Scene.Document document,
        string filePath,
        int width,
        int height,
        int fps,
        bool trim,
        IProgress<float>? progress = null,
        CancellationToken cancellationToken = default);
}
