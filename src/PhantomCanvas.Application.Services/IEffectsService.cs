/*
 * Manages per-layer effects. Four named effects each have an add method that takes every setting
 * and a matching update method, and generic methods set, remove, enable or fetch an effect by its
 * LayerEffect subtype.
 */
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Application.Services;

public interface IEffectsService
{
    void AddDropShadow(Layer layer, Vec2 offset, float softness, float opacity, ColorRgba color);
    void AddOuterGlow(Layer layer, float width, float intensity, ColorRgba color);
    void AddInnerGlow(Layer layer, float width, float intensity, ColorRgba color);
    void AddInnerShadow(Layer layer, Vec2 offset, float softness, float opacity, ColorRgba color);

    /// <summary>
    /// Every setting after the layer is nullable and defaults to null, so a caller can pass only
    /// the settings it names.
    /// </summary>
    void UpdateDropShadow(Layer layer, Vec2? offset = null, float? softness = null, float? opacity = null, ColorRgba? color = null);
    void UpdateOuterGlow(Layer layer, float? width = null, float? intensity = null, ColorRgba? color = null);
    void UpdateInnerGlow(Layer layer, float? width = null, float? intensity = null, ColorRgba? color = null);
    void UpdateInnerShadow(Layer layer, Vec2? offset = null, float? softness = null, float? opacity = null, ColorRgba? color = null);

    void SetEffect<T>(Layer layer, T effect) where T : LayerEffect;
    void RemoveEffect<T>(Layer layer) where T : LayerEffect;
    void SetEffectEnabled<T>(Layer layer, bool enabled) where T : LayerEffect;
    T? GetEffect<T>(Layer layer) where T : LayerEffect;
}
