/*
 * Streams JPEG frames into a single-stream MJPEG AVI file in three steps. The constructor writes a
 * header of the correct byte length, but its sizes and fields are zero. AddFrame then appends one
 * data chunk per frame and records its offset and size. Close appends the idx1 index, then seeks
 * back and overwrites the header with the real sizes, counts and dimensions. Because of that seek
 * the stream must be seekable, and every frame must be added before Close; Dispose calls Close
 * first.
 */
using System.IO;
using System.Text;

namespace PhantomCanvas.Infrastructure.Services
{
    public class AviWriter : IDisposable
    {
        private readonly BinaryWriter _writer;
        private readonly int _width;
        private readonly int _height;
        private readonly int _fps;
        /// <summary>
        /// Position of the "movi" fourcc, just after the movi LIST size field; the frame offsets in
        /// the index and the final movi size are both measured from here.
        /// </summary>
        private long _moviOffset;
        private bool _closed;
        /// <summary>
        /// Parallel lists: entry i of each describes the i-th frame, and Close writes each pair out
        /// as one idx1 entry.
        /// </summary>
        private readonly List<uint> _frameOffsets = new();
        private readonly List<uint> _frameSizes = new();

        public AviWriter(
            Stream stream,
            int width,
            int height,
            int fps,
            bool leaveOpen = false
        )
        {
            _writer = new BinaryWriter(stream, Encoding.UTF8, leaveOpen);
            _width = width;
            _height = height;
            _fps = fps;
            WritePlaceholderHeader();
        }

        public void AddFrame(byte[] jpegData) =>
            AddFrame(jpegData.AsSpan());

        public void AddFrame(ReadOnlySpan<byte> jpegData)
        {
            long frameStart = _writer.BaseStream.Position;
            // Size the idx1 chunk will have once this frame is added: an 8-byte header plus 16
            // bytes per entry, counting the new one. With no frames yet that is 8 + 16 = 24.
            long index = 8L + 16L * (_frameOffsets.Count + 1);
            // Rejects the frame if the file end could pass what a 32-bit RIFF size field holds.
            // The total counts the 8-byte chunk header, the data, a possible pad byte and the
            // index. Nothing is written when it throws.
            if (frameStart + 8 + jpegData.Length + 1 + index > uint.MaxValue)
                throw new InvalidOperationException(
                    "This video would exceed the 4 GB AVI limit. Reduce the camera size, duration, or frame rate."
                );

            _writer.Write(Encoding.ASCII.GetBytes("00dc"));
            _writer.Write(jpegData.Length);

            // Offsets are measured from the movi fourcc, so the first frame's chunk sits at offset
            // 4.
            _frameOffsets.Add((uint)(frameStart - _moviOffset));
            _frameSizes.Add((uint)jpegData.Length);

            _writer.Write(jpegData);

            // Chunks are padded to an even length; the pad byte is counted in neither the chunk
            // size field nor the recorded size.
            if (jpegData.Length % 2 != 0)
                _writer.Write((byte)0);
        }

        /// <summary>
        /// Each placeholder has exactly the byte length that Close later writes over it, so the
        /// rewrite never touches the frame data that follows.
        /// </summary>
        private void WritePlaceholderHeader()
        {
            _writer.Write(Encoding.ASCII.GetBytes("RIFF"));
            _writer.Write(0); // placeholder file size
            _writer.Write(Encoding.ASCII.GetBytes("AVI "));

            _writer.Write(Encoding.ASCII.GetBytes("LIST"));
            _writer.Write(0); // placeholder
            _writer.Write(Encoding.ASCII.GetBytes("hdrl"));

            _writer.Write(Encoding.ASCII.GetBytes("avih"));
            _writer.Write(56);
            _writer.Write(new byte[56]); // zeroes

            _writer.Write(Encoding.ASCII.GetBytes("LIST"));
            _writer.Write(0); // placeholder
            _writer.Write(Encoding.ASCII.GetBytes("strl"));

            _writer.Write(Encoding.ASCII.GetBytes("strh"));
            _writer.Write(56);
            _writer.Write(new byte[56]); // zeroes

            _writer.Write(Encoding.ASCII.GetBytes("strf"));
            _writer.Write(40);
            _writer.Write(new byte[40]); // zeroes

            _writer.Write(Encoding.ASCII.GetBytes("LIST"));
            _writer.Write(0); // placeholder size
            _moviOffset = _writer.BaseStream.Position;
            _writer.Write(Encoding.ASCII.GetBytes("movi"));
        }

