/*
 * Lists layer blend modes with explicit values 0 to 4, so Normal is the default value.
 */
namespace PhantomCanvas.Core.Scene;

public enum LayerBlendMode
{
    Normal = 0,
    Multiply = 1,
    Screen = 2,
    Add = 3,
    Subtract = 4
}
