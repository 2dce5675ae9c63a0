/*
 * Turns a Document into flat arrays for a GPU kernel. Prepare hashes the scene and repacks only
 * when the hash differs, the layer count changed or the last pack did not finish. A repack sizes
 * the shared buffers, resets the append heads and walks each visible layer's nodes through
 * PackNode, which writes fixed-stride records plus side data for text glyphs and polygon points.
 * CountRecords must match what PackNode writes, because Prepare sizes the node and color arrays
 * from it before any writing starts. Layer transforms, blend modes, effect records and textures
 * are rebuilt on every call, and Prepare passes its own reused arrays into the PackedScene it
 * returns.
 */
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Infrastructure.Services;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// Compiles a document into the SoA buffers consumed by the node-parallel GPU kernel.
/// Each visible node gets one shape record with its fill/stroke colors; groups and
/// capsule chains are wrapped in begin/end records.
/// </summary>
internal sealed class GpuSceneCompiler
{
    /// <summary>Segments per quadratic Bezier curve — smooths the flattened capsule chain.</summary>
    internal const int BezierSteps = 20;
    /// <summary>
    /// Flat node records, NodeStride floats each, indexed by record number; the kind sits at offset
    /// 0 and the other fields at the SceneLayout field offsets.
    /// </summary>
    private float[] _nodes = Array.Empty<float>();
    /// <summary>
    /// Fill, stroke and stroke-enabled arrays run parallel to _nodes, one entry per record; group
    /// markers leave them at 0.
    /// </summary>
    private uint[] _fillColors = Array.Empty<uint>();
    private uint[] _strokeColors = Array.Empty<uint>();
    private int[] _strokeEnabled = Array.Empty<int>();
    /// <summary>
    /// Per-layer metadata, reallocated in Prepare whenever the document's layer count changes.
    /// </summary>
    private int[] _layerStarts = Array.Empty<int>();
    private int[] _layerCounts = Array.Empty<int>();
    private float[] _layerTransforms = Array.Empty<float>();
    private int[] _layerBlendModes = Array.Empty<int>();

    /// <summary>
    /// Text side data: glyph indices per character, a (start, length) pair per record, and glyph
    /// entries with the outline segments they point into.
    /// </summary>
    private uint[] _textBuffer = Array.Empty<uint>();
    private int[] _textRanges = Array.Empty<int>();
    private float[] _glyphTable = Array.Empty<float>();
    private float[] _glyphSegments = Array.Empty<float>();
    /// <summary>
    /// Maps (font name, character) to its glyph-table entry for the current pack; it is cleared
    /// with the heads because the glyph tables are rewritten from zero.
    /// </summary>
    private readonly Dictionary<(string, char), int> _frameGlyphCache = new();
    private float[] _polygonPoints = Array.Empty<float>();
    /// <summary>
    /// Four entries per layer: the text, glyph-table, glyph-segment and polygon-point heads as they
    /// stood when that layer's packing began.
    /// </summary>
    private int[] _layerAuxStarts = Array.Empty<int>();
    /// <summary>
    /// Last uploaded texture set; PackTextures returns it unchanged while the image serials stay
    /// the same.
    /// </summary>
    private GpuRenderer.GpuTextures _textures = GpuRenderer.GpuTextures.Empty;

    /// <summary>Bumps on every repack.</summary>
    public int Generation { get; private set; }

    /// <summary>
    /// Hash of the last packed scene; compared with a fresh hash to decide whether node records can
    /// be reused.
    /// </summary>
    private int _cachedSceneHash;
    /// <summary>
    /// Cleared at the start of a repack and set only after it finishes, so a pack that throws
    /// part-way forces a full repack on the next call.
    /// </summary>
    private bool _packingValid;
    /// <summary>
    /// Write positions, counted in array elements rather than records, into the growing side
    /// buffers; they advance only while repacking.
    /// </summary>
    private int _textBufferHead;
    private int _glyphTableHead;
    private int _glyphSegmentsHead;
    private int _polygonPointsHead;

