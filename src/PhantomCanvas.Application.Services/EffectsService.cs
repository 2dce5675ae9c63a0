using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

public class EffectsService : IEffectsService
{
    /// <summary>
    /// Adds a drop shadow effect to a layer.
    /// </summary>
    public void AddDropShadow(Layer layer, Vec2 offset, float softness, float opacity, ColorRgba color)
    {
        RemoveEffect<DropShadowEffect>(layer);
        var shadow = new DropShadowEffect { Offset = offset, Softness = softness, Opacity = opacity, Color = color };
        layer.AddEffect(shadow);
    }

    /// <summary>
    /// Adds an outer glow effect to a layer.
    /// </summary>
    public void AddOuterGlow(Layer layer, float width, float intensity, ColorRgba color)
    {
        RemoveEffect<OuterGlowEffect>(layer);
        var glow = new OuterGlowEffect { Width = width, Intensity = intensity, Color = color };
        layer.AddEffect(glow);
    }

    /// <summary>
    /// Adds an inner glow effect to a layer.
    /// </summary>
    public void AddInnerGlow(Layer layer, float width, float intensity, ColorRgba color)
    {
        RemoveEffect<InnerGlowEffect>(layer);
        var glow = new InnerGlowEffect { Width = width, Intensity = intensity, Color = color };
        layer.AddEffect(glow);
    }

    /// <summary>
    /// Adds an inner shadow effect to a layer.
    /// </summary>
    public void AddInnerShadow(Layer layer, Vec2 offset, float softness, float opacity, ColorRgba color)
    {
        RemoveEffect<InnerShadowEffect>(layer);
        var shadow = new InnerShadowEffect { Offset = offset, Softness = softness, Opacity = opacity, Color = color };
        layer.AddEffect(shadow);
    }

    /// <summary>
    /// Updates drop shadow properties. Pass null to leave a property unchanged.
    /// </summary>
    public void UpdateDropShadow(Layer layer, Vec2? offset = null, float? softness = null,
        float? opacity = null, ColorRgba? color = null)
    {
        var shadow = layer.GetEffect<DropShadowEffect>();
        if (shadow == null) return;
        if (offset.HasValue) shadow.Offset = offset.Value;
        if (softness.HasValue) shadow.Softness = softness.Value;
        if (opacity.HasValue) shadow.Opacity = opacity.Value;
        if (color.HasValue) shadow.Color = color.Value;
    }

    /// <summary>
    /// Updates outer glow properties. Pass null to leave a property unchanged.
    /// </summary>
    public void UpdateOuterGlow(Layer layer, float? width = null, float? intensity = null,
        ColorRgba? color = null)
    {
        var glow = layer.GetEffect<OuterGlowEffect>();
        if (glow == null) return;
        if (width.HasValue) glow.Width = width.Value;
        if (intensity.HasValue) glow.Intensity = intensity.Value;
        if (color.HasValue) glow.Color = color.Value;
    }

    /// <summary>
    /// Updates inner glow properties. Pass null to leave a property unchanged.
    /// </summary>
    public void UpdateInnerGlow(Layer layer, float? width = null, float? intensity = null,
        ColorRgba? color = null)
    {
        var glow = layer.GetEffect<InnerGlowEffect>();
        if (glow == null) return;
        if (width.HasValue) glow.Width = width.Value;
        if (intensity.HasValue) glow.Intensity = intensity.Value;
        if (color.HasValue) glow.Color = color.Value;
    }

    /// <summary>
    /// Updates inner shadow properties. Pass null to leave a property unchanged.
    /// </summary>
    public void UpdateInnerShadow(Layer layer, Vec2? offset = null, float? softness = null,
        float? opacity = null, ColorRgba? color = null)
    {
        var shadow = layer.GetEffect<InnerShadowEffect>();
        if (shadow == null) return;
        if (offset.HasValue) shadow.Offset = offset.Value;
        if (softness.HasValue) shadow.Softness = softness.Value;
        if (opacity.HasValue) shadow.Opacity = opacity.Value;
        if (color.HasValue) shadow.Color = color.Value;
    }

    /// <summary>
    /// Adds or updates an effect on a layer.
    /// </summary>
    public void SetEffect<T>(Layer layer, T effect) where T : LayerEffect
    {
        ArgumentNullException.ThrowIfNull(effect);
        RemoveEffect<T>(layer);
        layer.AddEffect(effect);
    }

    /// <summary>
    /// Removes an effect of the specified type from a layer.
    /// </summary>
    public void RemoveEffect<T>(Layer layer) where T : LayerEffect
    {
        try
        {
            var effectsToRemove = layer.GetEffects<T>().ToList();
            Console.WriteLine($"RemoveEffect<{typeof(T).Name}>: Found {effectsToRemove.Count} effects to remove");
            foreach (var effect in effectsToRemove)
            {
                layer.RemoveEffect(effect);
                Console.WriteLine($"Removed effect: {effect.GetType().Name}");
            }
        }
        catch (Exception ex)
        {
            Console.WriteLine($"ERROR in RemoveEffect<{typeof(T).Name}>: {ex.Message}");
            Console.WriteLine($"Stack trace: {ex.StackTrace}");
            throw;
        }
    }

    /// <summary>
    /// Enables or disables an effect.
    /// </summary>
    public void SetEffectEnabled<T>(Layer layer, bool enabled) where T : LayerEffect
    {
        var effect = layer.GetEffect<T>();
        if (effect != null)
        {
            effect.Enabled = enabled;
        }
    }

    /// <summary>
    /// Gets an effect of the specified type from a layer.
    /// </summary>
    public T? GetEffect<T>(Layer layer) where T : LayerEffect
    {
        return layer.GetEffect<T>();
    }
}
