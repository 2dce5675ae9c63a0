/*
 * Renders one three-shape scene and checks the colours at chosen pixels. The CPU renderer returns
 * its pixels, and the GPU renderer is checked both with a caller-owned buffer and with a returned
 * one. Further GPU checks cover an empty document and a wrong-sized buffer, a drop shadow, an
 * inner glow rendered at two zoom levels, reuse of the last frame for an unchanged document, and
 * culling of a node moved out of view.
 */
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Infrastructure.Rendering;
using Xunit;

namespace PhantomCanvas.Infrastructure.Tests;

public class RenderingTests
{
    // 48×32 pixels at zoom 1: pixel (x, y) shows world (x - 24, y - 16).
    private static readonly Viewport View = new() { Width = 48, Height = 32, Offset = new Vec2(0, 0), Zoom = 1f };
    private static readonly ColorRgba Background = new(10, 20, 30, 255);
    private static readonly ColorRgba Red = new(220, 30, 40, 255);
    private static readonly ColorRgba Blue = new(20, 40, 230, 255);
    private static readonly ColorRgba Green = new(30, 200, 60, 255);

    /// <summary>A red circle centred on pixel (14, 12), a blue square centred on pixel (34, 12)
    /// and a green capsule 20 long centred on pixel (24, 26).</summary>
    private static Document Scene()
    {
        var document = new Document { BackgroundColor = Background };
        document.Layers[0].AddNode(new CircleNode { Position = new Vec2(-10, -4), Radius = 6, FillColor = Red, StrokeEnabled = false });
        document.Layers[0].AddNode(new RectNode { Position = new Vec2(10, -4), Size = new Vec2(10, 10), FillColor = Blue, StrokeEnabled = false });
        document.Layers[0].AddNode(new CapsuleNode { Position = new Vec2(0, 10), Size = new Vec2(20, 8), FillColor = Green, StrokeEnabled = false });
        return document;
    }

    /// <summary>
    /// Pixels are row-major, with View.Width pixels in each row.
    /// </summary>
    private static uint At(uint[] pixels, int x, int y) => pixels[y * View.Width + x];

    private static void AssertShapesOnBackground(uint[] pixels)
    {
        // Each shape is sampled at its centre. The background sample (24, 12) is world (0, -4),
        // which lies between the circle's right edge at x -4 and the square's left edge at x 5.
        Assert.Equal(Red.ToUInt32(), At(pixels, 14, 12));
        Assert.Equal(Blue.ToUInt32(), At(pixels, 34, 12));
        Assert.Equal(Green.ToUInt32(), At(pixels, 24, 26));
        // (36, 26) lies 2 pixels past the capsule's end.
        foreach (var (x, y) in new[] { (2, 2), (24, 12), (45, 30), (36, 26) })
            Assert.Equal(Background.ToUInt32(), At(pixels, x, y));
    }

    [Fact]
    public void CpuRenderer_DrawsShapeColoursOnTheBackground()
    {
        AssertShapesOnBackground(new WpfCpuRenderer().Render(Scene(), View, new RenderSettings()));
    }

    [Fact]
    public void GpuRenderer_DrawsShapeColoursOnTheBackground()
    {
        using var renderer = new WpfGpuRenderer();
        // RenderInto writes into a buffer that the caller sizes to 48 × 32 = 1536 pixels.
        var pixels = new uint[View.Width * View.Height];
        renderer.RenderInto(Scene(), View, new RenderSettings(), pixels);
        AssertShapesOnBackground(pixels);
    }

    [Fact]
    public void GpuRenderer_FillsAnEmptyDocumentWithTheBackground_AndRefusesAWrongSizedBuffer()
    {
        using var renderer = new WpfGpuRenderer();
        var empty = renderer.Render(new Document { BackgroundColor = Background }, View, new RenderSettings());
        Assert.All(empty, pixel => Assert.Equal(Background.ToUInt32(), pixel));
        // A 10-element buffer is far short of the 1536 pixels the view needs.
        Assert.Throws<ArgumentException>(() => renderer.RenderInto(Scene(), View, new RenderSettings(), new uint[10]));
    }

