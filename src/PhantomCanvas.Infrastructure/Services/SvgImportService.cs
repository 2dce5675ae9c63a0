/*
 * Converts an SVG document into canvas layers of scene nodes, a list of import issues and an
 * optional background color. Import parses the XML and checks for an svg root. A per-call Reader
 * then builds one viewport transform and walks the element tree recursively, cascading a Style and
 * composing Affine transforms on the way down. Each drawable element becomes either an exact
 * primitive node or a set of cubic-segment contours from Geometry or PathData. Those contours are
 * moved into world space and become filled polygon or curve nodes (grouped with union/subtract
 * blending when several are nested) or stroke nodes. Features that cannot be kept go through
 * Report, which records each feature/target pair once.
 */
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Reads the shapes an SVG document draws: paths, lines, polylines, polygons
/// and rectangles, circles and ellipses, with their fill, stroke geometry,
/// opacity and transforms.
///
/// SVG supports far more than flat filled shapes: gradients, clipping, masks,
/// filters, text, patterns and embedded bitmaps. Every feature that cannot be
/// kept faithfully is reported per element and imported without it, instead of
/// being silently dropped. The report is the contract — nothing is lost quietly.
///
/// A leading background rectangle is taken by the canvas itself and
/// reported rather than imported as a shape that gets a selection handle. An
/// Inkscape layer (a group whose <c>groupmode</c> is <c>layer</c>) becomes a
/// canvas layer, because that is the structure the artwork was authored in.
/// </summary>
public sealed class SvgImportService
{
    /// <summary>
    /// Elements outside this namespace are skipped together with their whole subtree, so foreign
    /// content embedded in the document is never walked.
    /// </summary>
    private static readonly XNamespace Svg = "http://www.w3.org/2000/svg";
    /// <summary>
    /// Supplies the groupmode attribute that marks a group as a layer and the label attribute used
    /// for layer, group and shape names.
    /// </summary>
    private static readonly XNamespace Inkscape = "http://www.inkscape.org/namespaces/inkscape";
    /// <summary>
    /// Only used to read the href of a gradient that inherits its stops from another gradient.
    /// </summary>
    private static readonly XNamespace XLink = "http://www.w3.org/1999/xlink";

    /// <summary>
    /// Hard bound on the number of shapes imported. A generator or a minified
    /// file can carry hundreds of thousands of geometries; building scene nodes
    /// for all of them would exhaust memory long before the artist can use the
    /// result. Imports beyond the bound are reported and left out.
    /// </summary>
    public const int MaxShapes = 20000;

    /// <summary>
    /// 64 × 1024 × 1024 characters; a larger document makes the XmlReader throw while loading,
    /// before any scene node is built.
    /// </summary>
    private const long MaxCharacters = 64L * 1024 * 1024;

    /// <summary>
    /// The file name without its extension names the layers that collect loose shapes, e.g.
    /// "logo.svg" gives "logo".
    /// </summary>
    public SvgImportResult ImportFile(string path, Camera camera)
    {
        using var stream = File.OpenRead(path);
        return Import(stream, camera, Path.GetFileNameWithoutExtension(path));
    }

    /// <summary>
    /// The text is encoded to UTF-8 bytes and parsed through the stream overload, so string and
    /// file input share one code path.
    /// </summary>
    public SvgImportResult Import(string svg, Camera camera, string name = "SVG")
    {
        using var stream = new MemoryStream(Encoding.UTF8.GetBytes(svg));
        return Import(stream, camera, name);
    }

    /// <summary>
    /// The camera decides where the drawing lands and at what scale; see Viewport. Both arguments
    /// are checked for null before any reading happens.
    /// </summary>
    public SvgImportResult Import(Stream svg, Camera camera, string name = "SVG")
    {
        ArgumentNullException.ThrowIfNull(svg);
        ArgumentNullException.ThrowIfNull(camera);

        // DTDs are skipped and no resolver is set, so no external entities or referenced files are
        // fetched while loading.
        var settings = new XmlReaderSettings
        {
            DtdProcessing = DtdProcessing.Ignore,
            XmlResolver = null,
            MaxCharactersInDocument = MaxCharacters,
        };
        // The reader is disposed right after loading; the whole tree is kept in memory as an
        // XDocument for the id lookups done later.
        XDocument xml;
        using (var reader = XmlReader.Create(svg, settings))
            xml = XDocument.Load(reader, LoadOptions.None);

        // The root must be named svg in the SVG namespace; an svg root written without the
        // namespace declaration fails this check and throws.
        var root = xml.Root;
        if (root is null || root.Name != Svg + "svg")
            throw new InvalidDataException("The file is not an SVG document (no <svg> root element).");

        // A new Reader holds all mutable import state, so each call starts with no layers, issues
        // or counted shapes. A blank name falls back to "SVG".
        return new Reader(xml, camera, string.IsNullOrWhiteSpace(name) ? "SVG" : name).Read(root);
    }

