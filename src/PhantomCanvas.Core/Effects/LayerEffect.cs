using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Effects;

/// <summary>A decoded raster image: an ARGB pixel grid.</summary>
/// <remarks>
/// The pixels are copied on construction, so later changes to the caller's array don't affect the image.
/// </remarks>
public sealed class ImageTexture
{
    /// <summary>Largest accepted side, in pixels. Bounds what a careless import can allocate.</summary>
    public const int MaxSide = 4096;

    /// <summary>Source of <see cref="Serial"/>. Monotonic for the life of the process.</summary>
    private static int _nextSerial;

    private readonly uint[] _pixels;

    /// <summary>Wraps an already-decoded pixel grid, copying it and assigning a fresh Serial.</summary>
    public ImageTexture(int width, int height, uint[] pixels)
    {
        if (width is < 1 or > MaxSide || height is < 1 or > MaxSide)
            throw new ArgumentOutOfRangeException(nameof(width),
                $"Texture images must be 1-{MaxSide} pixels per side; this one is {width}×{height}.");
        ArgumentNullException.ThrowIfNull(pixels);
        if (pixels.Length != width * height)
            throw new ArgumentException($"Expected {width * height} pixels, got {pixels.Length}.", nameof(pixels));

        Width = width;
        Height = height;
        _pixels = (uint[])pixels.Clone();
        // Kept to 24 bits; zero is never assigned.
        int serial = Interlocked.Increment(ref _nextSerial) & 0xFFFFFF;
        Serial = serial != 0 ? serial : 1;
    }

    public int Width { get; }
    public int Height { get; }

    /// <summary>
    /// Identity of this import, assigned on construction and never zero.
    /// </summary>
    public int Serial { get; }

    /// <summary>Read-only view of the pixels.</summary>
    public ReadOnlySpan<uint> Pixels => _pixels;

    /// <summary>Returns a copy of the pixel grid, for writing out or handing to an encoder.</summary>
    public uint[] CopyPixels() => (uint[])_pixels.Clone();

    /// <summary>The encoded buffer, memoised here so the grid isn't re-encoded each time.
    /// Safe because the image is immutable.</summary>
    public string? EncodedCache { get; set; }
}

/// <summary>The base type for all layer effects that can be attached to a layer.</summary>
public abstract class LayerEffect
{
    /// <summary>Unique identifier for this effect instance.</summary>
    public Guid Id { get; init; } = Guid.NewGuid();

    /// <summary>Whether this effect is currently active and should be applied during rendering.</summary>
    public bool Enabled { get; set; } = true;

    /// <summary>The specific effect type this instance represents.</summary>
    public abstract EffectType Type { get; }

    /// <summary>Converts this effect's parameters to a float array buffer suitable for GPU storage/transfer.</summary>
    public abstract float[] ToGpuBuffer();

    /// <summary>Creates a deep copy of this effect instance.</summary>
    public abstract LayerEffect Clone();
}

/// <summary>Renders a soft-edged, offset shadow underneath a layer's contents.</summary>
public class DropShadowEffect : LayerEffect
{
    /// <summary>Offset applied to the shadow relative to the layer contents.</summary>
    public Vec2 Offset { get; set; } = new Vec2(2f, 2f);

    /// <summary>Blur amount; larger values produce a more diffuse shadow.</summary>
    public float Softness { get; set; } = 4f;

    /// <summary>Shadow opacity from 0 (invisible) to 1 (fully opaque).</summary>
    public float Opacity { get; set; } = 0.75f;

    /// <summary>Color of the drop shadow.</summary>
    public ColorRgba Color { get; set; } = new(0, 0, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.DropShadow;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Offset.X, Offset.Y, Softness, Opacity, Color.R / 255f, Color.G / 255f, Color.B / 255f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new DropShadowEffect
    {
        Enabled = Enabled,
        Offset = Offset,
        Softness = Softness,
        Opacity = Opacity,
        Color = Color
    };
}

/// <summary>Renders a glow just outside the layer's boundary.</summary>
public class OuterGlowEffect : LayerEffect
{
    /// <summary>How far the glow extends outside the boundary.</summary>
    public float Width { get; set; } = 8f;

