/*
 * Keeps GPU buffers alive across frames on one bound device and uploads only when the CPU data
 * differs from what was last sent. Each scene input is an Input pair of a GPU buffer and a CPU
 * shadow copy; Upload compares new data against the shadow, reports the first changed element and
 * skips the copy when nothing changed. UploadScene merges those positions into per-group change
 * indices. The frame-sized buffers come from EnsureFrame, and their accessors are null until it
 * has run. Once BindDevice has been called, calling it with a different device, or calling
 * Dispose, frees everything.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ComputeSharp;

namespace GpuRenderer;

/// <summary>GPU resources kept alive across frames.</summary>
internal sealed class RetainedGpuResources : IDisposable
{
    private readonly Input<float> _nodes = new(), _glyphTable = new(), _glyphSegments = new(), _polygonPoints = new(), _layerTransforms = new();
    private readonly Input<uint> _fill = new(), _stroke = new(), _text = new(), _textures = new();
    /// <summary>
    /// Serials of the texture set last uploaded, cloned so that later changes to the caller's array
    /// cannot hide a change.
    /// </summary>
    private int[] _textureSerials = [];
    private readonly Input<int> _strokeEnabled = new(), _textRanges = new(), _layerStarts = new(), _layerCounts = new(), _layerBlends = new(), _tileOffsets = new(), _tileRanges = new();
    private GraphicsDevice? _device;
    private ReadWriteBuffer<uint>? _output, _layerColor, _prefix;
    private ReadWriteBuffer<float>? _distance, _work0, _work1;
    private ReadBackBuffer<uint>? _readBack;

    /// <summary>
    /// Running totals of buffer allocations, performed uploads and skipped uploads.
    /// </summary>
    public int Allocations { get; private set; }
    public int Uploads { get; private set; }
    public int SkippedUploads { get; private set; }
    public GraphicsDevice Device => _device ?? throw new InvalidOperationException("Resources are not bound to a device.");
    public GraphicsDevice? BoundDevice => _device;
    public ReadWriteBuffer<uint> Output => _output!;
    public ReadWriteBuffer<uint> LayerColor => _layerColor!;
    /// <summary>
    /// Increments whenever the frame buffers are reallocated or all resources are disposed.
    /// </summary>
    public int FrameEpoch { get; private set; }
    public ReadWriteBuffer<uint> Prefix
    {
        get
        {
            // Allocated on first use at the current output length, so EnsureFrame must run first;
            // DisposeFrame frees it and resets it to null.
            if (_prefix is null)
            {
                _prefix = Device.AllocateReadWriteBuffer<uint>(_output!.Length);
                Allocations++;
            }
            return _prefix;
        }
    }
    public ReadWriteBuffer<float> Distance => _distance!;
    public ReadWriteBuffer<float> Work0 => _work0!;
    public ReadWriteBuffer<float> Work1 => _work1!;

    public ReadOnlyBuffer<float> Nodes => _nodes.Buffer!;
    public ReadOnlyBuffer<uint> Fill => _fill.Buffer!;
    public ReadOnlyBuffer<uint> Stroke => _stroke.Buffer!;
    public ReadOnlyBuffer<int> StrokeEnabled => _strokeEnabled.Buffer!;
    public ReadOnlyBuffer<uint> Text => _text.Buffer!;
    public ReadOnlyBuffer<int> TextRanges => _textRanges.Buffer!;
    public ReadOnlyBuffer<float> GlyphTable => _glyphTable.Buffer!;
    public ReadOnlyBuffer<float> GlyphSegments => _glyphSegments.Buffer!;
    public ReadOnlyBuffer<float> PolygonPoints => _polygonPoints.Buffer!;
    public ReadOnlyBuffer<int> LayerStarts => _layerStarts.Buffer!;
    public ReadOnlyBuffer<int> LayerCounts => _layerCounts.Buffer!;
    public ReadOnlyBuffer<float> LayerTransforms => _layerTransforms.Buffer!;
    public ReadOnlyBuffer<int> LayerBlends => _layerBlends.Buffer!;
    public ReadOnlyBuffer<int> TileOffsets => _tileOffsets.Buffer!;
    public ReadOnlyBuffer<int> TileRanges => _tileRanges.Buffer!;
    public ReadOnlyBuffer<uint> Textures => _textures.Buffer!;

    public void UploadTextures(GpuTextures textures)
    {
        // Textures are compared only by serial, not by pixels, so changed pixels under the same
        // serials are not re-sent.
        if (_textures.Buffer is not null && _textureSerials.AsSpan().SequenceEqual(textures.Serials))
        {
            SkippedUploads++;
            return;
        }

        // Clearing Length makes Upload skip the shadow comparison and always copy.
        _textures.Length = -1;
        Upload<uint>(_textures, textures.Pixels);
        _textureSerials = (int[])textures.Serials.Clone();
    }
    public void UploadBins(TileBins bins) { Upload<int>(_tileOffsets, bins.UsedOffsets); Upload<int>(_tileRanges, bins.UsedRanges); }

    public void BindDevice(GraphicsDevice device)
    {
        if (ReferenceEquals(device, _device)) return;
        Dispose();
        _device = device;
    }

    /// <summary>
    /// Returns the first element index where data differs from the last upload, or int.MaxValue
    /// when nothing changed. For example, a previous [1,2,3] and a new [1,2,4] give 2; a new
    /// [1,2,3,5] gives 3 because only the length differs. The full span is copied either way.
    /// </summary>
    private int Upload<T>(Input<T> input, ReadOnlySpan<T> data) where T : unmanaged
    {
        // An empty span still gets a one-element buffer, so the accessor is never null after an
        // upload.
        var needed = Math.Max(1, data.Length);
        if (input.Buffer is null || input.Buffer.Length < needed)
        {
            // Drop resets Length, so a reallocated buffer reports change from index 0.
            input.Drop();
            input.Buffer = Device.AllocateReadOnlyBuffer<T>(GrowCapacity(needed));
            Allocations++;
        }

        var prefix = 0;
        if (input.Length >= 0)
        {
            var overlap = Math.Min(input.Length, data.Length);
            // The byte prefix divided by the element size rounds down, so a partly matching
            // element counts as changed.
            var bytes = MemoryMarshal.AsBytes(data[..overlap]).CommonPrefixLength(MemoryMarshal.AsBytes(input.Shadow.AsSpan(0, overlap)));
            prefix = (bytes / Unsafe.SizeOf<T>()) is var kept && (kept < overlap || input.Length != data.Length) ? kept : int.MaxValue;
        }

        if (prefix == int.MaxValue)
        {
            SkippedUploads++;
            return int.MaxValue;
        }

        // Length stays -1 until both copies finish, so an exception here forces the next call to
        // do a full comparison-free upload.
        input.Length = -1;
        if (data.Length > 0) input.Buffer.CopyFrom(data);
        // The shadow grows to the buffer's capacity, so it is always at least as long as any
        // recorded Length.
        if (input.Shadow.Length < data.Length) input.Shadow = new T[input.Buffer.Length];
        data.CopyTo(input.Shadow);
        input.Length = data.Length;
        Uploads++;
        return prefix;
    }

    /// <summary>Uploads scene arrays and returns, per group, the first changed element, or <see cref="int.MaxValue"/> when nothing changed.</summary>
    public SceneChanges UploadScene(ReadOnlySpan<float> nodes, ReadOnlySpan<uint> fill, ReadOnlySpan<uint> stroke, ReadOnlySpan<int> strokeEnabled, ReadOnlySpan<uint> text, ReadOnlySpan<int> textRanges,
        ReadOnlySpan<float> glyphTable, ReadOnlySpan<float> glyphSegments, ReadOnlySpan<float> polygonPoints,
        ReadOnlySpan<int> layerStarts, ReadOnlySpan<int> layerCounts, ReadOnlySpan<float> layerTransforms, ReadOnlySpan<int> layerBlends)
    {
        // Converts an element index into a record index, for example a stride of 8 turns element
        // 25 into record 3; int.MaxValue passes through unchanged.
        int Scaled(int index, int stride) => index == int.MaxValue ? index : index / stride;
        // All uploads run because they are evaluated as arguments; Math.Min only merges their
        // results. Nodes, fill, stroke, stroke flags and text ranges form the record group.
        var record = Math.Min(Math.Min(Math.Min(Scaled(Upload(_nodes, nodes), SceneLayout.NodeStride), Upload(_fill, fill)), Upload(_stroke, stroke)), Upload(_strokeEnabled, strokeEnabled));
        var glyphTextChange = Upload(_text, text);
        var recordChange = Math.Min(record, Scaled(Upload(_textRanges, textRanges), SceneLayout.TextRangeStride));
        var glyphTableChange = Upload(_glyphTable, glyphTable);
        var glyphSegmentsChange = Upload(_glyphSegments, glyphSegments);
        var polygonPointsChange = Upload(_polygonPoints, polygonPoints);
        var layer = Upload(_layerStarts, layerStarts);
        layer = Math.Min(layer, Upload(_layerCounts, layerCounts));
        layer = Math.Min(layer, Scaled(Upload(_layerTransforms, layerTransforms), SceneLayout.LayerTransformStride));
        layer = Math.Min(layer, Upload(_layerBlends, layerBlends));
        return new(recordChange, layer, glyphTextChange, glyphTableChange, glyphSegmentsChange, polygonPointsChange);
    }

    public void EnsureFrame(int pixels)
    {
        // Reuses the buffers while they are big enough and at most about four times too large.
        // With 1000 pixels allocated, a request for 300 keeps them (250 <= 300), while a request
        // for 200 reallocates them.
        if (_output is not null && _output.Length >= pixels && _output.Length / 4 <= pixels) return;
        DisposeFrame();
        var device = Device;
        _output = device.AllocateReadWriteBuffer<uint>(pixels);
        _layerColor = device.AllocateReadWriteBuffer<uint>(pixels);
        _distance = device.AllocateReadWriteBuffer<float>(pixels);
        _work0 = device.AllocateReadWriteBuffer<float>(pixels);
        _work1 = device.AllocateReadWriteBuffer<float>(pixels);
        _readBack = device.AllocateReadBackBuffer<uint>(pixels);
        // Six buffers are allocated above; Prefix is counted separately when it is created lazily.
        Allocations += 6;
        FrameEpoch++;
    }

    /// <summary>Reads the first <c>destination.Length</c> output pixels into <paramref name="destination"/>.</summary>
    public void ReadOutput(Span<uint> destination)
    {
        // destination.Length must not exceed the frame's pixel count.
        _output!.CopyTo(_readBack!, 0, 0, destination.Length);
        var span = _readBack!.Span;
        span[..destination.Length].CopyTo(destination);
    }

    /// <summary>
    /// Doubles from 64 until needed fits, so 1 gives 64 and 100 gives 128. The loop stops near
    /// int.MaxValue / 2, and Math.Max then returns needed itself.
    /// </summary>
    private static int GrowCapacity(int needed)
    {
        var capacity = 64;
        while (capacity < needed && capacity < int.MaxValue / 2) capacity <<= 1;
        return Math.Max(capacity, needed);
    }

    private void DisposeFrame()
    {
        _output?.Dispose(); _layerColor?.Dispose(); _prefix?.Dispose(); _distance?.Dispose(); _work0?.Dispose(); _work1?.Dispose(); _readBack?.Dispose();
        _output = _layerColor = _prefix = null;
        _distance = _work0 = _work1 = null;
        _readBack = null;
    }
    /// <summary>
    /// Can be called repeatedly. Afterwards, Device throws until BindDevice is called again.
    /// </summary>
    public void Dispose()
    {
        DisposeFrame();
        _nodes.Drop(); _glyphTable.Drop(); _glyphSegments.Drop(); _polygonPoints.Drop(); _layerTransforms.Drop(); _fill.Drop(); _stroke.Drop(); _text.Drop(); _strokeEnabled.Drop(); _textRanges.Drop();
        _layerStarts.Drop(); _layerCounts.Drop(); _layerBlends.Drop(); _tileOffsets.Drop(); _tileRanges.Drop(); _textures.Drop();
        _textureSerials = [];
        _device = null;
        FrameEpoch++;
    }

    /// <summary>
    /// Pairs a GPU buffer with a CPU shadow of its contents, used by Upload to find what changed.
    /// </summary>
    private sealed class Input<T> where T : unmanaged
    {
        public ReadOnlyBuffer<T>? Buffer;
        public T[] Shadow = [];
        /// <summary>CPU element count made current on the GPU, or less than zero while a failed upload leaves it undefined.</summary>
        public int Length = -1;
        public void Drop()
        {
            Buffer?.Dispose();
            Buffer = null;
            Length = -1;
        }
    }
}

/// <summary>
/// Each field holds the first changed index for its group, or int.MaxValue when that group is
/// unchanged.
/// </summary>
internal readonly record struct SceneChanges(int Record, int Layer, int Text, int GlyphTable, int GlyphSegments, int PolygonPoints);
