/*
 * Tests EffectsService on a bare Layer. Adding a kind that is already present replaces it, updates
 * change only the fields they are given, disabled effects are left out of the packed float buffer,
 * and removal drops one kind.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class EffectsServiceTests
{
    [Fact]
    public void Layer_effects_are_added_once_per_kind_updated_disabled_and_removed()
    {
        var layer = new Layer();
        var effects = new EffectsService();
        int version = layer.Version;

        effects.AddDropShadow(layer, new Vec2(2, 2), 4, 0.5f, ColorRgba.Black);
        // The second drop shadow replaces the first rather than being added beside it, and the
        // layer's Version goes up.
        effects.AddDropShadow(layer, new Vec2(5, 5), 1, 1f, ColorRgba.White);
        var shadow = Assert.Single(layer.GetEffects<DropShadowEffect>());
        Assert.Equal(new Vec2(5, 5), shadow.Offset);
        Assert.True(layer.Version > version);

        effects.UpdateDropShadow(layer, opacity: 0.25f);
        Assert.Equal(new Vec2(5, 5), shadow.Offset);
        Assert.Equal(0.25f, shadow.Opacity);

        effects.AddOuterGlow(layer, 8, 1, ColorRgba.White);
        // SetEffect also keeps one effect per kind, so the second stroke, with width 4, is the one
        // kept.
        effects.SetEffect(layer, new StrokeEffect { Width = 1 });
        effects.SetEffect(layer, new StrokeEffect { Width = 4, Position = StrokePosition.Center });
        effects.SetEffectEnabled<OuterGlowEffect>(layer, false);

        // Eight floats per enabled effect, led by its type.
        float[] buffer = layer.BuildEffectsBuffer();
        // Drop shadow and stroke are enabled and the glow is not, giving 2 × 8 = 16 floats, with
        // the stroke starting at index 8.
        Assert.Equal(16, buffer.Length);
        Assert.Equal([(float)EffectType.DropShadow, 5, 5, 1, 0.25f], buffer[..5]);
        Assert.Equal([(float)EffectType.Stroke, 4, (float)StrokePosition.Center], buffer[8..11]);

        effects.RemoveEffect<DropShadowEffect>(layer);
        Assert.Null(effects.GetEffect<DropShadowEffect>(layer));
        Assert.Equal(2, layer.Effects.Count);
    }
}