    private static int ComputeSceneHash(Document document)
    {
        // The hash covers everything that changes node records or side data. Layer transform,
        // rotation, blend mode and effects are left out because Prepare rewrites them on every
        // call anyway.
        var hash = new HashCode();
        foreach (var layer in document.Layers)
        {
            hash.Add(layer.Id);
            hash.Add(layer.Visible);
            hash.Add(layer.Version);

            // The node type is hashed as well, so swapping a node for one of another kind with the
            // same id and shared fields still changes the hash.
            foreach (var node in layer.AllNodesDeep())
            {
                hash.Add(node.Id);
                hash.Add(node.Visible);
                hash.Add(node.GetType());
                hash.Add(node.Position);
                hash.Add(node.Rotation);
                hash.Add(node.Scale);
                hash.Add(node.BlendMode);
                hash.Add(node.Smoothing);
                hash.Add(node.CarveOffset);
                hash.Add(node.FillColor);
                hash.Add(node.StrokeColor);
                hash.Add(node.StrokeEnabled);

                if (node is GroupNode group)
                {
                    // Child count changes the group's record count, and with it every later record
                    // index.
                    hash.Add(group.Children.Count);
                    hash.Add(group.Offset);
                    hash.Add(group.Outline);
                }
                else if (node is CircleNode circle)
                    hash.Add(circle.Radius);
                else if (node is RectNode rect)
                {
                    hash.Add(rect.Size);
                    hash.Add(rect.CornerRadius);
                }
                else if (node is EllipseNode ellipse)
                    hash.Add(ellipse.Radii);
                else if (node is CapsuleNode capsule)
                    hash.Add(capsule.Size);
                else if (node is AnnulusNode annulus)
                {
                    hash.Add(annulus.OuterRadius);
                    hash.Add(annulus.InnerRadius);
                }
                else if (node is RegularPolygonNode polygon)
                {
                    hash.Add(polygon.Radius);
                    hash.Add(polygon.Sides);
                }
                else if (node is StrokeNode stroke)
                {
                    hash.Add(stroke.Thickness);
                    // Counts are hashed before the items, so two lists with the same items split
                    // differently across nodes still hash differently.
                    hash.Add(stroke.Segments.Count);
                    foreach (var segment in stroke.Segments)
                    {
                        hash.Add(segment.A);
                        hash.Add(segment.B);
                    }
                }
                else if (node is BezierNode bezier)
                {
                    hash.Add(bezier.Thickness);
                    hash.Add(bezier.Points.Count);
                    foreach (var point in bezier.Points)
                        hash.Add(point);
                }
                else if (node is PolyNode poly)
                {
                    hash.Add(poly.Vertices.Count);
                    foreach (var vertex in poly.Vertices)
                        hash.Add(vertex);
                }
                else if (node is PolyCurveNode polyCurve)
                {
                    hash.Add(polyCurve.Points.Count);
                    foreach (var point in polyCurve.Points)
                        hash.Add(point);
                }
                else if (node is SdfTextNode text)
                {
                    hash.Add(text.Text);
                    hash.Add(text.FontName);
                    hash.Add(text.FontSize);
                    hash.Add(text.LetterSpacing);
                    hash.Add(text.FillEnabled);
                }
            }
        }
        // Equal hashes are taken to mean an unchanged scene; the node, color, text and polygon
        // arrays are then reused as they are.
        return hash.ToHashCode();
    }

