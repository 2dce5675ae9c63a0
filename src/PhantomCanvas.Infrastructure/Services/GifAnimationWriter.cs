/*
 * Builds an animated GIF one frame at a time. WPF's GifBitmapEncoder encodes each frame as a
 * single-image GIF in a reused memory buffer, and its blocks are then copied into the destination.
 * Only the first frame's header, logical screen and global color table are written, plus the
 * looping extension if requested; later frames' headers are read and dropped. Every image gets a
 * control block carrying the configured delay. Finish must be called to write the trailer, since
 * Dispose writes none and leaves the destination open.
 */
using System.Windows.Media.Imaging;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Writes GIF89a frame records incrementally, without retaining encoded frames.
/// Every frame is written with its own local color table.
/// </summary>
internal sealed class GifAnimationWriter : IDisposable
{
    private readonly BinaryWriter _writer;
    /// <summary>
    /// Frame delay written into every graphic control block, in GIF hundredths of a second; 10 is
    /// written as bytes 0x0A, 0x00.
    /// </summary>
    private readonly ushort _delay;
    private readonly bool _loop;
    /// <summary>
    /// Scratch buffer holding one encoded frame at a time; it is cleared before each encode.
    /// </summary>
    private readonly MemoryStream _encoded = new();
    private bool _headerWritten;
    private bool _finished;

    public GifAnimationWriter(Stream destination, ushort delay, bool loop)
    {
        ArgumentNullException.ThrowIfNull(destination);
        _writer = new BinaryWriter(destination, System.Text.Encoding.ASCII, leaveOpen: true);
        _delay = delay;
        _loop = loop;
    }

    public int FrameCount { get; private set; }

    public void AddFrame(BitmapSource frame)
    {
        ArgumentNullException.ThrowIfNull(frame);
        if (_finished) throw new InvalidOperationException("The GIF is already finished.");

        var encoder = new GifBitmapEncoder();
        encoder.Frames.Add(BitmapFrame.Create(frame));
        _encoded.SetLength(0);
        encoder.Save(_encoded);
        _encoded.Position = 0;

        using var reader = new BinaryReader(_encoded, System.Text.Encoding.ASCII, leaveOpen: true);
        CopyFrame(reader);
        // Counted only after the copy succeeds; a failure partway through may already have written
        // some of the frame's bytes to the destination.
        FrameCount++;
    }

    /// <summary>Terminates the GIF stream. This method is idempotent.</summary>
    public void Finish()
    {
        if (_finished) return;
        // A file with no frames would have no header, so finishing one is refused.
        if (FrameCount == 0) throw new InvalidOperationException("A GIF needs at least one frame.");
        _writer.Write((byte)0x3B);
        _writer.Flush();
        _finished = true;
    }

    public void Dispose()
    {
        _writer.Dispose();
        _encoded.Dispose();
    }

