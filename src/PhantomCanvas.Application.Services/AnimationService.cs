/*
 * Drives a document's timeline playback and edits its keyframe tracks, with document.Timeline as
 * the shared state. Update advances CurrentTime by a caller-supplied delta while IsPlaying is set,
 * either wrapping or stopping at Duration. Play, Pause, Stop and Seek set the playing and
 * previewing flags and the position. Evaluate applies the tracks to the copy it returns rather
 * than to the passed document. AddKeyframe checks the node, property descriptor and value, then
 * finds or creates the single track for that node and property pair and keeps its keys sorted by
 * time.
 */
using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>Cooperative wall-clock timeline transport and sparse animation editor.</summary>
public class AnimationService : IAnimationService
{
    public void Update(Document document, float deltaTime)
    {
        if (!document.Timeline.IsPlaying) return;
        // A NaN, infinite or negative delta is ignored, so time never runs backwards and never
        // becomes NaN.
        if (!float.IsFinite(deltaTime) || deltaTime < 0f) return;
        // A zero, negative or non-finite duration stops playback and rewinds, since the modulo
        // below would yield NaN for a zero duration.
        if (!float.IsFinite(document.Timeline.Duration) || document.Timeline.Duration <= 0f)
        {
            document.Timeline.IsPlaying = false;
            document.Timeline.CurrentTime = 0;
            document.Timeline.IsPreviewing = false;
            return;
        }

        document.Timeline.CurrentTime += deltaTime;
        // Only time strictly past Duration wraps or stops. Example: Duration 2, time 1.9, delta
        // 0.3 gives 2.2; looping gives about 0.2, otherwise time clamps to 2 and playback ends.
        if (document.Timeline.CurrentTime > document.Timeline.Duration)
        {
            if (document.Timeline.Loop) document.Timeline.CurrentTime %= document.Timeline.Duration;
            else { document.Timeline.CurrentTime = document.Timeline.Duration; document.Timeline.IsPlaying = false; }
        }
        // This is set even on the tick that stops at the end, so the last frame stays previewed.
        document.Timeline.IsPreviewing = true;
    }

    public void Play(Document document)
    {
        document.Timeline.IsPlaying = true;
        document.Timeline.IsPreviewing = true;
    }

    public void Pause(Document document)
    {
        document.Timeline.IsPlaying = false;
    }

    public void Stop(Document document)
    {
        document.Timeline.IsPlaying = false;
        document.Timeline.CurrentTime = 0;
        // Idle navigation evaluates the rest scene; restart never mutates authored values.
        document.Timeline.IsPreviewing = false;
    }

    public void Seek(Document document, float time)
    {
        // Bad input throws here instead of being ignored. A valid time is clamped; with Duration
        // 3, a seek to 5 lands on 3 and a seek to -1 lands on 0.
        if (!float.IsFinite(time) || !float.IsFinite(document.Timeline.Duration) || document.Timeline.Duration <= 0f)
            throw new ArgumentOutOfRangeException(nameof(time), "Timeline time and duration must be finite, with a positive duration.");
        document.Timeline.CurrentTime = Math.Clamp(time, 0f, document.Timeline.Duration);
        document.Timeline.IsPreviewing = true;
    }

    /// <summary>Evaluate into a disposable copy so export, inspection and navigation cannot dirty authored values.</summary>
    public Document Evaluate(Document document, float time)
    {
        if (!float.IsFinite(time) || !float.IsFinite(document.Timeline.Duration) || document.Timeline.Duration <= 0f)
            throw new ArgumentOutOfRangeException(nameof(time));
        Document evaluation = document.CreateEvaluationCopy();
        evaluation.Timeline.CurrentTime = Math.Clamp(time, 0f, document.Timeline.Duration);
        // Tracks are read from the copy, and any track whose target node is absent from the copy
        // is skipped.
        foreach (AnimationTrack track in evaluation.Timeline.Tracks)
        {
            SdfNode? node = evaluation.FindNode(track.TargetNodeId);
            if (node is not null) track.Apply(evaluation.Timeline.CurrentTime, node);
        }
        return evaluation;
    }

    public void AddKeyframe<T>(
        Document document,
        Guid nodeId,
        string property,
        float time,
        T value,
        EasingType easing = EasingType.Linear)
    {
        // An undefined easing value is rejected here too. Time must be non-negative but is not
        // checked against Duration, so keys may lie past the end.
        if (!float.IsFinite(time) || time < 0f || !Enum.IsDefined(easing))
            throw new ArgumentOutOfRangeException(nameof(time));
        SdfNode node = document.FindNode(nodeId)
            ?? throw new ArgumentException("The animation target no longer exists.", nameof(nodeId));
        // The property id must resolve to a descriptor of exactly this T, the descriptor must
        // accept this node, and the value must pass the finite check.
        if (AnimationProperties.Find(property) is not AnimationProperty<T> descriptor
            || !descriptor.Supports(node)
            || !AnimationProperties.IsFiniteValue(value))
            throw new ArgumentException("The property, value type or shape does not support this animation channel.", nameof(property));

        var track = document.Timeline.Tracks.FirstOrDefault(
            t => t.TargetNodeId == nodeId && t.TargetProperty == property);
        // An existing channel of another value type is never replaced; the call throws and leaves
        // the document unchanged.
        if (track is not null && track is not AnimationTrack<T>)
            throw new ArgumentException("This channel already has a different value type.", nameof(property));
        // This pattern both tests and binds; when no track exists yet, a new one is created and
        // appended to the timeline.
        if (track is not AnimationTrack<T> typed)
        {
            typed = new AnimationTrack<T> { TargetNodeId = nodeId, TargetProperty = property };
            document.Timeline.Tracks.Add(typed);
        }

        // A key within 0.001 of the new time is replaced. For example, adding a key at 1.0 removes
        // an existing key at 1.0005.
        typed.Keyframes.RemoveAll(k => Math.Abs(k.Time - time) < 0.001f);
        typed.Keyframes.Add(new Keyframe<T> { Time = time, Value = value, Easing = easing });
        typed.Keyframes.Sort((a, b) => a.Time.CompareTo(b.Time));
        document.IsDirty = true;
        document.TouchGeometry();
    }

    /// <summary>
    /// Forwards property.Id, so the string overload's checks apply unchanged.
    /// </summary>
    public void AddKeyframe<T>(
        Document document,
        Guid nodeId,
        AnimationProperty<T> property,
        float time,
        T value,
        EasingType easing = EasingType.Linear)
        => AddKeyframe(document, nodeId, property.Id, time, value, easing);

    public void CaptureKeyframes(Document document, IEnumerable<Guid> nodeIds, float time)
        => AnimationEditingService.CaptureDefaultChannels(document, nodeIds, time);
}