    /// <summary>Packs the document, reusing the cached SoA buffers when nothing changed.</summary>
    public PackedScene Prepare(Document document)
    {
        // A change in layer count reallocates the per-layer arrays and forces a repack, because
        // the old starts and counts no longer line up with the layers.
        int layerCount = document.Layers.Count;
        if (_layerStarts.Length != layerCount)
        {
            _layerStarts = new int[layerCount];
            _layerCounts = new int[layerCount];
            _layerTransforms = new float[layerCount * GpuRenderer.SceneLayout.LayerTransformStride];
            _layerBlendModes = new int[layerCount];
            _layerAuxStarts = new int[layerCount * 4];
            _packingValid = false;
        }

        int hash = ComputeSceneHash(document);
        // Repack when no finished pack exists yet or when the geometry hash moved.
        bool repack = !_packingValid || hash != _cachedSceneHash;
        if (repack)
        {
            // Invalidate first, so an exception from packing or validation leaves the next Prepare
            // to repack from scratch.
            _packingValid = false;
            // Size the shared buffers once, then just write metadata per layer.
            int totalRecords = document.Layers
                .Where(l => l.Visible)
                .Sum(l => l.Nodes.Sum(CountRecords));
            // Record arrays only grow, to the larger of the need and double the old size, which
            // keeps repeated small growth cheap; stale entries past the total are left untouched.
            if (_nodes.Length < totalRecords * GpuRenderer.SceneLayout.NodeStride)
                Array.Resize(ref _nodes, Math.Max(totalRecords * GpuRenderer.SceneLayout.NodeStride, _nodes.Length * 2));
            if (_fillColors.Length < totalRecords)
            {
                int recordsArrayLength = Math.Max(totalRecords, _fillColors.Length * 2);
                Array.Resize(ref _fillColors, recordsArrayLength);
                Array.Resize(ref _strokeColors, recordsArrayLength);
                Array.Resize(ref _strokeEnabled, recordsArrayLength);
                // Text ranges are sized per record, TextRangeStride ints each, because PackText
                // indexes them by record number.
                Array.Resize(ref _textRanges, recordsArrayLength * GpuRenderer.SceneLayout.TextRangeStride);
            }
            // All side buffers are rebuilt from their start on each repack, so the heads and the
            // glyph cache reset together.
            _textBufferHead = 0;
            _glyphTableHead = 0;
            _glyphSegmentsHead = 0;
            _polygonPointsHead = 0;
            _frameGlyphCache.Clear();
        }

        // Running record offset; each layer's records follow the previous layer's in the one
        // shared array.
        int offset = 0;
        var effectFloats = new List<float>();
        var layerEffectStarts = new int[layerCount];
        var layerEffectCounts = new int[layerCount];
        var imageTextures = new List<ImageTexture>();
        for (int i = 0; i < layerCount; i++)
        {
            var layer = document.Layers[i];
            // Layer transform, rotation and blend mode are written every call, since the hash
            // ignores them.
            _layerStarts[i] = offset;
            int ti = i * GpuRenderer.SceneLayout.LayerTransformStride;
            _layerTransforms[ti] = layer.Transform.X;
            _layerTransforms[ti + 1] = layer.Transform.Y;
            _layerTransforms[ti + 2] = layer.Rotation;
            _layerBlendModes[i] = (int)layer.BlendMode;

            if (repack)
            {
                int written = 0;
                // Aux starts are taken before this layer packs, so each layer's side data begins
                // at the recorded heads.
                _layerAuxStarts[i * 4] = _textBufferHead;
                _layerAuxStarts[i * 4 + 1] = _glyphTableHead;
                _layerAuxStarts[i * 4 + 2] = _glyphSegmentsHead;
                _layerAuxStarts[i * 4 + 3] = _polygonPointsHead;
                // Invisible layers write no records, so their count is 0 and the next layer starts
                // at the same offset.
                if (layer.Visible)
                    foreach (var node in layer.Nodes)
                        written += PackNode(node, offset + written);
                _layerCounts[i] = written;
            }
            // Without a repack, the counts from the last pack rebuild the same offsets. Example:
            // counts 3, 0 and 5 give starts 0, 3 and 3, with a total of 8.
            offset += _layerCounts[i];

            // Effect starts and counts are in records, not floats, because the float count is
            // divided by EffectStride.
            layerEffectStarts[i] = effectFloats.Count / GpuRenderer.SceneLayout.EffectStride;
            if (layer.Visible)
            {
                // Effects are rebuilt every frame; extents and texture records are filled into
                // this layer's buffer before it is appended.
                var floats = LayerExtensions.BuildEffectsBuffer(layer);
                FillGradientExtents(layer, floats);
                FillTextureRecords(layer, floats, imageTextures);
                effectFloats.AddRange(floats);
                layerEffectCounts[i] = floats.Length / GpuRenderer.SceneLayout.EffectStride;
            }
        }

        // The node count passed is offset, the sum of all layer counts, not the capacity of
        // _nodes.
        var scene = new PackedScene(_nodes, offset,
                                    _fillColors, _strokeColors, _strokeEnabled,
                                    _textBuffer, _textRanges, _glyphTable, _glyphSegments,
                                    _polygonPoints, _layerStarts, _layerCounts,
                                    _layerTransforms, _layerBlendModes,
                                    effectFloats.ToArray(), layerEffectStarts, layerEffectCounts,
                                    _layerAuxStarts, PackTextures(imageTextures));
        if (repack)
        {
            // Validation runs only after a repack; a reused pack was already checked when it was
            // built.
            string? layoutError = SceneLayoutValidator.Validate(scene);
            if (layoutError is not null)
                throw new InvalidOperationException($"The scene cannot be drawn on the GPU: {layoutError}");
        }
        _cachedSceneHash = hash;
        _packingValid = true;
        // Generation advances only when records were rewritten, so consumers can compare it to
        // detect a new layout.
        if (repack)
            Generation++;
        return scene;
    }

