/*
 * Turns a document's shown state into an SVG string, and optionally writes that string to a file.
 * ShownFrame chooses either the evaluated animation or a model snapshot, together with the camera
 * framing. A new Writer then walks the visible layers, folding each layer's nodes into nested
 * groups and masks, with the masks collected in a shared defs buffer and the issues in a
 * de-duplicated list. When image fallback is requested, a layer with rasterizable issues is rolled
 * back and replaced by a PNG from RenderLayer, using a renderer obtained through ExportThread.
 * ExportAsync encodes the result as UTF-8 without a byte-order mark and passes the bytes to
 * AtomicFile.
 */
using System.Globalization;
using System.Text;
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using WinMedia = System.Windows.Media;
using WinImaging = System.Windows.Media.Imaging;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>Exports the document's current shape as Inkscape SVG, one layer group per visible
/// layer. Shapes are written as SVG elements and blends as masks. Layers the shape vocabulary
/// cannot reproduce exactly can instead be rendered by the canvas renderer and embedded at the
/// exported size. The file is written atomically.</summary>
public sealed class SvgExportService
{
    /// <summary>
    /// Stroke width in layer units: elements multiply it by 1/|accumulated node scale|, so a node
    /// scaled by 2 writes stroke-width 1 locally, which draws 2 wide after its own scale.
    /// </summary>
    public const float StrokeWidth = 2f;
    /// <summary>The background rect's id.</summary>
    public const string BackgroundId = "background";
    /// <summary>The mask region, large enough to cover any drawing.</summary>
    private const string MaskExtent = "x='-1000000' y='-1000000' width='2000000' height='2000000'";

    /// <summary>
    /// Natural paints the node's own colors; White and Black paint the shape solid into luminance
    /// masks, where white keeps the masked content and black hides it.
    /// </summary>
    private enum Paint { Natural, White, Black }
    private readonly IAnimationService _animation;
    /// <summary>
    /// Null means no renderer is available, so ExportAsync rejects rasterizeInexact.
    /// </summary>
    private readonly Func<IRenderingService>? _createRenderer;
    /// <summary>
    /// Passed to ExportThread.RunAsync with the factory: true when renderers come from a
    /// caller-supplied factory, false when one fixed renderer is wrapped.
    /// </summary>
    private readonly bool _ownsRenderers;

    public SvgExportService(IAnimationService animation, Func<IRenderingService>? createRenderer = null)
    { _animation = animation; _createRenderer = createRenderer; _ownsRenderers = true; }

    /// <summary>
    /// Wraps the single renderer in a factory that returns the same instance on every call.
    /// </summary>
    public SvgExportService(IAnimationService animation, IRenderingService renderer)
    { _animation = animation; _createRenderer = () => renderer; _ownsRenderers = false; }

