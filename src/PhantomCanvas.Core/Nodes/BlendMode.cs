/*
 * Names four ways a node combines, numbered implicitly from zero in declaration order.
 */
namespace PhantomCanvas.Core.Nodes;

public enum BlendMode
{
    Union,
    Intersect,
    Subtract,
    Carve
}
