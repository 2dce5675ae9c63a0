/*
 * Keyframed channels that turn a time into a property value on a shape. AnimationTrack<T> keeps
 * its keys sorted by time. Edits check time, easing and value type, reject keys within 0.001 of
 * another key, and re-sort. Apply finds the keys on either side of the time, eases the fraction
 * and interpolates. It writes the result through the AnimationProperty named by TargetProperty.
 * Timeline only holds playback state and tracks.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Animation;

public sealed record AnimationKeyframe(
    int Index,
    float Time,
    object Value,
    EasingType Easing);

public class Keyframe<T>
{
    public float Time { get; set; }
    public T Value { get; set; } = default!;
    public EasingType Easing { get; set; }
}

public partial class AnimationTrack<T> : AnimationTrack
{
    public List<Keyframe<T>> Keyframes { get; set; } = new();

    public override Type ValueType => typeof(T);

    /// <summary>
    /// Each key's list position becomes its Index, which is what RemoveKeyframe and UpdateKeyframe
    /// take; a new array is built on every call.
    /// </summary>
    public override IReadOnlyList<AnimationKeyframe> GetKeyframes() =>
        Keyframes.Select((keyframe, index) =>
            new AnimationKeyframe(
                index,
                keyframe.Time,
                keyframe.Value!,
                keyframe.Easing)).ToArray();

    public override void RemoveKeyframe(int index) => Keyframes.RemoveAt(index);

    public override void ReplaceKeyframes(IEnumerable<AnimationKeyframe> keys)
    {
        // Keys are collected into a new list that is assigned only after every check passes, so
        // any throw leaves the current keys in place.
        var replacement = new List<Keyframe<T>>();
        foreach (AnimationKeyframe entry in keys)
        {
            if (!float.IsFinite(entry.Time) || entry.Time < 0 ||
                !Enum.IsDefined(entry.Easing))
            {
                throw new ArgumentException(
                    "Key times and easing must be valid.",
                    nameof(keys));
            }
            if (entry.Value is not T value ||
                !AnimationProperties.IsFiniteValue(value))
            {
                throw new ArgumentException(
                    "A key value does not match this channel.",
                    nameof(keys));
            }
            replacement.Add(new Keyframe<T>
            {
                Time = entry.Time,
                Value = value,
                Easing = entry.Easing
            });
        }

        // Once the list is sorted, comparing neighbours is enough to find collisions. For example,
        // keys at 1.0 and 1.0005 are 0.0005 apart, so the whole replacement is rejected.
        replacement.Sort((a, b) => a.Time.CompareTo(b.Time));
        for (int i = 1; i < replacement.Count; i++)
        {
            if (Math.Abs(replacement[i].Time - replacement[i - 1].Time)
                < 0.001f)
            {
                throw new ArgumentException(
                    "Another key already occupies a destination time.",
                    nameof(keys));
            }
        }

        Keyframes = replacement;
    }

    public override void UpdateKeyframe(
        int index, float time, object value, EasingType easing)
    {
        if (!float.IsFinite(time) || time < 0 || !Enum.IsDefined(easing))
        {
            throw new ArgumentOutOfRangeException(nameof(time));
        }
        if (value is not T typedValue || !AnimationProperties.IsFiniteValue(typedValue))
        {
            throw new ArgumentException(
                "The key value does not match this channel.",
                nameof(value));
        }

        Keyframe<T> keyframe = Keyframes[index];
        // The edited key is left out of this check, so it may move slightly within its own slot.
        // Moving it to 3.0005 still fails if another key sits at 3.0.
        if (Keyframes.Where((_, i) => i != index)
            .Any(k => Math.Abs(k.Time - time) < 0.001f))
        {
            throw new ArgumentException(
                "Another key already occupies that time.", nameof(time));
        }
        keyframe.Time = time;
        keyframe.Value = typedValue;
        keyframe.Easing = easing;
        // Apply's forward scan needs ascending times, so the list is re-sorted; the edited key's
        // index may change.
        Keyframes.Sort((a, b) => a.Time.CompareTo(b.Time));
    }

    public override AnimationTrack Clone()
    {
        return new AnimationTrack<T>
        {
            TargetNodeId = this.TargetNodeId,
            TargetProperty = this.TargetProperty,
            Keyframes = Keyframes.Select(k => new Keyframe<T>
            {
                Time = k.Time, Value = k.Value, Easing = k.Easing
            }).ToList()
        };
    }

    public override void Apply(float time, PhantomCanvas.Core.Nodes.SdfNode node)
    {
        if (Keyframes.Count == 0) return;

        Keyframe<T>? prev = null;
        Keyframe<T>? next = null;

        // Finds the first key strictly later than time. A key exactly at time becomes prev, so
        // with keys at 0, 2 and 4, time 2 interpolates from 2 toward 4 with t = 0.
        for (int i = 0; i < Keyframes.Count; i++)
        {
            if (Keyframes[i].Time > time)
            {
                next = Keyframes[i];
                if (i > 0) prev = Keyframes[i - 1];
                break;
            }
        }

        if (next == null)
        {
            // Past the last keyframe
            SetValue(node, Keyframes.Last().Value);
            return;
        }

        if (prev == null)
        {
            // Before the first keyframe
            SetValue(node, next.Value);
            return;
        }

        // Because prev.Time <= time < next.Time, the divisor is positive and t lies in [0, 1). For
        // example, prev at 1, next at 3 and time 2 give t = 0.5. The earlier key's easing then
        // shapes the segment.
        float t = (time - prev.Time) / (next.Time - prev.Time);
        t = ApplyEasing(t, prev.Easing);

        T interpolatedValue = Interpolate(prev.Value, next.Value, t);
        SetValue(node, interpolatedValue);
    }

    private float ApplyEasing(float t, EasingType easing)
    {
        switch (easing)
        {
            case EasingType.EaseInQuad: return t * t;
            case EasingType.EaseOutQuad: return t * (2 - t);
            case EasingType.EaseInOutQuad: return t < 0.5f ? 2 * t * t : -1 + (4 - 2 * t) * t;
            // Holds the earlier key's value until the scan reaches the next key's time.
            case EasingType.Hold: return 0f;
            default: return t;
        }
    }

    private void SetValue(PhantomCanvas.Core.Nodes.SdfNode node, T value)
    {
        // Nothing is written when the lookup yields no AnimationProperty<T> or the property does
        // not apply to this node.
        if (AnimationProperties.Find(TargetProperty)
                is AnimationProperty<T> property && property.Supports(node))
        {
            property.WriteValue(node, value);
        }
    }

    /// <summary>
    /// The value a fraction <paramref name="t"/> of the way from <paramref name="a"/> to
    /// <paramref name="b"/>: numbers and vectors linearly, colours per channel, anything else in a step.
    /// </summary>
    private static T Interpolate(T a, T b, float t) => (a, b) switch
    {
        (float x, float y) => (T)(object)(x + (y - x) * t),
        (Vec2 x, Vec2 y) => (T)(object)(x + (y - x) * t),
        (ColorRgba x, ColorRgba y) => (T)(object)new ColorRgba(
            Channel(x.R, y.R, t), Channel(x.G, y.G, t), Channel(x.B, y.B, t), Channel(x.A, y.A, t)),
        _ => t < 1f ? a : b,
    };

    /// <summary>
    /// Adding 0.5 before the cast rounds to nearest. For example, 0 to 255 at t = 0.5 gives 128.0,
    /// stored as 128.
    /// </summary>
    private static byte Channel(byte from, byte to, float t) =>
        (byte)Math.Clamp(from + (to - from) * t + 0.5f, 0f, 255f);
}

public class Timeline
{
    public float CurrentTime { get; set; }
    public float Duration { get; set; } = 10f;
    public bool Loop { get; set; } = true;
    public bool IsPlaying { get; set; }
    public bool IsPreviewing { get; set; }
    public List<AnimationTrack> Tracks { get; set; } = new();
}
