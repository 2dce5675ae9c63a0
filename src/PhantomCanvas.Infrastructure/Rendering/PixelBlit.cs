using System;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>
/// Copies renderer pixels into a pooled write bitmap without materialising a
/// second per-frame managed array.
/// </summary>
public static class PixelBlit
{
    /// <summary>
    /// Copies the clipped rectangle from a tightly packed top-down source into
    /// BGRA destination memory whose rows use the supplied stride.
    /// </summary>
    public static unsafe void CopyRect(
        uint[] source,
        int sourceWidth,
        int sourceHeight,
        nint destination,
        int destinationStride,
        int x,
        int y,
        int width,
        int height)
    {
        System.ArgumentNullException.ThrowIfNull(source);
        if (sourceWidth < 0 || sourceHeight < 0 || (long)sourceWidth * sourceHeight > source.Length)
        {
            throw new System.ArgumentException(
                $"The source holds {source.Length} pixels, fewer than {sourceWidth}x{sourceHeight}.",
                nameof(source));
        }

        if (destination == System.IntPtr.Zero)
        {
            throw new System.ArgumentException("The destination buffer is null.", nameof(destination));
        }

        if (destinationStride < sourceWidth * 4L)
        {
            throw new System.ArgumentException(
                "The destination stride is narrower than the image.",
                nameof(destinationStride));
        }

        var left = System.Math.Max(0, x);
        var top = System.Math.Max(0, y);
        var right = (int)System.Math.Min(sourceWidth, (long)x + System.Math.Max(0, width));
        var bottom = (int)System.Math.Min(sourceHeight, (long)y + System.Math.Max(0, height));
        if (left >= right || top >= bottom)
        {
            return;
        }

        // Each row is addressed through the destination stride, and only the
        // visible span of that row is written.
        var visibleWidth = right - left;
        var pixels = (byte*)destination;
        for (var row = top; row < bottom; row++)
        {
            ReadOnlySpan<uint> sourceRow = source.AsSpan(row * sourceWidth + left, visibleWidth);
            var destinationRow = new System.Span<uint>(
                (void*)(pixels + ((long)row * destinationStride) + (left * 4L)),
                visibleWidth);
            sourceRow.CopyTo(destinationRow);
        }
    }

    /// <summary>Copies an entire image into destination memory.</summary>
    public static void CopyAll(uint[] source, int width, int height, nint destination, int destinationStride)
    {
        CopyRect(source, width, height, destination, destinationStride, 0, 0, width, height);
    }
}
