// CPU stand-in for the ComputeSharp GPU library, which the package feed does not serve and which
// needs a DirectX 12 GPU these machines lack. It holds only what GpuRenderer calls. The device is
// the CPU: a dispatch runs the shader's own Execute() once per thread id, rows in parallel; buffers are
// arrays that read out of range as default and drop writes out of range, as a GPU does.
namespace ComputeSharp;

/// <summary>A compute shader; a dispatch runs <see cref="Execute"/> once per thread id.</summary>
public interface IComputeShader
{
    void Execute();
}

/// <summary>The id of the thread running the current <see cref="IComputeShader.Execute"/>.</summary>
public static class ThreadIds
{
    [ThreadStatic] internal static int x, y;

    public static int X => x;
    public static int Y => y;
}

public enum DefaultThreadGroupSizes { XY }

[AttributeUsage(AttributeTargets.Struct)]
public sealed class ThreadGroupSizeAttribute : Attribute
{
    public ThreadGroupSizeAttribute(int x, int y, int z) { }
    public ThreadGroupSizeAttribute(DefaultThreadGroupSizes sizes) { }
}

[AttributeUsage(AttributeTargets.Struct)]
public sealed class GeneratedComputeShaderDescriptorAttribute : Attribute
{
}

/// <summary>The device: the CPU. Allocates buffers and runs dispatches.</summary>
public sealed class GraphicsDevice : IDisposable
{
    static readonly object Gate = new();
    static GraphicsDevice? _default;
    bool _disposed;

    /// <summary>The shared device; a new one once the last has been disposed.</summary>
    public static GraphicsDevice GetDefault()
    {
        lock (Gate)
        {
            if (_default is null || _default._disposed) _default = new GraphicsDevice();
            return _default;
        }
    }

    public void Dispose() => _disposed = true;

    T Live<T>(T value)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        return value;
    }

    public ReadWriteBuffer<T> AllocateReadWriteBuffer<T>(int length) where T : unmanaged => Live(new ReadWriteBuffer<T>(new T[length]));
    public ReadOnlyBuffer<T> AllocateReadOnlyBuffer<T>(int length) where T : unmanaged => Live(new ReadOnlyBuffer<T>(new T[length]));
    public ReadOnlyBuffer<T> AllocateReadOnlyBuffer<T>(T[] source) where T : unmanaged => Live(new ReadOnlyBuffer<T>((T[])source.Clone()));
    public ReadBackBuffer<T> AllocateReadBackBuffer<T>(int length) where T : unmanaged => Live(new ReadBackBuffer<T>(new T[length]));
    public ComputeContext CreateComputeContext() => Live(new ComputeContext(this));

    /// <summary>Runs <paramref name="shader"/> for every thread id in [0, x) × [0, y) and returns when all are done.</summary>
    public void For<T>(int x, int y, in T shader) where T : struct, IComputeShader
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        if (x <= 0 || y <= 0) return;
        T copy = shader;
        Parallel.For(0, y, row =>
        {
            ThreadIds.y = row;
            for (int column = 0; column < x; column++)
            {
                ThreadIds.x = column;
                T thread = copy; // each thread starts from the shader as dispatched
                thread.Execute();
            }
        });
    }
}

/// <summary>A list of dispatches. Each one runs to completion when issued, so they run in order and
/// every <see cref="Barrier{T}"/> already holds.</summary>
public readonly struct ComputeContext : IDisposable
{
    readonly GraphicsDevice _device;

    internal ComputeContext(GraphicsDevice device) => _device = device;

    public void For<T>(int x, int y, in T shader) where T : struct, IComputeShader => _device.For(x, y, in shader);

    public void Barrier<T>(ReadWriteBuffer<T> buffer) where T : unmanaged { }

    public void Dispose() { }
}

/// <summary>A device buffer: an array read and written with GPU bounds rules.</summary>
public abstract class Buffer<T> : IDisposable where T : unmanaged
{
    internal readonly T[] Data;

    internal Buffer(T[] data) => Data = data;

    public int Length => Data.Length;

    protected T Read(int index) => (uint)index < (uint)Data.Length ? Data[index] : default;

    /// <summary>Copies the whole buffer into <paramref name="destination"/>.</summary>
    public void CopyTo(T[] destination) => Data.AsSpan().CopyTo(destination);

    public void CopyTo(ReadBackBuffer<T> destination, int sourceOffset, int destinationOffset, int count) =>
        Data.AsSpan(sourceOffset, count).CopyTo(destination.Span.Slice(destinationOffset, count));

    /// <summary>Copies <paramref name="source"/> to the start of the buffer.</summary>
    public void CopyFrom(ReadOnlySpan<T> source) => source.CopyTo(Data);

    public void Dispose() { }
}

public sealed class ReadWriteBuffer<T> : Buffer<T> where T : unmanaged
{
    internal ReadWriteBuffer(T[] data) : base(data) { }

    public T this[int index]
    {
        get => Read(index);
        set { if ((uint)index < (uint)Data.Length) Data[index] = value; }
    }
}

public sealed class ReadOnlyBuffer<T> : Buffer<T> where T : unmanaged
{
    internal ReadOnlyBuffer(T[] data) : base(data) { }

    public T this[int index] => Read(index);
}

/// <summary>Host-visible memory that results are copied back into.</summary>
public sealed class ReadBackBuffer<T> : IDisposable where T : unmanaged
{
    readonly T[] _data;

    internal ReadBackBuffer(T[] data) => _data = data;

    public Span<T> Span => _data;

    public void Dispose() { }
}
