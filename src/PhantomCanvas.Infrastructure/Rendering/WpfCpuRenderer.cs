/*
 * Produces a frame on the CPU by filling a row-major pixel buffer with the document background,
 * then compositing each visible layer over it in document order. Every pixel position is mapped to
 * world space through the viewport and moved into the layer's own frame. There it is sampled from
 * the layer's signed distance field, giving an anti-aliased fill and stroke colour that is blended
 * into the buffer by the layer's blend mode. The rows of one layer are split across tasks that
 * each write their own rows, and a layer finishes before the next starts, so stacking order holds.
 * Hit testing maps points into each layer the same way but checks top-level nodes one by one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Infrastructure.Rendering;

public class WpfCpuRenderer : IRenderer
{
    /// <inheritdoc />
    public uint[] Render(Document document, Viewport viewport, RenderSettings settings)
    {
        // One packed pixel per viewport cell, indexed as row * Width + column throughout the
        // render.
        var pixels = new uint[viewport.Width * viewport.Height];
        var bgPixel = document.BackgroundColor.ToUInt32();
        
        for (int i = 0; i < pixels.Length; i++)
        {
            pixels[i] = bgPixel;
        }

        // Pre-resolve all text glyph geometry on the calling (UI) thread so the
        // parallel per-column SDF evaluation only ever does cheap cache reads.
        var glyphProvider = SdfGlyphLibrary.Provider;
        if (glyphProvider != null)
        {
            foreach (var text in document.Layers.Where(l => l.Visible).SelectMany(l => l.AllNodesDeep()).OfType<SdfTextNode>().Where(t => t.Visible))
            {
                foreach (var c in text.Text.Distinct())
                {
                    glyphProvider.GetGlyph(text.FontName, c);
                }
            }
        }

        foreach (var layer in document.Layers)
        {
            if (!layer.Visible) continue;
            // Layers run one after another because each composites over the result of those before
            // it.
            RenderLayer(layer, viewport, settings, pixels);
        }

        return pixels;
    }

    /// <summary>
    /// Renders a layer into <paramref name="pixels"/>, using parallel row tasks
    /// when <see cref="RenderSettings.ParallelRendering"/> is enabled.
    /// </summary>
    private void RenderLayer(Layer layer, Viewport viewport, RenderSettings settings, uint[] pixels)
    {
        var tasks = new List<Task>();
        // The worker count is capped by the row count, so no task gets zero rows; Max(1, ...)
        // keeps one worker when Height is 0, and its empty range does nothing.
        var workerCount = settings.ParallelRendering
            ? Math.Max(1, Math.Min(viewport.Height, Environment.ProcessorCount))
            : 1;

        var rowsPerTask = viewport.Height / workerCount;

        for (int t = 0; t < workerCount; t++)
        {
            int startRow = t * rowsPerTask;
            // The last task takes the remainder of the integer division: for Height 100 and 8
            // workers, rowsPerTask is 12, tasks 0 to 6 cover rows 0 to 84 and the last covers 84
            // to 100.
            int endRow = (t == workerCount - 1) ? viewport.Height : (t + 1) * rowsPerTask;

            tasks.Add(Task.Run(() =>
            {
                RenderRowRange(layer, viewport, settings, pixels, startRow, endRow);
            }));
        }

        // Blocking here makes sure every row of this layer is written before the next layer
        // composites over the same pixels; the serial case still runs on one pool task.
        Task.WaitAll(tasks.ToArray());
    }

    private void RenderRowRange(Layer layer, Viewport viewport, RenderSettings settings, uint[] pixels, int startRow, int endRow)
    {
        for (int r = startRow; r < endRow; r++)
        {
            for (int c = 0; c < viewport.Width; c++)
            {
                // Cancellation is checked per pixel and only stops this range, so a cancelled
                // frame comes back partly composited instead of throwing.
                if (settings.CancellationToken.IsCancellationRequested)
                {
                    return;
                }

                var screenPoint = new Vec2(c, r);
                var worldPoint = viewport.ScreenToWorld(screenPoint);

                var renderedPixel = EvaluateLayer(layer, worldPoint, settings);
                var pixelIdx = r * viewport.Width + c;

                // Each task touches only its own rows, so these read-modify-writes never overlap
                // between tasks.
                pixels[pixelIdx] = CompositeLayerPixel(pixels[pixelIdx], renderedPixel, layer.BlendMode);
            }
        }
    }

    /// <summary>
    /// Composites a straight-alpha (non-premultiplied) layer pixel over the
    /// accumulated background using the layer's blend mode.
    /// </summary>
    private static uint CompositeLayerPixel(uint bg, uint basePx, LayerBlendMode blend)
    {
        // A zero pixel, which EvaluateLayer returns where there is no geometry, or a zero-alpha
        // pixel leaves the background as it is; it also ensures alpha > 0 below, so outAlpha can
        // never be zero in the divisions.
        if (basePx == 0) return bg;

        float alpha = ((basePx >> 24) & 0xff) / 255f;
        if (alpha <= 0f) return bg;

        float r = ((basePx >> 16) & 0xff) / 255f;
        float g = ((basePx >> 8) & 0xff) / 255f;
        float b = (basePx & 0xff) / 255f;

        float bgR = ((bg >> 16) & 0xff) / 255f;
        float bgG = ((bg >> 8) & 0xff) / 255f;
        float bgB = (bg & 0xff) / 255f;

        float pr, pg, pb;
        switch (blend)
        {
            case LayerBlendMode.Multiply:
                pr = bgR * r;
                pg = bgG * g;
                pb = bgB * b;
                break;
            case LayerBlendMode.Screen:
                pr = 1f - (1f - bgR) * (1f - r);
                pg = 1f - (1f - bgG) * (1f - g);
                pb = 1f - (1f - bgB) * (1f - b);
                break;
            case LayerBlendMode.Add:
                pr = Math.Clamp(bgR + r, 0f, 1f);
                pg = Math.Clamp(bgG + g, 0f, 1f);
                pb = Math.Clamp(bgB + b, 0f, 1f);
                break;
            case LayerBlendMode.Subtract:
                pr = Math.Clamp(bgR - r, 0f, 1f);
                pg = Math.Clamp(bgG - g, 0f, 1f);
                pb = Math.Clamp(bgB - b, 0f, 1f);
                break;
            default:
                // LayerBlendMode.Normal and any unknown value: the layer colour itself.
                pr = r;
                pg = g;
                pb = b;
                break;
        }

        // Composite the background's own (non-premultiplied) alpha over the result.
        float bgAlpha = ((bg >> 24) & 0xff) / 255f;
        // The three weights sum to outAlpha, so each channel is a weighted average: an opaque
        // layer over an opaque background gives just the blend result, and over a fully
        // transparent background gives the layer colour unchanged.
        float outAlpha = alpha + bgAlpha * (1f - alpha);
        float keepBase = alpha * (1f - bgAlpha);
        float combined = alpha * bgAlpha;
        float keepBg = bgAlpha * (1f - alpha);

        var outR = (keepBase * r + combined * pr + keepBg * bgR) / outAlpha;
        var outG = (keepBase * g + combined * pg + keepBg * bgG) / outAlpha;
        var outB = (keepBase * b + combined * pb + keepBg * bgB) / outAlpha;

        // Adding 0.5 rounds to the nearest byte before truncation; the clamp absorbs float error
        // around 0 and 1.
        uint finalA = (uint)Math.Clamp(outAlpha * 255f + 0.5f, 0f, 255f);
        uint finalR = (uint)Math.Clamp(outR * 255f + 0.5f, 0f, 255f);
        uint finalG = (uint)Math.Clamp(outG * 255f + 0.5f, 0f, 255f);
        uint finalB = (uint)Math.Clamp(outB * 255f + 0.5f, 0f, 255f);
        return (finalA << 24) | (finalR << 16) | (finalG << 8) | finalB;
    }

    private uint EvaluateLayer(Layer layer, Vec2 worldPoint, RenderSettings settings)
    {
        // Translation is undone first, then the point is rotated by the negated angle in degrees,
        // and tiny angles skip the trigonometry; for Rotation 90, a local offset (1, 0) becomes
        // (0, -1).
        var localPoint = worldPoint - layer.Transform;
        
        if (Math.Abs(layer.Rotation) > 0.001f)
        {
            float rad = -layer.Rotation * MathF.PI / 180f;
            float cos = MathF.Cos(rad);
            float sin = MathF.Sin(rad);
            localPoint = new Vec2(
                localPoint.X * cos - localPoint.Y * sin,
                localPoint.X * sin + localPoint.Y * cos
            );
        }

        var sample = SdfCompositor.Evaluate(layer.Nodes, localPoint);
        var distance = sample.Distance;

        // float.MaxValue marks a sample with no geometry, and the zero result lets the compositor
        // skip it.
        if (distance >= float.MaxValue)
        {
            return 0u;
        }

        // Base layer color
        byte fillA = settings.FillEnabled 
            ? (byte)Math.Clamp(MathF.Round((1f - SmoothStep(0f, settings.AntiAliasWidth, distance)) * sample.Fill.A), 0f, 255f)
            : (byte)0;

        // Fill is full inside the shape and fades to nothing across AntiAliasWidth outside; the
        // stroke uses the same ramp on |distance| minus half the width, which makes a band centred
        // on the outline. With width 4 and AA 1, it is opaque within 2 units of the edge and gone
        // by 3.
        byte strokeA = (settings.StrokeEnabled && sample.StrokeEnabled && settings.StrokeWidth > 0f)
            ? (byte)Math.Clamp(MathF.Round((1f - SmoothStep(0f, settings.AntiAliasWidth, Math.Abs(distance) - settings.StrokeWidth * 0.5f)) * sample.Stroke.A), 0f, 255f)
            : (byte)0;

        var finalFillColor = new ColorRgba(sample.Fill.R, sample.Fill.G, sample.Fill.B, fillA).ToUInt32();
        var finalStrokeColor = new ColorRgba(sample.Stroke.R, sample.Stroke.G, sample.Stroke.B, strokeA).ToUInt32();

        // The stroke is laid over the fill with Normal blending; a zero-alpha stroke returns the
        // fill colour unchanged.
        return CompositeLayerPixel(finalFillColor, finalStrokeColor, LayerBlendMode.Normal);
    }

    private static float SmoothStep(float edge0, float edge1, float x)
    {
        // The 1e-6 keeps the division finite when AntiAliasWidth is 0, which turns the ramp into a
        // hard step for x > 0; at t = 0.5 the Hermite curve gives 0.5.
        float t = Math.Clamp((x - edge0) / (edge1 - edge0 + 1e-6f), 0f, 1f);
        return t * t * (3f - 2f * t);
    }

    /// <inheritdoc />
    public HitTestResult HitTest(Document document, Vec2 worldPoint)
    {
        SdfNode? closestNode = null;
        float closestDistance = float.MaxValue;

        foreach (var layer in document.Layers)
        {
            if (!layer.Visible || layer.Locked) continue;

            var localPoint = worldPoint - layer.Transform;
            if (Math.Abs(layer.Rotation) > 0.001f)
            {
                float rad = -layer.Rotation * MathF.PI / 180f;
                float cos = MathF.Cos(rad);
                float sin = MathF.Sin(rad);
                localPoint = new Vec2(
                    localPoint.X * cos - localPoint.Y * sin,
                    localPoint.X * sin + localPoint.Y * cos
                );
            }

            // Only each layer's top-level nodes are tested, and hidden or locked layers and nodes
            // are skipped.
            foreach (var node in layer.Nodes)
            {
                if (!node.Visible || node.Locked) continue;

                float d = node.EvaluateSdf(localPoint);
                // Strict less-than keeps the earliest node on a tie, across all layers.
                if (d < closestDistance)
                {
                    closestDistance = d;
                    closestNode = node;
                }
            }
        }

        // A node is reported only when the point is on or inside it (distance ≤ 0); the nearest
        // distance is returned either way, and it stays float.MaxValue when no node was tested.
        return new HitTestResult(closestDistance <= 0 ? closestNode : null, closestDistance, null);
    }
}