    /// <summary>Fills the gradient's length and anchor from the layer's shape bounds.</summary>
    internal static void FillGradientExtents(Layer layer, float[] data)
    {
        Aabb? bounds = null;
        // Walks whole records only; a trailing partial record is ignored.
        for (int b = 0; b + GpuRenderer.SceneLayout.EffectStride <= data.Length; b += GpuRenderer.SceneLayout.EffectStride)
        {
            // gradient overlay records only
            if ((int)MathF.Round(data[b]) != (int)EffectType.GradientOverlay)
                continue;
            // Bounds are computed once per call, on the first gradient record, and shared by the
            // rest.
            bounds ??= LayerWorldBounds(layer);
            // Without bounds, for instance when the layer has no visible nodes, the record keeps
            // its prior values.
            if (bounds is not { } box)
                continue;
            // Radial: the radius is half the box diagonal, centred on the box. Example: box
            // (0,0)-(4,6) gives half sizes 2 and 3, radius √13 ≈ 3.61 and centre (2,3).
            if (data[b + 5] > 0.5f) // radial
            {
                float halfX = (box.Max.X - box.Min.X) * 0.5f;
                float halfY = (box.Max.Y - box.Min.Y) * 0.5f;
                data[b + 1] = MathF.Sqrt(halfX * halfX + halfY * halfY);
                data[b + 6] = box.Min.X + halfX;
                data[b + 7] = box.Min.Y + halfY;
            }
            else
            {
                // Linear: slot 1 holds the angle in degrees. Each box corner is projected on that
                // direction, and the smallest and largest projections become the gradient's span.
                float radians = data[b + 1] * (MathF.PI / 180f);
                float cos = MathF.Cos(radians);
                float sin = MathF.Sin(radians);
                float min = float.PositiveInfinity, max = float.NegativeInfinity;
                foreach (var corner in new[] { (box.Min.X, box.Min.Y), (box.Max.X, box.Min.Y),
                                               (box.Min.X, box.Max.Y), (box.Max.X, box.Max.Y) })
                {
                    float projected = corner.Item1 * cos + corner.Item2 * sin;
                    min = MathF.Min(min, projected);
                    max = MathF.Max(max, projected);
                }
                // Example: box (0,0)-(4,6) at 90° projects corners onto y, so min 0 and max 6; at
                // 0° the span is minX to maxX.
                data[b + 6] = min;
                data[b + 7] = max;
            }
        }
    }

    /// <summary>Collects each texture effect's image and writes its serial and fit into the effect record.</summary>
    internal static void FillTextureRecords(Layer layer, float[] data, List<ImageTexture> images)
    {
        // Record position advances for each non-null enabled effect, EffectStride floats per
        // record; a texture record that would run past the buffer is skipped.
        int index = 0;
        Aabb? bounds = null;
        foreach (var effect in layer.Effects)
        {
            if (effect is null || !effect.Enabled)
                continue;
            int record = index++ * GpuRenderer.SceneLayout.EffectStride;
            if (effect is ImageTextureEffect texture && record + GpuRenderer.SceneLayout.EffectStride <= data.Length)
            {
                var image = texture.Image;
                if (image is null)
                {
                    // Serial slot 0 marks a record with no image, so the record is not tied to any
                    // uploaded texture.
                    data[record + 6] = 0f; // nothing to upload
                    continue;
                }
                data[record + 6] = image.Serial;
                // Each image is listed once, however many effects use it; list order fixes its
                // place in the packed pixel buffer.
                if (!images.Contains(image))
                    images.Add(image);
                if (texture.Fit == TextureFit.Stretch)
                {
                    bounds ??= LayerWorldBounds(layer);
                    if (bounds is not { } box)
                    {
                        // The serial is cleared here even though the image was already added to
                        // the list above.
                        data[record + 6] = 0f; // nothing to span
                        continue;
                    }
                    // Stretch stores the box origin in slots 3 and 4 and the box-to-image ratio in
                    // slots 2 and 7. Example: a 200-wide box over a 100-pixel image gives 2. The
                    // 0.001 floor keeps a flat box from giving 0.
                    data[record + 3] = box.Min.X;
                    data[record + 4] = box.Min.Y;
                    data[record + 2] =
                        MathF.Max(box.Max.X - box.Min.X, 0.001f) / image.Width;
                    data[record + 7] =
                        MathF.Max(box.Max.Y - box.Min.Y, 0.001f) / image.Height;
                }
            }
        }
    }

