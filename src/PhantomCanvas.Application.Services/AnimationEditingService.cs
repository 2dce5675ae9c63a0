/*
 * Edits the keyframes on a document's timeline: it copies, retimes, pastes, captures, updates and
 * deletes keys and tracks, and turns key values into text and back. Each edit first checks that
 * the track and the selected keys still belong to the document. Where needed, it also checks that
 * the track's binding to its node and property is valid. Only then does it write through
 * ReplaceKeyframes, UpdateKeyframe or RemoveKeyframe, and it finishes with Changed. Destination
 * times pass through CheckedTime against the timeline duration. Capture runs CaptureTargets, then
 * ValidateCaptureBinding, then CapturePlans, which checks every target before writing to any
 * document track.
 */
using System.Globalization;
using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

public static class AnimationEditingService
{
    /// <summary>
    /// The clipboard receives the selection sorted by time, after it has been confirmed current on
    /// this track.
    /// </summary>
    public static AnimationKeyClipboard CopyKeyframes(Document document,
        AnimationTrack track, IEnumerable<AnimationKeyframe> selection) =>
        new(track, EnsureCurrentSelection(document, track, selection));

    public static AnimationKeyEditResult RetimeKeyframes(Document document, AnimationTrack track,
        IEnumerable<AnimationKeyframe> selection, float offset, float scale = 1f,
        bool duplicate = false)
    {
        var selected = EnsureCurrentSelection(document, track, selection);
        var problem = GetBindingProblem(document, track);
        if (problem is not null)
        {
            throw new InvalidOperationException(problem);
        }
        if (!float.IsFinite(offset) || !float.IsFinite(scale) || scale <= 0f)
        {
            throw new ArgumentOutOfRangeException(nameof(scale),
                "Offset must be finite and stretch must be greater than zero.");
        }
        // EnsureCurrentSelection sorts by time, so the origin is the earliest selected key and
        // stretching pivots around it. For example, keys at 2 and 4 with scale 2 and offset 1
        // become 2+0*2+1=3 and 2+2*2+1=7. The arithmetic is done in double and narrowed only after
        // CheckedTime.
        var origin = selected[0].Time;
        var edited = selected.Select(k => k with
        {
            Time = CheckedTime(document, origin + ((double)k.Time - origin) * scale + offset)
        }).ToArray();
        // Originals are matched by Index. With duplicate set they are kept, so the retimed copies
        // are added next to them instead of replacing them.
        var indices = selected.Select(k => k.Index).ToHashSet();
        var keys = track.GetKeyframes().Where(k => duplicate || !indices.Contains(k.Index))
            .Concat(edited);
        track.ReplaceKeyframes(keys);
        Changed(document);
        return new AnimationKeyEditResult(track,
            Array.AsReadOnly(edited.Select(k => k.Time).ToArray()));
    }

    /// <summary>
    /// The clipboard's property id and value type must match the requested channel exactly, and
    /// that property must support the target node.
    /// </summary>
    public static AnimationKeyEditResult PasteKeyframes(Document document, Guid nodeId,
        string propertyId, AnimationKeyClipboard clipboard, float time)
    {
        var property = AnimationProperties.Find(propertyId);
        var node = document.FindNode(nodeId);
        if (property is null || node is null || !property.Supports(node) ||
            propertyId != clipboard.PropertyId || property.ValueType != clipboard.ValueType)
        {
            throw new InvalidOperationException(
                "Paste requires a matching channel on an available object.");
        }
        // Duplicate tracks for one node and property are refused here, because SingleOrDefault
        // below would otherwise throw.
        var matches = document.Timeline.Tracks.Where(t => t.TargetNodeId == nodeId &&
                t.TargetProperty == propertyId).ToArray();
        if (matches.Length > 1)
        {
            throw new InvalidOperationException(
                "This object has duplicate channels. Remove the duplicate before pasting.");
        }
        var track = matches.SingleOrDefault();
        if (track is not null && track.ValueType != clipboard.ValueType)
        {
            throw new InvalidOperationException(
                "The target channel has a different saved value type.");
        }
        // This is recorded before ??= replaces null, so the code can tell whether the track still
        // has to be added to the timeline.
        var created = track is null;
        track ??= CreateTrack(clipboard.ValueType, nodeId, propertyId);
        // Each clipboard key's time is shifted by the paste time, so a key at 0.5 pasted at 2
        // lands at 2.5. Pasted keys are appended, and existing keys at the same times are not
        // removed.
        var pasted = clipboard.Keys.Select(k =>
                k with { Time = CheckedTime(document, (double)k.Time + time) }).ToArray();
        track.ReplaceKeyframes(track.GetKeyframes().Concat(pasted));
        // A new track is added only after every pasted time has passed CheckedTime, so a failed
        // paste does not leave an empty track in the timeline.
        if (created)
        {
            document.Timeline.Tracks.Add(track);
        }
        Changed(document);
        return new AnimationKeyEditResult(track,
            Array.AsReadOnly(pasted.Select(k => k.Time).ToArray()));
    }

