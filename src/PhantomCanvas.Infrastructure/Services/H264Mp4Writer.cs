/*
 * Encodes BGRA frames into an H.264 MP4 through a Media Foundation sink writer held as a raw COM
 * pointer. The constructor starts a session, creates the writer, adds an H.264 output stream, sets
 * an RGB32 input type and begins writing. WriteFrame copies each frame into a new memory buffer,
 * times it from its index and passes it to the writer. Calls must go constructor, any number of
 * WriteFrame, then Finish; after Finish or Dispose, both WriteFrame and Finish throw
 * ObjectDisposedException.
 */
using System.Runtime.InteropServices;
using static PhantomCanvas.Infrastructure.Services.MediaFoundationVideo;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Writes BGRA frames to an MP4 the Windows Media Foundation H.264 encoder
/// produces.
///
/// Frames go in as RGB32 rows.
/// </summary>
public sealed class H264Mp4Writer : IDisposable
{
    /// <summary>
    /// Started before the writer exists and shut down in Dispose, so Media Foundation stays up for
    /// the writer's whole life.
    /// </summary>
    private readonly MediaFoundationVideo.Session _session;
    private readonly int _width, _height, _fps;
    private readonly uint _stream;
    private IntPtr _writer;
    /// <summary>
    /// Frames written so far; the basis for every timestamp.
    /// </summary>
    private long _index;

    /// <summary>H.264 needs even dimensions.</summary>
    public int EncodedWidth { get; }
    public int EncodedHeight { get; }

    public H264Mp4Writer(string path, int width, int height, int fps)
    {
        if (width < 2 || height < 2 || fps < 1)
            throw new ArgumentOutOfRangeException(nameof(width),
                "MP4 frames need at least 2×2 pixels and 1 fps.");
        _width = width; _height = height; _fps = fps;
        // width & 1 is 1 only for odd widths, so 1921 becomes 1922 while 1920 stays 1920.
        EncodedWidth = width + (width & 1);
        EncodedHeight = height + (height & 1);
        // H.264 export has a hard ceiling on the frame size; the error names
        // it and the other routes (PNG sequence, AVI) for larger frames.
        if (EncodedWidth > MediaFoundationVideo.MaxWidth ||
            EncodedHeight > MediaFoundationVideo.MaxHeight)
            throw new ArgumentOutOfRangeException(nameof(width),
                $"H.264 export supports frames up to {MediaFoundationVideo.MaxWidth}×" +
                $"{MediaFoundationVideo.MaxHeight}; the render camera is {width}×{height}. " +
                "Use AVI or a PNG sequence for larger output.");

        // Created before the try so the catch's Dispose can shut it down if any later step fails.
        _session = new MediaFoundationVideo.Session();
        IntPtr output = IntPtr.Zero, input = IntPtr.Zero;
        try
        {
            Check(Native.MFCreateSinkWriterFromURL(
                Path.GetFullPath(path), IntPtr.Zero, IntPtr.Zero, out _writer),
                "create the MP4 file");

            // The output stream: H.264.
            Check(Native.MFCreateMediaType(out output), "create a media type");
            Describe(output, Guids.H264);
            Vt.SetUInt32(output, Guids.AvgBitRate,
                MediaFoundationVideo.BitRate(EncodedWidth, EncodedHeight, fps));
            Vt.SetUInt32(output, Guids.Mpeg2Profile, 66); // base profile

            // The output stream must exist before its input type is set, and BeginWriting must
            // come after both.
            Check(Vt.AddStream(_writer, output, out _stream), "add the H.264 stream");

            // What goes in: BGRA rows handed over as-is.
            Check(Native.MFCreateMediaType(out input), "create a media type");
            Describe(input, Guids.Rgb32);
            // A positive stride of four bytes per encoded pixel matches the packed top-to-bottom
            // rows WriteFrame lays out.
            Vt.SetUInt32(input, Guids.DefaultStride, (uint)(EncodedWidth * 4));

            Check(Vt.SetInputMediaType(_writer, _stream, input),
                $"encode {EncodedWidth}×{EncodedHeight} at {fps} fps as H.264");
            Check(Vt.BeginWriting(_writer), "start writing");
        }
        catch
        {
            // Releases what was made before rethrowing, since the caller never receives an object
            // to dispose.
            Dispose();
            throw;
        }
        finally
        {
            // Runs on success and failure alike; Release skips types never created.
            Release(output);
            Release(input);
        }
    }