    /// <summary>Glow strength from 0 (invisible) to 1 (full intensity).</summary>
    public float Intensity { get; set; } = 0.8f;

    /// <summary>Color of the outer glow.</summary>
    public ColorRgba Color { get; set; } = new(255, 215, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.OuterGlow;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Width, Intensity, Color.R / 255f, Color.G / 255f, Color.B / 255f, 0f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new OuterGlowEffect
    {
        Enabled = Enabled,
        Width = Width,
        Intensity = Intensity,
        Color = Color
    };
}

/// <summary>Renders a glow just inside the layer's boundary.</summary>
public class InnerGlowEffect : LayerEffect
{
    /// <summary>How far the glow extends inside the boundary.</summary>
    public float Width { get; set; } = 6f;

    /// <summary>Glow strength from 0 (invisible) to 1 (full intensity).</summary>
    public float Intensity { get; set; } = 0.7f;

    /// <summary>Color of the inner glow.</summary>
    public ColorRgba Color { get; set; } = new(255, 215, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.InnerGlow;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Width, Intensity, Color.R / 255f, Color.G / 255f, Color.B / 255f, 0f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new InnerGlowEffect
    {
        Enabled = Enabled,
        Width = Width,
        Intensity = Intensity,
        Color = Color
    };
}

/// <summary>Renders a shadow cast from the inside edge of the layer toward its interior.</summary>
public class InnerShadowEffect : LayerEffect
{
    /// <summary>Offset applied to the inner shadow.</summary>
    public Vec2 Offset { get; set; } = new Vec2(1f, 1f);

    /// <summary>Blur amount; larger values produce a more diffuse shadow.</summary>
    public float Softness { get; set; } = 3f;

    /// <summary>Shadow opacity from 0 (invisible) to 1 (fully opaque).</summary>
    public float Opacity { get; set; } = 0.6f;

    /// <summary>Color of the inner shadow.</summary>
    public ColorRgba Color { get; set; } = new(0, 0, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.InnerShadow;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Offset.X, Offset.Y, Softness, Opacity, Color.R / 255f, Color.G / 255f, Color.B / 255f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new InnerShadowEffect
    {
        Enabled = Enabled,
        Offset = Offset,
        Softness = Softness,
        Opacity = Opacity,
        Color = Color
    };
}

/// <summary>Where a <see cref="StrokeEffect"/> sits relative to the layer's boundary.</summary>
public enum StrokePosition
{
    /// <summary>Entirely outside the boundary; the layer's own shape is untouched.</summary>
    Outside,

    /// <summary>Centred on the boundary, growing half its width to either side of it.</summary>
    Center,

    /// <summary>Entirely inside the boundary, eating into the shape itself.</summary>
    Inside,
}

/// <summary>Packing a <see cref="ColorRgba"/> into a single float for GPU parameter buffers.</summary>
internal static class EffectPacking
{
    /// <summary>
    /// Packs rgb into one float as r * 65536 + g * 256 + b; alpha is not included.
    /// The largest value, 16,777,215, is below 2^24, so the packing is exact.
    /// </summary>
    public static float Rgb(ColorRgba color) => color.R * 65536f + color.G * 256f + color.B;
}

/// <summary>Renders a stroke outlining the layer's boundary.</summary>
public class StrokeEffect : LayerEffect
{
    /// <summary>Thickness of the stroke.</summary>
    public float Width { get; set; } = 3f;

    /// <summary>Where the stroke sits relative to the layer's boundary.</summary>
    public StrokePosition Position { get; set; }

    /// <summary>Stroke opacity from 0 (invisible) to 1 (fully opaque).</summary>
    public float Opacity { get; set; } = 1f;

    /// <summary>Color of the stroke.</summary>
    public ColorRgba Color { get; set; } = new(0, 0, 0, 255);

    /// <summary>
    /// How far the stroke reaches outside the layer's own boundary.
    /// </summary>
    public float OuterWidth => Position switch
    {
        StrokePosition.Outside => Width,
        StrokePosition.Center => Width * 0.5f,
        _ => 0f,
    };

