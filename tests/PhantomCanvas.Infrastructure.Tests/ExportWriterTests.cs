/*
 * Checks the AVI writer's byte layout, its 4 GB limit, and the signed-distance sampling and atlas
 * planning used for image export. The AVI test writes three frames of different sizes and reads
 * the RIFF structure back at fixed offsets: the header counts, the list sizes and each idx1 entry
 * pointing at its frame chunk. A stream that only counts bytes lets a writer start near 4 GB
 * without holding any data. The field tests build one circle per layer and judge distances by
 * their sign, negative inside.
 */
using System.Text;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Infrastructure.Services;
using Xunit;

namespace PhantomCanvas.Infrastructure.Tests;

public class ExportWriterTests
{
    [Fact]
    public void Avi_HeaderAndIndexCountTheFramesWritten()
    {
        var frames = new[] { new byte[] { 1, 2, 3 }, new byte[] { 4, 5, 6, 7 }, new byte[] { 8 } };
        var stream = new MemoryStream();
        // The writer is disposed before the bytes are read, so the counts and the index checked
        // below are the ones present after disposal.
        using (var avi = new AviWriter(stream, 32, 16, 10, leaveOpen: true))
            foreach (var frame in frames) avi.AddFrame(frame);

        var bytes = stream.ToArray();
        string Tag(int at) => Encoding.ASCII.GetString(bytes, at, 4);
        int Int(int at) => BitConverter.ToInt32(bytes, at);
        Assert.Equal(("RIFF", "AVI "), (Tag(0), Tag(8)));
        // The RIFF size leaves out the 8 bytes taken by the RIFF tag and the size field itself.
        Assert.Equal(bytes.Length - 8, Int(4));
        // The avih data starts at 32, after its tag at 24 and its size at 28. Its fifth dword, at
        // 32 + 16 = 48, is the total frame count, and the width and height follow at 64 and 68.
        Assert.Equal(("avih", 3), (Tag(24), Int(48)));     // avih: total frames
        Assert.Equal(("strh", 3), (Tag(100), Int(140)));   // strh: stream length
        Assert.Equal((32, 16), (Int(64), Int(68)));        // avih: width, height

        int movi = bytes.AsSpan().IndexOf("movi"u8);
        int index = bytes.AsSpan().IndexOf("idx1"u8);
        // The movi list size, stored just before the movi tag, runs from that tag to the start of
        // idx1.
        Assert.Equal(index - movi, Int(movi - 4));
        Assert.Equal(16 * frames.Length, Int(index + 4));
        for (int i = 0; i < frames.Length; i++)
        {
            // Each 16-byte idx1 entry holds the chunk id, flags, offset and size. The offset
            // counts from the movi tag, and the frame data follows its chunk's 8-byte id and size
            // header.
            int entry = index + 8 + 16 * i;
            int chunk = movi + Int(entry + 8);
            Assert.Equal(("00dc", "00dc"), (Tag(entry), Tag(chunk)));
            Assert.Equal(frames[i].Length, Int(entry + 12));
            Assert.Equal(frames[i], bytes.AsSpan(chunk + 8, Int(chunk + 4)).ToArray());
        }
    }

    [Fact]
    public void Avi_RefusesAFrameThatWouldPassTheFourGigabyteLimit()
    {
        var stream = new CountingStream();
        using var avi = new AviWriter(stream, 8, 8, 1);
        // The writer's header is already written. Jumping to 100 bytes below uint.MaxValue leaves
        // room for the 100-byte frame but not for its 8-byte chunk header.
        stream.Position = uint.MaxValue - 100;
        var ex = Assert.Throws<InvalidOperationException>(() => avi.AddFrame(new byte[100]));
        Assert.Contains("4 GB", ex.Message);
    }

