using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Scene;

/// <summary>
/// The export viewport: centred on <see cref="Position"/>, <see cref="Size"/> pixels large, showing
/// <see cref="Size"/> / <see cref="Zoom"/> of the world.
/// </summary>
public class Camera
{
    public Vec2 Position { get; set; }
    public Vec2 Size { get; set; } = new(800, 600);
    public float Zoom { get; set; } = 1f;
}
