namespace PhantomCanvas.Core.Animation;

/// <summary>The track a key edit wrote to, and the times of the keys it left selected.</summary>
public sealed record AnimationKeyEditResult(AnimationTrack Track, IReadOnlyList<float> SelectedTimes);