    /// <summary>A seekable sink that only counts, so a writer can be placed near 4 GB.</summary>
    private sealed class CountingStream : Stream
    {
        public override bool CanRead => false;
        public override bool CanSeek => true;
        public override bool CanWrite => true;
        public override long Length => Position;
        public override long Position { get; set; }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        public override long Seek(long offset, SeekOrigin origin) => Position = origin == SeekOrigin.Begin ? offset : Position + offset;
        public override void SetLength(long value) { }
        public override void Write(byte[] buffer, int offset, int count) => Position += count;
    }

    /// <summary>
    /// The default layers are cleared, so each (x, radius) pair becomes its own layer holding one
    /// circle centred at (x, 0).
    /// </summary>
    private static Document Circles(params (float X, float Radius)[] layers)
    {
        var document = new Document();
        document.Layers.Clear();
        foreach (var (x, radius) in layers)
            document.AddLayer("L").AddNode(new CircleNode { Position = new Vec2(x, 0), Radius = radius });
        return document;
    }

    [Fact]
    public void MultiChannelField_ChangesSignAtTheShapeEdge()
    {
        // 40×40 pixels at zoom 1 around a circle of radius 10: pixel (x, 20) is world x - 20.
        var viewport = new Viewport { Width = 40, Height = 40, Offset = new Vec2(0, 0), Zoom = 1f };
        var field = SdfImageExportService.SampleMultiChannel(Circles((0, 10)), viewport, 4f);

        float Median(int x, int y)
        {
            int i = (y * 40 + x) * 3;
            return MsdfGenerator.Median(field.Channels[i], field.Channels[i + 1], field.Channels[i + 2]);
        }
        Assert.Equal(1, field.Contours);
        // The channel median is expected to be the signed distance. The centre pixel gives -10,
        // one radius deep, and pixel (28, 20) at world x 8 gives 8 - 10 = -2.
        Assert.Equal(-10f, Median(20, 20), 0.1f);
        Assert.Equal(-2f, Median(28, 20), 0.1f);  // 2 inside the edge
        Assert.Equal(2f, Median(32, 20), 0.1f);   // 2 outside the edge
        Assert.Equal(2f, Median(20, 32), 0.1f);
    }

    [Fact]
    public void LayerAtlas_PacksLayersWithoutOverlap_EachHoldingItsOwnField()
    {
        var document = Circles((0, 10), (100, 4), (-50, 7), (30, 2));
        var entries = SdfImageExportService.PlanAtlas(document, 1f, 4f, 1, out int width, out int height);
        var field = SdfImageExportService.SampleAtlas(document, entries, 1f, width, height);

        Assert.Equal(4, entries.Count);
        foreach (var a in entries)
        {
            Assert.True(a.X >= 0 && a.Y >= 0 && a.X + a.Width <= width && a.Y + a.Height <= height);
            foreach (var b in entries.Where(b => b != a))
                Assert.False(a.X < b.X + b.Width && b.X < a.X + a.Width && a.Y < b.Y + b.Height && b.Y < a.Y + a.Height);
            // Each entry's centre lies inside its own circle and its corner lies outside it, so
            // every cell holds a field of its own.
            Assert.True(field[(a.Y + a.Height / 2) * width + a.X + a.Width / 2] < 0);
            Assert.True(field[a.Y * width + a.X] > 0);
        }
    }

    [Fact]
    public void Atlas_RefusesEntriesBeyondTheSheet()
    {
        var tooLarge = Assert.Throws<InvalidOperationException>(() =>
            SdfImageExportService.PlanAtlas(Circles((0, 5000)), 1f, 4f, 1, out _, out _));
        Assert.Contains("the limit is 8192", tooLarge.Message);
        Assert.Throws<InvalidOperationException>(() => ShelfPacker.Pack([(65, 10)], 0, 64, out _, out _));
        // With 64 as the limit, two 60×60 items fit neither side by side nor stacked, since 120 >
        // 64.
        var full = Assert.Throws<InvalidOperationException>(() => ShelfPacker.Pack([(60, 60), (60, 60)], 0, 64, out _, out _));
        Assert.Contains("do not fit", full.Message);
    }
}