    /// <summary>
    /// The bounds are inclusive, so 0 and Duration are both accepted. A zero, negative or
    /// non-finite duration rejects every time. Taking a double lets sums computed in double be
    /// range-checked before they are narrowed to float.
    /// </summary>
    private static float CheckedTime(Document document, double time)
    {
        if (!float.IsFinite(document.Timeline.Duration) ||
            document.Timeline.Duration <= 0f || !double.IsFinite(time) ||
            time < 0d || time > document.Timeline.Duration)
        {
            throw new ArgumentOutOfRangeException(nameof(time),
                "Every destination key must be between zero and the timeline duration.");
        }
        return (float)time;
    }

    /// <summary>
    /// Only float, Vec2 and ColorRgba channels can be created. Any other value type throws.
    /// </summary>
    private static AnimationTrack CreateTrack(Type valueType, Guid nodeId, string propertyId) =>
        valueType == typeof(float) ? new AnimationTrack<float>
            { TargetNodeId = nodeId, TargetProperty = propertyId } :
        valueType == typeof(Vec2) ? new AnimationTrack<Vec2>
            { TargetNodeId = nodeId, TargetProperty = propertyId } :
        valueType == typeof(ColorRgba) ? new AnimationTrack<ColorRgba>
            { TargetNodeId = nodeId, TargetProperty = propertyId } :
        throw new ArgumentException("Unsupported clipboard value type.", nameof(valueType));

    /// <summary>
    /// Runs the same property, target and binding checks as CaptureChannel without writing
    /// anything. It returns null when they pass, or otherwise the message of the first
    /// ArgumentException or InvalidOperationException. It does not check the capture time or
    /// whether the value is finite.
    /// </summary>
    public static string? GetChannelCaptureProblem(Document document,
        IEnumerable<Guid> nodeIds, string propertyId)
    {
        try
        {
            var property = AnimationProperties.Find(propertyId) ??
                throw new ArgumentException("Choose an available animation channel.");
            foreach (var node in CaptureTargets(document, nodeIds))
            {
                ValidateCaptureBinding(document, node, property);
            }
            return null;
        }
        catch (Exception ex) when (ex is ArgumentException or InvalidOperationException)
        {
            return ex.Message;
        }
    }

    /// <summary>
    /// With preview set, values are read from the animation evaluated at the given time instead of
    /// from the document's base state.
    /// </summary>
    public static IReadOnlyList<AnimationKeyEditResult> CaptureChannel(Document document,
        IEnumerable<Guid> nodeIds, string propertyId, float time, bool preview = false)
    {
        var property = AnimationProperties.Find(propertyId) ??
            throw new ArgumentException("Choose an available animation channel.", nameof(propertyId));
        var nodes = CaptureTargets(document, nodeIds);
        return CapturePlans(document, nodes.Select(n => (n, property)), time, preview);
    }

