/*
 * Easing kinds for animation keys: linear, three quadratic curves, and hold.
 */
namespace PhantomCanvas.Core.Animation;

public enum EasingType
{
    Linear,
    EaseInQuad,
    EaseOutQuad,
    EaseInOutQuad,
    Hold
}
