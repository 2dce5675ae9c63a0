/*
 * Holds the Media Foundation plumbing behind MP4 export and the whole-file video decoder.
 * ReadFrames runs inside its own Session, asks a source reader to convert the first video stream
 * to RGB32, then loops over ReadSample, copying each sample through CopyOut and recording its
 * timestamp until the end-of-stream flag appears. COM objects stay raw pointers whose methods are
 * reached by vtable index through Vt and are released by hand. Check turns each failing HRESULT it
 * is given into InvalidOperationException, while a missing or failed Media Foundation start
 * surfaces as MediaFoundationUnavailableException.
 */
using System.Runtime.InteropServices;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>Media Foundation is missing or could not start on this PC.</summary>
public sealed class MediaFoundationUnavailableException(Exception inner) : Exception(
    "MP4 export needs Windows Media Foundation, which is not available on " +
    "this PC. Install the Media Feature Pack, or export AVI instead.", inner);

/// <summary>
/// MP4 export and video import through Windows Media Foundation.
/// </summary>
public static class MediaFoundationVideo
{
    /// <summary>
    /// Bounds on the encoded frame size; H264Mp4Writer refuses larger frames before creating any
    /// Media Foundation object.
    /// </summary>
    public const int MaxWidth = 4096;
    public const int MaxHeight = 2304;

    // MF_SOURCE_READER_FIRST_VIDEO_STREAM: the reader's first video stream.
    internal const uint FirstVideoStream = unchecked((uint)-4);
    // MF_SOURCE_READERF_ENDOFSTREAM
    private const uint EndOfStream = 2;
    // MF_SOURCE_READERF_CURRENTMEDIATYPECHANGED
    private const uint CurrentMediaTypeChanged = 0x20;

    /// Average bit rate for H.264 at these dimensions.
    public static uint BitRate(int width, int height, int fps) =>
        (uint)Math.Clamp((double)width * height * fps * 0.2, 2_000_000, 80_000_000);