    /// <summary>Uploads the per-frame texture cache. Nothing moves while no new image appears.</summary>
    private GpuRenderer.GpuTextures PackTextures(List<ImageTexture> images)
    {
        // Reuse needs the same serials in the same order; a reordered list is repacked.
        if (images.Count == _textures.Serials.Length &&
            images.Select(i => i.Serial).SequenceEqual(_textures.Serials))
            return _textures;
        if (images.Count == 0)
            return _textures = GpuRenderer.GpuTextures.Empty;

        // All images are packed back to back into one pixel array. Example: a 2×2 image and a 3×1
        // image give 7 pixels with starts 0 and 4.
        int total = images.Sum(i => i.Width * i.Height);
        int at = 0;
        var pixels = new uint[total];
        var starts = new int[images.Count];
        for (int i = 0; i < images.Count; i++)
        {
            starts[i] = at;
            images[i].Pixels.CopyTo(pixels.AsSpan(at));
            at += images[i].Width * images[i].Height;
        }
        return _textures = new GpuRenderer.GpuTextures(
            images.Select(i => i.Serial).ToArray(), starts,
            images.Select(i => i.Width).ToArray(), images.Select(i => i.Height).ToArray(), pixels);
    }

    /// <summary>World bounds of the layer's visible nodes, for gradient and texture fits.</summary>
    private static Aabb? LayerWorldBounds(Layer layer)
    {
        // Union over the layer's top-level visible nodes; infinities as seeds let the first node
        // set the box.
        float minX = float.PositiveInfinity, minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity, maxY = float.NegativeInfinity;
        foreach (var node in layer.Nodes)
        {
            if (!node.Visible)
                continue;
            Aabb bounds;
            // A node whose bounds throw ArgumentException is left out instead of failing the whole
            // layer.
            try { bounds = SceneCoordinates.GetWorldBounds(node, layer); }
            catch (ArgumentException) { continue; }
            minX = MathF.Min(minX, bounds.Min.X);
            minY = MathF.Min(minY, bounds.Min.Y);
            maxX = MathF.Max(maxX, bounds.Max.X);
            maxY = MathF.Max(maxY, bounds.Max.Y);
        }
        // If no node added to the box, min stays above max and null is returned.
        return minX <= maxX ? new Aabb(new Vec2(minX, minY), new Vec2(maxX, maxY)) : null;
    }

    /// <summary>
    /// Records one node occupies in the flat void-mask array, including group markers.
    /// Strokes and flattened Beziers expand into capsule record chains between a
    /// ShapeKind.Group/GroupEnd begin and end pair.
    /// </summary>
    internal static int CountRecords(SdfNode node) => node.Visible ? node switch
    {
        GroupNode g      => g.Children.Sum(CountRecords) is var c && c > 0 ? c + 2 : 0,
        StrokeNode s     => s.Segments.Count > 0 ? s.Segments.Count + 2 : 0,
        BezierNode b     => b.Points.Count >= 3 ? (b.Points.Count - 1) / 2 * BezierSteps + 2 : 0,
        PolyNode p       => p.Vertices.Count >= 3 ? 1 : 0,
        PolyCurveNode c  => c.Points.Count >= 3 ? 1 : 0,
        _                => 1
    } : 0;

