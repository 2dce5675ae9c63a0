/*
 * Forwards rendering and hit testing to the single renderer given to SetRenderer, which must be
 * called first or every call throws InvalidOperationException. RenderDocument and
 * RenderDocumentInto both go through Prepare. Prepare builds a viewport from the document's offset
 * and zoom and fixed render settings carrying the current Quality. While the timeline is
 * previewing and has tracks, it also swaps in an animation-evaluated copy of the document. HitTest
 * repeats the same viewport and document choice, so hits match the frame on screen. Dispose
 * releases the current renderer if it is disposable.
 */
using System;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Renderer-agnostic service that delegates to the current IRenderer.
/// </summary>
public class RenderingService : IRenderingService, IDisposable
{
    /// <summary>
    /// Each service instance evaluates timeline samples with its own animation service.
    /// </summary>
    private readonly IAnimationService _animation = new AnimationService();
    private IRenderer? _renderer;

    public void SetRenderer(IRenderer renderer)
    {
        // Every later render and hit test uses this renderer. Dispose releases whichever renderer
        // is current at that time.
        _renderer = renderer;
    }

    public void Dispose()
    {
        (_renderer as IDisposable)?.Dispose();
    }

    /// <summary>
    /// Quality is read into each new RenderSettings, so a change takes effect on the next frame.
    /// </summary>
    public RenderQuality Quality { get; set; }

    public uint[] RenderDocument(Document document, int width, int height)
    {
        var (renderer, renderDocument, viewport, settings) = Prepare(document, width, height);
        return renderer.Render(renderDocument, viewport, settings);
    }

    public void RenderDocumentInto(Document document, int width, int height, uint[] destination)
    {
        // The destination buffer is checked before any timeline evaluation or rendering work is
        // spent on it.
        RenderTarget.Validate(destination, width, height);
        var (renderer, renderDocument, viewport, settings) = Prepare(document, width, height);
        renderer.RenderInto(renderDocument, viewport, settings, destination);
    }

    private (IRenderer renderer, Document renderDocument, Viewport viewport, RenderSettings settings) Prepare(
        Document document, int width, int height)
    {
        // The renderer is a precondition for every render path.
        if (_renderer == null)
            throw new System.InvalidOperationException("No renderer set");

        // Create viewport
        var viewport = new Viewport
        {
            Width = width,
            Height = height,
            Offset = document.ViewportOffset,
            Zoom = document.ViewportZoom
        };

        // Create render settings
        var settings = new RenderSettings
        {
            Quality = Quality,
            FillEnabled = true,
            StrokeEnabled = true,
            StrokeWidth = 2.0f,
            AntiAliasWidth = 1.0f,
            ParallelRendering = true
        };

        // While scrubbing, render a throwaway time sample; the canonical document
        // is left untouched.
        var renderDocument = document.Timeline.IsPreviewing &&
            document.Timeline.Tracks.Count > 0
            ? _animation.Evaluate(document, document.Timeline.CurrentTime)
            : document;

        return (_renderer, renderDocument, viewport, settings);
    }

    public HitTestResult HitTest(Document document, Vec2 screenPoint,
        int viewportWidth, int viewportHeight)
    {
        if (_renderer == null)
            throw new System.InvalidOperationException("No renderer set");

        // Create viewport for coordinate conversion
        var viewport = new Viewport
        {
            Width = viewportWidth,
            Height = viewportHeight,
            Offset = document.ViewportOffset,
            Zoom = document.ViewportZoom
        };

        // Convert screen point to world point
        var worldPoint = viewport.ScreenToWorld(screenPoint);

        // This is the same substitution Prepare makes, so clicks during scrubbing hit shapes at
        // their previewed positions rather than their stored ones.
        var hitDocument = document.Timeline.IsPreviewing &&
            document.Timeline.Tracks.Count > 0
            ? _animation.Evaluate(document, document.Timeline.CurrentTime)
            : document;
        // The renderer receives world coordinates; the screen-to-world step above is the only
        // conversion.
        return _renderer.HitTest(hitDocument, worldPoint);
    }
}