    /// <summary>Writes the SVG to <paramref name="filePath"/>. With <paramref name="rasterizeInexact"/>,
    /// layers that cannot be written exactly are rendered as images on the export thread.</summary>
    public async Task<SvgExportResult> ExportAsync(Document document, string filePath,
        bool rasterizeInexact = false, CancellationToken cancellationToken = default)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(filePath);
        // Checked before any work, so the caller learns of the missing renderer before a file is
        // touched.
        if (rasterizeInexact && _createRenderer == null)
            throw new InvalidOperationException("Image fallback needs a renderer.");
        // Computed on the calling thread, so camera-size errors and the animation evaluation
        // happen before the export thread starts.
        var frame = ShownFrame(document);
        SvgExportResult? result = null;
        if (rasterizeInexact)
            await ExportThread.RunAsync(_createRenderer, _ownsRenderers, async renderer =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                // A null renderer gives a writer with no rasterizer, and the output then matches
                // the plain branch below.
                result = new Writer(renderer == null ? null : layer => RenderLayer(renderer, frame, layer))
                    .Write(frame.Scene, frame.Center, frame.Zoom, frame.Width, frame.Height);
                cancellationToken.ThrowIfCancellationRequested();
                // UTF8Encoding(false) omits the byte-order mark; the XML declaration already names
                // UTF-8.
                var bytes = new UTF8Encoding(false).GetBytes(result.Svg);
                await AtomicFile.WriteAsync(filePath,
                    stream => stream.WriteAsync(bytes, cancellationToken).AsTask());
            });
        else
        {
            // Cancellation is checked before and after building, but not while the string is being
            // built.
            cancellationToken.ThrowIfCancellationRequested();
            result = new Writer(null).Write(frame.Scene, frame.Center, frame.Zoom, frame.Width, frame.Height);
            cancellationToken.ThrowIfCancellationRequested();
            var bytes = new UTF8Encoding(false).GetBytes(result.Svg);
            await AtomicFile.WriteAsync(filePath,
                stream => stream.WriteAsync(bytes, cancellationToken).AsTask());
        }
        return result!;
    }

    /// <summary>
    /// Same output as the non-rasterizing export, returned in memory without writing a file.
    /// </summary>
    public SvgExportResult Build(Document document)
    {
        var f = ShownFrame(document);
        return new Writer(null).Write(f.Scene, f.Center, f.Zoom, f.Width, f.Height);
    }

    /// <summary>Writes the shape at an explicitly chosen framing and <b>pixel size</b>, with the
    /// pixel dimensions as the SVG's size and view box.</summary>
    public static SvgExportResult BuildScene(Document scene, Vec2 center, float zoom, int width, int height) =>
        new Writer(null).Write(scene, center, Math.Max(0.0001f, zoom), width, height);

    /// <summary>Returns the shape as shown: the animation evaluated at the current time while
    /// previewing, a snapshot of the model otherwise.</summary>
    private Frame ShownFrame(Document document)
    {
        ArgumentNullException.ThrowIfNull(document);
        var camera = document.RenderCamera;
        // Casting truncates fractional camera sizes, so 1920.7 becomes 1920 pixels.
        int width = (int)camera.Size.X, height = (int)camera.Size.Y;
        // The 8192 cap bounds RenderLayer's pixel buffer at 8192×8192 uints, 256 MiB.
        if (width < 1 || height < 1 || width > 8192 || height > 8192)
            throw new ArgumentOutOfRangeException(nameof(document), "The render camera must be between 1 and 8192 pixels.");
        // Evaluation happens only while previewing with at least one track; otherwise a snapshot
        // of the model is used.
        var shown = document.Timeline.IsPreviewing && document.Timeline.Tracks.Count > 0
            ? _animation.Evaluate(document, document.Timeline.CurrentTime)
            : PersistenceService.CreateSnapshot(document);
        // Clamping zoom to 0.0001 keeps the SVG scale positive and non-zero, even for a zero or
        // negative camera zoom.
        return new Frame(shown, camera.Position, Math.Max(0.0001f, camera.Zoom), width, height);
    }

    /// <summary>Renders one layer through the canvas renderer at the exported size and returns it
    /// as a PNG data URI. The image covers the whole frame, so the writer places it at the origin.</summary>
    private static string RenderLayer(IRenderingService renderer, Frame frame, Layer layer)
    {
        // A throwaway document with a transparent background and the export's camera, so the image
        // holds only this layer's pixels.
        var document = new Document
        {
            BackgroundColor = new ColorRgba(0, 0, 0, 0),
            ViewportOffset = frame.Center,
            ViewportZoom = frame.Zoom,
        };
        // Clearing first makes the layer render alone, whatever the new document starts with.
        document.Layers.Clear();
        document.Layers.Add(layer);
        // One uint per pixel, read as Bgra32 with a stride of width × 4 bytes.
        var pixels = new uint[frame.Width * frame.Height];
        renderer.RenderDocumentInto(document, frame.Width, frame.Height, pixels);
        var source = WinMedia.Imaging.BitmapSource.Create(
            frame.Width, frame.Height, 96, 96, WinMedia.PixelFormats.Bgra32, null, pixels, frame.Width * 4);
        var encoder = new WinImaging.PngBitmapEncoder();
        encoder.Frames.Add(WinImaging.BitmapFrame.Create(source));
        using var ms = new MemoryStream();
        encoder.Save(ms);
        // GetBuffer can be longer than the written data, so only ms.Length bytes are encoded.
        return "data:image/png;base64," + Convert.ToBase64String(ms.GetBuffer(), 0, (int)ms.Length);
    }

    /// <summary>One shown instant as the writer renders it — the model itself, or the shown
    /// animation at the current frame.</summary>
    private sealed record Frame(Document Scene, Vec2 Center, float Zoom, int Width, int Height);

    /// <summary>
    /// Holds the state of one export: the mask counter, defs and issues grow across all layers, so
    /// every Write needs a new Writer.
    /// </summary>
    private sealed class Writer
    {
        /// <summary>
        /// When null, layers with inexact features stay as shapes and their issues are reported.
        /// </summary>
        private readonly Func<Layer, string>? _rasterize;
        /// <summary>
        /// Numbers masks m1, m2, … across the whole document; it is never reset, even when a
        /// rolled-back layer discards its masks, so ids stay unique.
        /// </summary>
        private int _maskCount;
        private readonly StringBuilder _defs = new();
        private readonly List<SvgExportIssue> _issues = [];
        /// <summary>
        /// Keys by feature and target for de-duplication; cleared per layer, so an issue repeats
        /// only once per layer per target.
        /// </summary>
        private readonly HashSet<(string Feature, string Target)> _seen = [];

        public Writer(Func<Layer, string>? rasterize) => _rasterize = rasterize;

        public SvgExportResult Write(Document scene, Vec2 center, float zoom, int width, int height)
        {
            // Shifts the camera center to the origin, scales by zoom, then moves the origin to the
            // frame's middle plus half a pixel: with 800×600, zoom 2 and center (10, 20), the
            // point (10, 20) lands at (400.5, 300.5).
            string root = $"translate({N(width * 0.5f + 0.5f)} {N(height * 0.5f + 0.5f)}) " +
                          $"scale({N(zoom)}) translate({N(-center.X)} {N(-center.Y)})";
            var body = new StringBuilder();
            int index = 0;
            foreach (var layer in scene.Layers)
            {
                // Counts hidden layers too, so ids and default labels follow each layer's position
                // in the list.
                index++;
                if (!layer.Visible) continue;
                _seen.Clear();
                string label = string.IsNullOrEmpty(layer.Name) ? $"Layer {index}" : layer.Name;
                body.Append($"<g id='layer-{index}' inkscape:groupmode='layer' inkscape:label='{Escape(label)}'")
                    .Append(LayerBlend(layer, label))
                    .Append(">\n");
                // Marks where this layer's masks and issues start, so they can be rolled back if
                // the layer becomes an image.
                int defsMark = _defs.Length, issueMark = _issues.Count;
                // Built before deciding how to emit the layer, because its reported issues decide
                // that.
                string contents = Sequence(layer.Nodes, Paint.Natural, 1f, 0f);
                // Effects are reported as rasterizable, so with a rasterizer any enabled effect
                // turns the layer into an image.
                foreach (var effect in layer.Effects)
                    if (effect.Enabled) Report($"{effect.Type} effect", label, "omitted; layer effects have no SVG equivalent yet");
                // Rasterizable losses mean the layer could not be reproduced faithfully, so the
                // whole layer is rendered by the canvas renderer instead of written as shapes.
                var inexact = _issues.Skip(issueMark).Where(i => i.Rasterizable).ToList();
                if (_rasterize != null && inexact.Count > 0)
                {
                    // Truncating drops only this layer's masks; mask ids already used stay
                    // consumed.
                    _defs.Length = defsMark;
                    _issues.RemoveAll(inexact.Contains);
                    // The image sits outside the root transform and at the origin, because the
                    // render already applied the camera framing.
                    body.Append($"<image width='{width}' height='{height}' href='{_rasterize(layer)}'/>\n");
                    string causes = string.Join(", ", inexact.Select(i => i.Feature.ToLowerInvariant()).Distinct());
                    _issues.Add(new SvgExportIssue("Layer embedded as image", label,
                        $"rendered at {width}×{height} by the canvas renderer because of: {causes}", false));
                }
                else
                {
                    // Layer position, rotation and scale follow the root transform, so they act in
                    // scene coordinates before the camera mapping.
                    body.Append($"<g transform='{root}{TransformList(layer.Transform, layer.Rotation, 1f, true)}'>\n")
                        .Append(contents).Append("</g>\n");
                }
                body.Append("</g>\n");
            }
            var svg = new StringBuilder();
            svg.Append("<?xml version='1.0' encoding='UTF-8'?>\n");
            svg.Append($"<svg xmlns='http://www.w3.org/2000/svg' xmlns:inkscape='http://www.inkscape.org/namespaces/inkscape' " +
                       $"width='{width}' height='{height}' viewBox='0 0 {width} {height}'>\n");
            // Defs are written only when some layer produced a mask.
            if (_defs.Length > 0) svg.Append("<defs>\n").Append(_defs).Append("</defs>\n");
            var bg = scene.BackgroundColor;
            // A fully transparent background writes no rect at all.
            if (bg.A > 0)
                svg.Append($"<rect id='{BackgroundId}' width='{width}' height='{height}' fill='{Rgb(bg)}'{Opacity("fill-opacity", bg)}/>\n");
            svg.Append(body).Append("</svg>\n");
            return new SvgExportResult(svg.ToString(), _issues.ToArray());
        }

        /// <summary>A layer's compositing mode becomes its group's mix-blend-mode; subtract has
        /// no SVG equivalent and is exported as normal with a notice.</summary>
        private string LayerBlend(Layer layer, string label)
        {
            // Add and Subtract report as non-rasterizable, so they never trigger image fallback;
            // Normal and any other mode get no style.
            switch (layer.BlendMode)
            {
                case LayerBlendMode.Multiply:
                    return " style='mix-blend-mode:multiply'";
                case LayerBlendMode.Screen:
                    return " style='mix-blend-mode:screen'";
                case LayerBlendMode.Add:
                    Report("Add layer blend", label,
                        "written as mix-blend-mode:plus-lighter, which some viewers ignore", rasterizable: false);
                    return " style='mix-blend-mode:plus-lighter'";
                case LayerBlendMode.Subtract:
                    Report("Subtract layer blend", label,
                        "drawn with normal blending; SVG has no subtract blend", rasterizable: false);
                    return "";
                default:
                    return "";
            }
        }

        /// <summary>Folds nodes into one element in order, each node toggling against the
        /// accumulated area according to its blend mode.</summary>
        private string Sequence(IReadOnlyList<SdfNode> nodes, Paint paint, float scale, float dilate)
        {
            // Holds the accumulated area; masks wrap everything drawn so far by inserting a group
            // around it.
            var acc = new StringBuilder();
            // Nodes painted into acc in natural or mask paint; used for the stroke and overlap
            // checks.
            var drawn = new List<SdfNode>();
            // Overlap checks only apply to the artwork itself; a mask's basis shape overlaps by design.
            bool natural = paint == Paint.Natural;
            foreach (var node in nodes)
            {
                if (!node.Visible || !HasShape(node)) continue;
                // The first shape starts the area whatever its blend mode, so a leading subtract
                // or intersect node is drawn as a plain shape.
                if (drawn.Count == 0 && acc.Length == 0)
                {
                    acc.Append(Element(node, paint, scale, dilate));
                    drawn.Add(node);
                    continue;
                }
                if (node.Smoothing > 0f)
                    Report("Smooth blend",
                        Name(node), $"exported as a hard {node.BlendMode.ToString().ToLowerInvariant()}", rasterizable: true);
                if (natural && node.BlendMode != BlendMode.Union && drawn.Any(Stroked))
                    Report("Stroke on cut edge", Name(node), "omitted; SVG strokes only each shape's own outline", rasterizable: true);
                switch (node.BlendMode)
                {
                    case BlendMode.Union:
                        string unionPart = Element(node, paint, scale, dilate);
                        // Zero-scale nodes produce nothing and are neither overlap-checked nor
                        // recorded.
                        if (unionPart.Length == 0) break;
                        if (natural) CheckOverlap(drawn, node);
                        acc.Append(unionPart);
                        drawn.Add(node);
                        break;
                    case BlendMode.Intersect:
                        if (natural && drawn.Any(d => !SameLook(d, node)))
                            Report("Intersect colors", Name(node), "the earlier shapes keep their colors; the canvas uses this shape's color near its edge", rasterizable: true);
                        // Intersect masks have no white backdrop, so only the inside of the white
                        // shape survives.
                        Wrap(acc, Element(node, Paint.White, scale, 0f), keepInside: true);
                        break;
                    case BlendMode.Subtract:
                        // Subtract uses a white backdrop with the shape in black, hiding the
                        // inside. Later union nodes are appended outside the mask group, so for A
                        // union, B subtract, C union, shape C is not cut.
                        Wrap(acc, Element(node, Paint.Black, scale, 0f), keepInside: false);
                        break;
                    case BlendMode.Carve:
                        // Carve cuts a hole grown by the offset, then draws the node inside it,
                        // leaving a gap of that width around the node.
                        float carveOffset = node.CarveOffset;
                        if (carveOffset < 0f)
                        {
                            Report("Negative carve offset", Name(node), "carved without the offset", rasterizable: true);
                            carveOffset = 0f;
                        }
                        // Dilation is carried in layer units: an offset of 3 inside a group scaled
                        // by 2 becomes 6, a 12-wide mask stroke that grows the hole 6 units
                        // outward.
                        Wrap(acc, Element(node, Paint.Black, scale, carveOffset * MathF.Abs(scale)), keepInside: false);
                        // The node itself is drawn undilated in mask terms, with the sequence's
                        // own paint and dilation.
                        acc.Append(Element(node, paint, scale, dilate));
                        drawn.Add(node);
                        break;
                }
            }
            return acc.ToString();
        }

        /// <summary>Reports once when the node overlaps an earlier shape of a different look, or
        /// is itself stroked or translucent; the SVG paints it over the earlier shapes.</summary>
        private void CheckOverlap(List<SdfNode> drawn, SdfNode node)
        {
            // The new node is checked against every natural shape drawn before it; the early
            // return limits it to one report per node.
            var bounds = node.GetBounds();
            foreach (var earlier in drawn)
                if (Overlaps(bounds, earlier.GetBounds())
                    && (!SameLook(earlier, node) || Stroked(node) || !Opaque(node)))
                {
                    Report("Overlapping shapes", Name(node),
                        "painted over earlier shapes in layer order; the canvas shows the shape whose edge is farthest and strokes only the combined outline");
                    return;
                }
        }

        /// <summary>
        /// Uses strict comparisons, so boxes that only touch at an edge do not count as
        /// overlapping.
        /// </summary>
        private static bool Overlaps(Aabb a, Aabb b) =>
            a.Min.X < b.Max.X && b.Min.X < a.Max.X && a.Min.Y < b.Max.Y && b.Min.Y < a.Max.Y;

        /// <summary>
        /// A group counts as stroked when any visible descendant leaf has its stroke enabled.
        /// </summary>
        private static bool Stroked(SdfNode node) => node is GroupNode group
            ? group.Children.Any(c => c.Visible && Stroked(c)) : node.StrokeEnabled;

        /// <summary>Opaque means no translucent fill anywhere in the shape.</summary>
        private static bool Opaque(SdfNode node) => node is GroupNode group
            ? group.Children.All(c => !c.Visible || Opaque(c)) : node.FillColor.A == 255;

        /// <summary>Shapes whose fill, stroke visibility and stroke color all match paint as one
        /// solid; hiding a stroke still counts as different.</summary>
        private static bool SameLook(SdfNode a, SdfNode b) =>
            a is not GroupNode && b is not GroupNode
            && a.FillColor.Equals(b.FillColor)
            && a.StrokeEnabled == b.StrokeEnabled
            && (!a.StrokeEnabled || a.StrokeColor.Equals(b.StrokeColor));

        /// <summary>Cuts or clips the accumulated area with a mask holding the given shape.</summary>
        private void Wrap(StringBuilder acc, string maskShape, bool keepInside)
        {
            // Mask content uses the user space of the masked group, which shares the accumulated
            // shapes' transforms, so the mask shape lines up with them.
            string id = $"m{++_maskCount}";
            _defs.Append($"<mask id='{id}' maskUnits='userSpaceOnUse' {MaskExtent}>\n");
            if (!keepInside) _defs.Append($"<rect {MaskExtent} fill='white'/>\n");
            _defs.Append(maskShape).Append("</mask>\n");
            // Inserting at the start wraps all earlier content, so each further mask nests around
            // the previous ones.
            acc.Insert(0, $"<g mask='url(#{id})'>\n").Append("</g>\n");
        }

        /// <summary>Whether a node leaves anything visible: any leaf, or a group with a visible
        /// child that does.</summary>
        private static bool HasShape(SdfNode node) => node is not GroupNode group
            || group.Children.Any(c => c.Visible && HasShape(c));

        /// <summary>One node drawn in isolation; group transforms nest rather than being baked
        /// into the children.</summary>
        private string Element(SdfNode node, Paint paint, float scale, float dilate)
        {
            // The product of all enclosing node scales, starting from 1 at the layer.
            float worldScale = scale * node.Scale;
            // Near-zero scale would make unit divide by zero, so such nodes emit nothing.
            if (MathF.Abs(worldScale) < 1e-6f) return "";
            // An annulus is drawn without its rotation.
            float geomAngle = node is AnnulusNode ? 0f : node.Rotation;
            string open = "<g" + Transform(node.Position, geomAngle, node.Scale) + ">\n";
            // The group's own transform wraps its children, which then run as a nested sequence
            // with the accumulated scale.
            if (node is GroupNode group)
            {
                // Both are reported as rasterizable, so either one can push the layer to an image.
                if (group.Offset != 0f) Report("Group offset", Name(node), "omitted", rasterizable: true);
                if (group.Outline > 0f) Report("Group outline", Name(node), "drawn as the filled shape", rasterizable: true);
                return open + Sequence(group.Children, paint, worldScale, dilate) + "</g>\n";
            }
            // Converts layer-unit widths into the node's local units: with a world scale of −4,
            // unit is 0.25.
            float unit = 1f / MathF.Abs(worldScale);
            string shape = Shape(node, unit, paint, dilate);
            return shape.Length == 0 ? "" : open + shape + "</g>\n";
        }

        /// <summary>Kinds expressible as a single flat-uniform element; anything else is omitted
        /// with a notice.</summary>
        private string Shape(SdfNode node, float unit, Paint paint, float dilate)
        {
            switch (node)
            {
                case CircleNode c:
                    return Area($"<circle r='{N(c.Radius)}'", node, unit, paint, dilate);
                case EllipseNode e:
                    return Area($"<ellipse rx='{N(e.Radii.X)}' ry='{N(e.Radii.Y)}'", node, unit, paint, dilate);
                case RectNode r:
                    // Corner radius is clamped to [0, half the shorter side], the largest radius a
                    // rect can render.
                    return Area($"<rect x='{N(-r.Size.X / 2f)}' y='{N(-r.Size.Y / 2f)}' width='{N(r.Size.X)}' height='{N(r.Size.Y)}' " +
                                $"rx='{N(Math.Clamp(r.CornerRadius, 0f, MathF.Min(r.Size.X, r.Size.Y) * 0.5f))}'", node, unit, paint, dilate);
                case CapsuleNode cap:
                    // A capsule is a rect fully rounded on its shorter side.
                    return Area($"<rect x='{N(-cap.Size.X / 2f)}' y='{N(-cap.Size.Y / 2f)}' width='{N(cap.Size.X)}' height='{N(cap.Size.Y)}' " +
                                $"rx='{N(MathF.Min(cap.Size.X, cap.Size.Y) * 0.5f)}'", node, unit, paint, dilate);
                case RegularPolygonNode reg:
                    return Area($"<path d='{Polygon(RegularVertices(reg))}'", node, unit, paint, dilate);
                case PolyNode poly:
                    // Fewer than three vertices encloses no area, so nothing is written.
                    return poly.Vertices.Count >= 3
                        ? Area($"<path d='{Polygon(poly.Vertices)}'", node, unit, paint, dilate, evenOdd: true)
                        : "";
                case PolyCurveNode curve:
                    return curve.Points.Count >= 3
                        ? Area($"<path d='{PolyCurve(curve.Points)}'", node, unit, paint, dilate, evenOdd: true)
                        : "";
                case AnnulusNode ring:
                    // An annulus is a circle at the mean radius, stroked as wide as the ring:
                    // outer 10 and inner 6 give r 8 with width 4, covering radii 6 to 10.
                    float ringWidth = MathF.Max(0f, ring.OuterRadius - ring.InnerRadius);
                    return ringWidth <= 0f
                        ? ""
                        : Band($"<circle r='{N((ring.OuterRadius + ring.InnerRadius) / 2f)}'", ringWidth, node, unit, paint, dilate);
                case StrokeNode stroke:
                    return stroke.Segments.Count == 0
                        ? ""
                        : Band($"<path d='{Stroke(stroke.Segments)}'", MathF.Max(0.001f, stroke.Thickness), node, unit, paint, dilate);
                case BezierNode bez:
                    return bez.Points.Count < 3
                        ? ""
                        : Band($"<path d='{Bezier(bez.Points)}'", MathF.Max(0f, bez.Thickness), node, unit, paint, dilate);
                case SdfTextNode text:
                    return Text(text, unit, paint, dilate);
                default:
                    // Reported as rasterizable, so an unknown kind can trigger image fallback.
                    Report("Unsupported shape", Name(node), $"{node.GetType().Name} omitted");
                    return "";
            }
        }

        private static List<Vec2> RegularVertices(RegularPolygonNode reg)
        {
            // Fewer than three sides is raised to a triangle.
            int sides = Math.Max(3, reg.Sides);
            var vertices = new List<Vec2>();
            for (int i = 0; i < sides; i++)
            {
                // Vertices sit half a step off the axis: four sides give 45°, 135°, 225° and 315°,
                // an axis-aligned square.
                double angle = Math.PI * (2 * i + 1) / sides;
                vertices.Add(new Vec2((float)(reg.Radius * Math.Cos(angle)), (float)(reg.Radius * Math.Sin(angle))));
            }
            return vertices;
        }

        private static string PolyCurve(IReadOnlyList<Vec2> points)
        {
            // Points form anchor, control, control triples; extra points beyond a multiple of
            // three are ignored.
            int segments = points.Count / 3;
            var d = new StringBuilder("M " + P(points[0]));
            for (int i = 0; i < segments; i++)
                d.Append($" C {P(points[3 * i + 1])} {P(points[3 * i + 2])} {P(points[(3 * i + 3) % points.Count])}");
            return d + " Z";
        }

        private static string Stroke(IEnumerable<StrokeNode.Segment> segments)
        {
            var d = new StringBuilder();
            // Each segment is its own subpath, so round caps draw at both ends of every segment.
            foreach (var segment in segments)
                d.Append($"M {P(segment.A)} L {P(segment.B)} ");
            return d.ToString().TrimEnd();
        }

        private static string Bezier(IReadOnlyList<Vec2> points)
        {
            var d = new StringBuilder("M " + P(points[0]));
            // Pairs of control and end points form quadratics: five points give two curves, and a
            // fourth point with no partner is dropped.
            for (int i = 0; i < (points.Count - 1) / 2; i++)
                d.Append($" Q {P(points[2 * i + 1])} {P(points[2 * i + 2])}");
            return d.ToString();
        }

        private static string Area(string element, SdfNode node, float unit, Paint paint, float dilate, bool evenOdd = false)
        {
            // Mask paints dilate the shape by stroking its outline in the mask color.
            string rule = evenOdd ? " fill-rule='evenodd'" : "";
            // A mask stroke of 2 × dilate × unit spreads half outside the outline, growing the
            // shape by dilate in layer units.
            return paint switch
            {
                Paint.White => $"{element} fill='white'{rule}{(dilate > 0f ? $" stroke='white' stroke-width='{N(2f * dilate * unit)}' stroke-linejoin='round'" : "")}/>\n",
                Paint.Black => $"{element} fill='black'{rule}{(dilate > 0f ? $" stroke='black' stroke-width='{N(2f * dilate * unit)}' stroke-linejoin='round'" : "")}/>\n",
                _ => $"{element} fill='{Rgb(node.FillColor)}'{Opacity("fill-opacity", node.FillColor)}{rule}" +
                     (node.StrokeEnabled ? $" stroke='{Rgb(node.StrokeColor)}'{Opacity("stroke-opacity", node.StrokeColor)} stroke-width='{N(StrokeWidth * unit)}' stroke-linejoin='round'" : "") + "/>\n",
            };
        }

        private static string Band(string element, float width, SdfNode node, float unit, Paint paint, float dilate)
        {
            // Mask paints widen the band by the dilation on both sides.
            if (paint != Paint.Natural)
                return $"{element}{LineAttrs} stroke='{(paint == Paint.White ? "white" : "black")}' stroke-width='{N(width + 2f * dilate * unit)}'/>\n";
            // The node's stroke band paints first at width + 2 unit; the fill band then paints on
            // top, narrowed by 2 unit when stroked, and only while it keeps a positive width.
            var bands = new StringBuilder();
            // Converts StrokeWidth into local units so its drawn width is the same at any node
            // scale.
            float strokeWidth = StrokeWidth * unit;
            if (node.StrokeEnabled)
                bands.Append($"{element}{LineAttrs} stroke='{Rgb(node.StrokeColor)}'{Opacity("stroke-opacity", node.StrokeColor)} stroke-width='{N(width + strokeWidth)}'/>\n");
            // A 3-wide band with stroke enabled and unit 1 gets a fill band 1 wide on top of a
            // stroke band 5 wide.
            float fillWidth = node.StrokeEnabled ? width - strokeWidth : width;
            if (fillWidth > 0f)
                bands.Append($"{element}{LineAttrs} stroke='{Rgb(node.FillColor)}'{Opacity("stroke-opacity", node.FillColor)} stroke-width='{N(fillWidth)}'/>\n");
            return bands.ToString();
        }

        private string Text(SdfTextNode text, float unit, Paint paint, float dilate)
        {
            var provider = SdfGlyphLibrary.Provider;
            if (provider == null)
            {
                Report("Text", Name(text), "omitted; no font outlines are loaded");
                return "";
            }
            if (text.FontSize <= 0f || string.IsNullOrEmpty(text.Text)) return "";
            // Glyph outlines and advances scale by FontSize/100, so a size of 50 halves them.
            float scale = text.FontSize / 100f;
            var glyphs = text.Text.Select(c => provider.GetGlyph(text.FontName, c)).ToList();
            // The pen starts at minus half the total width, so the text centers on x = 0: two
            // glyphs with advance 60 and spacing 10 start at −65.
            float advance = -(glyphs.Sum(g => g.Item2 * scale) + (glyphs.Count > 1 ? (glyphs.Count - 1) * text.LetterSpacing : 0f)) / 2f;
            var d = new StringBuilder();
            foreach (var (segments, rawAdvance) in glyphs)
            {
                float glyphAdvance = rawAdvance * scale;
                // Each glyph is placed at the middle of its advance; in the example above, the
                // origins are −35 and 35.
                var origin = new Vec2(advance + glyphAdvance / 2f, 0f);
                AppendContours(d, segments, origin, scale);
                advance += glyphAdvance + text.LetterSpacing;
            }
            // Glyphs with no segments, such as spaces, add nothing; text with no contours writes
            // nothing.
            if (d.Length == 0) return "";
            string element = "<path d='" + d.ToString().TrimEnd() + "'";
            // Glyph fills use the even-odd rule, so counters stay open.
            if (text.FillEnabled) return Area(element, text, unit, paint, dilate, evenOdd: true);
            // Unfilled text only affects a mask when it is dilated, and then only as a stroked
            // outline.
            if (paint != Paint.Natural) return dilate > 0f
                ? $"{element} fill='none' stroke='{(paint == Paint.White ? "white" : "black")}' stroke-width='{N(2f * dilate * unit)}' stroke-linejoin='round'/>\n"
                : "";
            // Unfilled text in natural paint shows only its outline, and only when stroke is
            // enabled.
            return text.StrokeEnabled
                ? $"{element} fill='none' stroke='{Rgb(text.StrokeColor)}'{Opacity("stroke-opacity", text.StrokeColor)} stroke-width='{N(StrokeWidth * unit)}' stroke-linejoin='round'/>\n"
                : "";
        }

        /// <summary>Appends one glyph's sub-paths; a segment ending back at its sub-path's start
        /// becomes Z so the join uses the path's own line style.</summary>
        private static void AppendContours(StringBuilder d, List<(Vec2 A, Vec2 B)> segments, Vec2 origin, float scale)
        {
            Vec2 Map(Vec2 p) => origin + p * scale;
            Vec2? sub = null, prev = null;
            foreach (var (a, b) in segments)
            {
                // A new subpath starts at the first segment, or when a segment begins more than
                // 0.001 units from where the last one ended.
                if (prev is not { } last || (last - a).LengthSquared > 1e-6f)
                {
                    d.Append($"M {P(Map(a))} ");
                    sub = a;
                }
                // Reaching the subpath's start closes it with Z and clears prev, so the next
                // segment opens a new subpath.
                if (sub is { } first && (first - b).LengthSquared <= 1e-6f)
                {
                    d.Append("Z ");
                    sub = prev = null;
                    continue;
                }
                d.Append($"L {P(Map(b))} ");
                prev = b;
            }
        }

        private void Report(string feature, string target, string treatment, bool rasterizable = true)
        {
            // Only the first report of each feature and target pair in a layer is kept, with the
            // treatment and rasterizable flag from that report.
            if (_seen.Add((feature, target))) _issues.Add(new SvgExportIssue(feature, target, treatment, rasterizable));
        }

        /// <summary>
        /// Unnamed nodes are named by their type.
        /// </summary>
        private static string Name(SdfNode node) => string.IsNullOrEmpty(node.Name) ? node.GetType().Name : node.Name;

        private const string LineAttrs = " fill='none' stroke-linecap='round' stroke-linejoin='round'";

        private static string Transform(Vec2 position, float rotation, float scale)
        {
            string parts = TransformList(position, rotation, scale, false);
            return parts.Length == 0 ? "" : $" transform='{parts}'";
        }

        private static string TransformList(Vec2 position, float rotation, float scale, bool leading)
        {
            var parts = new List<string>();
            // Parts are listed as translate, rotate, scale, and SVG applies the rightmost first:
            // scale, then rotate, then translate.
            if (position.X != 0f || position.Y != 0f) parts.Add($"translate({N(position.X)} {N(position.Y)})");
            // Rotations up to 0.001 and scales within 0.001 of 1 are treated as identity and
            // omitted.
            if (MathF.Abs(rotation) > 0.001f) parts.Add($"rotate({N(rotation)})");
            if (MathF.Abs(scale - 1f) > 0.001f) parts.Add($"scale({N(scale)})");
            // The leading space lets the list be appended directly after the root transform.
            return parts.Count == 0 ? "" : (leading ? " " : "") + string.Join(" ", parts);
        }

        private static string Polygon(IReadOnlyList<Vec2> points) => "M " + string.Join(" L ", points.Select(P)) + " Z";

        private static string P(Vec2 p) => $"{N(p.X)} {N(p.Y)}";

        /// <summary>
        /// Gives at most four decimals, with no trailing zeros and a culture-independent point: 0.5
        /// gives "0.5" and 1.23456 gives "1.2346".
        /// </summary>
        private static string N(float v) => v.ToString("0.####", CultureInfo.InvariantCulture);

        /// <summary>
        /// Writes lowercase hex RGB; alpha is written separately by Opacity.
        /// </summary>
        private static string Rgb(ColorRgba c) => $"#{c.R:x2}{c.G:x2}{c.B:x2}";

        /// <summary>
        /// Full alpha writes nothing; alpha 128 gives 0.502.
        /// </summary>
        private static string Opacity(string attribute, ColorRgba c) => c.A == 255 ? "" : $" {attribute}='{(c.A / 255.0).ToString("0.###", CultureInfo.InvariantCulture)}'";

        /// <summary>
        /// The ampersand is replaced first, so the entities added afterwards are not escaped a
        /// second time.
        /// </summary>
        private static string Escape(string s) => s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;").Replace("\"", "&quot;");
    }
}