    [Fact]
    public void GpuRenderer_DropShadowChangesPixelsOutsideTheShape()
    {
        var plain = Scene();
        var shadowed = Scene();
        shadowed.Layers[0].AddEffect(new DropShadowEffect { Offset = new Vec2(0, 4), Softness = 1, Opacity = 1, Color = ColorRgba.Black });
        using var renderer = new WpfGpuRenderer();

        var without = renderer.Render(plain, View, new RenderSettings());
        var with = renderer.Render(shadowed, View, new RenderSettings());

        // Just below the circle, where the offset shadow falls.
        Assert.Equal(Background.ToUInt32(), At(without, 14, 20));
        // The shadow is the circle moved 4 units down, spanning world y -6..6. Pixel (14, 20) is
        // world (-10, 4), so it falls in the shadow while lying 2 units below the circle's bottom
        // edge at y 2.
        Assert.NotEqual(Background.ToUInt32(), At(with, 14, 20));
        Assert.Equal(Red.ToUInt32(), At(with, 14, 12));
        // Pixel (14, 2) is world y -14, above both the circle's top at -10 and the shadow's top at
        // -6, so it keeps the background colour.
        Assert.Equal(Background.ToUInt32(), At(with, 14, 2));
    }

    [Fact]
    public void GpuRenderer_KeepsAnEffectsWorldSizeAtAnyZoom()
    {
        // An inner glow 6 units wide; world (12, 0) lies 3 units inside the rect's right edge.
        var document = new Document { BackgroundColor = Background };
        document.Layers[0].AddNode(new RectNode { Position = new Vec2(0, 0), Size = new Vec2(30, 20), FillColor = Red, StrokeEnabled = false });
        document.Layers[0].AddEffect(new InnerGlowEffect { Width = 6, Intensity = 1, Color = ColorRgba.White });
        using var renderer = new WpfGpuRenderer();

        var atOne = renderer.Render(document, View, new RenderSettings());
        var atTwo = renderer.Render(document, new Viewport { Width = 96, Height = 64, Offset = new Vec2(0, 0), Zoom = 2f }, new RenderSettings());

        // The glow must reach world (12, 0), which is pixel (36, 16), for that pixel to differ
        // from the plain fill.
        Assert.NotEqual(Red.ToUInt32(), At(atOne, 36, 16));
        // At zoom 2 the 96×64 view maps world (12, 0) to pixel 12 × 2 + 48 = 72 in row 32. An
        // equal colour there means the 6-unit glow became 12 pixels wide.
        Assert.Equal(At(atOne, 36, 16), atTwo[32 * 96 + 72]);
    }

    [Fact]
    public void GpuRenderer_ReusesCachedLayersForAnUnchangedDocument()
    {
        var document = Scene();
        document.Layers[0].AddEffect(new OuterGlowEffect { Width = 3 });
        using var renderer = new WpfGpuRenderer();

        var first = renderer.Render(document, View, new RenderSettings());
        // The first render has nothing to reuse. The second uses the same document, view and
        // settings, so it is expected to reuse the whole frame and give identical pixels.
        Assert.False(renderer.LastReuse.WholeFrame);
        var second = renderer.Render(document, View, new RenderSettings());

        Assert.True(renderer.LastReuse.WholeFrame);
        Assert.Equal(first, second);
    }

    [Fact]
    public void CompiledScene_CullsTheNodeOutsideTheView_AndKeepsTheOneInside()
    {
        var document = Scene();
        ((RectNode)document.Layers[0].Nodes[1]).Position = new Vec2(500, 0);
        using var renderer = new WpfGpuRenderer();

        // The square now sits at world x 500, far outside the view's x range of -24..24. One
        // record is culled, and the fill colours left are the circle's and the capsule's in their
        // original order.
        var culled = renderer.PrepareCulledScene(document, View, new RenderSettings());

        Assert.Equal(1, renderer.LastCulledRecords);
        Assert.Equal(new[] { Red.ToUInt32(), Green.ToUInt32() }, culled.FillColors.Take(culled.NodeCount));
    }
}