    /// <inheritdoc />
    public override EffectType Type => EffectType.Stroke;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Width, (float)Position, Opacity, Color.R / 255f, Color.G / 255f, Color.B / 255f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new StrokeEffect
    {
        Enabled = Enabled,
        Width = Width,
        Position = Position,
        Opacity = Opacity,
        Color = Color
    };
}

/// <summary>Covers the layer with a solid colour.</summary>
public class ColorOverlayEffect : LayerEffect
{
    /// <summary>How strongly the overlay replaces the original contents.</summary>
    public float Opacity { get; set; } = 1f;

    /// <summary>Colour of the overlay.</summary>
    public ColorRgba Color { get; set; } = new(220, 40, 40, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.ColorOverlay;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Opacity, Color.R / 255f, Color.G / 255f, Color.B / 255f, 0f, 0f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new ColorOverlayEffect
    {
        Enabled = Enabled,
        Opacity = Opacity,
        Color = Color
    };
}

/// <summary>Fills the layer with a gradient instead of its own colour.</summary>
public class GradientOverlayEffect : LayerEffect
{
    /// <summary>Which kind of gradient is drawn.</summary>
    public GradientStyle Style { get; set; }

    /// <summary>Direction of the gradient in degrees.</summary>
    public float Angle { get; set; } = 90f;

    /// <summary>How strongly the gradient replaces the original contents.</summary>
    public float Opacity { get; set; } = 1f;

    /// <summary>Colour at the gradient's start.</summary>
    public ColorRgba StartColor { get; set; } = new(255, 255, 255, 255);

    /// <summary>Colour at the gradient's end.</summary>
    public ColorRgba EndColor { get; set; } = new(0, 0, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.GradientOverlay;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Angle, Opacity, EffectPacking.Rgb(StartColor), EffectPacking.Rgb(EndColor),
         (float)Style, 0f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new GradientOverlayEffect
    {
        Enabled = Enabled,
        Style = Style,
        Angle = Angle,
        Opacity = Opacity,
        StartColor = StartColor,
        EndColor = EndColor
    };
}

/// <summary>Renders a bevel highlight and shadow based on the layer's shape.</summary>
public class BevelEmbossEffect : LayerEffect
{
    /// <summary>Size of the bevel.</summary>
    public float Size { get; set; } = 6f;

    /// <summary>Direction of the implied light source, in degrees.</summary>
    public float Angle { get; set; } = 225f;

    /// <summary>Overall opacity of the bevel highlight.</summary>
    public float Opacity { get; set; } = 0.75f;

    /// <summary>Color of the highlight on the lit side of the bevel.</summary>
    public ColorRgba HighlightColor { get; set; } = new(255, 255, 255, 255);

    /// <summary>Color of the shadow on the opposite side of the bevel.</summary>
    public ColorRgba ShadowColor { get; set; } = new(0, 0, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.BevelEmboss;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Size, Angle, Opacity, EffectPacking.Rgb(HighlightColor), EffectPacking.Rgb(ShadowColor),
         0f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new BevelEmbossEffect
    {
        Enabled = Enabled,
        Size = Size,
        Angle = Angle,
        Opacity = Opacity,
        HighlightColor = HighlightColor,
        ShadowColor = ShadowColor
    };
}

/// <summary>Renders a soft satin wash offset within the layer.</summary>
public class SatinEffect : LayerEffect
{
    /// <summary>How far the satin ramp is offset within the layer.</summary>
    public float Distance { get; set; } = 8f;

    /// <summary>Direction of the satin ramp, in degrees.</summary>
    public float Angle { get; set; } = 45f;

    /// <summary>How soft the satin ramp is.</summary>
    public float Softness { get; set; } = 6f;

    /// <summary>Satin effect opacity from 0 (invisible) to 1 (fully opaque).</summary>
    public float Opacity { get; set; } = 0.5f;

