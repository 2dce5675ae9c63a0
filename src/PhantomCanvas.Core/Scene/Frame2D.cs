using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Scene;

/// <summary>
/// A container's coordinate frame: a local point p lands in the world at
/// <c>Origin + R(Rotation) · (p · Scale)</c>, with the rotation in degrees.
/// </summary>
public readonly record struct Frame2D(Vec2 Origin, float Rotation, float Scale)
{
    /// <summary>The frame of the shapes that sit directly in the layer.</summary>
    public static Frame2D Of(Layer layer) => new(layer.Transform, layer.Rotation, 1f);

    /// <summary>The frame of the children of <paramref name="node"/>, a node that sits in this frame.</summary>
    public Frame2D Enter(SdfNode node) =>
        new(Apply(node.Position), Rotation + node.Rotation, Scale * node.Scale);

    /// <summary>Carries a local point to the world.</summary>
    public Vec2 Apply(Vec2 local)
    {
        (double cos, double sin) = SceneCoordinates.Rotation(Rotation);
        double x = local.X * (double)Scale;
        double y = local.Y * (double)Scale;
        return new Vec2((float)(Origin.X + x * cos - y * sin), (float)(Origin.Y + x * sin + y * cos));
    }

    /// <summary>Carries a world point into this frame.</summary>
    public Vec2 InverseApply(Vec2 world) =>
        Inverse(world.X - (double)Origin.X, world.Y - (double)Origin.Y);

    /// <summary>Carries a world displacement into this frame, ignoring the origin.</summary>
    public Vec2 InverseVector(Vec2 vector) => Inverse(vector.X, vector.Y);

    private Vec2 Inverse(double x, double y)
    {
        (double cos, double sin) = SceneCoordinates.Rotation(Rotation);
        return new Vec2((float)((x * cos + y * sin) / Scale), (float)((-x * sin + y * cos) / Scale));
    }
}
