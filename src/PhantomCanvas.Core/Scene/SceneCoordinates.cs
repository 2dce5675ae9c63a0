using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Scene;

/// <summary>
/// Where an object lives, recorded as the containing list rather than the list's index,
/// together with its parent group and the chain of ancestor groups above it.
/// </summary>
public sealed record NodeLocation(
    Layer Layer,
    GroupNode? Parent,
    List<SdfNode> Container,
    IReadOnlyList<GroupNode> Ancestors)
{
    /// <summary>
    /// The transform of this object's local coordinate space, derived from the layer and
    /// the ancestors rather than stored.
    /// </summary>
    public Frame2D ParentFrame => Ancestors.Aggregate(
        Frame2D.Of(Layer),
        static (frame, g) => frame.Enter(g));
}

/// <summary>
/// Moves points between the world and the local space of an object's parent. The frame is
/// taken from where the object actually sits, because a group's children render in that
/// group's frame and an angled group rotates them.
/// </summary>
public static class SceneCoordinates
{
    internal static (double Cos, double Sin) Rotation(float angle)
    {
        if (!float.IsFinite(angle))
        {
            throw new ArgumentException("Rotation must be finite.");
        }

        double r = angle % 360 * Math.PI / 180;
        double cos = Math.Cos(r);
        double sin = Math.Sin(r);
        return (Math.Abs(cos) < 1e-12 ? 0 : cos, Math.Abs(sin) < 1e-12 ? 0 : sin);
    }

    internal static Vec2 Checked(double x, double y)
    {
        if (!double.IsFinite(x) || !double.IsFinite(y) ||
            Math.Abs(x) > float.MaxValue || Math.Abs(y) > float.MaxValue)
        {
            throw new ArgumentException(
                "The resulting coordinates exceed the supported finite range.");
        }

        return new Vec2((float)x, (float)y);
    }

    /// <summary>Finds which list holds the object, or null if it has been deleted.</summary>
    public static NodeLocation? Locate(Document document, Guid nodeId)
    {
        foreach (Layer layer in document.Layers)
        {
            NodeLocation? found = Locate(layer, layer.Nodes, null, [], nodeId);
            if (found is not null)
            {
                return found;
            }
        }

        return null;
    }

    private static NodeLocation? Locate(
        Layer layer,
        List<SdfNode> container,
        GroupNode? parent,
        List<GroupNode> ancestors,
        Guid nodeId)
    {
        foreach (SdfNode node in container)
        {
            if (node.Id == nodeId)
            {
                return new NodeLocation(layer, parent, container, ancestors.ToArray());
            }

            if (node is GroupNode g)
            {
                ancestors.Add(g);
                NodeLocation? inside = Locate(layer, g.Children, g, ancestors, nodeId);
                ancestors.RemoveAt(ancestors.Count - 1);

                if (inside is not null)
                {
                    return inside;
                }
            }
        }

        return null;
    }

    /// <summary>
    /// The frame in which the object's own Position is interpreted, for callers that hold
    /// the node but not the list that contains it.
    /// </summary>
    public static Frame2D GetParentFrame(Document document, SdfNode node) =>
        Locate(document, node.Id)?.ParentFrame
        ?? throw new ArgumentException("The object is no longer in the document.");

    /// <summary>Carries a point from the layer's space to world space.</summary>
    public static Vec2 LayerToWorld(Layer layer, Vec2 point) =>
        Frame2D.Of(layer).Apply(point);

    /// <summary>
    /// A world-space displacement, expressed in the space of the layer the object's SDF data
    /// lives in. The layer's scale and rotation multiply into anything the object places
    /// inside it.
    /// </summary>
    public static Vec2 WorldVectorToLayer(Layer layer, Vec2 vector) =>
        Frame2D.Of(layer).InverseVector(vector);

    /// <summary>
    /// Moves a local position by a world-space displacement, carried into the layer's
    /// local space first so the object follows the pointer at any scale and rotation.
    /// </summary>
    public static Vec2 TranslateInWorld(Layer layer, Vec2 localPosition, double dx, double dy) =>
        TranslateInWorld(Frame2D.Of(layer), localPosition, dx, dy);