    /// <summary>
    /// The blend mode is stored as a float in the record; fill, stroke and stroke-enabled default
    /// to 0 for marker records.
    /// </summary>
    private void WriteRecord(int index, int kind, float blend, Vec2 position,
                             float a, float b, float rotation, float smoothing, float carveOffset,
                             float extra, float scale,
                             uint fill = 0, uint stroke = 0, int strokeEnabled = 0)
    {
        int i = index * GpuRenderer.SceneLayout.NodeStride;
        _nodes[i]     = kind;
        _nodes[i + GpuRenderer.SceneLayout.FieldBlend] = blend;
        _nodes[i + GpuRenderer.SceneLayout.FieldX] = position.X;
        _nodes[i + GpuRenderer.SceneLayout.FieldY] = position.Y;
        _nodes[i + GpuRenderer.SceneLayout.FieldA] = a;
        _nodes[i + GpuRenderer.SceneLayout.FieldB] = b;
        _nodes[i + GpuRenderer.SceneLayout.FieldRotation] = rotation;
        _nodes[i + GpuRenderer.SceneLayout.FieldSmoothing] = smoothing;
        _nodes[i + GpuRenderer.SceneLayout.FieldCarveOffset] = carveOffset;
        _nodes[i + GpuRenderer.SceneLayout.FieldExtra] = extra;
        _nodes[i + GpuRenderer.SceneLayout.FieldScale] = scale;
        _fillColors[index] = fill;
        _strokeColors[index] = stroke;
        _strokeEnabled[index] = strokeEnabled;
    }

    // Shared record triple: blend/transform scalars, per-shape dims, fill/stroke colors.
    private void WriteShape(int index, SdfNode node, int kind, float a, float b, float extra = 0f) =>
        WriteRecord(index, kind, (int)node.BlendMode, node.Position, a, b, node.Rotation,
                    node.Smoothing, node.CarveOffset, extra, node.Scale,
                    node.FillColor.ToUInt32(), node.StrokeColor.ToUInt32(), node.StrokeEnabled ? 1 : 0);

    /// <summary>Returns the number of records the node occupies, starting at the given index.</summary>
    private int PackNode(SdfNode node, int startIndex)
    {
        // Checked first so that invisible nodes and empty groups, strokes or curves write nothing,
        // matching the count Prepare used for sizing.
        if (CountRecords(node) == 0)
            return 0;

        if (node is GroupNode group)
        {
            // A group writes a begin record with its transform, then its children packed
            // recursively right after it.
            WriteRecord(startIndex, (int)ShapeKind.Group, (int)group.BlendMode, group.Position,
                        0f, 0f, group.Rotation, group.Smoothing, group.CarveOffset, 0f, group.Scale);
            // Starts at 1 to skip the begin record; each child returns the number of records it
            // used.
            int childOffset = 1;
            foreach (var child in group.Children)
                childOffset += PackNode(child, startIndex + childOffset);
            // The end record carries the group's Offset and Outline in its A and B fields, with
            // the group scale. Example: two circle children give begin at startIndex, circles at
            // +1 and +2, end at +3, and 4 returned.
            WriteRecord(startIndex + childOffset, (int)ShapeKind.GroupEnd, 0f, default,
                        group.Offset, group.Outline, 0f, 0f, 0f, 0f, group.Scale);
            return childOffset + 1;
        }

        if (node is StrokeNode stroke)
            return PackCapsuleChain(stroke, startIndex, stroke.Thickness,
                                    stroke.Segments.Select(s => (s.A, s.B)));
        if (node is BezierNode bezier)
            return PackCapsuleChain(bezier, startIndex, bezier.Thickness, FlattenBezier(bezier.Points));

        if (node is PolyNode poly)
        {
            // A polygon record holds the first vertex's index in the shared point buffer in A and
            // the vertex count in B.
            WriteShape(startIndex, node, (int)ShapeKind.Polygon, AppendPolygon(poly.Vertices.Count, i => poly.Vertices[i]), poly.Vertices.Count);
            return 1;
        }

        if (node is PolyCurveNode polyCurve)
        {
            // Every three control points yield CurveSteps sampled vertices; leftover points below
            // a full three are dropped. Example: 7 points give 2 × CurveSteps vertices.
            int count = polyCurve.Points.Count / 3 * SdfGeometry.CurveSteps;
            WriteShape(startIndex, node, (int)ShapeKind.Polygon, AppendPolygon(count, i => SdfGeometry.CurvePoint(polyCurve.Points, i)), count);
            return 1;
        }

        if (node is CircleNode circle)
            WriteShape(startIndex, node, (int)ShapeKind.Circle, circle.Radius, circle.Radius);
        else if (node is RectNode rect)
            WriteShape(startIndex, node, (int)ShapeKind.RoundedRect, rect.Size.X, rect.Size.Y, rect.CornerRadius);
        else if (node is EllipseNode ellipse)
            WriteShape(startIndex, node, (int)ShapeKind.Ellipse, ellipse.Radii.X, ellipse.Radii.Y);
        else if (node is CapsuleNode capsule)
            WriteShape(startIndex, node, (int)ShapeKind.Capsule, capsule.Size.X - capsule.Size.Y, capsule.Size.Y);
        else if (node is AnnulusNode annulus)
            WriteShape(startIndex, node, (int)ShapeKind.Annulus, annulus.OuterRadius, annulus.InnerRadius);
        else if (node is RegularPolygonNode polygon)
            WriteShape(startIndex, node, (int)ShapeKind.RegularPolygon, polygon.Radius, polygon.Sides);
        else if (node is SdfTextNode text)
        {
            // Text side data is written first so the range entry at this record index exists
            // alongside the shape record.
            PackText(text, startIndex);
            WriteShape(startIndex, node, (int)ShapeKind.Text, text.FontSize, text.LetterSpacing, text.FillEnabled ? 1f : 0f);
        }
        else
            throw new NotSupportedException(
                $"The GPU scene compiler has no record for {node.GetType().Name}.");
        // Every leaf shape occupies exactly one record.
        return 1;
    }

