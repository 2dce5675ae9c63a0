using System;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Service for rendering documents to pixel data.
/// </summary>
public interface IRenderingService
{
    /// <summary>
    /// Renders a document to a pixel buffer.
    /// </summary>
    uint[] RenderDocument(Document document, int width, int height);

    /// <summary>
    /// Renders into a reusable buffer.
    /// </summary>
    void RenderDocumentInto(Document document, int width, int height, uint[] destination)
    {
        uint[] rendered = RenderDocument(document, width, height);
        RenderTarget.Validate(destination, width, height);
        if (rendered.Length != destination.Length)
            throw new InvalidOperationException("The renderer returned a different frame size.");
        rendered.CopyTo(destination, 0);
    }

    /// <summary>
    /// Performs a hit test at a screen coordinate.
    /// </summary>
    HitTestResult HitTest(Document document, Vec2 screenPoint,
        int viewportWidth, int viewportHeight);

    /// <summary>
    /// Sets the current renderer.
    /// </summary>
    void SetRenderer(IRenderer renderer);

    RenderQuality Quality { get => default; set { } }
}