    /// <summary>
    /// Euclidean distance, used by PathData for the closing-line check on Z and for skipping
    /// zero-length arcs.
    /// </summary>
    private static float Distance(Vec2 a, Vec2 b) => MathF.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y));

    /// <summary>
    /// A 2D affine transform in SVG's column convention:
    /// x' = a·x + c·y + e, y' = b·x + d·y + f.
    /// </summary>
    private readonly record struct Affine(double A, double B, double C, double D, double E, double F)
    {
        /// <summary>
        /// Leaves every point unchanged; the starting value when composing transform lists and the
        /// value for elements without a transform.
        /// </summary>
        public static readonly Affine Identity = new(1, 0, 0, 1, 0, 0);

        public static Affine Translate(double x, double y) => new(1, 0, 0, 1, x, y);

        public static Affine Scale(double x, double y) => new(x, 0, 0, y, 0, 0);

        /// <summary>
        /// Positive angles turn +x toward +y: Rotate(90) maps (1,0) to (0,1), which appears
        /// clockwise in SVG's y-down space.
        /// </summary>
        public static Affine Rotate(double degrees)
        {
            var radians = degrees * Math.PI / 180;
            var cos = Math.Cos(radians);
            var sin = Math.Sin(radians);
            return new Affine(cos, sin, -sin, cos, 0, 0);
        }

        /// <summary>The product this·<paramref name="inner"/>: <paramref name="inner"/> applies first, then this.</summary>
        public Affine Then(Affine inner) => new(
            A * inner.A + C * inner.B,
            B * inner.A + D * inner.B,
            A * inner.C + C * inner.D,
            B * inner.C + D * inner.D,
            A * inner.E + C * inner.F + E,
            B * inner.E + D * inner.F + F);

        /// <summary>
        /// Arithmetic stays in double and converts to float only here, so long chains of Then do
        /// not lose precision along the way.
        /// </summary>
        public Vec2 Apply(double x, double y) =>
            new((float)(A * x + C * y + E), (float)(B * x + D * y + F));

        /// <summary>
        /// The area scale factor of the transform. Its square root gives the average stroke scale
        /// under unequal scaling or skew, e.g. scale(2,8) gives √16 = 4.
        /// </summary>
        public double Determinant => A * D - B * C;

        /// <summary>
        /// When the transform keeps angles (no skew), its scale and rotation.
        /// Lets circles, ellipses and uniformly scaled rectangles stay exact
        /// primitives instead of becoming polygons.
        /// </summary>
        public bool IsSimilarity(out double scale, out double rotation)
        {
            // Lengths of the images of the x and y unit vectors; sx is reported as the scale and
            // the direction of the x image as the rotation.
            var sx = Math.Sqrt(A * A + B * B);
            var sy = Math.Sqrt(C * C + D * D);
            scale = sx;
            rotation = Math.Atan2(B, A) * 180 / Math.PI;
            // Zero when the two image axes are perpendicular; a skew makes it non-zero.
            var dot = A * C + B * D;
            // Angles survive only when both axes scale equally (within 1e-6 relative) and stay
            // perpendicular. Rotate(30) passes with scale 1 and rotation 30; Scale(2,3) fails
            // because sx = 2 and sy = 3.
            return sx > 1e-12 && Math.Abs(sx - sy) <= 1e-6 * sx && Math.Abs(dot) <= 1e-6 * sx * sy;
        }
    }

    /// <summary>
    /// A run of cubic segments: the start point, then three points per segment.
    /// A straight segment keeps its control points on the line.
    /// </summary>
    private sealed class Contour
    {
        /// <summary>
        /// Segment s spans indices 3s to 3s+3, so a contour built from one start point plus Line
        /// and Cubic calls has 1 + 3·Segments points.
        /// </summary>
        public List<Vec2> Points { get; } = [];
        /// <summary>
        /// One flag per segment; all-straight contours become exact polygons and straight segments
        /// skip curve sampling when flattened.
        /// </summary>
        public List<bool> IsLine { get; } = [];
        /// <summary>
        /// Set by Z, by polygon and by the built-in ellipse and rounded-rect contours; the stroke
        /// code closes only these and reports caps only for the others.
        /// </summary>
        public bool Closed { get; set; }

        /// <summary>
        /// E.g. 7 points give (7 − 1) / 3 = 2 segments; a lone start point gives 0, which the fill
        /// and stroke builders skip.
        /// </summary>
        public int Segments => (Points.Count - 1) / 3;

        /// <summary>
        /// Requires at least the start point; every contour is created with one before any segment
        /// is added.
        /// </summary>
        public Vec2 End => Points[^1];

        /// <summary>
        /// Going from (0,0) to (3,0) appends (1,0), (2,0) and (3,0). Control points at the thirds
        /// make the cubic trace the straight line at uniform speed, so straight segments can be
        /// handled like curves.
        /// </summary>
        public void Line(Vec2 to)
        {
            var from = End;
            Points.Add(from + (to - from) * (1f / 3));
            Points.Add(from + (to - from) * (2f / 3));
            Points.Add(to);
            IsLine.Add(true);
        }

        /// <summary>
        /// Appends the two control points and the end point in that order, keeping the
        /// three-points-per-segment layout.
        /// </summary>
        public void Cubic(Vec2 c1, Vec2 c2, Vec2 to)
        {
            Points.Add(c1);
            Points.Add(c2);
            Points.Add(to);
            IsLine.Add(false);
        }
    }

    /// <summary>Presentation properties as read from an element, cascading like CSS inheritance.</summary>
    private sealed class Style
    {
        /// <summary>
        /// The defaults are the SVG initial values; a fresh Style is where the cascade starts
        /// before the root's own attributes are applied.
        /// </summary>
        public string Fill = "black";
        public string Stroke = "none";
        public string FillRule = "nonzero";
        public string LineCap = "butt";
        public string LineJoin = "miter";
        /// <summary>
        /// The value that currentColor in fill or stroke resolves to.
        /// </summary>
        public string Color = "black";
        public double FillOpacity = 1;
        public double StrokeOpacity = 1;
        public double StrokeWidth = 1;
        /// <summary>
        /// Unlike the other fields, this is the product of the opacity of every ancestor and the
        /// element itself, not a plain inherited value.
        /// </summary>
        public double Opacity = 1;
        /// <summary>
        /// False for visibility values other than "visible"; a child can set visible again, which
        /// is why hidden groups are still walked.
        /// </summary>
        public bool Visible = true;

        /// <summary>
        /// A shallow copy is enough because every field is a string or a value type; each element
        /// gets its own copy, so its changes never reach its siblings.
        /// </summary>
        public Style Clone() => (Style)MemberwiseClone();
    }

    /// <summary>
    /// Holds the state of one import: layers built so far, issues, the reported-pair set, the id
    /// index, the layer collecting loose top-level shapes and the shape counter.
    /// </summary>
    private sealed class Reader(XDocument xml, Camera camera, string name)
    {
        private readonly List<Layer> _layers = [];
        private readonly List<SvgImportIssue> _issues = [];
        /// <summary>
        /// Pairs already reported. Many elements can share a target such as "&lt;path&gt;", so a
        /// feature is listed once per target however often it occurs.
        /// </summary>
        private readonly HashSet<(string Feature, string Target)> _seen = [];
        /// <summary>
        /// Id to element across the whole document; TryAdd keeps the first element when an id is
        /// repeated.
        /// </summary>
        private readonly Dictionary<string, XElement> _ids = [];
        /// <summary>
        /// The layer that receives top-level shapes outside any layer group; it is reused only
        /// while it is still the last layer added.
        /// </summary>
        private Layer? _loose;
        /// <summary>
        /// Counts created shape nodes against MaxShapes; elements that produce no node are not
        /// counted.
        /// </summary>
        private int _shapes;

        public SvgImportResult Read(XElement root)
        {
            // Ids are indexed across the whole tree because gradients usually sit inside defs,
            // which Element never enters.
            foreach (var e in xml.Descendants())
                if (e.Attribute("id") is { Value.Length: > 0 } id)
                    _ids.TryAdd(id.Value, e);

            // Computed once; every top-level element composes its own transform onto it.
            var viewport = Viewport(root);
            // The root's presentation attributes and opacity become the inherited style of its
            // children.
            var inherited = Inherit(new Style(), root);

            ColorRgba? background = null;
            foreach (var child in root.Elements())
            {
                // A rectangle with the id "background" that comes before any
                // layer is a background. The canvas owns that role, so its color
                // is handed back with the result instead of becoming a shape the
                // artist would disturb while editing.
                if (background is null && _layers.Count == 0 && child.Name == Svg + "rect"
                    && (string?)child.Attribute("id") == "background")
                {
                    // The background's fill is resolved like any paint; if it is none or fully
                    // transparent, background stays null and a later matching rectangle could
                    // still be taken.
                    var style = Inherit(inherited, child);
                    background = Paint(style.Fill, "black", style.FillOpacity, "background");
                    Report("Document background", "background",
                        "not imported; the document keeps its own background");
                    continue;
                }

                // Layer groups become canvas layers directly instead of group nodes; their
                // children are walked with the layer's own transform and style.
                if (IsLayer(child))
                {
                    // Name from the label, else the id, else a number one past the layers so far
                    // (loose-shape layers included), e.g. an unnamed third layer is "Layer 3".
                    var layer = new Layer { Name = Label(child) ?? $"Layer {_layers.Count + 1}" };
                    var style = Inherit(inherited, child);
                    // A layer hidden by visibility or display none is still imported but marked
                    // invisible. Visible is then reset, so its children are not dropped as
                    // invisible shapes.
                    layer.Visible = style.Visible && Property(child, "display") != "none";
                    style.Visible = true;
                    layer.BlendMode = LayerBlend(child, layer.Name);

                    var nodes = new List<SdfNode>();
                    // The layer group's transform is composed after the viewport, so
                    // translate(10,0) on a layer moves all its content ten viewport units.
                    Children(child, viewport.Then(Transform(child)), style, nodes);
                    foreach (var node in nodes) layer.AddNode(node);
                    _layers.Add(layer);
                    continue;
                }

                // Anything else at the top level goes through the normal element walk with the
                // bare viewport transform.
                var loose = new List<SdfNode>();
                Element(child, viewport, inherited, loose);
                // Elements that produce no nodes (defs, text, unsupported tags) neither create nor
                // interrupt a loose layer.
                if (loose.Count == 0) continue;

                // Consecutive loose shapes share one layer. Once a real layer has been added after
                // it, the next loose shapes open a new layer named after the import and its
                // position, e.g. "logo 3" when two layers already exist.
                if (_loose is null || !ReferenceEquals(_layers[^1], _loose))
                {
                    _loose = new Layer { Name = _layers.Count == 0 ? name : $"{name} {_layers.Count + 1}" };
                    _layers.Add(_loose);
                }
                foreach (var node in loose) _loose.AddNode(node);
            }

            // Layers that got no nodes, such as empty layer groups or ones holding only
            // unsupported content, are dropped from the result.
            _layers.RemoveAll(l => l.Nodes.Count == 0);
            return new SvgImportResult(_layers.ToArray(), _issues.ToArray(), background);
        }

        private void Report(string feature, string target, string treatment)
        {
            // HashSet.Add returns false for a pair seen before, so repeats are dropped and the
            // issues keep the order of first occurrence.
            if (_seen.Add((feature, target)))
                _issues.Add(new SvgImportIssue(feature, target, treatment));
        }

        private static bool IsLayer(XElement e) =>
            e.Name == Svg + "g" && (string?)e.Attribute(Inkscape + "groupmode") == "layer";

        /// <summary>
        /// An empty label falls back to the id; null when neither is present, which callers treat
        /// as "no name".
        /// </summary>
        private static string? Label(XElement e) =>
            (string?)e.Attribute(Inkscape + "label") is { Length: > 0 } v ? v : (string?)e.Attribute("id");

        /// <summary>
        /// The label wins even when empty, then "#id", then the tag in angle brackets; this string
        /// is both shown in issues and used as the dedupe key.
        /// </summary>
        private static string Target(XElement e) =>
            (string?)e.Attribute(Inkscape + "label") is { } label ? label
            : (string?)e.Attribute("id") is { Length: > 0 } id ? $"#{id}"
            : "<" + e.Name.LocalName + ">";

        /// <summary>
        /// Maps the svg coordinate system (origin top-left, y down) into the
        /// canvas one. With a <c>viewBox</c> the content is fitted into the
        /// viewport as <c>preserveAspectRatio</c> says, and the whole viewport
        /// is centered on the camera at its current zoom.
        /// </summary>
        private Affine Viewport(XElement root)
        {
            // A viewBox needs four numbers with positive width and height; anything else is
            // treated as absent and no viewBox scaling happens.
            var view = Numbers((string?)root.Attribute("viewBox"));
            if (view is { Length: 4 } && (view[2] <= 0 || view[3] <= 0)) view = null;

            // Width and height default to the viewBox size, else to 300×150, e.g. viewBox "0 0 40
            // 20" with no width or height gives a 40×20 viewport.
            var width = Length((string?)root.Attribute("width"), view?[2] ?? 300, 0);
            var height = Length((string?)root.Attribute("height"), view?[3] ?? 150, 1);
            // Written in negated form so that zero, negative and NaN sizes all throw.
            if (!(width > 0) || !(height > 0))
                throw new InvalidDataException("The SVG has no usable width and height.");

            var align = Affine.Identity;
            double sx, sy;
            if (view is { Length: 4 })
            {
                // Per-axis scale from viewBox units to viewport units.
                sx = width / view[2];
                sy = height / view[3];
                var ratio = ((string?)root.Attribute("preserveAspectRatio") ?? "xMidYMid meet").Trim();
                // "none" stretches each axis separately; any other value keeps the aspect ratio
                // and aligns the content.
                if (!ratio.StartsWith("none", StringComparison.Ordinal))
                {
                    var slice = ratio.EndsWith("slice", StringComparison.Ordinal);
                    // Meet fits the whole viewBox using the smaller scale, slice covers the
                    // viewport using the larger. Width 200, height 200, viewBox 0 0 100 50: sx =
                    // 2, sy = 4, meet uses 2.
                    var uniform = slice ? Math.Max(sx, sy) : Math.Min(sx, sy);
                    // Alignment fractions: Min 0, Max 1, Mid or unspecified 0.5. In the example
                    // above, dy = 0.5 shifts content down by (200 − 50·2)·0.5 = 50.
                    var dx = ratio.Contains("xMin") ? 0.0 : ratio.Contains("xMax") ? 1.0 : 0.5;
                    var dy = ratio.Contains("YMin") ? 0.0 : ratio.Contains("YMax") ? 1.0 : 0.5;
                    var centered = Affine.Translate((width - view[2] * uniform) * dx, (height - view[3] * uniform) * dy)
                        .Then(Affine.Scale(uniform, uniform));
                    // The viewBox origin is moved to zero first, then scaled, then offset for
                    // alignment.
                    align = centered.Then(Affine.Translate(-view[0], -view[1]));
                }
                else
                {
                    var stretched = Affine.Scale(sx, sy);
                    align = stretched.Then(Affine.Translate(-view[0], -view[1]));
                }
            }

            // Clamped so a zero or negative zoom cannot divide by zero or flip the drawing.
            var zoom = Math.Max(0.0001, camera.Zoom);
            // Dividing by zoom keeps the drawing at its authored on-screen size; the camera
            // position is then added, so the viewport lands where the user is looking.
            var toScene = Affine.Translate(camera.Position.X, camera.Position.Y)
                .Then(Affine.Scale(1 / zoom, 1 / zoom));
            // The viewport center, plus half a unit, lands on the camera position. Width 200, zoom
            // 2, camera at (10,10): x = 0 maps to (0 − 100.5) / 2 + 10 = −40.25.
            var toWorld = toScene.Then(Affine.Translate(-(width * 0.5 + 0.5), -(height * 0.5 + 0.5)));
            // The viewBox alignment applies first, then the centering, zoom and camera offset.
            return toWorld.Then(align);
        }

        /// <summary>
        /// Each child gets the same parent transform and style; Element composes and cascades its
        /// own on top.
        /// </summary>
        private void Children(XElement parent, Affine ctm, Style style, List<SdfNode> output)
        {
            foreach (var child in parent.Elements())
                Element(child, ctm, style, output);
        }

        private void Element(XElement e, Affine parentCtm, Style parentStyle, List<SdfNode> output)
        {
            // Elements from other namespaces are skipped with all their descendants.
            if (e.Name.Namespace != Svg) return;
            var tag = e.Name.LocalName;

            switch (tag)
            {
                // Definitions and metadata draw nothing by themselves; gradients are reached on
                // demand through the id index when a paint refers to them.
                case "defs":
                case "desc":
                case "metadata":
                case "title":
                case "clipPath":
                case "mask":
                case "symbol":
                case "marker":
                case "pattern":
                case "filter":
                case "linearGradient":
                case "radialGradient":
                    return;
                case "style":
                    // The target is always "<style>", so however many style sheets a document
                    // holds, one issue is listed.
                    if (!string.IsNullOrWhiteSpace(e.Value))
                        Report("CSS style sheet", "<style>", "ignored; only style attributes and presentation attributes are read");
                    return;
            }

            // display none hides the element and its whole subtree at once, unlike visibility,
            // which a child may switch back on.
            var style = Inherit(parentStyle, e);
            if (Property(e, "display") == "none") return;
            // Parent first, then this element's own transform list, so the element's transform
            // acts on its own coordinates.
            var ctm = parentCtm.Then(Transform(e));

            // Each of these is reported with the element's target while the element itself is
            // still imported without it.
            foreach (var (attribute, label) in new[] { ("mask", "Mask"), ("clip-path", "Clip path"), ("filter", "Filter") })
            {
                var value = Property(e, attribute);
                if (value is not null && value != "none")
                    Report(label, Target(e), "ignored; the content is imported without it");
            }
            if (Property(e, "mix-blend-mode") is { } blend && blend != "normal")
                Report("Blend mode", Target(e), blend + " is imported only on layers; shapes use normal");

            switch (tag)
            {
                // Nested svg and links are treated as plain groups.
                case "svg":
                case "g":
                case "a":
                    if (tag == "svg")
                        Report("Nested <svg>", Target(e), "its viewport and clipping are ignored; content uses the parent coordinates");
                    // Only read for the report: Inherit already multiplied this opacity into
                    // style.Opacity, so each member shape carries it in its alpha.
                    var opacity = Opacity(Property(e, "opacity") ?? "1");
                    var members = new List<SdfNode>();
                    Children(e, ctm, style, members);
                    // With one member, per-shape opacity gives the same look, so only groups of
                    // two or more report the difference.
                    if (opacity < 1 && members.Count > 1)
                        Report("Group opacity", Target(e), "applied to each shape separately");
                    output.AddRange(Wrap(members, Label(e)));
                    break;
                case "rect":
                case "circle":
                case "ellipse":
                case "polygon":
                case "polyline":
                case "path":
                case "line":
                    // Hidden shapes are skipped without counting toward the limit.
                    if (!style.Visible) break;
                    // Once the limit is reached every further shape is skipped; dedupe keeps this
                    // to one issue.
                    if (_shapes >= MaxShapes)
                    {
                        Report("Shape limit", "document", $"only the first {MaxShapes} shapes were imported");
                        break;
                    }
                    // Null when nothing is painted or the geometry is degenerate; such elements
                    // are not counted.
                    var node = Shape(e, tag, ctm, style);
                    if (node is not null)
                    {
                        output.Add(node);
                        _shapes++;
                    }
                    break;
                case "text":
                case "tspan":
                case "textPath":
                    Report("Text", Target(e), "not imported; convert text to paths (outlines) before importing");
                    break;
                case "image":
                    Report("Image", Target(e), "not imported");
                    break;
                case "use":
                    Report("<use> reference", Target(e), "not imported");
                    break;
                default:
                    Report("<" + tag + "> element", Target(e), "not imported");
                    break;
            }
        }

        private static IEnumerable<SdfNode> Wrap(List<SdfNode> nodes, string? name)
        {
            // Unnamed groups and groups of fewer than two nodes dissolve into their parent, so a
            // single shape never gets a one-member group node.
            if (name is null || nodes.Count < 2) return nodes;
            // A group that would nest deeper than the scene allows is left out;
            // its members are kept ungrouped.
            if (1 + nodes.Max(Depth) > GroupNode.MaxNestingDepth) return nodes;
            // Stroke is disabled on the group; Outline sets stroke on the individual leaves
            // instead.
            var group = new GroupNode { Name = name, StrokeEnabled = false };
            group.Children.AddRange(nodes);
            // Moves the group's position to the center of its members' positions and makes the
            // members relative to it.
            Center(group);
            return new[] { group };
        }

        /// <summary>
        /// Plain shapes count as depth 0, so a group of shapes has depth 1 after wrapping.
        /// </summary>
        private static int Depth(SdfNode n) => n is GroupNode g ? g.NestingDepth : 0;

        private SdfNode? Shape(XElement e, string tag, Affine ctm, Style style)
        {
            var target = Target(e);
            // Alpha combines the fill opacity with the cascaded opacity: fill-opacity 0.5 under a
            // group opacity of 0.5 gives 0.25, i.e. alpha 64.
            var fill = Paint(style.Fill, style.Color, style.FillOpacity * style.Opacity, target);
            var stroke = Paint(style.Stroke, style.Color, style.StrokeOpacity * style.Opacity, target);

            var width = style.StrokeWidth;
            // A zero or negative stroke width draws no stroke at all.
            if (width <= 0) stroke = null;

            // Under a similarity the stroke scales exactly; otherwise by √|det|, e.g. scale(2,8)
            // turns width 1 into 4.
            var uniform = ctm.IsSimilarity(out var scale, out var rotation);
            var lineScale = uniform ? scale : Math.Sqrt(Math.Abs(ctm.Determinant));
            if (stroke is not null && !uniform)
                Report("Stroke under non-uniform transform", target, "stroke width uses the average scale");
            var worldStroke = (float)(width * lineScale);

            // A line has no interior, so only its stroke can be drawn.
            if (tag == "line") fill = null;
            // Neither paint survives (none, zero opacity or zero width), so the element adds
            // nothing.
            if (fill is null && stroke is null) return null;

            // Circles, ellipses and scaled rectangles stay exact primitives;
            // everything else becomes geometry.
            if (uniform && tag is "circle" or "ellipse" or "rect" &&
                Primitive(e, tag, ctm, scale, rotation, fill, stroke, worldStroke, target) is { } node)
                return node;

            // Reached for paths, lines and polygons, for any shape under skew or unequal scale,
            // and for stroke-only ellipses and rects that Primitive declines.
            var contours = Geometry(e, tag, target);
            // Degenerate geometry, such as zero radii or a path with no valid commands, yields no
            // contours and no node.
            if (contours.Count == 0) return null;
            foreach (var contour in contours)
                for (int i = 0; i < contour.Points.Count; i++)
                    contour.Points[i] = ctm.Apply(contour.Points[i].X, contour.Points[i].Y);

            // Without fill the element becomes a stroke node built from flattened segments.
            if (fill is null)
                return Line(contours, stroke!.Value, worldStroke, style, target, Label(e));

            // The fill rule decides which nested areas become holes when the path has several
            // contours.
            var filled = Fill(contours, fill.Value,
                style.FillRule == "evenodd", target, Label(e));
            // The stroke then becomes the outline of the filled node or of each piece of it.
            if (filled is not null && stroke is not null)
                Outline(filled, stroke, worldStroke, target);
            return filled;
        }

        private SdfNode? Primitive(XElement e, string tag, Affine ctm, double scale, double rotation,
            ColorRgba? fill, ColorRgba? stroke, float worldStroke, string target)
        {
            // The uniform scale of the transform; radii and sizes are multiplied by it while
            // positions go through the full transform.
            var s = (float)scale;
            if (tag == "circle")
            {
                // Percentages for r refer to the normalized diagonal, matching the axis 2 rule in
                // Length.
                var r = Length((string?)e.Attribute("r"), 0, 2);
                if (!(r > 0)) return null;
                // Only the center is transformed; the radius scales by s, which is exact because
                // the transform is a similarity.
                var center = ctm.Apply(Length((string?)e.Attribute("cx"), 0, 0), Length((string?)e.Attribute("cy"), 0, 1));

                // A stroke-only circle is a ring; a filled circle plus a stroke
                // is a disc with an outline drawn over its rim.
                if (fill is null)
                {
                    // The ring spans the stroke centered on the outline: r = 10, s = 1, width 4
                    // gives outer 12 and inner 8. A stroke wider than the diameter clamps the
                    // inner radius to 0.
                    var outer = (float)r * s + worldStroke / 2;
                    return Named(new AnnulusNode
                    {
                        Position = center,
                        OuterRadius = outer,
                        InnerRadius = MathF.Max(0, outer - worldStroke),
                        FillColor = stroke!.Value,
                        StrokeEnabled = false,
                    }, e);
                }
                // The disc gets the fill, then Outline turns on the canvas outline in the stroke
                // color if a stroke exists.
                return Outline(Paint(Named(new CircleNode
                {
                    Position = center,
                    Radius = (float)r * s,
                }, e), fill.Value), stroke, worldStroke, target);
            }

            // Stroke-only ellipses and rects return null here and fall back to geometry, where
            // they become stroke nodes.
            if (fill is null) return null;
            if (tag == "ellipse")
            {
                var rx = Length((string?)e.Attribute("rx"), 0, 0);
                var ry = Length((string?)e.Attribute("ry"), 0, 1);
                // One missing radius takes the value of the other, so rx="5" alone gives a 5×5
                // circle; with both missing both stay 0 and nothing is drawn.
                if ((string?)e.Attribute("rx") is null) rx = ry;
                if ((string?)e.Attribute("ry") is null) ry = rx;
                if (!(rx > 0) || !(ry > 0)) return null;
                // Rotation comes from the transform, since an ellipse under a rotated similarity
                // stays an ellipse with rotated axes.
                var center = ctm.Apply(Length((string?)e.Attribute("cx"), 0, 0), Length((string?)e.Attribute("cy"), 0, 1));
                return Outline(Paint(Named(new EllipseNode
                {
                    Position = center,
                    Rotation = (float)rotation,
                    Radii = new Vec2((float)rx * s, (float)ry * s),
                }, e), fill.Value), stroke, worldStroke, target);
            }

            // A rect with zero, negative or missing width or height draws nothing.
            var x = Length((string?)e.Attribute("x"), 0, 0);
            var y = Length((string?)e.Attribute("y"), 0, 1);
            var w = Length((string?)e.Attribute("width"), 0, 0);
            var h = Length((string?)e.Attribute("height"), 0, 1);
            if (!(w > 0) || !(h > 0)) return null;
            var (rxr, ryr) = Corners(e, w, h);
            // E.g. rx 10 and ry 4 differ, so the issue is listed and the corners use 4.
            if (Math.Abs(rxr - ryr) > 1e-6)
                Report("Elliptical rectangle corners", target, "rounded with the smaller radius");

            // Position is the rect's local center mapped through the transform; size and corner
            // radius scale by s and the rotation comes from the transform.
            return Outline(Paint(Named(new RectNode
            {
                Position = ctm.Apply(x + w / 2, y + h / 2),
                Rotation = (float)rotation,
                Size = new Vec2((float)w * s, (float)h * s),
                CornerRadius = (float)Math.Min(rxr, ryr) * s,
            }, e), fill.Value), stroke, worldStroke, target);
        }

        private static (double X, double Y) Corners(XElement e, double w, double h)
        {
            var rx = (string?)e.Attribute("rx");
            var ry = (string?)e.Attribute("ry");
            // A missing or "auto" radius becomes NaN so the next two lines can tell it apart from
            // an explicit 0.
            var x = rx is null || rx == "auto" ? double.NaN : Length(rx, 0, 0);
            var y = ry is null || ry == "auto" ? double.NaN : Length(ry, 0, 1);
            // One given radius is copied to the other, and with neither both are 0.
            if (double.IsNaN(x)) x = double.IsNaN(y) ? 0 : y;
            if (double.IsNaN(y)) y = x;
            // Each radius is clamped to half the side. rx = 10 on an 8×30 rect gives (4, 10): x is
            // clamped to 4, and y, copied from the unclamped 10, stays under 15.
            return (Math.Clamp(x, 0, w / 2), Math.Clamp(y, 0, h / 2));
        }

        private static SdfNode Named(SdfNode node, XElement e)
        {
            // The label or id wins; otherwise a name by tag, with lines, polygons and paths all
            // called "Path".
            node.Name = Label(e) ?? e.Name.LocalName switch
            {
                "circle" => "Circle",
                "ellipse" => "Ellipse",
                "rect" => "Rectangle",
                _ => "Path",
            };
            return node;
        }

        /// <summary>
        /// Sets the fill and clears the stroke; Outline re-enables the stroke afterwards when the
        /// element has one.
        /// </summary>
        private static SdfNode Paint(SdfNode node, ColorRgba fill)
        {
            node.FillColor = fill;
            node.StrokeEnabled = false;
            return node;
        }

        /// <summary>
        /// A null stroke leaves the node untouched, so callers can pass the stroke through without
        /// checking.
        /// </summary>
        private SdfNode Outline(SdfNode node, ColorRgba? stroke, float worldStroke, string target)
        {
            if (stroke is null) return node;
            // For compound fills every non-group descendant gets the outline, so each piece of a
            // ring is outlined on its own.
            var leaves = node is GroupNode g
                ? g.Descendants().Where(d => d is not GroupNode)
                : new[] { node };
            foreach (var leaf in leaves)
            {
                leaf.StrokeEnabled = true;
                leaf.StrokeColor = stroke.Value;
            }
            // The stroke becomes the canvas outline of fixed width, so any width other than 2
            // world units is reported with its actual value.
            if (MathF.Abs(worldStroke - 2f) > 0.01f)
                Report("Stroke width", target, $"{worldStroke:0.##} units drawn as the canvas outline (2 units)");
            return node;
        }

        private SdfNode? Fill(List<Contour> contours, ColorRgba color, bool evenOdd, string target, string? name)
        {
            var areas = new List<(SdfNode Node, Vec2[] Polygon, Vec2 Interior)>();
            foreach (var contour in contours)
            {
                // A moveto without drawing commands leaves a contour with no segments, which
                // cannot enclose anything.
                if (contour.Segments == 0) continue;
                // Open subpaths are closed with a straight line for filling, as SVG fills an open
                // path as if it were closed.
                if (Distance(contour.End, contour.Points[0]) > 1e-6f) contour.Line(contour.Points[0]);
                // Area returns null for contours with fewer than three distinct points, such as a
                // single straight line out and back.
                var node = Area(contour);
                if (node is null) continue;
                node.FillColor = color;
                node.StrokeEnabled = false;
                node.Name = name ?? "Path";
                // Flattened at 8 samples per curve only for containment and winding tests; the
                // node itself keeps the exact curves.
                var polygon = Flatten(contour, 8).ToArray();
                areas.Add((node, polygon, Interior(polygon)));
            }
            if (areas.Count == 0) return null;
            // A single area needs no group and no blend mode; it is only centered.
            if (areas.Count == 1)
            {
                Center(areas[0].Node);
                return areas[0].Node;
            }

            // Subtracting one closed area from another only fills correctly when
            // they are nested. A compound path can also draw a shape that crosses
            // its own outline (a figure in a figure); that is a boolean case this
            // importer does not compute.
            var depth = new int[areas.Count];
            // Holes are chosen per area from the areas that contain its interior point.
            var subtract = new bool[areas.Count];
            for (int i = 0; i < areas.Count; i++)
            {
                // Sums the orientation signs of all containing areas.
                var winding = 0;
                for (int j = 0; j < areas.Count; j++)
                    if (i != j && Contains(areas[j].Polygon, areas[i].Interior))
                    {
                        depth[i]++;
                        winding += Math.Sign(
                            SignedArea(areas[j].Polygon)
                        );
                    }
                // Nonzero example: an outer square with positive signed area holds an inner one;
                // the same orientation gives 1 + 1 = 2 and fills, the reversed one gives 1 − 1 = 0
                // and subtracts. Even-odd subtracts at odd depth: a ring's hole sits at depth 1,
                // an island inside that hole at depth 2 adds again.
                var area = Math.Sign(
                    SignedArea(areas[i].Polygon)
                );
                // nonzero: the area is a hole when its winding opposes a container's.
                subtract[i] = depth[i] > 0
                    && (evenOdd ? depth[i] % 2 == 1 : winding != 0 && winding + area == 0);
            }

            var group = new GroupNode { Name = name ?? "Path", StrokeEnabled = false };
            // Outermost areas come first, so each subtraction follows the shape it cuts; equal
            // depths keep document order.
            foreach (var i in Enumerable.Range(0, areas.Count).OrderBy(i => depth[i]).ThenBy(i => i))
            {
                areas[i].Node.BlendMode = subtract[i] ? BlendMode.Subtract : BlendMode.Union;
                Center(areas[i].Node);
                group.Children.Add(areas[i].Node);
            }
            // Makes the group start with an area that adds, since a subtraction at the start would
            // have nothing to cut from.
            if (group.Children[0].BlendMode == BlendMode.Subtract)
                group.Children[0].BlendMode = BlendMode.Union;
            // Children were centered on their own vertices, so centering the group now works on
            // their world positions.
            Center(group);
            return group;
        }

        private static SdfNode? Area(Contour c)
        {
            // An all-straight contour becomes an exact polygon from each segment's start point;
            // the closing end point repeats the first and is left out.
            if (c.IsLine.All(l => l))
            {
                var polygon = new List<Vec2>();
                for (int s = 0; s < c.Segments; s++) polygon.Add(c.Points[3 * s]);
                // Repeated vertices, such as a closing line of zero length, are removed before
                // counting the three needed for a polygon.
                RemoveRepeats(polygon);
                return polygon.Count < 3 ? null : new PolyNode { Vertices = polygon };
            }
            var node = new PolyCurveNode();
            // Keeps every control point but the last, which equals the first once Fill has closed
            // the contour.
            node.Points.AddRange(c.Points.Take(c.Points.Count - 1));
            return node.Points.Count < 3 ? null : node;
        }

        private SdfNode? Line(List<Contour> contours, ColorRgba color, float width, Style style, string target, string? name)
        {
            // The thickness has a small floor so a stroke that scales down to zero still has a
            // positive width.
            var node = new StrokeNode { Thickness = MathF.Max(0.001f, width) };
            node.FillColor = color;
            node.StrokeEnabled = false;
            node.Name = name ?? "Stroke";

            var open = false;
            foreach (var contour in contours)
            {
                if (contour.Segments == 0) continue;
                // Only contours marked closed get their closing segment; open ones keep their gap.
                if (contour.Closed && Distance(contour.End, contour.Points[0]) > 1e-6f)
                    contour.Line(contour.Points[0]);
                if (!contour.Closed) open = true;
                // Curves are sampled at 16 points each; straight segments add only their end
                // point.
                var points = Flatten(contour, 16).ToList();
                RemoveRepeats(points);
                // Segments join consecutive points within one contour; separate contours are never
                // connected to each other.
                for (int i = 1; i < points.Count; i++)
                    node.Segments.Add(new StrokeNode.Segment(points[i - 1], points[i]));
            }
            if (node.Segments.Count == 0) return null;

            // Caps are only visible on open contours, so closed-only strokes never report them.
            if (open && style.LineCap != "round")
                Report("Line caps", target, $"{style.LineCap} caps drawn round");
            // A single segment has no joins to report.
            if (style.LineJoin != "round" && node.Segments.Count > 1)
                Report("Line joins", target, $"{style.LineJoin} joins drawn round");
            if (contours.Any(c => !c.IsLine.All(l => l)))
                Report("Curved stroke", target, "drawn as straight segments within 1/16 of a unit");

            Center(node);
            return node;
        }

        /// <summary>Element geometry as contours, in the element's own coordinates.</summary>
        private List<Contour> Geometry(XElement e, string tag, string target)
        {
            // Missing or unparseable lengths default to 0; the axis picks the percentage
            // reference.
            double L(string attr, int axis) => Length((string?)e.Attribute(attr), 0, axis);
            var contours = new List<Contour>();
            switch (tag)
            {
                case "circle":
                case "ellipse":
                {
                    // A circle's r uses the diagonal percentage reference and serves as both
                    // radii.
                    var rx = tag == "circle" ? L("r", 2) : L("rx", 0);
                    var ry = tag == "circle" ? rx : L("ry", 1);
                    if (tag == "ellipse")
                    {
                        if ((string?)e.Attribute("rx") is null) rx = ry;
                        if ((string?)e.Attribute("ry") is null) ry = rx;
                    }
                    // Zero or negative radii produce no contour, so the element draws nothing.
                    if (rx > 0 && ry > 0)
                        contours.Add(Ellipse(L("cx", 0), L("cy", 1), rx, ry));
                    break;
                }
                case "rect":
                {
                    var x = L("x", 0);
                    var y = L("y", 1);
                    var w = L("width", 0);
                    var h = L("height", 1);
                    // A rect with zero or negative width or height produces no contour.
                    if (!(w > 0) || !(h > 0)) break;
                    var (rx, ry) = Corners(e, w, h);
                    contours.Add(RoundedRect(x, y, w, h, rx, ry));
                    break;
                }
                case "line":
                    // A line is one open straight segment; Shape clears its fill, so it can only
                    // become a stroke.
                    var line = new Contour();
                    line.Points.Add(new Vec2((float)L("x1", 0), (float)L("y1", 1)));
                    line.Line(new Vec2((float)L("x2", 0), (float)L("y2", 1)));
                    contours.Add(line);
                    break;
                case "polygon":
                case "polyline":
                {
                    // At least two points are needed; with an odd count the last lone number is
                    // ignored by the i + 1 bound.
                    var v = Numbers((string?)e.Attribute("points")) ?? [];
                    if (v.Length < 4) break;
                    var poly = new Contour();
                    poly.Points.Add(new Vec2((float)v[0], (float)v[1]));
                    for (int i = 2; i + 1 < v.Length; i += 2)
                        poly.Line(new Vec2((float)v[i], (float)v[i + 1]));
                    // Polyline stays open for stroking, while Fill still closes it when the
                    // polyline has a fill.
                    poly.Closed = tag == "polygon";
                    contours.Add(poly);
                    break;
                }
                case "path":
                    try
                    {
                        // A missing d attribute parses as an empty string and yields no contours.
                        contours.AddRange(PathData.Parse((string?)e.Attribute("d") ?? ""));
                    }
                    catch (FormatException ex)
                    {
                        // The message carries the parser's reason and character position; contours
                        // completed before the error are kept.
                        Report("Path data error", target, "imported up to the error: " + ex.Message);
                        contours.AddRange(ex.Data["partial"] as List<Contour> ?? []);
                    }
                    break;
            }
            return contours;
        }

        private static Contour Ellipse(double cx, double cy, double rx, double ry)
        {
            // Offsets from the center, converted to float only at the end.
            Vec2 P(double x, double y) => new((float)(cx + x), (float)(cy + y));
            // The handle length for a 90° piece, the same value Arc computes as 4/3·tan(π/8).
            const double k = 0.5522847498307936;
            // Starts at (cx + rx, cy) and runs through the bottom, left and top points back to the
            // start in four quarter curves.
            var c = new Contour { Points = { P(rx, 0) } };
            c.Cubic(P(rx, k * ry), P(k * rx, ry), P(0, ry));
            c.Cubic(P(-k * rx, ry), P(-rx, k * ry), P(-rx, 0));
            c.Cubic(P(-rx, -k * ry), P(-k * rx, -ry), P(0, -ry));
            c.Cubic(P(k * rx, -ry), P(rx, -k * ry), P(rx, 0));
            c.Closed = true;
            return c;
        }

        private static Contour RoundedRect(double x, double y, double w, double h, double rx, double ry)
        {
            Vec2 P(double px, double py) => new((float)px, (float)py);
            const double k = 0.5522847498307936;
            var c = new Contour();
            // Starts just after the top-left corner and runs clockwise in y-down space: top edge,
            // right, bottom, left, with a corner curve after each edge.
            c.Points.Add(P(x + rx, y));
            c.Line(P(x + w - rx, y));
            // Corner curves are added only when both radii are positive; otherwise the edges meet
            // at square corners.
            if (rx > 0 && ry > 0) c.Cubic(P(x + w - rx + k * rx, y), P(x + w, y + ry - k * ry), P(x + w, y + ry));
            c.Line(P(x + w, y + h - ry));
            if (rx > 0 && ry > 0) c.Cubic(P(x + w, y + h - ry + k * ry), P(x + w - rx + k * rx, y + h), P(x + w - rx, y + h));
            c.Line(P(x + rx, y + h));
            if (rx > 0 && ry > 0) c.Cubic(P(x + rx - k * rx, y + h), P(x, y + h - ry + k * ry), P(x, y + h - ry));
            c.Line(P(x, y + ry));
            if (rx > 0 && ry > 0) c.Cubic(P(x, y + ry - k * ry), P(x + rx - k * rx, y), P(x + rx, y));
            // The contour is rebuilt without zero-length straight segments; with rx = w/2 the top
            // and bottom edges vanish and only the curves remain there.
            var rounded = new Contour { Closed = true };
            rounded.Points.Add(c.Points[0]);
            for (int i = 0; i < c.Segments; i++)
            {
                if (c.IsLine[i] && Distance(c.Points[3 * i], c.Points[3 * i + 3]) < 1e-9f) continue;
                if (c.IsLine[i]) rounded.Line(c.Points[3 * i + 3]);
                else rounded.Cubic(c.Points[3 * i + 1], c.Points[3 * i + 2], c.Points[3 * i + 3]);
            }
            return rounded;
        }

        /// <summary>Flattens one contour into polyline vertices; curves within 1/steps of a unit.</summary>
        private static IEnumerable<Vec2> Flatten(Contour c, int steps)
        {
            // The start point first; each segment then adds its end, or for curves its samples, so
            // no point is emitted twice at segment joins.
            yield return c.Points[0];
            for (int s = 0; s < c.Segments; s++)
            {
                var p0 = c.Points[3 * s];
                var p1 = c.Points[3 * s + 1];
                var p2 = c.Points[3 * s + 2];
                var p3 = c.Points[3 * s + 3];
                if (c.IsLine[s])
                {
                    yield return p3;
                    continue;
                }
                // Samples t = 1/steps through 1 of the cubic Bernstein form; with steps 8 a curve
                // adds 8 points, the last being its exact end point.
                for (int i = 1; i <= steps; i++)
                {
                    var t = (float)i / steps;
                    var u = 1 - t;
                    yield return p0 * (u * u * u) + p1 * (3 * u * u * t) + p2 * (3 * u * t * t) + p3 * (t * t * t);
                }
            }
        }

        /// <summary>Drops consecutive (and closing) duplicate vertices.</summary>
        private static void RemoveRepeats(List<Vec2> points)
        {
            // Runs backward so RemoveAt never shifts entries that are still to be checked.
            for (int i = points.Count - 1; i > 0; i--)
                if (Distance(points[i], points[i - 1]) < 1e-6f) points.RemoveAt(i);
            // A final point equal to the first is dropped only when more than two points remain.
            if (points.Count > 2 && Distance(points[0], points[^1]) < 1e-6f) points.RemoveAt(points.Count - 1);
        }

        private static float Distance(Vec2 a, Vec2 b) => MathF.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y));

        /// <summary>
        /// Shoelace formula: the unit square (0,0), (1,0), (1,1), (0,1) gives +1 and the reverse
        /// order −1. Only the sign is compared, so the axis convention does not matter.
        /// </summary>
        private static double SignedArea(Vec2[] p)
        {
            double area = 0;
            for (int i = 0, j = p.Length - 1; i < p.Length; j = i++)
                area += (double)p[j].X * p[i].Y - (double)p[i].X * p[j].Y;
            return area / 2;
        }

        /// <summary>
        /// Even-odd ray casting toward +x: each edge crossing the horizontal line through q to the
        /// right of q flips the result.
        /// </summary>
        private static bool Contains(Vec2[] p, Vec2 q)
        {
            bool inside = false;
            for (int i = 0, j = p.Length - 1; i < p.Length; j = i++)
                if (p[i].Y > q.Y != p[j].Y > q.Y
                    && q.X < (p[j].X - p[i].X) * (q.Y - p[i].Y) / (p[j].Y - p[i].Y) + p[i].X)
                    inside = !inside;
            return inside;
        }

        /// <summary>A point inside the polygon (pole of inaccessibility is overkill here).</summary>
        private static Vec2 Interior(Vec2[] p)
        {
            // Scans horizontal lines at several heights; a single center test can miss thin or
            // concave shapes.
            var top = p.Min(v => v.Y);
            var bottom = p.Max(v => v.Y);
            foreach (var fraction in new[] { 0.5f, 0.37f, 0.63f, 0.21f, 0.79f })
            {
                var yy = top + (bottom - top) * fraction;
                var xs = new List<float>();
                for (int i = 0, j = p.Length - 1; i < p.Length; j = i++)
                    if (p[i].Y > yy != p[j].Y > yy)
                        xs.Add((p[j].X - p[i].X) * (yy - p[i].Y) / (p[j].Y - p[i].Y) + p[i].X);
                xs.Sort();

                var best = -1f;
                var at = 0f;
                // Picks the widest inside span on this line and returns its midpoint, the point
                // furthest from that line's crossings.
                for (int i = 0; i + 1 < xs.Count; i += 2)
                    if (xs[i + 1] - xs[i] > best)
                    {
                        best = xs[i + 1] - xs[i];
                        at = (xs[i] + xs[i + 1]) / 2;
                    }
                if (best > 0) return new Vec2(at, yy);
            }
            // If no scan line finds a span, the first vertex is returned as a last resort.
            return p[0];
        }

        /// <summary>
        /// Brings a node's vertices to the origin so the shape is renderable and
        /// movable only by its own node position; the scene positions a node
        /// itself, so its geometry must already be centered.
        /// </summary>
        private static void Center(SdfNode node)
        {
            // The center is the middle of the bounding box of the vertices, not their average.
            Vec2 center;
            switch (node)
            {
                case PolyNode p:
                    // A triangle (10,10), (20,10), (15,20) has center (15,15); its vertices become
                    // (−5,−5), (5,−5), (0,5) and the position grows by (15,15), so nothing moves
                    // on screen.
                    center = Mid(p.Vertices);
                    for (int i = 0; i < p.Vertices.Count; i++) p.Vertices[i] -= center;
                    break;
                case PolyCurveNode p:
                    center = Mid(p.Points);
                    for (int i = 0; i < p.Points.Count; i++) p.Points[i] -= center;
                    break;
                case StrokeNode s:
                    center = Mid(s.Segments.SelectMany(g => new[] { g.A, g.B }).ToList());
                    for (int i = 0; i < s.Segments.Count; i++)
                        s.Segments[i] = new StrokeNode.Segment(s.Segments[i].A - center, s.Segments[i].B - center);
                    break;
                case GroupNode g:
                    // Groups center on their children's positions, so children must be centered
                    // before their group.
                    center = Mid(g.Children.Select(ch => ch.Position).ToList());
                    foreach (var child in g.Children) child.Position -= center;
                    break;
                default:
                    // Primitive nodes are already placed by their position and are left unchanged.
                    return;
            }
            node.Position += center;
        }

        private static Vec2 Mid(IReadOnlyList<Vec2> points)
        {
            // An empty list yields the origin, so centering nothing leaves positions unchanged.
            if (points.Count == 0) return new Vec2(0, 0);
            var min = points.Min(p => p.X);
            var max = points.Max(p => p.X);
            var bottom = points.Min(p => p.Y);
            var top = points.Max(p => p.Y);
            return new Vec2((min + max) / 2, (bottom + top) / 2);
        }

        private Style Inherit(Style parent, XElement e)
        {
            var s = parent.Clone();
            // Opacity multiplies down the tree and is clamped per element: 0.5 inside 0.5 gives
            // 0.25.
            s.Opacity = parent.Opacity *
                Math.Clamp(Opacity(Property(e, "opacity") ?? "1"), 0, 1);
            if (Property(e, "fill") is { } fill) s.Fill = fill;
            if (Property(e, "stroke") is { } stroke) s.Stroke = stroke;
            if (Property(e, "color") is { } color) s.Color = color;
            if (Property(e, "fill-rule") is { } rule) s.FillRule = rule;
            if (Property(e, "stroke-linecap") is { } cap) s.LineCap = cap;
            if (Property(e, "stroke-linejoin") is { } join) s.LineJoin = join;
            if (Property(e, "fill-opacity") is { } fo) s.FillOpacity = Math.Clamp(Opacity(fo), 0, 1);
            if (Property(e, "stroke-opacity") is { } so) s.StrokeOpacity = Math.Clamp(Opacity(so), 0, 1);
            // An unparseable stroke width becomes 1, and percentages refer to the diagonal.
            if (Property(e, "stroke-width") is { } sw) s.StrokeWidth = Length(sw, 1, 2);
            // Both hidden and collapse make the shape invisible; only the exact value "visible"
            // shows it.
            if (Property(e, "visibility") is { } visibility) s.Visible = visibility == "visible";
            return s;
        }

        /// <summary>
        /// "50%" gives 0.5 and "0.3" gives 0.3. Unparseable values count as fully opaque, because
        /// the fallbacks are 100 and 1.
        /// </summary>
        private static double Opacity(string value) =>
            value.EndsWith('%') ? Number(value[..^1], 100) / 100 : Number(value, 1);

        /// <summary>
        /// A presentation property: the <c>style</c> attribute wins over the
        /// matching attribute, an <c>inherit</c> or empty value is absent.
        /// </summary>
        private static string? Property(XElement e, string name)
        {
            string? value = null;
            // Declarations are scanned in order and later ones overwrite earlier ones, so the last
            // matching declaration in the style wins.
            if (e.Attribute("style")?.Value is { } style)
                foreach (var d in style.Split(';'))
                {
                    var colon = d.IndexOf(':');
                    // Property names match case-insensitively; !important is stripped from the
                    // value and has no further effect.
                    if (colon > 0 && d[..colon].Trim().Equals(name, StringComparison.OrdinalIgnoreCase))
                        value = d[(colon + 1)..].Replace("!important", "").Trim();
                }
            // The plain attribute is read only when the style attribute has no such declaration.
            value ??= ((string?)e.Attribute(name))?.Trim();
            // Empty and inherit are treated as absent, which makes Inherit keep the parent's
            // value.
            return value is null or "" or "inherit" ? null : value;
        }

        /// <summary>
        /// A paint value: color, <c>none</c>, or a paint server reference. A
        /// gradient is painted with its first stop color, and the substitution
        /// is reported.
        /// </summary>
        private ColorRgba? Paint(string paint, string currentColor, double opacity, string target)
        {
            paint = paint.Trim();
            // No paint for none or for zero opacity, so a shape with opacity 0 is not imported at
            // all.
            if (paint == "none" || opacity <= 0) return null;

            if (paint.StartsWith("url(", StringComparison.Ordinal))
            {
                var close = paint.IndexOf(')');
                // "url('#grad') red" yields the id grad, with quotes and the hash removed.
                var id = close > 5 ? paint[4..close].Trim().Trim('\'', '"').TrimStart('#') : "";
                // Whatever follows the closing parenthesis is the fallback paint, "red" in the
                // example above.
                var fallback = close >= 0 ? paint[(close + 1)..].Trim() : "";

                // Any referenced element with stops counts as a gradient; its first stop's opacity
                // is multiplied into the paint's.
                if (StopColor(id) is { } first)
                {
                    Report("Gradient", target, "filled with its first stop color");
                    return WithAlpha(first.Color, opacity * first.Alpha);
                }
                Report("Paint server", target, fallback.Length > 0
                    ? "uses the fallback " + fallback
                    : "not found; filled black");
                // A fallback is resolved as an ordinary paint, so it may be a color, currentColor
                // or none; without one the shape is black.
                return fallback.Length > 0 ? Paint(fallback, currentColor, opacity, target) : WithAlpha(new ColorRgba(0, 0, 0, 255), opacity);
            }
            // Resolved here, before parsing, from the cascaded color property.
            if (paint == "currentColor") paint = currentColor;

            if (ParseColor(paint) is { } color)
                return WithAlpha(color, opacity);

            // Unrecognized colors are listed with their text and drawn black at the requested
            // opacity.
            Report("Unknown color", target, $"\"{paint}\" filled black");
            return WithAlpha(new ColorRgba(0, 0, 0, 255), opacity);
        }

        /// <summary>First stop color of a (possibly inheriting) gradient definition.</summary>
        private (ColorRgba Color, double Alpha)? StopColor(string id)
        {
            // Follows href links to the gradient that holds the stops, for at most 8 hops, so a
            // chain of links that loops ends after eight lookups.
            for (int depth = 0; depth < 8 && _ids.TryGetValue(id, out var gradient); depth++)
            {
                // Only direct stop children count; the first one decides the color.
                if (gradient.Elements(Svg + "stop").FirstOrDefault() is { } stop)
                {
                    // A missing or unparseable stop color is black.
                    var color = ParseColor(Property(stop, "stop-color") ?? "black") ?? new ColorRgba(0, 0, 0, 255);
                    return (color, Math.Clamp(Opacity(Property(stop, "stop-opacity") ?? "1"), 0, 1));
                }
                var href = (string?)gradient.Attribute(XLink + "href") ?? (string?)gradient.Attribute("href");
                // Only local references of the form "#id" are followed.
                if (href is null or { Length: <= 1 } || href[0] != '#') break;
                id = href[1..];
            }
            return null;
        }

        /// <summary>
        /// The alpha already in the color is kept and multiplied: alpha 255 at opacity 0.5 gives
        /// 127.5, which Math.Round rounds to even, giving 128.
        /// </summary>
        private static ColorRgba WithAlpha(ColorRgba c, double opacity) =>
            new(c.R, c.G, c.B, (byte)Math.Round(Math.Clamp(c.A / 255.0 * opacity, 0, 1) * 255));

        /// <summary>
        /// Names are matched after lowercasing; a name missing from this table is reported as
        /// unknown and painted black.
        /// </summary>
        private static readonly Dictionary<string, uint> NamedColors = new()
        {
            ["black"] = 0x000000, ["white"] = 0xFFFFFF, ["red"] = 0xFF0000, ["lime"] = 0x00FF00,
            ["green"] = 0x008000, ["blue"] = 0x0000FF, ["yellow"] = 0xFFFF00, ["cyan"] = 0x00FFFF,
            ["aqua"] = 0x00FFFF, ["magenta"] = 0xFF00FF, ["fuchsia"] = 0xFF00FF, ["gray"] = 0x808080,
            ["grey"] = 0x808080, ["silver"] = 0xC0C0C0, ["maroon"] = 0x800000, ["olive"] = 0x808000,
            ["navy"] = 0x000080, ["purple"] = 0x800080, ["teal"] = 0x008080, ["orange"] = 0xFFA500,
            ["pink"] = 0xFFC0CB, ["brown"] = 0xA52A2A, ["gold"] = 0xFFD700, ["indigo"] = 0x4B0082,
            ["violet"] = 0xEE82EE, ["darkgray"] = 0xA9A9A9, ["darkgrey"] = 0xA9A9A9, ["lightgray"] = 0xD3D3D3,
            ["lightgrey"] = 0xD3D3D3, ["darkred"] = 0x8B0000, ["darkgreen"] = 0x006400, ["darkblue"] = 0x00008B,
            ["skyblue"] = 0x87CEEB, ["steelblue"] = 0x4682B4, ["tomato"] = 0xFF6347, ["coral"] = 0xFF7F50,
            ["salmon"] = 0xFA8072, ["crimson"] = 0xDC143C, ["beige"] = 0xF5F5DC, ["tan"] = 0xD2B48C,
            ["khaki"] = 0xF0E68C, ["turquoise"] = 0x40E0D0, ["orchid"] = 0xDA70D6, ["plum"] = 0xDDA0DD,
            ["chocolate"] = 0xD2691E, ["dimgray"] = 0x696969, ["dimgrey"] = 0x696969, ["whitesmoke"] = 0xF5F5F5,
            ["slategray"] = 0x708090, ["royalblue"] = 0x4169E1, ["forestgreen"] = 0x228B22, ["seagreen"] = 0x2E8B57,
            ["limegreen"] = 0x32CD32, ["darkorange"] = 0xFF8C00, ["hotpink"] = 0xFF69B4, ["deeppink"] = 0xFF1493,
            ["firebrick"] = 0xB22222, ["goldenrod"] = 0xDAA520, ["ivory"] = 0xFFFFF0, ["lavender"] = 0xE6E6FA,
        };

        private static ColorRgba? ParseColor(string value)
        {
            // Lowercasing lets hex digits and names match regardless of case.
            value = value.Trim().ToLowerInvariant();
            if (value.StartsWith('#'))
            {
                var hex = value[1..];
                // Short hex doubles each digit: "#abc" becomes "aabbcc" and "#abcd" becomes
                // "aabbccdd".
                if (hex.Length is 3 or 4) hex = string.Concat(hex.Select(ch => $"{ch}{ch}"));
                // Eight digits carry alpha last: "#ff000080" is red at alpha 128.
                if (hex.Length is 6 or 8 &&
                    uint.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var v))
                    return hex.Length == 6
                        ? new ColorRgba((byte)(v >> 16), (byte)(v >> 8), (byte)v, 255)
                        : new ColorRgba((byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v);
                return null;
            }
            // Percentages scale by 2.55 and values clamp to 0–255, so "50%" gives 127.5 rounded to
            // 128 and "300" gives 255; an unparseable part becomes 0.
            static byte Channel(string p) => (byte)Math.Round(Math.Clamp(
                p.EndsWith('%') ? Number(p[..^1], 0) * 2.55 : Number(p, 0), 0, 255));
            // Must match the whole value, so text after the closing parenthesis makes it no match.
            var rgb = Regex.Match(value, @"^rgba?\(([^)]*)\)$");
            if (rgb.Success)
            {
                // Commas, spaces and slashes all separate, so both "rgb(1,2,3)" and "rgb(1 2 3 /
                // 50%)" give their parts.
                var parts = rgb.Groups[1].Value.Split([',', ' ', '/'], StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length < 3) return null;
                // An optional fourth part is alpha as a number or percentage; without it the color
                // is opaque.
                var alpha = parts.Length > 3 ? (byte)Math.Round(Math.Clamp(Opacity(parts[3]), 0, 1) * 255) : (byte)255;
                return new ColorRgba(Channel(parts[0]), Channel(parts[1]), Channel(parts[2]), alpha);
            }
            if (NamedColors.TryGetValue(value, out var named))
                return new ColorRgba((byte)(named >> 16), (byte)(named >> 8), (byte)named, 255);
            // Transparent is black at alpha 0, so painting with it keeps the node but shows
            // nothing.
            if (value == "transparent") return new ColorRgba(0, 0, 0, 0);
            return null;
        }

        /// <summary>
        /// Only the four modes with a layer counterpart map directly; any other value is reported
        /// against the layer name and imported as normal.
        /// </summary>
        private LayerBlendMode LayerBlend(XElement layer, string name)
        {
            switch (Property(layer, "mix-blend-mode"))
            {
                case null or "normal": return LayerBlendMode.Normal;
                case "multiply": return LayerBlendMode.Multiply;
                case "screen": return LayerBlendMode.Screen;
                // plus-lighter is the CSS name for additive blending.
                case "plus-lighter": return LayerBlendMode.Add;
                case var other:
                    Report("Layer blend mode", name, other + " imported as normal");
                    return LayerBlendMode.Normal;
            }
        }

        /// <summary>
        /// Infinity and NaN count as unparseable and give the fallback.
        /// </summary>
        private static double Number(string? s, double fallback) =>
            double.TryParse(s?.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) && double.IsFinite(v)
                ? v : fallback;

        /// <summary>The numbers in an SVG attribute, separated by commas and/or whitespace.</summary>
        private static double[]? Numbers(string? s)
        {
            // Null only for blank input; text with no numbers gives an empty array.
            if (string.IsNullOrWhiteSpace(s)) return null;
            var values = new List<double>();
            // The pattern splits runs like "10-5" and "1.5.5" into 10, −5 and 1.5, .5, matching
            // how SVG lists are written without separators.
            foreach (Match m in NumberPattern.Matches(s))
                if (double.TryParse(m.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) && double.IsFinite(v))
                    values.Add(v);
            return values.ToArray();
        }

        /// <summary>
        /// An SVG length in user units, at the standard 96 px/inch with a 16 px
        /// em. Percentages refer to the default 300×150 viewport (axis 2: its
        /// normalized diagonal).
        /// </summary>
        private static double Length(string? s, double fallback, int axis)
        {
            // Blank input gives the fallback; so does any text that is not one number followed by
            // an optional unit.
            if (string.IsNullOrWhiteSpace(s)) return fallback;
            var m = Regex.Match(s.Trim(), @"^([-+]?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?)\s*([a-z%]*)$",
                RegexOptions.IgnoreCase);
            if (!m.Success) return fallback;
            // The regex has already checked the number's form, so this parse does not fail.
            var value = double.Parse(m.Groups[1].Value, NumberStyles.Float, CultureInfo.InvariantCulture);
            // "1in" gives 96, "2.54cm" gives 96 and "12pt" gives 16. An unknown unit yields the
            // fallback rather than the bare number.
            return m.Groups[2].Value.ToLowerInvariant() switch
            {
                "px" or "" => value,
                "in" => value * 96,
                "cm" => value * 96 / 2.54,
                "mm" => value * 96 / 25.4,
                "pt" => value * 96 / 72,
                "pc" => value * 16,
                "q" => value * 96 / 101.6,
                "em" => value * 16,
                "ex" => value * 8,
                "%" => (value / 100) * (axis == 0 ? 300.0 : axis == 1 ? 150.0 : Math.Sqrt((300.0 * 300 + 150 * 150) / 2)),
                _ => fallback,
            };
        }

        /// <summary>The element's <c>transform</c> list as one affine, in list order.</summary>
        private Affine Transform(XElement e)
        {
            // An absent or blank transform attribute adds nothing to the parent transform.
            if (string.IsNullOrWhiteSpace((string?)e.Attribute("transform"))) return Affine.Identity;
            var result = Affine.Identity;
            // Functions are matched in order; text between them that is not a recognized function
            // is skipped.
            foreach (Match fn in Regex.Matches((string)e.Attribute("transform")!, @"(matrix|translate|scale|rotate|skewX|skewY)\s*\(([^)]*)\)"))
            {
                var v = Numbers(fn.Groups[2].Value) ?? [];
                // Missing arguments take the given default, so translate(10) moves only along x.
                double At(int i, double fallback) => i < v.Length ? v[i] : fallback;
                var applied = fn.Groups[1].Value switch
                {
                    "matrix" when v.Length == 6 => new Affine(v[0], v[1], v[2], v[3], v[4], v[5]),
                    "translate" => Affine.Translate(At(0, 0), At(1, 0)),
                    "scale" => Affine.Scale(At(0, 1), At(1, At(0, 1))),
                    "rotate" when v.Length >= 3 =>
                        Affine.Translate(v[1], v[2]).Then(Affine.Rotate(v[0])).Then(Affine.Translate(-v[1], -v[2])),
                    "rotate" => Affine.Rotate(At(0, 0)),
                    "skewX" => new Affine(1, 0, Math.Tan(At(0, 0) * Math.PI / 180), 1, 0, 0),
                    "skewY" => new Affine(1, Math.Tan(At(0, 0) * Math.PI / 180), 0, 1, 0, 0),
                    _ => Affine.Identity,
                };
                // Each later function acts first on the points, so the first listed is outermost:
                // "translate(10) scale(2)" maps (1,0) to (12,0).
                result = result.Then(applied);
            }
            return result;
        }

        /// <summary>
        /// Same number form as Tokens.NumberAt, so attribute lists and path data read numbers
        /// alike.
        /// </summary>
        private static readonly Regex NumberPattern =
            new(@"[-+]?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?", RegexOptions.Compiled);
    }

    private static class PathData
    {
        /// <summary>
        /// Parses path data (<c>d</c>) in the element's own coordinates into
        /// contours of straight and cubic segments. Arcs are converted to cubic
        /// runs.
        /// </summary>
        public static List<Contour> Parse(string d)
        {
            // Contours are added as soon as they start, so a parse error can hand back everything
            // built before it.
            var contours = new List<Contour>();
            var tokens = new Tokens(d);
            // pos is the current point, start the start of the current subpath for Z, and
            // lastCurve the last control point, reflected by S and T.
            Vec2 pos = default, start = default, lastCurve = default;
            // command persists so that bare number runs repeat it; previous tells S and T whether
            // the last segment was a matching curve.
            char command = ' ', previous = ' ';
            Contour? current = null;

            // A drawing command with no open contour (at the start or right after Z) begins one at
            // the current point, which after Z is the closed subpath's start.
            void Ensure()
            {
                if (current is not null) return;
                current = new Contour();
                current.Points.Add(pos);
                contours.Add(current);
            }

            try
            {
                while (tokens.More())
                {
                    // With no command letter, the last command repeats with the new numbers, e.g.
                    // "L 1 1 2 2" draws two lines.
                    if (tokens.TryCommand(out var c)) command = c;
                    else if (command == ' ') throw new FormatException("path data must start with a command");
                    // Lowercase commands are relative to the current point.
                    var rel = char.IsLower(command);
                    // Reads two numbers as one point, offset by pos for relative commands.
                    Vec2 Point() => rel ? pos + new Vec2((float)tokens.Number(), (float)tokens.Number())
                        : new Vec2((float)tokens.Number(), (float)tokens.Number());
                    var upper = char.ToUpperInvariant(command);

                    switch (upper)
                    {
                        case 'M':
                            // Every M starts a new contour, even one that stays a lone point and
                            // is later skipped.
                            pos = Point();
                            start = pos;
                            current = new Contour();
                            current.Points.Add(pos);
                            contours.Add(current);
                            // Repeated coordinate pairs after M are implicit linetos.
                            command = rel ? 'l' : 'L';
                            previous = 'M';
                            continue;
                        case 'Z':
                            if (current is not null)
                            {
                                // A closing line is added only when the current point is away from
                                // the start, so a path already back at its start gains no
                                // zero-length segment.
                                if (SvgImportService.Distance(pos, start) > 1e-6f) current.Line(start);
                                current.Closed = true;
                            }
                            // The current point returns to the subpath start, as the next subpath
                            // begins from there.
                            pos = start;
                            current = null;
                            previous = 'Z';
                            // Z takes no arguments; clearing the command makes any numbers after
                            // it an error.
                            command = ' ';
                            if (tokens.More() && !tokens.PeekCommand())
                                throw new FormatException("numbers after Z");
                            continue;
                        case 'L':
                            Ensure();
                            pos = Point();
                            current!.Line(pos);
                            break;
                        case 'H':
                            Ensure();
                            var hx = tokens.Number();
                            // Only x changes; relative H adds to the current x and keeps y.
                            pos = new Vec2((float)(rel ? pos.X + hx : hx), pos.Y);
                            current!.Line(pos);
                            break;
                        case 'V':
                        {
                            Ensure();
                            var vy = tokens.Number();
                            // Only y changes; relative V adds to the current y and keeps x.
                            pos = new Vec2(pos.X, (float)(rel ? pos.Y + vy : vy));
                            current!.Line(pos);
                            break;
                        }
                        case 'C':
                        {
                            Ensure();
                            var c1 = Point();
                            var c2 = Point();
                            var to = Point();
                            current!.Cubic(c1, c2, to);
                            // The second control point is kept for reflection by a following S.
                            lastCurve = c2;
                            pos = to;
                            break;
                        }
                        case 'S':
                        {
                            Ensure();
                            // After C or S the first control point mirrors the previous second one
                            // through the current point: pos (10,0) and last control (8,2) give
                            // (12,−2). Otherwise it sits on the current point.
                            var c1 = "CS".Contains(previous) ? pos * 2 - lastCurve : pos;
                            var c2 = Point();
                            var to = Point();
                            current!.Cubic(c1, c2, to);
                            lastCurve = c2;
                            pos = to;
                            break;
                        }
                        case 'Q':
                        {
                            Ensure();
                            var q = Point();
                            var to = Point();
                            // Quadratics are stored as exact cubics; the quadratic control point
                            // itself is kept for reflection by T.
                            Quad(current!, pos, q, to);
                            lastCurve = q;
                            pos = to;
                            break;
                        }
                        case 'T':
                        {
                            Ensure();
                            // Like S, but mirrors the previous quadratic control point after Q or
                            // T.
                            var q = "QT".Contains(previous) ? pos * 2 - lastCurve : pos;
                            var to = Point();
                            Quad(current!, pos, q, to);
                            lastCurve = q;
                            pos = to;
                            break;
                        }
                        case 'A':
                        {
                            Ensure();
                            // Negative radii are used by absolute value; the two flags are read as
                            // single digits by Flag.
                            var rx = Math.Abs(tokens.Number());
                            var ry = Math.Abs(tokens.Number());
                            var rotation = tokens.Number();
                            var large = tokens.Flag();
                            var sweep = tokens.Flag();
                            var to = Point();
                            Arc(current!, pos, rx, ry, rotation, large, sweep, to);
                            pos = to;
                            break;
                        }
                        // Letters that are not path commands stop parsing here.
                        default:
                            throw new FormatException($"unknown command '{command}'");
                    }
                    // Stored uppercased so the S and T checks work for both relative and absolute
                    // commands.
                    previous = char.ToUpperInvariant(command);
                }
            }
            catch (FormatException ex)
            {
                // The contours built so far travel with the exception under "partial", where
                // Geometry picks them up after reporting the error.
                ex.Data["partial"] = contours;
                throw;
            }
            return contours;
        }

        /// <summary>A quadratic curve is exactly representable as a cubic.</summary>
        private static void Quad(Contour c, Vec2 from, Vec2 q, Vec2 to) =>
            c.Cubic(from + (q - from) * (2f / 3), to + (q - to) * (2f / 3), to);

        /// <summary>
        /// An elliptical arc as cubic Béziers (endpoint → center conversion with
        /// radius correction, split into pieces of at most 90°).
        /// </summary>
        private static void Arc(Contour c, Vec2 from, double rx, double ry, double angleDeg,
            bool large, bool sweep, Vec2 to)
        {
            // An arc whose end equals its start draws nothing.
            if (SvgImportService.Distance(from, to) < 1e-9f) return;
            // A zero radius turns the arc into a straight line to the end point.
            if (rx < 1e-12 || ry < 1e-12) { c.Line(to); return; }

            var phi = angleDeg * Math.PI / 180;
            var cos = Math.Cos(phi);
            var sin = Math.Sin(phi);
            // Half the chord, rotated into the ellipse's own axes, gives the start point in the
            // ellipse frame relative to the chord midpoint.
            var dx = (from.X - to.X) / 2.0;
            var dy = (from.Y - to.Y) / 2.0;
            var x1 = cos * dx + sin * dy;
            var y1 = -sin * dx + cos * dy;

            // Above 1 the radii are too small to reach the end point and are scaled up until they
            // just fit: from (0,0) to (10,0) with radius 1, lambda is 25, so the radius becomes 5,
            // a half circle.
            var lambda = x1 * x1 / (rx * rx) + y1 * y1 / (ry * ry);
            if (lambda > 1) { var s = Math.Sqrt(lambda); rx *= s; ry *= s; }

            var num = rx * rx * ry * ry - rx * rx * y1 * y1 - ry * ry * x1 * x1;
            var den = rx * rx * y1 * y1 + ry * ry * x1 * x1;
            // Of the two possible centers, the sign picks the one that gives the requested
            // large-arc and sweep combination.
            var sign = (large == sweep) ? -1.0 : 1.0;
            // Clamped at zero so rounding after the radius scaling cannot take the square root of
            // a tiny negative number.
            var coef = sign * Math.Sqrt(Math.Max(0, num / den));
            var cx1 = coef * rx * y1 / ry;
            var cy1 = -coef * ry * x1 / rx;
            // The center is rotated back into user space and moved to the chord midpoint.
            var cx = cos * cx1 - sin * cy1 + (from.X + to.X) / 2;
            var cy = sin * cx1 + cos * cy1 + (from.Y + to.Y) / 2;

            // Signed angle from u to v, in (−π, π].
            static double Angle(double ux, double uy, double vx, double vy)
            {
                return Math.Atan2(ux * vy - uy * vx, ux * vx + uy * vy);
            }
            // Maps a direction in the ellipse's unit-circle frame to user space through radii,
            // rotation and center.
            Vec2 Point(double aa, double ex, double ey) => new(
                (float)(cx + rx * ex * cos - ry * ey * sin),
                (float)(cy + rx * ex * sin + ry * ey * cos));

            // start is where the arc begins on the unit circle, and delta the signed angle it
            // sweeps.
            var start = Angle(1, 0, (x1 - cx1) / rx, (y1 - cy1) / ry);
            var delta = Angle((x1 - cx1) / rx, (y1 - cy1) / ry, (-x1 - cx1) / rx, (-y1 - cy1) / ry);
            // The sweep flag fixes the direction: without sweep delta must be negative, with sweep
            // positive, adding or subtracting a full turn as needed.
            if (!sweep && delta > 0) delta -= 2 * Math.PI;
            else if (sweep && delta < 0) delta += 2 * Math.PI;

            // Pieces of at most 90°: 180° gives 2 and 270° gives 3. The small subtraction keeps
            // exactly 90° at one piece despite rounding.
            var segments = Math.Max(1, (int)Math.Ceiling(Math.Abs(delta) / (Math.PI / 2) - 1e-9));
            var step = delta / segments;
            // For a 90° piece this is 4/3·tan(π/8), the same handle as the ellipse contours.
            var handle = 4.0 / 3 * Math.Tan(step / 4);
            for (int s = 0; s < segments; s++)
            {
                var a0 = start + s * step;
                var a1 = a0 + step;
                var cos0 = Math.Cos(a0); var sin0 = Math.Sin(a0);
                var cos1 = Math.Cos(a1); var sin1 = Math.Sin(a1);
                // The last piece ends exactly on the requested point, so rounding in the angle sum
                // cannot leave a gap before the next command.
                var end = s == segments - 1 ? to : Point(a1, cos1, sin1);
                c.Cubic(Point(a0, cos0 - handle * sin0, sin0 + handle * cos0),
                        Point(a1, cos1 + handle * sin1, sin1 - handle * cos1),
                        end);
            }
        }

        /// <summary>Lexer for path data: command letters and whitespace/comma separated numbers.</summary>
        private sealed class Tokens(string s)
        {
            private readonly string _s = s;
            /// <summary>
            /// Cursor into the path string; every read advances it past what it consumed.
            /// </summary>
            private int _i;

            /// <summary>
            /// \G anchors the match at the start position, so a number is read only where the
            /// cursor is.
            /// </summary>
            private static readonly Regex NumberAt =
                new(@"\G[-+]?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?", RegexOptions.Compiled);

            /// <summary>
            /// Commas count as whitespace, so "10,20" and "10 20" read the same.
            /// </summary>
            private void Skip()
            {
                while (_i < _s.Length && (char.IsWhiteSpace(_s[_i]) || _s[_i] == ',')) _i++;
            }

            public bool More() { Skip(); return _i < _s.Length; }

            public bool PeekCommand()
            {
                Skip();
                // 'e'/'E' is a number prefix (1e5), never a command.
                return _i < _s.Length && char.IsLetter(_s[_i]) && _s[_i] is not ('E' or 'e');
            }

            public bool TryCommand(out char c)
            {
                c = ' ';
                // The letter is consumed only when it is a command; otherwise the cursor stays put
                // for Number.
                if (!PeekCommand()) return false;
                c = _s[_i++];
                return true;
            }

            /// <summary>
            /// Numbers may abut: "10-5" reads as 10 and −5, ".5.5" as 0.5 and 0.5.
            /// </summary>
            public double Number()
            {
                Skip();
                var m = NumberAt.Match(_s, _i);
                // Anything other than a number at the cursor, such as a stray letter, ends parsing
                // with the character position in the message.
                if (!m.Success || m.Index != _i) throw new FormatException($"expected a number at character {_i}");
                _i += m.Length;
                return double.Parse(m.Value, NumberStyles.Float, CultureInfo.InvariantCulture);
            }

            /// <summary>Arc flags are single 0/1 digits and may abut the next number.</summary>
            public bool Flag()
            {
                // Flags are one digit each, so "a1 1 0 0110 10" reads large 0, sweep 1, then the
                // end point (10, 10).
                Skip();
                if (_i >= _s.Length || _s[_i] is not ('0' or '1'))
                    throw new FormatException($"expected an arc flag at character {_i}");
                return _s[_i++] == '1';
            }
        }
    }
}