    /// <summary>
    /// Like the layer overload, but carrying the whole chain of containers, so a point
    /// inside a rotated group lands back on the pointer too.
    /// </summary>
    public static Vec2 TranslateInWorld(Frame2D frame, Vec2 localPosition, double dx, double dy)
    {
        if (!float.IsFinite(frame.Scale) || frame.Scale <= 0)
        {
            throw new ArgumentException("Container scale must be positive and finite.");
        }

        (double cos, double sin) = Rotation(frame.Rotation);

        return Checked(
            localPosition.X + (dx * cos + dy * sin) / frame.Scale,
            localPosition.Y + (-dx * sin + dy * cos) / frame.Scale);
    }

    /// <summary>
    /// Conservative bounds of a node's visible field in world space, for a node that sits
    /// directly in the layer.
    /// </summary>
    public static Aabb GetWorldBounds(SdfNode node, Layer layer) =>
        GetWorldBounds(node, Frame2D.Of(layer));

    /// <summary>Like the layer overload, but in an arbitrary containing space.</summary>
    public static Aabb GetWorldBounds(SdfNode node, Frame2D frame)
    {
        if (!float.IsFinite(node.Scale) || node.Scale <= 0f)
        {
            throw new ArgumentException("Arrange requires a positive finite object scale.");
        }

        Vec2 axis = frame.Apply(node.Position);
        (double nodeCos, double nodeSin) = Rotation(node.Rotation);
        (double frameCos, double frameSin) = Rotation(frame.Rotation);
        double cos = nodeCos * frameCos - nodeSin * frameSin;
        double sin = nodeSin * frameCos + nodeCos * frameSin;
        double screenScale = node.Scale * (double)frame.Scale;

        double x = axis.X;
        double y = axis.Y;
        double halfX;
        double halfY;

        switch (node)
        {
            case CircleNode:
            case AnnulusNode:
            case RegularPolygonNode:
                double radius = node switch
                {
                    CircleNode circle          => circle.Radius,
                    AnnulusNode annulus        => annulus.OuterRadius,
                    RegularPolygonNode polygon => polygon.Radius,
                    _                          => 0,
                };

                if (radius < 0)
                {
                    throw new ArgumentException(
                        "Arrange requires nonnegative shape dimensions.");
                }

                halfX = halfY = radius * screenScale;
                break;

            case EllipseNode ellipse:
                if (ellipse.Radii.X < 0 || ellipse.Radii.Y < 0)
                {
                    throw new ArgumentException(
                        "Arrange requires nonnegative shape dimensions.");
                }

                double dx = ellipse.Radii.X * screenScale;
                double dy = ellipse.Radii.Y * screenScale;
                halfX = Math.Sqrt(
                    dx * dx * cos * cos +
                    dy * dy * sin * sin);
                halfY = Math.Sqrt(
                    dx * dx * sin * sin +
                    dy * dy * cos * cos);
                break;

            default:
                SdfNode surface = node.CloneForEvaluation();
                surface.Position = new Vec2(0, 0);
                surface.Rotation = 0;
                Aabb localBounds = surface.GetBounds();
                Validate(localBounds);
                double s = frame.Scale;
                double centerX = ((double)localBounds.Min.X + localBounds.Max.X) * 0.5 * s;
                double centerY = ((double)localBounds.Min.Y + localBounds.Max.Y) * 0.5 * s;
                double localHalfX = ((double)localBounds.Max.X - localBounds.Min.X) * 0.5 * s;
                double localHalfY = ((double)localBounds.Max.Y - localBounds.Min.Y) * 0.5 * s;
                x += centerX * cos - centerY * sin;
                y += centerX * sin + centerY * cos;
                halfX = Math.Abs(cos) * localHalfX + Math.Abs(sin) * localHalfY;
                halfY = Math.Abs(sin) * localHalfX + Math.Abs(cos) * localHalfY;
                break;
        }

        return new Aabb(Checked(x - halfX, y - halfY), Checked(x + halfX, y + halfY));
    }

    /// <summary>
    /// Rejects an <see cref="Aabb"/> whose corners exceed the supported coordinate range or
    /// whose dimensions are negative.
    /// </summary>
    public static void Validate(Aabb bounds)
    {
        Checked(bounds.Min.X, bounds.Min.Y);
        Checked(bounds.Max.X, bounds.Max.Y);
        if (bounds.Min.X > bounds.Max.X || bounds.Min.Y > bounds.Max.Y)
        {
            throw new ArgumentException("Object bounds must have nonnegative dimensions.");
        }
    }
}
