/*
 * Tests PersistenceService saving and loading project JSON, and the AtomicFile writer. A document
 * using many node and effect kinds and several keyframe types must serialize to the same text
 * after a round trip. Each single-fault edit to a valid serialized project must be refused on load
 * with InvalidDataException. A write that fails midway must leave the previous file as it was.
 * Each test works in its own temporary directory, which Dispose deletes.
 */
using Newtonsoft.Json.Linq;
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public sealed class PersistenceServiceTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets a fresh directory with this
    /// prefix.
    /// </summary>
    private readonly string _dir = Directory.CreateTempSubdirectory("pc-persist-").FullName;

    public void Dispose() => Directory.Delete(_dir, recursive: true);

    /// <summary>
    /// Sets non-default values on the document, camera, timeline and layers, on twelve node kinds,
    /// thirteen effect kinds and three keyframe value types. Any field lost in a round trip would
    /// change the serialized text.
    /// </summary>
    private static Document FullDocument()
    {
        var doc = new Document
        {
            Name = "Round trip", CanvasSize = new Vec2(640, 480), BackgroundColor = new ColorRgba(1, 2, 3, 255),
            RenderCamera = new Camera { Position = new Vec2(5, 6), Size = new Vec2(320, 240), Zoom = 2 },
        };
        doc.Timeline.Duration = 4;
        doc.Timeline.Loop = false;
        var layer = doc.Layers[0];
        layer.Transform = new Vec2(7, 8);
        layer.Rotation = 15;
        layer.BlendMode = LayerBlendMode.Screen;
        doc.AddLayer("Hidden").Visible = false;

        var stroke = new StrokeNode { Thickness = 3 };
        stroke.Segments.Add(new StrokeNode.Segment(new(1, 2), new(3, 4)));
        var curve = new PolyCurveNode();
        curve.Points.AddRange([new(0, 0), new(1, 0), new(2, 1)]);
        var child = new CircleNode { Radius = 7 };
        var group = new GroupNode { Offset = 2, Outline = 1, Scale = 1.5f };
        group.Children.Add(child);
        SdfNode[] nodes =
        [
            new CircleNode { Radius = 12, Name = "c", Position = new(1, 2), Rotation = 3, Scale = 1.5f, BlendMode = BlendMode.Carve,
                Smoothing = 2, CarveOffset = 1, FillColor = new(9, 8, 7, 6), StrokeColor = new(5, 4, 3, 2), StrokeEnabled = false,
                Locked = true, Visible = false },
            new RectNode { Size = new(30, 40), CornerRadius = 3 }, new EllipseNode { Radii = new(5, 6) },
            new CapsuleNode { Size = new(50, 10) }, new AnnulusNode { OuterRadius = 20, InnerRadius = 8 },
            new RegularPolygonNode { Sides = 6, Radius = 9 },
            new SdfTextNode { Text = "Hi", FontSize = 20, LetterSpacing = 2, FontName = "Mono", FillEnabled = false },
            stroke, curve, new PolyNode { Vertices = [new(0, 0), new(4, 0), new(0, 4)] },
            new BezierNode { Thickness = 4, Points = [new(0, 0), new(1, 1), new(2, 0), new(3, 1), new(4, 0)] }, group,
        ];
        foreach (var node in nodes) layer.AddNode(node);

        // A 2×1 texture given as two packed 32-bit pixels, which the round-trip test reads back
        // with CopyPixels.
        var texture = new ImageTexture(2, 1, [0xFF112233, 0x80445566]);
        LayerEffect[] effects =
        [
            new DropShadowEffect { Offset = new(3, 4), Enabled = false }, new OuterGlowEffect { Width = 9 },
            new InnerGlowEffect { Intensity = 0.1f }, new InnerShadowEffect { Softness = 7 },
            new StrokeEffect { Position = StrokePosition.Inside }, new ColorOverlayEffect { Opacity = 0.3f },
            new GradientOverlayEffect { Style = GradientStyle.Radial, EndColor = new(1, 1, 1, 1) },
            new BevelEmbossEffect { ShadowColor = new(2, 2, 2, 2) }, new SatinEffect { Distance = 3 },
            new LongShadowEffect { Fade = 0.5f }, new RippleEffect { Count = 5 }, new NoiseEffect { Seed = 42, GrainSize = 3 },
            new ImageTextureEffect { Image = texture, ImageName = "wood.png", Fit = TextureFit.Tile, Blend = TextureBlend.Screen, Scale = 2 },
        ];
        foreach (var effect in effects) layer.AddEffect(effect);

        var animation = new AnimationService();
        animation.AddKeyframe(doc, child.Id, "Rotation", 1f, 45f, EasingType.EaseInQuad);
        animation.AddKeyframe(doc, child.Id, "Position", 2f, new Vec2(1, 2));
        animation.AddKeyframe(doc, child.Id, "FillColor", 3f, new ColorRgba(10, 20, 30, 40), EasingType.Hold);
        return doc;
    }

    [Fact]
    public void A_saved_project_loads_back_with_everything_it_holds()
    {
        var doc = FullDocument();
        string path = Path.Combine(_dir, "art.pcanvas.json");
        var persistence = new PersistenceService();

        persistence.SaveProject(doc, path);
        var loaded = persistence.LoadProject(path);

        // Comparing serialized text checks every saved field at once. The separate checks cover
        // state set on load: the file path, a clear IsDirty flag, LayerId on nested children and
        // the decoded pixels.
        Assert.Equal(PersistenceService.SerializeProject(doc), PersistenceService.SerializeProject(loaded));
        Assert.Equal(path, loaded.FilePath);
        Assert.False(loaded.IsDirty);
        var group = loaded.Layers[0].Nodes.OfType<GroupNode>().Single();
        Assert.Equal(loaded.Layers[0].Id, group.Children[0].LayerId);
        var image = loaded.Layers[0].GetEffect<ImageTextureEffect>()!.Image!;
        Assert.Equal([0xFF112233u, 0x80445566u], image.CopyPixels());
    }

    /// <summary>
    /// Each name selects one change to an otherwise valid project in the theory below.
    /// </summary>
    public static TheoryData<string> Faults => new()
    {
        "schema", "duplicate-id", "id-shared-with-layer", "too-deep", "children-on-shape", "unknown-shape",
        "camera-zoom", "not-finite", "ripple-count", "texture-size", "key-value", "easing", "no-layers",
    };

    [Theory]
    [MemberData(nameof(Faults))]
    public void A_project_that_breaks_a_rule_is_refused(string fault)
    {
        var doc = new Document();
        var group = new GroupNode();
        group.Children.Add(new CircleNode());
        doc.Layers[0].AddNode(new CircleNode());
        doc.Layers[0].AddNode(group);
        // The fault is written into the JSON of a valid document whose nodes[0] is a lone circle
        // and whose nodes[1] is a group holding a circle.
        var root = JObject.Parse(PersistenceService.SerializeProject(doc));
        var layer = (JObject)root["Layers"]![0]!;
        var nodes = (JArray)layer["Nodes"]!;
        var effects = (JArray)layer["Effects"]!;
        var tracks = (JArray)root["Timeline"]!["Tracks"]!;
        // A Float keyframe template that the key-value and easing cases spoil before adding it to
        // a track.
        var key = new JObject { ["Time"] = 0, ["Easing"] = 0, ["Value"] = 1 };
        switch (fault)
        {
            case "schema": root["SchemaVersion"] = "2.0"; break;
            case "duplicate-id": nodes[1]["Id"] = nodes[0]["Id"]; break;
            case "id-shared-with-layer": nodes[1]["Children"]![0]!["Id"] = layer["Id"]; break;
            // Builds MaxNestingDepth + 1 nested copies of the group, each with a new id, one level
            // more than the limit.
            case "too-deep":
                var chain = new JArray();
                for (int i = 0; i <= GroupNode.MaxNestingDepth; i++)
                {
                    var g = (JObject)nodes[1].DeepClone();
                    g["Id"] = Guid.NewGuid();
                    g["Children"] = chain;
                    chain = new JArray(g);
                }
                nodes[1] = chain[0];
                break;
            case "children-on-shape": nodes[0]["Children"] = new JArray(); break;
            case "unknown-shape": nodes[0]["Type"] = "StarNode"; break;
            case "camera-zoom": root["Camera"]!["Zoom"] = 0; break;
            case "not-finite": nodes[0]["Rotation"] = double.NaN; break;
            // The loader refuses a ripple Count of 65.
            case "ripple-count": effects.Add(new JObject { ["Type"] = "RippleEffect", ["Count"] = 65 }); break;
            case "texture-size":
                // The data encode 2×1 pixels while the header claims a width of 3, so the size and
                // the data disagree.
                string data = TextureCodec.Encode(new ImageTexture(2, 1, [1, 2]));
                effects.Add(new JObject
                {
                    ["Type"] = "ImageTextureEffect",
                    ["Image"] = new JObject { ["Format"] = TextureCodec.Format, ["Width"] = 3, ["Height"] = 1, ["Data"] = data },
                });
                break;
            case "key-value":
                // A Vec2-shaped object is given as the value on a Float track.
                key["Value"] = new JObject { ["X"] = 1, ["Y"] = 2 };
                tracks.Add(new JObject { ["TargetNodeId"] = nodes[0]["Id"], ["TargetProperty"] = "Rotation", ["ValueType"] = "Float", ["Keyframes"] = new JArray(key) });
                break;
            case "easing":
                // The loader refuses 99 as an easing value.
                key["Easing"] = 99;
                tracks.Add(new JObject { ["TargetNodeId"] = nodes[0]["Id"], ["TargetProperty"] = "Rotation", ["ValueType"] = "Float", ["Keyframes"] = new JArray(key) });
                break;
            case "no-layers": root.Remove("Layers"); break;
        }
        string path = Path.Combine(_dir, "bad.pcanvas.json");
        File.WriteAllText(path, root.ToString());

        Assert.Throws<InvalidDataException>(() => new PersistenceService().LoadProject(path));
    }

    [Fact]
    public void A_failed_atomic_write_leaves_the_old_file_and_no_temporary_file()
    {
        string path = Path.Combine(_dir, "out.txt");
        // Write hands the callback a stream for the new content. The test checks that the target
        // is replaced only when the callback completes.
        AtomicFile.Write(path, s => s.Write("old"u8));

        Assert.Throws<IOException>(() => AtomicFile.Write(path, s =>
        {
            s.Write("half"u8);
            throw new IOException("disk gone");
        }));

        Assert.Equal("old", File.ReadAllText(path));
        // The directory holds only the target, so the failed write's temporary file was removed.
        Assert.Equal([path], Directory.GetFiles(_dir));
        AtomicFile.Write(path, s => s.Write("new"u8));
        Assert.Equal("new", File.ReadAllText(path));
    }
}
