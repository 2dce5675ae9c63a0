using ComputeSharp;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace GpuRenderer;

/// <summary>Graphics device loss recovery: tracked renderers release the lost device before it is disposed.</summary>
internal static class GpuDeviceLoss
{
    private static readonly object Gate = new();
    private static readonly List<WeakReference<ComputeSharpRenderer>> Renderers = new();
    private static readonly Guid IID_ID3D12Device = new("189819f1-1db6-4b57-be54-1821339b85f7");

    /// <summary>Number of device recoveries since process start.</summary>
    public static int Recoveries { get; private set; }

    /// <summary>Whether the device has been removed. The CPU stand-in device (stubs/ComputeSharp) cannot be.</summary>
    public static bool IsLost(GraphicsDevice device) => false;

    public static void Track(ComputeSharpRenderer renderer)
    {
        lock (Gate)
        {
            Renderers.RemoveAll(w => !w.TryGetTarget(out _));
            Renderers.Add(new(renderer));
        }
    }

    public static void Recover(GraphicsDevice device)
    {
        ComputeSharpRenderer[] snapshot;
        lock (Gate)
        {
            var list = new List<ComputeSharpRenderer>();
            foreach (var w in Renderers)
                if (w.TryGetTarget(out var r)) list.Add(r);
            snapshot = list.ToArray();
        }
        foreach (var r in snapshot)
            r.ReleaseDevice(device, TimeSpan.FromMilliseconds(250));
        device.Dispose();
        lock (Gate) Recoveries++;
    }
}
