namespace GpuRenderer;

/// <summary>Packed texture pixels with the serial, start offset and size of each texture.</summary>
public sealed record GpuTextures(int[] Serials, int[] Starts, int[] Widths, int[] Heights, uint[] Pixels)
{
    public static readonly GpuTextures Empty = new([], [], [], [], []);

    public bool TryFind(int serial, out int start, out int width, out int height)
    {
        var index = Array.IndexOf(Serials, serial);
        start = index >= 0 ? Starts[index] : 0;
        width = index >= 0 ? Widths[index] : 0;
        height = index >= 0 ? Heights[index] : 0;
        return index >= 0;
    }
}
