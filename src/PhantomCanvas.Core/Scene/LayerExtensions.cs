namespace PhantomCanvas.Core.Scene;

public static class LayerExtensions
{
    /// <summary>
    /// The GPU records of the layer's enabled effects, in list order: eight floats each, as
    /// <see cref="Effects.LayerEffect.ToGpuBuffer"/> writes them.
    /// </summary>
    public static float[] BuildEffectsBuffer(this Layer layer) =>
        layer.Effects.Where(e => e is { Enabled: true }).SelectMany(e => e.ToGpuBuffer()).ToArray();
}