    /// <summary>Every frame of a video file, as BGRA rows top-to-bottom.</summary>
    public static DecodedVideo ReadFrames(string path)
    {
        // The using disposes this after the finally below has released the COM pointers, so Media
        // Foundation shuts down last.
        using var session = new Session();
        IntPtr reader = IntPtr.Zero, type = IntPtr.Zero, attrs = IntPtr.Zero;
        try
        {
            // One attribute slot is reserved, matching the single attribute set next.
            Check(Native.MFCreateAttributes(out attrs, 1), "create reader attributes");
            // So the reader converts whatever the file is to RGB32, giving
            // this class one pixel format to read.
            Vt.SetUInt32(attrs, Guids.SourceReaderEnableVideoProcessing, 1);
            Check(Native.MFCreateSourceReaderFromURL(
                Path.GetFullPath(path), attrs, out reader), "open the video");

            // A partial type with only major type and subtype asks for RGB32 output without fixing
            // size or rate.
            Check(Native.MFCreateMediaType(out type), "create a media type");
            Vt.SetGuid(type, Guids.MajorType, Guids.Video);
            Vt.SetGuid(type, Guids.SubType, Guids.Rgb32);
            Check(Vt.SetCurrentMediaType(reader, FirstVideoStream, type),
                "request RGB32 output");
            // Released and zeroed at once because type is reused for the reader's actual output
            // type, so it owns at most one reference for the finally to release.
            Marshal.Release(type);
            type = IntPtr.Zero;

            // The type read back, not the one requested, gives the real frame size and stride.
            Check(Vt.GetCurrentMediaType(reader, FirstVideoStream, out type),
                "read the output type");
            var frameSize = Vt.GetUInt64(type, Guids.FrameSize);
            // FrameSize packs width in the high 32 bits and height in the low 32, the layout Set2
            // writes: 0x0000078000000438 gives 1920×1080.
            int width = (int)(frameSize >> 32), height = (int)(frameSize & 0xFFFFFFFF);
            int stride = Vt.TryGetUInt32(type, Guids.DefaultStride, out var s)
                ? (int)s
                : width * 4; // no stride attribute: rows are packed

            // Parallel lists: times[i] is the timestamp of frames[i].
            var times = new List<long>();
            var frames = new List<uint[]>();
            while (true)
            {
                // A call can report flags with no sample, so sample is tested before use below.
                Check(Vt.ReadSample(reader, FirstVideoStream, out var flags,
                    out var time, out var sample), "decode a frame");
                // Size and stride are reread from the new type before this call's sample is
                // copied.
                if ((flags & CurrentMediaTypeChanged) != 0)
                {
                    Release(type);
                    type = IntPtr.Zero;
                    Check(Vt.GetCurrentMediaType(reader, FirstVideoStream, out type),
                        "read the output type");
                    frameSize = Vt.GetUInt64(type, Guids.FrameSize);
                    int w = (int)(frameSize >> 32), h = (int)(frameSize & 0xFFFFFFFF);
                    // A change before any frame is kept is adopted; after that, all frames must
                    // share one size, since DecodedVideo holds a single width and height.
                    if (frames.Count > 0 && (w != width || h != height))
                    {
                        // Released here because the sample is not yet under the try/finally below.
                        Release(sample);
                        throw new InvalidDataException(
                            "The video changes its frame size partway through.");
                    }
                    width = w;
                    height = h;
                    stride = Vt.TryGetUInt32(type, Guids.DefaultStride, out s)
                        ? (int)s
                        : width * 4; // no stride attribute: rows are packed
                }
                // Each sample is released right after copying, so only managed arrays outlive an
                // iteration.
                if (sample != IntPtr.Zero)
                {
                    try
                    {
                        frames.Add(CopyOut(sample, width, height, stride));
                        times.Add(time);
                    }
                    finally { Marshal.Release(sample); }
                }
                // Tested after the sample is handled, so a last sample delivered together with end
                // of stream is still kept.
                if ((flags & EndOfStream) != 0) break;
            }
            // Width and Height come from the last output type read; a video with no samples yields
            // empty lists with that type's size.
            return new DecodedVideo(width, height, times, frames);
        }
        finally
        {
            // Each local pointer is zero or holds one reference here, so these releases serve
            // normal exit and every exception alike.
            Release(type);
            Release(reader);
            Release(attrs);
        }
    }

    /// <summary>
    /// Copies one sample into a packed width*height array whatever stride the decoder used,
    /// releasing the contiguous buffer and unlocking it on every path.
    /// </summary>
    private static uint[] CopyOut(IntPtr sample, int width, int height, int stride)
    {
        Check(Vt.ConvertToContiguousBuffer(sample, out var buffer),
            "read a frame buffer");
        try
        {
            // max is the buffer's capacity, which bounds the rows read below.
            Check(Vt.Lock(buffer, out var data, out _, out var max),
                "lock a frame buffer");
            try
            {
                var pixels = new uint[width * height];
                unsafe
                {
                    // Rows lie |stride| bytes apart: for width 640 and stride -2560, output row 0
                    // is read from 2560 × (height - 1) bytes in.
                    int bytes = Math.Abs(stride);
                    // A buffer shorter than the picture would have the loop
                    // below read past its end and write what it finds into
                    // the next frames.
                    if ((long)bytes * height > max)
                        throw new InvalidDataException(
                            "The decoded frame is smaller than its size says.");
                    for (int y = 0; y < height; y++)
                    {
                        // Stride may be negative: the first row byte-wise is
                        // then the bottom line of the picture.
                        int row = stride >= 0 ? y : height - 1 - y;
                        // Only width pixels per row are taken, so any padding a wider stride adds
                        // is dropped.
                        new ReadOnlySpan<uint>((void*)(data + row * bytes), width)
                            .CopyTo(pixels.AsSpan(y * width, width));
                    }
                }
                return pixels;
            }
            finally { Vt.Unlock(buffer); }
        }
        finally { Marshal.Release(buffer); }
    }