    /// <summary>
    /// For each node, captures every property marked for default capture. If a valid existing
    /// track's property overlaps a default, the key is captured into that existing channel instead,
    /// so ValidateCaptureBinding does not reject the capture for overlap.
    /// </summary>
    public static IReadOnlyList<AnimationKeyEditResult> CaptureDefaultChannels(Document document,
        IEnumerable<Guid> nodeIds, float time)
    {
        var candidates = new List<(SdfNode, AnimationProperty)>();
        foreach (var node in CaptureTargets(document, nodeIds))
        {
            var existingProperties = document.Timeline.Tracks
                .Where(t => t.TargetNodeId == node.Id &&
                    GetBindingProblem(document, t) is null)
                .Select(t => AnimationProperties.Find(t.TargetProperty))
                .Distinct()
                .ToArray();
            foreach (var property in AnimationProperties.ForNode(node)
                         .Where(p => AnimationProperties.CaptureByDefault(p, node)))
            {
                var overlaps = existingProperties.Where(p => p.Id != property.Id &&
                    AnimationProperties.Overlaps(p, property, node)).ToArray();
                if (overlaps.Length == 0)
                {
                    candidates.Add((node, property));
                    continue;
                }
                candidates.AddRange(
                    overlaps.Select(p => (node, p)));
            }
        }
        // Several defaults can overlap the same existing channel, and Distinct keeps a single
        // capture per node and property pair.
        return CapturePlans(document, candidates.Distinct(), time, preview: false);
    }

    /// <summary>
    /// Duplicate ids are removed first. An empty selection, a missing node, a locked node or a
    /// locked layer throws. A node whose layer is not found counts as unlocked.
    /// </summary>
    private static SdfNode[] CaptureTargets(Document document, IEnumerable<Guid> nodeIds)
    {
        var ids = nodeIds.Distinct().ToArray();
        if (ids.Length == 0)
        {
            throw new ArgumentException(
                "Select artwork in Edit base to capture a channel.", nameof(nodeIds));
        }
        var nodes = ids.Select(id => document.FindNode(id) ??
            throw new InvalidOperationException(
                "A selected animation target no longer exists.")).ToArray();
        if (nodes.Any(n => n.Locked || (document.FindLayer(n.LayerId)?.Locked ?? false)))
        {
            throw new InvalidOperationException(
                "Unlock the selected artwork and its layers before capturing keys.");
        }
        return nodes;
    }

    /// <summary>
    /// Throws rather than returning a message, so one failing target aborts the whole capture.
    /// </summary>
    private static void ValidateCaptureBinding(Document document, SdfNode node,
        AnimationProperty property)
    {
        if (!property.Supports(node))
        {
            throw new ArgumentException(
                property.DisplayName + " does not apply to every selected shape.");
        }
        var matches = document.Timeline.Tracks.Where(t =>
            t.TargetNodeId == node.Id && t.TargetProperty == property.Id).ToArray();
        if (matches.Length > 1)
        {
            throw new InvalidOperationException(
                "This object has duplicate channels. Remove the duplicate before capturing.");
        }
        if (matches.Any(t => t.ValueType != property.ValueType))
        {
            throw new InvalidOperationException(
                "The saved channel has a different value type. Its keys have been preserved.");
        }
        // Only siblings with no binding problem are checked. GetBindingProblem returns null only
        // when Find succeeded, which is why the lookup below can use the null-forgiving operator.
        foreach (var sibling in document.Timeline.Tracks.Where(t =>
                     t.TargetNodeId == node.Id && t.TargetProperty != property.Id &&
                     GetBindingProblem(document, t) is null))
        {
            var other = AnimationProperties.Find(sibling.TargetProperty)!;
            if (AnimationProperties.Overlaps(property, other, node))
            {
                throw new InvalidOperationException(
                    $"{property.DisplayName} overlaps the existing {other.DisplayName} " +
                    $"channel on '{node.Name}'. Use that channel or remove it first.");
            }
        }
    }

