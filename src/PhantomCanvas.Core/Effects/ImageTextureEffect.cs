using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Effects;

/// <summary>Renders a raster image masked to the layer's own shape — a texture, as opposed to a tint of one.</summary>
public class ImageTextureEffect : LayerEffect
{
    /// <summary>
    /// The decoded image to tile, or null when only its <see cref="ImageName"/> is known.
    /// </summary>
    public ImageTexture? Image { get; set; }

    /// <summary>
    /// The image's path as it was given, kept so a host can tell which file to read back in.
    /// </summary>
    public string ImageName { get; set; } = string.Empty;

    /// <summary>Size of one repetition of the image in document pixels, independent of its own resolution.</summary>
    public float Scale { get; set; } = 1f;

    /// <summary>How far each tile is shifted from its natural position, in document pixels.</summary>
    public Vec2 Offset { get; set; }

    /// <summary>How opaquely the image replaces — and shows through — the layer's own colour.</summary>
    public float Opacity { get; set; } = 1f;

    /// <summary>How the image repeats over anything larger than one tile.</summary>
    public TextureFit Fit { get; set; }

    /// <summary>How the image meets the colour already sitting under it.</summary>
    public TextureBlend Blend { get; set; }

    /// <inheritdoc />
    public override EffectType Type => EffectType.ImageTexture;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        // Fit and Blend share one slot; the last slot repeats the tile size.
        [
            (float)Type, Opacity, Scale, Offset.X, Offset.Y,
            (float)Fit + 2f * (float)Blend,
            0f,
            Scale,
        ];

    /// <inheritdoc />
    public override LayerEffect Clone() => new ImageTextureEffect
    {
        Enabled = Enabled,
        Image = Image,
        ImageName = ImageName,
        Fit = Fit,
        Blend = Blend,
        Scale = Scale,
        Offset = Offset,
        Opacity = Opacity,
    };
}