    /// <summary>
    /// HRESULTs with the high bit set are negative as int and mean failure; success codes, nonzero
    /// ones included, pass through. The message names the step and the code in hex.
    /// </summary>
    internal static void Check(int hr, string what)
    {
        if (hr < 0)
            throw new InvalidOperationException(
                $"Media Foundation could not {what} (0x{hr:X8}).",
                Marshal.GetExceptionForHR(hr));
    }

    /// <summary>
    /// Lets callers release pointers that may never have been assigned.
    /// </summary>
    internal static void Release(IntPtr p)
    {
        if (p != IntPtr.Zero) Marshal.Release(p);
    }

    /// <summary>Frames read back from a video file.</summary>
    public sealed record DecodedVideo(
        int Width, int Height,
        IReadOnlyList<long> Times,   // 100ns units from the start, one per frame
        IReadOnlyList<uint[]> Frames);

    // --------------------------------------------------------------------
    // The Media Foundation surface this reader and the writer need,
    // declared by hand. COM objects are kept as IntPtr and released by
    // hand; HRESULTs are returned to the caller.
    // --------------------------------------------------------------------
    internal static class Guids
    {
        /// <summary>
        /// Attribute keys and format identifiers passed to the Vt getters and setters.
        /// </summary>
        public static readonly Guid MajorType = new("48eba18e-f8c9-4687-bf11-0a74c9f96a8f");
        public static readonly Guid SubType = new("f7e34c9a-42e8-4714-b74b-cb29d72c35e5");
        public static readonly Guid Video = new("73646976-0000-0010-8000-00AA00389B71");
        public static readonly Guid H264 = new("34363248-0000-0010-8000-00AA00389B71");
        public static readonly Guid Rgb32 = new("00000016-0000-0010-8000-00AA00389B71");
        public static readonly Guid AvgBitRate = new("20332624-fb0d-4d9e-bd0d-cbf6786c102e");
        public static readonly Guid InterlaceMode = new("e2724bb8-e676-4806-b4b2-a8d6efb44ccd");
        public static readonly Guid FrameSize = new("1652c33d-d6b2-4012-b834-72030849a37d");
        public static readonly Guid FrameRate = new("c459a2e8-3d2c-4e44-b132-fee5156c7bb0");
        public static readonly Guid PixelAspectRatio = new("c6376a1e-8d0a-4027-be45-6d9a0ad39bb6");
        public static readonly Guid DefaultStride = new("644b4e48-1e02-4516-b0eb-c01ca9d49ac6");
        public static readonly Guid Mpeg2Profile = new("ad76a80b-2d5c-4e0b-b375-64e520137036");

        // MF_SOURCE_READER_ENABLE_VIDEO_PROCESSING
        public static readonly Guid SourceReaderEnableVideoProcessing =
            new("fb394f3d-ccf1-42ee-bbb3-f9b845d5681d");
    }

    // COM methods called through their vtable slots.
    internal static unsafe class Vt
    {
        // C++ virtual methods compile with `this` as the leading argument,
        // so the COM calling convention threads the object through this
        // explicit slot dispatch rather than to a managed interface.
        private static unsafe void* Slot(IntPtr obj, int index) =>
            (void*)*(IntPtr*)((void**)*(IntPtr*)obj + index);

        public static bool TryGetUInt32(IntPtr attrs, Guid key, out uint value)
        {
            value = 0;
            // Slot reads the vtable pointer from the object's first word and returns the function
            // at that index; the object is passed again as the first argument, as COM methods
            // expect.
            var f = (delegate* unmanaged[Stdcall]<IntPtr, Guid*, out uint, int>)Slot(attrs, 7);
            var r = f(attrs, &key, out value);
            // Any failing HRESULT, such as for an absent key, becomes false, letting ReadFrames
            // fall back to packed rows.
            return r >= 0;
        }

