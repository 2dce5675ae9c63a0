/*
 * Tests SVG import and export in terms of world positions, colours and reported issues. Import is
 * checked first on a document with shapes, a curved path, a translated group and an unknown
 * element, and then on malformed input. Export writes a document to a temporary file, which is
 * imported back so the shapes can be compared. Imported shapes are expected at their centres, with
 * a group's children placed relative to the group's centre.
 */
using System.Xml;
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Infrastructure.Services;
using Xunit;

namespace PhantomCanvas.Infrastructure.Tests;

public class SvgTests
{
    private static readonly Camera Origin = new() { Position = new Vec2(0, 0), Zoom = 1f };

    private static void Near(Vec2 expected, Vec2 actual)
    {
        Assert.Equal(expected.X, actual.X, 0.01f);
        Assert.Equal(expected.Y, actual.Y, 0.01f);
    }

    [Fact]
    public void Import_ReadsShapesGroupsAndColours_AndReportsUnsupportedElements()
    {
        // 200×100 with no viewBox: svg point p lands at world p - (100.5, 50.5).
        const string svg = """
            <svg xmlns='http://www.w3.org/2000/svg' width='200' height='100'>
              <rect x='10' y='20' width='40' height='30' fill='#ff0000' stroke='blue' stroke-width='2'/>
              <circle cx='100' cy='50' r='10' fill='rgb(0,128,0)'/>
              <path d='M 130 10 C 140 0 150 20 160 10 L 160 40 L 130 40 Z' fill='yellow'/>
              <g id='grp' transform='translate(20 60)'>
                <rect width='10' height='10' fill='navy'/>
                <circle cx='30' cy='5' r='5' fill='white'/>
              </g>
              <foo id='odd'/>
            </svg>
            """;

        var result = new SvgImportService().Import(svg, Origin);

        var nodes = Assert.Single(result.Layers).Nodes;
        Assert.Equal(4, nodes.Count);
        var rect = Assert.IsType<RectNode>(nodes[0]);
        // The rect's centre, svg (30, 35), lands at (-70.5, -15.5).
        Near(new Vec2(-70.5f, -15.5f), rect.Position);
        Near(new Vec2(40, 30), rect.Size);
        Assert.Equal(new ColorRgba(255, 0, 0, 255), rect.FillColor);
        // An explicit stroke attribute turns the stroke on, while the circle has no stroke
        // attribute and so has it off.
        Assert.True(rect.StrokeEnabled);
        Assert.Equal(new ColorRgba(0, 0, 255, 255), rect.StrokeColor);

        var circle = Assert.IsType<CircleNode>(nodes[1]);
        Near(new Vec2(-0.5f, -0.5f), circle.Position);
        Assert.Equal(10f, circle.Radius, 0.01f);
        Assert.Equal(new ColorRgba(0, 128, 0, 255), circle.FillColor);
        Assert.False(circle.StrokeEnabled);

        var path = Assert.IsType<PolyCurveNode>(nodes[2]);
        // The expected centre, svg (145, 20), is the middle of the box around all the path's
        // points, control points included: x 130..160 and y 0..40.
        Near(new Vec2(44.5f, -30.5f), path.Position);
        Assert.Equal(new ColorRgba(255, 255, 0, 255), path.FillColor);

        var group = Assert.IsType<GroupNode>(nodes[3]);
        Assert.Equal("grp", group.Name);
        // Under translate(20 60) the rect covers x 20..30 and the circle x 45..55, both over y
        // 60..70. Their box centre (37.5, 65) lands at (-63, 14.5), and each child's position is
        // expected relative to it, giving -12.5 and 12.5.
        Near(new Vec2(-63f, 14.5f), group.Position);
        Assert.Collection(group.Children,
            r => { Assert.IsType<RectNode>(r); Near(new Vec2(-12.5f, 0), r.Position); Assert.Equal(new ColorRgba(0, 0, 128, 255), r.FillColor); },
            c => { Assert.IsType<CircleNode>(c); Near(new Vec2(12.5f, 0), c.Position); Assert.Equal(ColorRgba.White, c.FillColor); });

        var issue = Assert.Single(result.Issues);
        // The unknown element is listed once, with its id and a leading # as the target.
        Assert.Equal("<foo> element", issue.Feature);
        Assert.Equal("#odd", issue.Target);
    }

