/*
 * Round-trips a 3 by 2 ImageTexture through TextureCodec's text encoding and back. It also checks
 * that Decode throws InvalidDataException when the format name, the width, the height or the
 * base64 text does not fit the data.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Effects;
using Xunit;

namespace PhantomCanvas.Tests;

public class TextureCodecTests
{
    /// <summary>
    /// Opaque, half-alpha, zero-alpha, all-ones, mixed and zero words, so the round trip must keep
    /// every channel bit exactly.
    /// </summary>
    private static readonly uint[] Pixels = [0xFF000000, 0x80FF0000, 0x0000FF00, 0xFFFFFFFF, 0x12345678, 0];

    [Fact]
    public void Encoded_pixels_decode_to_the_same_image()
    {
        string data = TextureCodec.Encode(new ImageTexture(3, 2, Pixels));

        var image = TextureCodec.Decode(TextureCodec.Format, 3, 2, data);

        Assert.Equal(3, image.Width);
        Assert.Equal(Pixels, image.CopyPixels());
    }

    /// <summary>
    /// Each row changes one thing from the valid case (Format, 3, 2, intact data): the format name,
    /// the width, the height, or the data itself.
    /// </summary>
    [Theory]
    [InlineData("png", 3, 2, false)]
    [InlineData(TextureCodec.Format, 4097, 1, false)]
    [InlineData(TextureCodec.Format, 3, 3, false)]
    [InlineData(TextureCodec.Format, 2, 2, false)]
    [InlineData(TextureCodec.Format, 3, 2, true)]
    public void Data_that_does_not_match_its_format_or_size_is_refused(string format, int width, int height, bool corrupt)
    {
        string data = TextureCodec.Encode(new ImageTexture(3, 2, Pixels));
        if (corrupt) data = "not base64!";

        Assert.Throws<InvalidDataException>(() => TextureCodec.Decode(format, width, height, data));
    }
}