        // IMFAttributes (vtable order: IUnknown 0-2, GetItem 3 ... GetUINT32 7,
        // GetUINT64 8, ... SetUINT32 21, SetUINT64 22, SetDouble 23, SetGUID 24).
        public static int SetUInt32(IntPtr attrs, Guid key, uint value)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, Guid*, uint, int>)Slot(attrs, 21);
            return f(attrs, &key, value);
        }
        public static void Set2(IntPtr attrs, Guid key, uint high, uint low)
        {
            // High value first: frame size 1920×1080 is stored as 1920 << 32 | 1080, and frame
            // rate 30/1 as 30 << 32 | 1.
            SetUInt64(attrs, key, (ulong)high << 32 | low);
        }
        public static int SetUInt64(IntPtr attrs, Guid key, ulong value)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, Guid*, ulong, int>)Slot(attrs, 22);
            return f(attrs, &key, value);
        }
        public static int SetGuid(IntPtr attrs, Guid key, Guid value)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, Guid*, Guid*, int>)Slot(attrs, 24);
            return f(attrs, &key, &value);
        }
        public static ulong GetUInt64(IntPtr attrs, Guid key)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, Guid*, out ulong, int>)Slot(attrs, 8);
            f(attrs, &key, out var v);
            return v;
        }

        // IMFSourceReader (vtable order: IUnknown 0-2, GetStreamSelection 3,
        // SetStreamSelection 4, GetNativeMediaType 5, GetCurrentMediaType 6,
        // SetCurrentMediaType 7, SetCurrentPosition 8, ReadSample 9).
        public static int SetCurrentMediaType(IntPtr reader, uint stream, IntPtr type)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, uint, uint*, IntPtr, int>)
                Slot(reader, 7);
            // The reserved argument is passed as null.
            return f(reader, stream, null, type);
        }
        public static int GetCurrentMediaType(IntPtr reader, uint stream, out IntPtr type)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, uint, out IntPtr, int>)Slot(reader, 6);
            return f(reader, stream, out type);
        }

        // IMFSinkWriter
        public static int AddStream(IntPtr writer, IntPtr type, out uint index)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, IntPtr, out uint, int>)Slot(writer, 3);
            return f(writer, type, out index);
        }
        public static int SetInputMediaType(IntPtr writer, uint stream, IntPtr input)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, uint, IntPtr, IntPtr, int>)Slot(writer, 4);
            // No encoder parameters are supplied; the last argument is null.
            return f(writer, stream, input, IntPtr.Zero);
        }
        public static int BeginWriting(IntPtr writer)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, int>)Slot(writer, 5);
            return f(writer);
        }
        public static int WriteSample(IntPtr writer, uint stream, IntPtr sample)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, uint, IntPtr, int>)Slot(writer, 6);
            return f(writer, stream, sample);
        }
        public static int FinalizeWriter(IntPtr writer)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, int>)Slot(writer, 11);
            return f(writer);
        }

        // IMFSourceReader::ReadSample; the timestamp is a LONGLONG in
        // 100-ns units.
        public static int ReadSample(
            IntPtr reader, uint stream, out uint flags, out long timestamp, out IntPtr sample)
        {
            var f = (delegate* unmanaged[Stdcall]<
                IntPtr, uint, uint, uint*, out uint, out long, out IntPtr, int>)Slot(reader, 9);
            // Control flags 0 ask for an ordinary read, and the actual stream index output is not
            // wanted, hence null.
            return f(reader, stream, 0, null, out flags, out timestamp, out sample);
        }

        // IMFSample (IMFAttributes 0-32, then SetSampleTime 36,
        // SetSampleDuration 38, ConvertToContiguousBuffer 41, AddBuffer 42).
        public static int AddBuffer(IntPtr sample, IntPtr buffer)
        {
            // Appends the buffer to the sample; WriteFrame attaches exactly one per sample.
            var f = (delegate* unmanaged[Stdcall]<IntPtr, IntPtr, int>)Slot(sample, 42);
            return f(sample, buffer);
        }
        public static int ConvertToContiguousBuffer(IntPtr sample, out IntPtr buffer)
        {
            // Yields a single buffer even when the sample holds several, so CopyOut can walk one
            // block of memory.
            var f = (delegate* unmanaged[Stdcall]<IntPtr, out IntPtr, int>)Slot(sample, 41);
            return f(sample, out buffer);
        }
        public static int SetSampleTime(IntPtr sample, long t)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, long, int>)Slot(sample, 36);
            return f(sample, t);
        }
        public static int SetSampleDuration(IntPtr sample, long t)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, long, int>)Slot(sample, 38);
            return f(sample, t);
        }

        // IMFMediaBuffer
        public static int Lock(IntPtr buffer, out IntPtr data, out uint max, out uint current)
        {
            // The outputs come back as data pointer, maximum length, then current length.
            var f = (delegate* unmanaged[Stdcall]<IntPtr, out IntPtr, out uint, out uint, int>)Slot(buffer, 3);
            return f(buffer, out data, out max, out current);
        }
        public static int Unlock(IntPtr buffer)
        {
            var f = (delegate* unmanaged[Stdcall]<IntPtr, int>)Slot(buffer, 4);
            return f(buffer);
        }
        public static int SetCurrentLength(IntPtr buffer, uint len)
        {
            // Marks how many bytes of the buffer hold data; WriteFrame sets it to the whole frame.
            var f = (delegate* unmanaged[Stdcall]<IntPtr, uint, int>)Slot(buffer, 6);
            return f(buffer, len);
        }
    }

    /// <summary>
    /// Raw exports returning HRESULTs; every caller passes them to Check or tests them directly.
    /// </summary>
    internal static class Native
    {
        // mfplat.dll
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFStartup(uint version, uint flags);
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFShutdown();
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFCreateMediaType(out IntPtr type);
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFCreateAttributes(out IntPtr attributes, uint initialSize);
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFCreateMemoryBuffer(uint maxLength, out IntPtr buffer);
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFCreateSample(out IntPtr sample);

        // The URL is a wide string, so the path is marshaled as Unicode.
        [DllImport("mfreadwrite.dll", ExactSpelling = true, CharSet = CharSet.Unicode)]
        public static extern int MFCreateSinkWriterFromURL(
            string url, IntPtr byteStream, IntPtr attributes, out IntPtr writer);

        /// <summary>
        /// Both creators take the file path as a URL; callers pass Path.GetFullPath so a relative
        /// path is resolved against the current directory first.
        /// </summary>
        [DllImport("mfreadwrite.dll", ExactSpelling = true, CharSet = CharSet.Unicode)]
        public static extern int MFCreateSourceReaderFromURL(
            string url, IntPtr attributes, out IntPtr reader);
    }

    /// <summary>
    /// Pairs one MFStartup with at most one MFShutdown; the writer keeps one for its lifetime and
    /// ReadFrames one per call.
    /// </summary>
    internal sealed class Session : IDisposable
    {
        private bool _started;

        public Session()
        {
            int hr;
            // DllImport resolves mfplat.dll on first call, so a missing library or export appears
            // here as one of the two exceptions caught below.
            try { hr = Native.MFStartup(0x00020070, 1); }   // MF_VERSION, MFSTARTUP_LITE
            catch (DllNotFoundException e) { throw new MediaFoundationUnavailableException(e); }
            catch (EntryPointNotFoundException e) { throw new MediaFoundationUnavailableException(e); }
            // A failing startup code is wrapped the same way as a missing library, so callers
            // handle one exception type.
            if (hr < 0)
                throw new MediaFoundationUnavailableException(Marshal.GetExceptionForHR(hr)!);
            // Set only after startup succeeds; Dispose shuts down only while it is true.
            _started = true;
        }

        public void Dispose()
        {
            if (!_started) return;
            // Cleared before shutting down, so repeated Dispose calls call MFShutdown once.
            _started = false;
            Native.MFShutdown();
        }
    }
}