    private static IReadOnlyList<AnimationKeyEditResult> CapturePlans(Document document,
        IEnumerable<(SdfNode Node, AnimationProperty Property)> candidates, float time,
        bool preview)
    {
        // The time is checked before anything else, so an out-of-range time fails before any
        // binding validation or value read.
        CheckedTime(document, time);
        var targets = candidates.ToArray();
        foreach (var (node, property) in targets)
        {
            ValidateCaptureBinding(document, node, property);
        }
        var source = preview ? new AnimationService().Evaluate(document, time) : document;
        var plans = new List<(AnimationTrack? Current, AnimationTrack Desired)>();
        foreach (var (node, property) in targets)
        {
            // ValidateCaptureBinding has already rejected duplicates, so SingleOrDefault finds at
            // most one track here.
            var current = document.Timeline.Tracks.SingleOrDefault(t =>
                t.TargetNodeId == node.Id && t.TargetProperty == property.Id);
            var desired = current?.Clone() ??
                CreateTrack(property.ValueType, node.Id, property.Id);
            var value = property.Read(source.FindNode(node.Id)!);
            if (!AnimationProperties.IsFiniteValue(value))
            {
                throw new ArgumentException("The captured value must be finite.");
            }
            var keyframes = desired.GetKeyframes();
            // Keys within 0.001 of the capture time count as occupying it. For example, with a
            // capture at 1.0, a key at 1.0005 is replaced, while a key at 1.002 is kept.
            var near = keyframes.Where(k => MathF.Abs(k.Time - time) < 0.001f).ToArray();
            if (near.Length > 1)
            {
                throw new InvalidOperationException(
                    "Multiple existing keys occupy the capture time. Resolve them in the key editor first.");
            }
            var existing = near.SingleOrDefault();
            // The captured key keeps the easing of the key it replaces, or uses Hold when there
            // was none.
            var captured = new AnimationKeyframe(0, time, value, existing?.Easing ??
                EasingType.Hold);
            desired.ReplaceKeyframes(keyframes
                .Where(k => MathF.Abs(k.Time - time) >= 0.001f).Append(captured));
            plans.Add((current, desired));
        }
        var results = new List<AnimationKeyEditResult>();
        foreach (var (current, desired) in plans)
        {
            // A new track is added as it was built. An existing track instead receives the key
            // list that was computed for it in the first pass.
            var track = current ?? desired;
            if (current is null)
            {
                document.Timeline.Tracks.Add(track);
            }
            else
            {
                track.ReplaceKeyframes(desired.GetKeyframes());
            }
            // Each result reports the single capture time for its track.
            results.Add(new AnimationKeyEditResult(track, Array.AsReadOnly([time])));
        }
        // An empty candidate list leaves the document unmarked.
        if (plans.Count > 0)
        {
            Changed(document);
        }
        return results.AsReadOnly();
    }

    /// <summary>
    /// The checks run in this order: the property exists, the value types match, the node exists,
    /// the property supports the node. The first one that fails supplies the message. Callers use
    /// null to mean the track can be edited and evaluated.
    /// </summary>
    public static string? GetBindingProblem(Document document, AnimationTrack track)
    {
        var property = AnimationProperties.Find(track.TargetProperty);
        if (property is null)
        {
            return "Unavailable channel: " + track.TargetProperty +
                ". Keys are preserved but not evaluated.";
        }
        if (property.ValueType != track.ValueType)
        {
            return "The saved value type does not match this channel. " +
                "Keys are preserved but not evaluated.";
        }
        var node = document.FindNode(track.TargetNodeId);
        if (node is null)
        {
            return "The target object is missing. Keys are preserved but not evaluated.";
        }
        if (!property.Supports(node))
        {
            return "This channel does not apply to the target shape. " +
                "Keys are preserved but not evaluated.";
        }
        return null;
    }

    /// <summary>
    /// The key must still be in the track and the binding must be valid. The new time must be
    /// finite and lie within zero to the duration.
    /// </summary>
    public static void UpdateKeyframe(Document document, AnimationTrack track,
        AnimationKeyframe original, float time, object value, EasingType easing)
    {
        EnsureCurrentKey(document, track, original);
        var problem = GetBindingProblem(document, track);
        if (problem is not null)
        {
            throw new InvalidOperationException(problem);
        }
        if (!float.IsFinite(time) || time < 0f || time > document.Timeline.Duration)
        {
            throw new ArgumentOutOfRangeException(nameof(time),
                "Key time must be between zero and the timeline duration.");
        }
        track.UpdateKeyframe(original.Index, time, value, easing);
        Changed(document);
    }

    public static void DeleteKeyframe(Document document, AnimationTrack track,
        AnimationKeyframe original) =>
        DeleteKeyframes(document, track, [original]);

    public static void DeleteKeyframes(Document document, AnimationTrack track,
        IEnumerable<AnimationKeyframe> selection)
    {
        var selected = EnsureCurrentSelection(document, track, selection);
        // Keys are removed from the highest Index down. If removal shifts later keys, this keeps
        // the remaining selected indices pointing at the same keys.
        foreach (var key in selected.OrderByDescending(k => k.Index))
        {
            track.RemoveKeyframe(key.Index);
        }
        // A track left with no keys is dropped from the timeline.
        if (track.GetKeyframes().Count == 0)
        {
            document.Timeline.Tracks.Remove(track);
        }
        Changed(document);
    }