    /// <summary>
    /// Shared by both media types, so input and output always agree on size, rate and square
    /// pixels.
    /// </summary>
    private void Describe(IntPtr type, Guid subtype)
    {
        Vt.SetGuid(type, Guids.MajorType, Guids.Video);
        Vt.SetGuid(type, Guids.SubType, subtype);
        Vt.SetUInt32(type, Guids.InterlaceMode, 2); // progressive
        Vt.Set2(type, Guids.FrameSize, (uint)EncodedWidth, (uint)EncodedHeight);
        Vt.Set2(type, Guids.FrameRate, (uint)_fps, 1);
        Vt.Set2(type, Guids.PixelAspectRatio, 1, 1);
    }

    /// <summary>
    /// Multiplying before dividing keeps rounding from accumulating: at 30 fps, frames 0 to 3 start
    /// at 0, 333333, 666666 and 1000000.
    /// </summary>
    private long TimeOf(long index) => index * 10_000_000L / _fps;

    /// <summary>One frame of BGRA, rows top-to-bottom.</summary>
    public unsafe void WriteFrame(ReadOnlySpan<uint> pixels)
    {
        if (_writer == IntPtr.Zero) throw new ObjectDisposedException(nameof(H264Mp4Writer));
        if (pixels.Length < _width * _height)
            throw new ArgumentException("The frame is smaller than the video.", nameof(pixels));
        // Sized for the encoded frame: a 5×3 canvas becomes 6×4, or 96 bytes.
        uint bytes = (uint)(EncodedWidth * EncodedHeight * 4);
        IntPtr buffer = IntPtr.Zero, sample = IntPtr.Zero;
        try
        {
            Check(Native.MFCreateMemoryBuffer(bytes, out buffer), "allocate a frame");
            Check(Vt.Lock(buffer, out var data, out _, out _), "lock a frame");
            var dst = new Span<uint>((void*)data, EncodedWidth * EncodedHeight);
            // H.264 wants even dimensions; an odd canvas repeats its last
            // row/column rather than adding bars.
            for (int y = 0; y < EncodedHeight; y++)
            {
                // Rows past the canvas clamp to its last row: with height 3 and encoded height 4,
                // row 3 copies source row 2.
                var src = pixels.Slice(Math.Min(y, _height - 1) * _width, _width);
                var row = dst.Slice(y * EncodedWidth, EncodedWidth);
                src.CopyTo(row);
                // CopyTo fills only the first _width entries, so the padding column takes the
                // row's last pixel.
                if (EncodedWidth > _width) row[^1] = src[^1];
            }
            Vt.Unlock(buffer);
            Check(Vt.SetCurrentLength(buffer, bytes), "size a frame");

            Check(Native.MFCreateSample(out sample), "create a sample");
            Check(Vt.AddBuffer(sample, buffer), "attach a frame");
            // Each duration is the gap to the next start, so 333333, 333333 and 333334 add up to
            // exactly one tenth of a second's multiples.
            long t = TimeOf(_index), end = TimeOf(_index + 1);
            Check(Vt.SetSampleTime(sample, t), "time a frame");
            Check(Vt.SetSampleDuration(sample, end - t), "time a frame");
            Check(Vt.WriteSample(_writer, _stream, sample), "encode a frame");
            _index++;
        }
        finally { Release(sample); Release(buffer); }
    }

    /// <summary>
    /// Only this method finalizes the file; Dispose alone releases the writer without doing so.
    /// </summary>
    public void Finish()
    {
        if (_writer == IntPtr.Zero) throw new ObjectDisposedException(nameof(H264Mp4Writer));
        Check(Vt.FinalizeWriter(_writer), "finish the MP4 file");
        Dispose();
    }

    public void Dispose()
    {
        // Zeroing the pointer makes a second Dispose harmless and is what WriteFrame and Finish
        // test.
        if (_writer != IntPtr.Zero) { Marshal.Release(_writer); _writer = IntPtr.Zero; }
        _session?.Dispose();
    }
}