    /// <summary>Color of the satin wash.</summary>
    public ColorRgba Color { get; set; } = new(0, 0, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.Satin;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Distance, Angle, Softness, Opacity, Color.R / 255f, Color.G / 255f, Color.B / 255f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new SatinEffect
    {
        Enabled = Enabled,
        Distance = Distance,
        Angle = Angle,
        Softness = Softness,
        Opacity = Opacity,
        Color = Color
    };
}

/// <summary>Renders a shadow extruded along a direction.</summary>
public class LongShadowEffect : LayerEffect
{
    /// <summary>How far the shadow is extruded along <see cref="Angle"/>.</summary>
    public float Length { get; set; } = 60f;

    /// <summary>Direction of the long shadow, in degrees.</summary>
    public float Angle { get; set; } = 45f;

    /// <summary>Shadow opacity from 0 (invisible) to 1 (fully opaque).</summary>
    public float Opacity { get; set; } = 0.35f;

    /// <summary>
    /// How much the shadow fades along its length.
    /// </summary>
    public float Fade { get; set; } = 0f;

    /// <summary>Color of the long shadow.</summary>
    public ColorRgba Color { get; set; } = new(0, 0, 0, 255);

    /// <inheritdoc />
    public override EffectType Type => EffectType.LongShadow;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Length, Angle, Opacity, Color.R / 255f, Color.G / 255f, Color.B / 255f, Fade];

    /// <inheritdoc />
    public override LayerEffect Clone() => new LongShadowEffect
    {
        Enabled = Enabled,
        Length = Length,
        Angle = Angle,
        Opacity = Opacity,
        Fade = Fade,
        Color = Color
    };
}

/// <summary>Draws concentric rings following the layer's boundary — ripples on a pond.</summary>
public class RippleEffect : LayerEffect
{
    /// <summary>How many rings to draw.</summary>
    public int Count { get; set; } = 3;

    /// <summary>How far apart each ring sits from the previous one.</summary>
    public float Spacing { get; set; } = 6f;

    /// <summary>Thickness of a ring.</summary>
    public float Width { get; set; } = 1.5f;

    /// <summary>Ring opacity from 0 (invisible) to 1 (fully opaque).</summary>
    public float Opacity { get; set; } = 0.8f;

    /// <summary>How much the rings fade from one to the next.</summary>
    public float Fade { get; set; } = 0.5f;

    /// <summary>Color of the rings.</summary>
    public ColorRgba Color { get; set; } = new(0, 160, 255, 255);

    /// <summary>
    /// How far the outermost ring reaches from the boundary.
    /// </summary>
    public float Reach => Math.Max(0, Count) * Math.Max(0f, Spacing) + Math.Max(0f, Width) * 0.5f;

    /// <inheritdoc />
    public override EffectType Type => EffectType.Ripple;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() =>
        [(float)Type, Count, Spacing, Width, Opacity, EffectPacking.Rgb(Color), Fade, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new RippleEffect
    {
        Enabled = Enabled,
        Count = Count,
        Spacing = Spacing,
        Width = Width,
        Opacity = Opacity,
        Fade = Fade,
        Color = Color
    };
}

/// <summary>Renders a film grain over the layer's interior.</summary>
public class NoiseEffect : LayerEffect
{
    /// <summary>How strongly the grain overrides the layer's own colour.</summary>
    public float Amount { get; set; } = 0.15f;

    /// <summary>Size of individual grain cells in pixels; larger values give chunkier grain.</summary>
    public float GrainSize { get; set; } = 1f;

    /// <summary>Seed for the noise pattern; change it to reroll the grain.</summary>
    public int Seed { get; set; } = 1;

    /// <inheritdoc />
    public override EffectType Type => EffectType.Noise;

    /// <inheritdoc />
    public override float[] ToGpuBuffer() => [(float)Type, Amount, GrainSize, Seed, 0f, 0f, 0f, 0f];

    /// <inheritdoc />
    public override LayerEffect Clone() => new NoiseEffect
    {
        Enabled = Enabled,
        Amount = Amount,
        GrainSize = GrainSize,
        Seed = Seed
    };
}