    private void CopyFrame(BinaryReader reader)
    {
        // The 6-byte signature plus the 7-byte logical screen descriptor; byte 10 is its packed
        // field.
        var logicalScreen = ReadBytes(reader, 13);
        if (System.Text.Encoding.ASCII.GetString(logicalScreen, 0, 3) != "GIF")
            throw new InvalidDataException("Invalid GIF encoder output.");

        // The table size comes from the low three bits: 3 bytes times 2^(n+1) entries, so n = 7
        // gives 3 × 256 = 768 bytes.
        byte[]? globalColorTable = (logicalScreen[10] & 0x80) != 0
            ? ReadBytes(reader, 3 * (1 << ((logicalScreen[10] & 0x07) + 1)))
            : null;

        if (!_headerWritten)
        {
            // The signature is set to GIF89a, the version that carries extension blocks.
            System.Text.Encoding.ASCII.GetBytes("GIF89a").CopyTo(logicalScreen, 0);
            _writer.Write(logicalScreen);
            if (globalColorTable != null) _writer.Write(globalColorTable);
            if (_loop)
            {
                // NETSCAPE2.0 application extension; its sub-block holds a repeat count of zero,
                // which viewers read as repeat forever.
                _writer.Write(new byte[] { 0x21, 0xFF, 11 });
                _writer.Write(System.Text.Encoding.ASCII.GetBytes("NETSCAPE2.0"));
                _writer.Write(new byte[] { 3, 1, 0, 0, 0 });
            }
            _headerWritten = true;
        }

        var wroteControl = false;
        // Reads until the encoder's trailer; running out of bytes first is an error.
        while (_encoded.Position < _encoded.Length)
        {
            var introducer = reader.ReadByte();
            switch (introducer)
            {
                case 0x21:
                {
                    var label = reader.ReadByte();
                    // Application extensions from the encoder are dropped, so only the loop block
                    // from the header remains.
                    if (label == 0xFF)
                    {
                        SkipSubBlocks(reader);
                        continue;
                    }

                    _writer.Write(introducer);
                    _writer.Write(label);
                    if (label == 0xF9)
                    {
                        if (reader.ReadByte() != 4) throw new InvalidDataException("Invalid GIF control block.");
                        var packed = ReadBytes(reader, 4);
                        if (reader.ReadByte() != 0) throw new InvalidDataException("Invalid GIF control terminator.");
                        // Clears bits 2–4 of the packed byte and sets them to 2, the disposal
                        // method, keeping the other bits. The delay then follows, low byte first.
                        packed[0] = (byte)((packed[0] & ~0x1C) | 0x08);
                        packed[1] = (byte)_delay;
                        packed[2] = (byte)(_delay >> 8);
                        _writer.Write((byte)4);
                        _writer.Write(packed);
                        _writer.Write((byte)0);
                        wroteControl = true;
                    }
                    else CopySubBlocks(reader);
                    break;
                }
                case 0x2C:
                {
                    // If the encoder emitted no control block for this image, a synthetic one is
                    // written with the same disposal, the same delay and no transparency.
                    if (!wroteControl)
                        _writer.Write(new byte[] { 0x21, 0xF9, 4, 8, (byte)_delay, (byte)(_delay >> 8), 0, 0 });
                    _writer.Write(introducer);
                    var descriptor = ReadBytes(reader, 9);
                    byte[]? table = (descriptor[8] & 0x80) != 0
                        ? ReadBytes(reader, 3 * (1 << ((descriptor[8] & 0x07) + 1)))
                        : null;
                    // A local table is copied as is. Otherwise the global table is written as this
                    // image's local table. Its packed byte keeps the interlace bit, sets the
                    // local-table flag and takes the global size bits.
                    if (table != null) { _writer.Write(descriptor); _writer.Write(table); }
                    else if (globalColorTable != null)
                    {
                        descriptor[8] = (byte)((descriptor[8] & 0x40) | 0x80 | (logicalScreen[10] & 0x07));
                        _writer.Write(descriptor);
                        _writer.Write(globalColorTable);
                    }
                    else throw new InvalidDataException("GIF frame has no palette.");
                    // The LZW minimum code size byte comes first, then the image data sub-blocks.
                    _writer.Write(reader.ReadByte());
                    CopySubBlocks(reader);
                    // Reset so the next image gets a control block of its own.
                    wroteControl = false;
                    break;
                }
                case 0x3B:
                    return;
                default:
                    throw new InvalidDataException("Invalid GIF block.");
            }
        }
        throw new InvalidDataException("GIF output is incomplete.");
    }

    /// <summary>
    /// Copies length-prefixed sub-blocks up to and including the zero-length terminator; lengths
    /// 255, 40, 0 write three length bytes and 295 data bytes.
    /// </summary>
    private void CopySubBlocks(BinaryReader reader)
    {
        byte length;
        do
        {
            length = reader.ReadByte();
            _writer.Write(length);
            _writer.Write(ReadBytes(reader, length));
        } while (length != 0);
    }

    private static void SkipSubBlocks(BinaryReader reader)
    {
        byte length;
        do { length = reader.ReadByte(); ReadBytes(reader, length); } while (length != 0);
    }

    private static byte[] ReadBytes(BinaryReader reader, int count)
    {
        // BinaryReader.ReadBytes returns fewer bytes at the end of the stream, so a short read is
        // turned into an exception.
        var data = reader.ReadBytes(count);
        if (data.Length != count) throw new EndOfStreamException("GIF output is incomplete.");
        return data;
    }
}