        public void Close()
        {
            if (_closed)
                return;
            _closed = true;
            // The movi list ends where the frames end and the index begins.
            long moviEndOffset = _writer.BaseStream.Position;

            _writer.Write(Encoding.ASCII.GetBytes("idx1"));
            _writer.Write(_frameOffsets.Count * 16);

            for (int i = 0; i < _frameOffsets.Count; i++)
            {
                _writer.Write(Encoding.ASCII.GetBytes("00dc"));
                _writer.Write(16u);
                _writer.Write(_frameOffsets[i]);
                _writer.Write(_frameSizes[i]);
            }
            
            long fileEnd = _writer.BaseStream.Position;

            _writer.BaseStream.Seek(0, SeekOrigin.Begin);
            // The RIFF size excludes the 8 bytes of the "RIFF" tag and the size field itself.
            uint fileSize = (uint)(fileEnd - 8);
            // Covers the movi fourcc plus every frame chunk, pad bytes included.
            uint moviSize = (uint)(moviEndOffset - _moviOffset);

            _writer.Write(Encoding.ASCII.GetBytes("RIFF"));
            _writer.Write(fileSize);
            _writer.Write(Encoding.ASCII.GetBytes("AVI "));

            _writer.Write(Encoding.ASCII.GetBytes("LIST"));
            // The hdrl payload is 192 bytes in all. It covers the "hdrl" tag, the avih header and
            // its 56 bytes, and the strl LIST header and tag. It also covers the strh header and
            // its 56 bytes and the strf header and its 40 bytes.
            uint hdrlSize = 4 + 8 + 56 + 8 + 4 + 8 + 56 + 8 + 40;
            _writer.Write(hdrlSize);
            _writer.Write(Encoding.ASCII.GetBytes("hdrl"));

            _writer.Write(Encoding.ASCII.GetBytes("avih"));
            _writer.Write(56);
            // Integer microseconds per frame; at 30 fps this is 1000000 / 30 = 33333.
            uint usPerFrame = (uint)(1000000 / _fps);
            _writer.Write(usPerFrame);
            _writer.Write((uint)(_width * _height * 3 * _fps)); // max bytes per sec
            _writer.Write(0); // padding granularity
            _writer.Write(0x10 | 0x800); // flags
            _writer.Write(_frameOffsets.Count); // total frames
            _writer.Write(0); // initial frames
            _writer.Write(1); // streams
            _writer.Write(_width * _height * 3); // suggested buffer
            _writer.Write(_width);
            _writer.Write(_height);
            _writer.Write(0); _writer.Write(0); _writer.Write(0); _writer.Write(0); // reserved[4]

            // strl
            _writer.Write(Encoding.ASCII.GetBytes("LIST"));
            // The strl payload is the "strl" tag, strh with its header, and strf with its header.
            uint strlSize = 4 + 8 + 56 + 8 + 40;
            _writer.Write(strlSize);
            _writer.Write(Encoding.ASCII.GetBytes("strl"));

            // strh chunk
            _writer.Write(Encoding.ASCII.GetBytes("strh"));
            _writer.Write(56);
            _writer.Write(Encoding.ASCII.GetBytes("vids")); // fccType
            _writer.Write(Encoding.ASCII.GetBytes("MJPG")); // fccHandler
            _writer.Write(0); // flags
            _writer.Write((short)0); _writer.Write((short)0); // priority, language
            _writer.Write(0); // initial frames
            _writer.Write(1); // scale
            _writer.Write(_fps); // rate
            _writer.Write(0); // start
            _writer.Write(_frameOffsets.Count); // length
            _writer.Write(_width * _height * 3); // suggested buffer size
            _writer.Write(10000); // quality
            _writer.Write(0); // sample size
            _writer.Write((short)0); _writer.Write((short)0); // left, top
            _writer.Write((short)_width); _writer.Write((short)_height); // right, bottom

            // strf chunk
            _writer.Write(Encoding.ASCII.GetBytes("strf"));
            _writer.Write(40);
            _writer.Write(40); // size
            _writer.Write(_width);
            _writer.Write(_height);
            _writer.Write((short)1);
            _writer.Write((short)24);
            _writer.Write(Encoding.ASCII.GetBytes("MJPG"));
            _writer.Write(_width * _height * 3);
            _writer.Write(0); _writer.Write(0); _writer.Write(0); _writer.Write(0); // reserved[4]

            // Only the movi LIST header is rewritten; the movi tag and the frames stay as written.
            // The stream is left just after this size field, not at its end.
            _writer.Write(Encoding.ASCII.GetBytes("LIST"));
            _writer.Write(moviSize);
        }

        public void Dispose()
        {
            // Closes before disposing so the header is completed while the writer is still open; a
            // second Close does nothing.
            Close();
            _writer.Dispose();
        }
    }
}