    /// <summary>Writes a path group — a shared transform scope around capsule children — then its end.</summary>
    private int PackCapsuleChain(SdfNode node, int startIndex, float thickness,
                                 IEnumerable<(Vec2 A, Vec2 B)> segments)
    {
        // identity local transform (scale 1) so shared children receive world-space points unchanged
        WriteRecord(startIndex, (int)ShapeKind.Group, (int)node.BlendMode, default,
                    0f, 0f, 0f, node.Smoothing, node.CarveOffset, 0f, 1f);
        // Capsules follow the begin record, one per segment.
        int index = 1;
        foreach (var (a, b) in segments)
        {
            var mid = new Vec2((a.X + b.X) * 0.5f, (a.Y + b.Y) * 0.5f);
            // Length has a small floor so a zero-length segment still gives a non-zero capsule.
            // Example: a=(0,0), b=(3,4) gives midpoint (1.5,2), length 5 and rotation ≈ 53.13°.
            float segLength = MathF.Max(0.0001f, MathF.Sqrt(MathF.Pow(b.X - a.X, 2f) + MathF.Pow(b.Y - a.Y, 2f)));
            float segRotation = MathF.Atan2(b.Y - a.Y, b.X - a.X) * (180f / MathF.PI);
            // rotate the local center by the node transform
            float rotRad = node.Rotation * MathF.PI / 180f;
            float cosR = MathF.Cos(rotRad), sinR = MathF.Sin(rotRad);
            // The midpoint is rotated by the node rotation, scaled and shifted by the node
            // position to give the capsule centre, so the begin record can keep a unit transform.
            var world = new Vec2(node.Position.X + (mid.X * cosR - mid.Y * sinR) * node.Scale,
                                 node.Position.Y + (mid.X * sinR + mid.Y * cosR) * node.Scale);
            WriteRecord(startIndex + index, (int)ShapeKind.Capsule, 0f, world,
                        segLength, thickness, node.Rotation + segRotation, 0f, 0f, 0f, node.Scale,
                        node.FillColor.ToUInt32(), node.StrokeColor.ToUInt32(), node.StrokeEnabled ? 1 : 0);
            index++;
        }
        // The closing marker has unit scale and no colors; the count returned is segments plus the
        // two markers, as CountRecords expects.
        WriteRecord(startIndex + index, (int)ShapeKind.GroupEnd, 0f, default,
                    0f, 0f, 0f, 0f, 0f, 0f, 1f);
        return index + 1;
    }

    /// <summary>The rasterizer's quadratic walk: <see cref="BezierSteps"/> segments per curve.</summary>
    private static IEnumerable<(Vec2 A, Vec2 B)> FlattenBezier(IReadOnlyList<Vec2> points)
    {
        // Points are read as start, control, end triples with each curve's end shared as the next
        // one's start. Example: 5 points give 2 curves and 40 segments.
        for (int segment = 0; segment < (points.Count - 1) / 2; segment++)
        {
            var start = points[2 * segment];
            var control = points[2 * segment + 1];
            var end = points[2 * segment + 2];
            var prev = start;
            for (int i = 1; i <= BezierSteps; i++)
            {
                // Samples run from t = 1/BezierSteps up to 1; the start point is the first
                // segment's prev, so no point is repeated.
                float t = i / (float)BezierSteps;
                float u = 1f - t;
                var current = start * (u * u) + control * (2f * u * t) + end * (t * t);
                yield return (prev, current);
                prev = current;
            }
        }
    }

