namespace PhantomCanvas.Core.Animation;

/// <summary>
/// Copied keys of one channel, with times relative to the earliest copied key so a paste can
/// place them at any time, keeping their spacing and easing.
/// </summary>
public sealed class AnimationKeyClipboard
{
    public AnimationKeyClipboard(AnimationTrack track, IReadOnlyList<AnimationKeyframe> keys)
    {
        SourceNodeId = track.TargetNodeId;
        PropertyId = track.TargetProperty;
        ValueType = track.ValueType;
        float origin = keys.Min(k => k.Time);
        Keys = keys.Select(k => k with { Time = k.Time - origin }).ToArray();
    }

    public Guid SourceNodeId { get; }
    public string PropertyId { get; }
    public Type ValueType { get; }
    public IReadOnlyList<AnimationKeyframe> Keys { get; }
}