    [Fact]
    public async Task Export_ReadBackByTheImporter_GivesTheSameShapes_AndListsWhatSvgCannotExpress()
    {
        // The render camera sits at the origin, and the import uses a camera at the origin with
        // zoom 1, so positions are expected back unchanged.
        var document = new Document { RenderCamera = new Camera { Position = new Vec2(0, 0), Size = new Vec2(80, 40), Zoom = 1f } };
        var layer = document.Layers[0];
        layer.AddNode(new CircleNode { Position = new Vec2(10, 0), Radius = 8, FillColor = new ColorRgba(255, 0, 0, 255), StrokeColor = ColorRgba.Black });
        layer.AddNode(new RectNode { Position = new Vec2(-15, 5), Size = new Vec2(12, 6), FillColor = new ColorRgba(0, 0, 255, 255), StrokeEnabled = false });
        layer.AddEffect(new DropShadowEffect());
        var dir = Directory.CreateTempSubdirectory();
        try
        {
            var path = Path.Combine(dir.FullName, "out.svg");
            var exported = await new SvgExportService(new AnimationService()).ExportAsync(document, path);

            // The layer's drop shadow is expected in the issue list under the layer's name, not as
            // anything in the file.
            Assert.Contains(exported.Issues, i => i.Feature == "DropShadow effect" && i.Target == layer.Name);
            var imported = new SvgImportService().ImportFile(path, new Camera { Position = new Vec2(0, 0), Zoom = 1f });
            Assert.Equal(document.BackgroundColor, imported.Background);
            var back = Assert.Single(imported.Layers);
            Assert.Equal(layer.Name, back.Name);
            Assert.Collection(back.Nodes,
                n =>
                {
                    var c = Assert.IsType<CircleNode>(n);
                    Near(new Vec2(10, 0), c.Position);
                    Assert.Equal(8f, c.Radius, 0.01f);
                    Assert.Equal(new ColorRgba(255, 0, 0, 255), c.FillColor);
                    // StrokeEnabled is never set on this circle, yet the import is expected to
                    // show its black stroke.
                    Assert.True(c.StrokeEnabled);
                    Assert.Equal(ColorRgba.Black, c.StrokeColor);
                },
                n =>
                {
                    var r = Assert.IsType<RectNode>(n);
                    Near(new Vec2(-15, 5), r.Position);
                    Near(new Vec2(12, 6), r.Size);
                    Assert.Equal(new ColorRgba(0, 0, 255, 255), r.FillColor);
                    Assert.False(r.StrokeEnabled);
                });
        }
        finally
        {
            // The temporary folder and the exported file are removed even when an assert fails.
            dir.Delete(true);
        }
    }

    [Fact]
    public void Import_RefusesWhatIsNotSvg_AndReportsBrokenPathData()
    {
        var importer = new SvgImportService();
        // An unclosed root fails during XML parsing itself. A well-formed root that is not svg,
        // and a zero width, are refused with InvalidDataException.
        Assert.Throws<XmlException>(() => importer.Import("<svg xmlns='http://www.w3.org/2000/svg'>", Origin));
        var notSvg = Assert.Throws<InvalidDataException>(() => importer.Import("<html/>", Origin));
        Assert.Contains("not an SVG document", notSvg.Message);
        var noSize = Assert.Throws<InvalidDataException>(() =>
            importer.Import("<svg xmlns='http://www.w3.org/2000/svg' width='0' height='10'/>", Origin));
        Assert.Contains("width and height", noSize.Message);

        // A path is kept up to the first error in its data, and the error is reported.
        var broken = importer.Import(
            "<svg xmlns='http://www.w3.org/2000/svg' width='10' height='10'><path id='p' d='M 0 0 L 8 0 L 8 8 Z L x'/></svg>", Origin);
        // The part kept, M 0 0 L 8 0 L 8 8 Z, has only straight lines and is expected as a
        // PolyNode, unlike the curved path earlier, which became a PolyCurveNode.
        Assert.IsType<PolyNode>(Assert.Single(Assert.Single(broken.Layers).Nodes));
        var issue = Assert.Single(broken.Issues);
        Assert.Equal(("Path data error", "#p"), (issue.Feature, issue.Target));
    }
}
