/*
 * Turns texture pixels into a string for a project document and back. Encode deflates the raw
 * bytes of the pixel array and base64-encodes them, caching the result on the texture. Decode
 * checks format, size and base64, then inflates into exactly width×height pixels. It stores the
 * input string as the cache, so re-encoding a loaded texture returns it unchanged.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;
using PhantomCanvas.Core.Effects;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Encodes ImageTexture pixels into a portable project document and back.
/// </summary>
public static class TextureCodec
{
    /// <summary>Raw little-endian ARGB32 pixels, deflate-compressed.</summary>
    public const string Format = "deflate-argb32";

    public static string Encode(ImageTexture image)
    {
        if (image.EncodedCache is { } cached) return cached;
        using var buffer = new MemoryStream();
        // The deflate stream must be disposed before the buffer is read, or its final compressed
        // block would be missing.
        using (var deflate = new DeflateStream(buffer, CompressionLevel.Optimal, leaveOpen: true))
            deflate.Write(MemoryMarshal.AsBytes<uint>(image.Pixels));
        // The cache is authoritative only while these pixels remain immutable.
        return image.EncodedCache = Convert.ToBase64String(
            buffer.GetBuffer(), 0, (int)buffer.Length);
    }

    public static ImageTexture Decode(string format, int width, int height, string data)
    {
        if (format != Format)
            throw new InvalidDataException($"Texture format '{format}' is not supported.");
        if (width < 1 || height < 1 || width > ImageTexture.MaxSide || height > ImageTexture.MaxSide)
            throw new InvalidDataException($"Texture size {width}×{height} is out of range (1-{ImageTexture.MaxSide} per side).");

        byte[] compressed;
        try { compressed = Convert.FromBase64String(data); }
        catch (FormatException) { throw new InvalidDataException("Texture data is not valid base64."); }

        // A 2×3 texture needs 6 pixels, so exactly 24 inflated bytes.
        var pixels = new uint[width * height];
        Span<byte> bytes = MemoryMarshal.AsBytes(pixels.AsSpan());
        // The inner catch passes InvalidDataException through untouched, so the size message
        // survives. IOExceptions from a corrupt stream are rewrapped as InvalidDataException.
        try
        {
            using var deflate = new DeflateStream(new MemoryStream(compressed), CompressionMode.Decompress);
            int total = 0;
            while (total < bytes.Length)
            {
                // A single Read may return fewer bytes than asked, so reading loops until the span
                // is full or the stream ends.
                int read = deflate.Read(bytes[total..]);
                if (read == 0) break;
                total += read;
            }
            // The one-byte probe read rejects data that inflates to more than width×height pixels.
            if (total != bytes.Length || deflate.Read(stackalloc byte[1]) != 0)
                throw new InvalidDataException($"Texture data does not hold exactly {width}×{height} pixels.");
        }
        catch (InvalidDataException) { throw; }
        catch (Exception ex) when (ex is IOException) { throw new InvalidDataException("Texture data is corrupt.", ex); }

        return new ImageTexture(width, height, pixels) { EncodedCache = data };
    }
}