    /// <summary>Appends polygon vertices to the frame-scoped buffer, returns the offset.</summary>
    private int AppendPolygon(int count, Func<int, Vec2> point)
    {
        // The return value is a vertex index, not a float offset, taken before the new vertices
        // are appended.
        int offset = _polygonPointsHead / GpuRenderer.SceneLayout.PolygonPointStride;
        int needed = _polygonPointsHead + count * GpuRenderer.SceneLayout.PolygonPointStride;
        // Grows to the larger of the need and double the old size, the same rule as the other side
        // buffers.
        if (needed > _polygonPoints.Length)
            Array.Resize(ref _polygonPoints, Math.Max(needed, _polygonPoints.Length * 2));
        for (int i = 0; i < count; i++)
        {
            var vertex = point(i);
            _polygonPoints[_polygonPointsHead++] = vertex.X;
            _polygonPoints[_polygonPointsHead++] = vertex.Y;
        }
        return offset;
    }

    /// <summary>
    /// Appends the string's glyph indices, and each distinct glyph's outline and
    /// advance to the scene's growing glyph tables. <see cref="_frameGlyphCache"/>
    /// guarantees each (font, char) pair is outlined at most once per Prepare.
    /// </summary>
    private void PackText(SdfTextNode text, int recordIndex)
    {
        // The range start is the index of this string's first glyph index in _textBuffer.
        int start = _textBufferHead;
        int length = text.Text.Length;
        if (_textBufferHead + length > _textBuffer.Length)
            Array.Resize(ref _textBuffer, Math.Max(_textBufferHead + length, _textBuffer.Length * 2));

        foreach (char ch in text.Text)
        {
            // Only a (font, character) pair not seen since the last repack is fetched from
            // FontGeometryService and appended.
            if (!_frameGlyphCache.TryGetValue((text.FontName, ch), out int index))
            {
                var (outline, advance) = FontGeometryService.GetGlyph(text.FontName, ch);
                int needed = _glyphSegmentsHead + outline.Count * GpuRenderer.SceneLayout.GlyphSegmentStride;
                if (needed > _glyphSegments.Length)
                    Array.Resize(ref _glyphSegments, Math.Max(needed, _glyphSegments.Length * 2));
                // The glyph's first outline entry, counted in segment entries, so the kernel can
                // find its outline.
                int baseVertex = _glyphSegmentsHead / GpuRenderer.SceneLayout.GlyphSegmentStride;
                foreach (var v in outline)
                {
                    _glyphSegments[_glyphSegmentsHead++] = v.X;
                    _glyphSegments[_glyphSegmentsHead++] = v.Y;
                    _glyphSegments[_glyphSegmentsHead++] = v.Z;
                    _glyphSegments[_glyphSegmentsHead++] = v.W;
                }
                // A glyph entry holds the base entry, the outline entry count, the advance and a
                // zero fourth value.
                index = _glyphTableHead / GpuRenderer.SceneLayout.GlyphTableStride;
                if (_glyphTableHead + GpuRenderer.SceneLayout.GlyphTableStride > _glyphTable.Length)
                    Array.Resize(ref _glyphTable, Math.Max(_glyphTableHead + GpuRenderer.SceneLayout.GlyphTableStride, _glyphTable.Length * 2));
                _glyphTable[_glyphTableHead++] = baseVertex;
                _glyphTable[_glyphTableHead++] = outline.Count;
                _glyphTable[_glyphTableHead++] = advance;
                _glyphTable[_glyphTableHead++] = 0f;
                _frameGlyphCache[(text.FontName, ch)] = index;
            }
            // Each character, repeated ones included, adds one glyph index; repeats reuse the
            // cached entry.
            _textBuffer[_textBufferHead++] = (uint)index;
        }
        // An empty string still writes a range of the current head and length 0.
        _textRanges[recordIndex * GpuRenderer.SceneLayout.TextRangeStride] = start;
        _textRanges[recordIndex * GpuRenderer.SceneLayout.TextRangeStride + 1] = length;
    }
}
