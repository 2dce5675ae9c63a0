/*
 * Builds the fixed list of animatable properties, each with an id, a display name, a
 * capture-by-default flag, a node predicate and a typed getter and setter. It offers lookup by id,
 * filtering by node, and checks used when keying. The factory helpers differ only in the
 * predicate: every node, nodes of one type, or non-group nodes. Overlaps maps each property to the
 * underlying values it drives, so it can detect two channels that write the same value on a node.
 * Static initializers run top to bottom, so the public properties must be created before the list,
 * and the list before the id map.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Core.Animation;

// Registry of animatable node properties: the transform, opacity and colours, boolean parameters,
// and the shape-specific dimensions, each with the node kinds it supports.
public static class AnimationProperties
{
    /// <summary>
    /// Supports every node kind; read and write act on SdfNode members directly.
    /// </summary>
    private static AnimationProperty<T> Common<T>(string id, string name, Func<SdfNode, T> read, Action<SdfNode, T> write, bool capture = true) =>
        new(id, name, capture, _ => true, read, write);

    /// <summary>
    /// The predicate admits only TNode, so the casts inside read and write hold as long as callers
    /// check Supports first.
    /// </summary>
    private static AnimationProperty<T> Shape<TNode, T>(string id, string name, Func<TNode, T> read, Action<TNode, T> write, bool capture = true)
        where TNode : SdfNode =>
        new(id, name, capture, n => n is TNode, n => read((TNode)n), (n, v) => write((TNode)n, v));

    // Appearance properties exempt groups: they live on leaf shapes only.
    private static AnimationProperty<T> Styled<T>(string id, string name, Func<SdfNode, T> read, Action<SdfNode, T> write, bool capture = true) =>
        new(id, name, capture, n => n is not GroupNode, read, write);

    /// <summary>
    /// The same read-only list as Properties, so callers cannot add to it.
    /// </summary>
    public static IReadOnlyList<AnimationProperty> All => Properties;

    /// <summary>
    /// Ordinal, case-sensitive lookup that returns null for an unknown id instead of throwing.
    /// </summary>
    public static AnimationProperty? Find(string id) => ById.GetValueOrDefault(id);

    /// <summary>
    /// Returns the supporting properties in list order.
    /// </summary>
    public static IEnumerable<AnimationProperty> ForNode(SdfNode node) => Properties.Where(p => p.Supports(node));

    // Whether a value can be written to a channel: finite numbers and vectors, and any colour.
    public static bool IsFiniteValue<T>(T value) => value switch
    {
        float f => float.IsFinite(f),
        Vec2 v => float.IsFinite(v.X) && float.IsFinite(v.Y),
        ColorRgba => true,
        _ => false,
    };

    // Width and Height are only captured by default on shapes whose size is a true width/height.
    public static bool CaptureByDefault(AnimationProperty property, SdfNode node) =>
        property.CaptureByDefault
        && (property.Id is not ("Width" or "Height") || node is RectNode or EllipseNode or CapsuleNode);

    /// <summary>
    /// Two properties overlap when both apply to the node and drive a shared value. On a rect,
    /// Opacity and FillColor share FillAlpha, and Width and Size share DimensionX. On a circle,
    /// Width and Radius both reach Radius.
    /// </summary>
    public static bool Overlaps(AnimationProperty first, AnimationProperty second, SdfNode node) =>
        first.Supports(node) && second.Supports(node)
        && Components(first.Id, node).Intersect(Components(second.Id, node)).Any();

    // The underlying values a property drives on the given node.
    private static string[] Components(string id, SdfNode node) => id switch
    {
        "Opacity" => ["FillAlpha", "StrokeAlpha"],
        "FillColor" => ["FillRgb", "FillAlpha"],
        "StrokeColor" => ["StrokeRgb", "StrokeAlpha"],
        "Width" or "Height" when node is CircleNode or RegularPolygonNode => ["Radius"],
        "Width" or "Height" when node is AnnulusNode => ["OuterRadius"],
        "Width" => ["DimensionX"],
        "Height" => ["DimensionY"],
        "Radii" or "Size" => ["DimensionX", "DimensionY"],
        _ => [id],
    };

    /// <summary>
    /// Width or height of the six sized shapes, read and written through each shape's own Width and
    /// Height. Reading any other node throws, while writing to one leaves it unchanged because the
    /// switch has no default case.
    /// </summary>
    private static AnimationProperty<float> Dimension(string id, bool width) =>
        new(id, id, true,
            n => n is CircleNode or EllipseNode or CapsuleNode or AnnulusNode or RectNode or RegularPolygonNode,
            n => n switch
            {
                CircleNode c => width ? c.Width : c.Height,
                EllipseNode e => width ? e.Width : e.Height,
                CapsuleNode c => width ? c.Width : c.Height,
                AnnulusNode a => width ? a.Width : a.Height,
                RectNode r => width ? r.Width : r.Height,
                RegularPolygonNode p => width ? p.Width : p.Height,
                _ => throw new ArgumentException("Unsupported shape."),
            },
            (n, v) =>
            {
                switch (n)
                {
                    case CircleNode c:
                        if (width) c.Width = v; else c.Height = v;
                        break;
                    case EllipseNode e:
                        if (width) e.Width = v; else e.Height = v;
                        break;
                    case CapsuleNode c:
                        if (width) c.Width = v; else c.Height = v;
                        break;
                    case AnnulusNode a:
                        if (width) a.Width = v; else a.Height = v;
                        break;
                    case RectNode r:
                        if (width) r.Width = v; else r.Height = v;
                        break;
                    case RegularPolygonNode p:
                        if (width) p.Width = v; else p.Height = v;
                        break;
                }
            });

    /// <summary>
    /// These are exposed individually as well as in All. They must stay above Properties, whose
    /// initializer reads them.
    /// </summary>
    public static AnimationProperty<Vec2> Position { get; } = Common("Position", "Position", n => n.Position, (n, v) => n.Position = v);
    public static AnimationProperty<float> Rotation { get; } = Common("Rotation", "Rotation", n => n.Rotation, (n, v) => n.Rotation = v);
    public static AnimationProperty<float> Scale { get; } = Common("Scale", "Scale", n => n.Scale, (n, v) => n.Scale = v);
    public static AnimationProperty<float> Opacity { get; } = Styled("Opacity", "Opacity", n => n.Opacity, (n, v) => n.Opacity = v);

    /// <summary>
    /// This order is the order that All and ForNode return. GroupOutline clamps written values to
    /// zero or more. The fill, stroke, smoothing, carve, Size, Radii and group channels are not
    /// captured by default.
    /// </summary>
    private static readonly IReadOnlyList<AnimationProperty> Properties = Array.AsReadOnly<AnimationProperty>(
    [
        Position, Rotation, Scale, Opacity,
        Styled("FillColor", "Fill color", n => n.FillColor, (n, v) => n.FillColor = v, capture: false),
        Styled("StrokeColor", "Stroke color", n => n.StrokeColor, (n, v) => n.StrokeColor = v, capture: false),
        Common("Smoothing", "Boolean smoothing", n => n.Smoothing, (n, v) => n.Smoothing = v, capture: false),
        Common("CarveOffset", "Carve offset", n => n.CarveOffset, (n, v) => n.CarveOffset = v, capture: false),
        new AnimationProperty<float>("Radius", "Radius", true,
            n => n is CircleNode or RegularPolygonNode,
            n => n is CircleNode c ? c.Radius : ((RegularPolygonNode)n).Radius,
            (n, v) => { if (n is CircleNode cn) cn.Radius = v; else ((RegularPolygonNode)n).Radius = v; }),
        Shape<AnnulusNode, float>("OuterRadius", "Outer radius", n => n.OuterRadius, (n, v) => n.OuterRadius = v),
        Shape<AnnulusNode, float>("InnerRadius", "Inner radius", n => n.InnerRadius, (n, v) => n.InnerRadius = v),
        Shape<RectNode, float>("CornerRadius", "Corner radius", n => n.CornerRadius, (n, v) => n.CornerRadius = v),
        Dimension("Width", width: true),
        Dimension("Height", width: false),
        Shape<SdfTextNode, float>("FontSize", "Font size", n => n.FontSize, (n, v) => n.FontSize = v),
        Shape<SdfTextNode, float>("LetterSpacing", "Letter spacing", n => n.LetterSpacing, (n, v) => n.LetterSpacing = v),
        new AnimationProperty<float>("Thickness", "Thickness", true,
            n => n is StrokeNode or BezierNode,
            n => n is StrokeNode s ? s.Thickness : ((BezierNode)n).Thickness,
            (n, v) => { if (n is StrokeNode s) s.Thickness = v; else ((BezierNode)n).Thickness = v; }),
        // The bare Size path is used by rect and capsule; ellipse uses Radii.
        new AnimationProperty<Vec2>("Size", "Size", false,
            n => n is RectNode or CapsuleNode,
            n => n is RectNode r ? r.Size : ((CapsuleNode)n).Size,
            (n, v) => { if (n is RectNode r) r.Size = v; else ((CapsuleNode)n).Size = v; }),
        Shape<EllipseNode, Vec2>("Radii", "Radii", n => n.Radii, (n, v) => n.Radii = v, capture: false),
        Shape<GroupNode, float>("GroupOffset", "Group offset", n => n.Offset, (n, v) => n.Offset = v, capture: false),
        Shape<GroupNode, float>("GroupOutline", "Group outline", n => n.Outline, (n, v) => n.Outline = MathF.Max(0, v), capture: false),
    ]);

    /// <summary>
    /// ToDictionary throws on a repeated id, which would fail type initialization, so every Id in
    /// Properties must be unique.
    /// </summary>
    private static readonly IReadOnlyDictionary<string, AnimationProperty> ById = Properties.ToDictionary(p => p.Id, StringComparer.Ordinal);
}
