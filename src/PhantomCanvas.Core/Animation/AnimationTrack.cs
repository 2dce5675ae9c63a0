using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Animation;

/// <summary>Base type for all animation tracks that animate a node's properties over time.</summary>
public abstract class AnimationTrack
{
    /// <summary>The identifier of the node whose properties this track animates.</summary>
    public Guid TargetNodeId { get; set; }

    /// <summary>The name of the property being animated on the target node.</summary>
    public string TargetProperty { get; set; } = "";

    /// <summary>Applies the animation at the specified time to the given node.</summary>
    public abstract void Apply(float time, SdfNode node);

    /// <summary>The CLR type of values this track animates.</summary>
    public abstract Type ValueType { get; }

    /// <summary>Creates a deep copy of this animation track.</summary>
    public abstract AnimationTrack Clone();

    /// <summary>Returns an immutable snapshot view of the current keyframes for this track.</summary>
    public abstract IReadOnlyList<AnimationKeyframe> GetKeyframes();

    /// <summary>Updates a keyframe at the specified index, replacing its time, value, and easing curve.</summary>
    public abstract void UpdateKeyframe(int index, float time, object value, EasingType easing);

    /// <summary>Removes the keyframe at the specified index.</summary>
    public abstract void RemoveKeyframe(int index);

    /// <summary>Replaces all keyframes in this track with the provided collection, leaving it sorted by time.</summary>
    public abstract void ReplaceKeyframes(IEnumerable<AnimationKeyframe> keys);
}
