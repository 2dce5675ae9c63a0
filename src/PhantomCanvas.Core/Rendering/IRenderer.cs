using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Core.Rendering;

/// <summary>Rendering settings.</summary>
public struct RenderSettings
{
    public RenderQuality Quality { get; set; } = RenderQuality.Final;
    public bool FillEnabled { get; set; } = true;
    public bool StrokeEnabled { get; set; } = true;
    public float StrokeWidth { get; set; } = 2f;
    public float AntiAliasWidth { get; set; } = 1f;
    public bool ParallelRendering { get; set; } = true;
    public CancellationToken CancellationToken { get; set; }

    public RenderSettings() { }
}

/// <summary>Viewport information.</summary>
public struct Viewport
{
    public int Width { get; set; }
    public int Height { get; set; }
    public Vec2 Offset { get; set; }
    public float Zoom { get; set; }

    public Viewport()
    {
        Width = 800;
        Height = 600;
        Offset = new Vec2(0, 0);
        Zoom = 1f;
    }

    /// <summary>
    /// Converts a screen point to the world space.
    /// </summary>
    public Vec2 ScreenToWorld(Vec2 screenPoint)
    {
        float centerX = Width * 0.5f;
        float centerY = Height * 0.5f;

        return new Vec2(
            (screenPoint.X - centerX) / Zoom + Offset.X,
            (screenPoint.Y - centerY) / Zoom + Offset.Y
        );
    }

    /// <summary>
    /// Converts a world point to the screen.
    /// </summary>
    public Vec2 WorldToScreen(Vec2 worldPoint)
    {
        float centerX = Width * 0.5f;
        float centerY = Height * 0.5f;

        return new Vec2(
            (worldPoint.X - Offset.X) * Zoom + centerX,
            (worldPoint.Y - Offset.Y) * Zoom + centerY
        );
    }
}

/// <summary>
/// The renderer's interface.
/// </summary>
public interface IRenderer
{
    /// <summary>
    /// Renders a document into a pixel buffer.
    /// </summary>
    uint[] Render(Document document, Viewport viewport, RenderSettings settings);

    /// <summary>
    /// Renders into a buffer the caller supplies. The default forwards to
    /// <see cref="Render"/> and copies the result, so only a renderer with a
    /// cheaper way of writing into existing memory needs to override it.
    /// </summary>
    void RenderInto(
        Document document, Viewport viewport, RenderSettings settings, uint[] destination)
    {
        RenderTarget.Validate(destination, viewport.Width, viewport.Height);

        uint[] rendered = Render(document, viewport, settings);

        if (rendered.Length != destination.Length)
        {
            // A shared render buffer cannot be swapped for a different size from
            // underneath the backend reading it.
            throw new InvalidOperationException(
                $"The renderer returned {rendered.Length} pixels for a {viewport.Width}x" +
                $"{viewport.Height} view.");
        }

        rendered.CopyTo(destination, 0);
    }

    /// <summary>
    /// Returns a hit test result.
    /// </summary>
    HitTestResult HitTest(Document document, Vec2 worldPoint);
}

/// <summary>
/// Helpers for <see cref="IRenderer.RenderInto"/> implementations.
/// </summary>
public static class RenderTarget
{
    /// <summary>
    /// Rejects a destination the renderer could not fill completely.
    /// </summary>
    public static void Validate(uint[] destination, int width, int height)
    {
        ArgumentNullException.ThrowIfNull(destination);

        if (width <= 0 || height <= 0 || (long)width * height != destination.Length)
        {
            throw new ArgumentException(
                $"The buffer holds {destination.Length} pixels; a {width}x{height} view " +
                $"needs {(long)width * height}.",
                nameof(destination));
        }
    }
}
