namespace PhantomCanvas.Core.Common;

/// <summary>An 8-bit RGBA colour with straight alpha.</summary>
public readonly record struct ColorRgba(byte R, byte G, byte B, byte A)
{
    public static ColorRgba White => new(255, 255, 255, 255);

    public static ColorRgba Black => new(0, 0, 0, 255);

    /// <summary>Packs the colour as 0xAARRGGBB, the pixel layout the renderers read.</summary>
    public uint ToUInt32() => (uint)A << 24 | (uint)R << 16 | (uint)G << 8 | B;
}
