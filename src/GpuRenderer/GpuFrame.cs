/*
 * Two immutable value records: three millisecond timings, and a first-layer index with a
 * whole-frame flag.
 */
namespace GpuRenderer;

public readonly record struct GpuFrameTimings(double UploadMilliseconds,
    double DispatchMilliseconds, double ReadbackMilliseconds);

public readonly record struct LayerReuse(int FirstLayer, bool WholeFrame);