    public static void DeleteTrack(Document document, AnimationTrack track)
    {
        // Remove returns false when the track is no longer in the timeline, and that is reported
        // as a stale selection.
        if (!document.Timeline.Tracks.Remove(track))
        {
            throw new InvalidOperationException(
                "The selected channel is no longer current.");
        }
        Changed(document);
    }

    /// <summary>
    /// AnimationKeyframe supports with, so Contains compares keys by value, including Index, Time,
    /// value and Easing. Any edit since the key was selected makes it stale.
    /// </summary>
    private static void EnsureCurrentKey(Document document, AnimationTrack track,
        AnimationKeyframe key)
    {
        if (!document.Timeline.Tracks.Contains(track) ||
            !track.GetKeyframes().Contains(key))
        {
            throw new InvalidOperationException(
                "The selected key is no longer current. Select it again.");
        }
    }

    private static AnimationKeyframe[] EnsureCurrentSelection(Document document,
        AnimationTrack track, IEnumerable<AnimationKeyframe> selection)
    {
        // Callers depend on this ordering by time. RetimeKeyframes takes element 0 as the earliest
        // key.
        var selected = selection.Distinct().OrderBy(k => k.Time).ToArray();
        if (selected.Length == 0)
        {
            throw new ArgumentException("Select at least one key.", nameof(selection));
        }
        if (!document.Timeline.Tracks.Contains(track))
        {
            throw new InvalidOperationException(
                "The selected channel is no longer current.");
        }
        var current = track.GetKeyframes().ToHashSet();
        if (selected.Any(k => !current.Contains(k)))
        {
            throw new InvalidOperationException(
                "The selected keys are no longer current. Select them again.");
        }
        return selected;
    }

    /// <summary>
    /// Every successful edit ends here, marking the document dirty and touching its geometry.
    /// </summary>
    private static void Changed(Document document)
    {
        document.IsDirty = true;
        document.TouchGeometry();
    }

    /// <summary>
    /// Floats use the round-trip "R" format with the invariant culture. Colors become eight hex
    /// digits in R, G, B, A order, so (255,128,0,255) gives #FF8000FF, which TryParseValue reads
    /// back.
    /// </summary>
    public static string FormatValue(object value) => value switch
    {
        float f => f.ToString("R", CultureInfo.InvariantCulture),
        Vec2 v => v.X.ToString("R", CultureInfo.InvariantCulture) + ", " +
            v.Y.ToString("R", CultureInfo.InvariantCulture),
        ColorRgba c => $"#{c.R:X2}{c.G:X2}{c.B:X2}{c.A:X2}",
        _ => throw new ArgumentException("Unsupported animation value.", nameof(value))
    };

    public static bool TryParseValue(Type type, string text, out object value)
    {
        // On failure the out value is left as 0f.
        value = 0f;
        if (type == typeof(float) && TryParseTime(text, out var f))
        {
            value = f;
            return true;
        }
        // Exactly one comma is required. Whitespace around each number is accepted, so "1, 2"
        // parses.
        if (type == typeof(Vec2) && text.Split(',') is [var x, var y] &&
            TryParseTime(x, out var vx) && TryParseTime(y, out var vy))
        {
            value = new Vec2(vx, vy);
            return true;
        }
        if (type == typeof(ColorRgba))
        {
            // Accepts six or eight hex digits, with or without a leading #.
            var hex = text.Trim().TrimStart('#');
            if ((hex.Length == 6 || hex.Length == 8) &&
                uint.TryParse(hex, NumberStyles.AllowHexSpecifier,
                    CultureInfo.InvariantCulture, out var rgba))
            {
                if (hex.Length == 6)
                {
                    // Six digits get an opaque alpha. For example, FF8000 shifts to FF800000 and
                    // becomes FF8000FF after the OR, then unpacks to R=FF, G=80, B=00, A=FF.
                    rgba = (rgba << 8) | 0xff;
                }
                value = new ColorRgba((byte)(rgba >> 24), (byte)(rgba >> 16),
                    (byte)(rgba >> 8), (byte)rgba);
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Parses with the invariant culture and also rejects values that are infinite or not a number.
    /// </summary>
    public static bool TryParseTime(string text, out float value) =>
        float.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture,
            out value) && float.IsFinite(value);
}
