/*
 * Groups sibling nodes under a new GroupNode, dissolves groups back into their container, and
 * answers two read-only queries: a hit test inside one group and a search for a node's top-level
 * owner. Group and Ungroup both resolve the target through SceneCoordinates.Locate, which gives
 * the layer, the containing list and the ancestor groups. They run every lock, depth and range
 * check before changing anything. Then they splice the container, touch the layer and the document
 * geometry, replace the selection and set IsDirty. Ungroup converts child values and their
 * keyframes with ToParent and ConvertKeys.
 */
using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Creates and dissolves groups. A group takes the members' place in their
/// container and layer, and its children keep their positions in the group's
/// local frame. Ungrouping converts children and their animation keys back to
/// the parent frame.
/// </summary>
public static class GroupingService
{
    /// <summary>Groups siblings that share one layer and parent container.</summary>
    public static GroupNode Group(Document document, IReadOnlyCollection<Guid> nodeIds)
    {
        // An empty selection is rejected here so that First() below always has an id to locate.
        if (nodeIds.Count == 0) throw new InvalidOperationException("Select at least one object to group.");

        // Only the first id is located, and its layer and container are taken as the ones every
        // selected node must share.
        var found = SceneCoordinates.Locate(document, nodeIds.First())
            ?? throw new InvalidOperationException("The selected objects no longer exist.");
        var layer = found.Layer;
        var container = found.Container;
        // Members come out in container order, not in the order of nodeIds.
        var members = container.Where(n => nodeIds.Contains(n.Id)).ToList();

        // A missing id, an id in another container or a duplicate id in nodeIds leaves fewer
        // members than ids, so the count differs.
        if (members.Count != nodeIds.Count) throw new InvalidOperationException("Group objects that share one layer and parent group.");
        if (layer.Locked || found.Ancestors.Any(g => g.Locked) || members.Any(n => n.Locked)) throw new InvalidOperationException("Unlock the layer and objects before grouping.");
        // The new depth is the ancestor count, plus one for the new group, plus the deepest
        // NestingDepth among grouped groups. For example, 2 ancestors and a member group of depth
        // 3 give 6.
        if (found.Ancestors.Count + 1 + members.OfType<GroupNode>().Select(g => g.NestingDepth).DefaultIfEmpty(0).Max() > GroupNode.MaxNestingDepth)
            throw new InvalidOperationException($"Groups can be nested at most {GroupNode.MaxNestingDepth} levels deep.");

        // The first member in container order supplies the new group's blend mode, smoothing and
        // carve offset.
        var style = members[0];
        var group = new GroupNode { Name = NextGroupName(document), BlendMode = style.BlendMode, Smoothing = style.Smoothing, CarveOffset = style.CarveOffset };
        // Every member sits at or before the last one, so removing them shifts it down by count -
        // 1. Members at 1, 4 and 6 give 6 - 2 = 4, which is the last member's slot after removal.
        var insertAt = container.IndexOf(members[^1]) - (members.Count - 1);
        container.RemoveAll(members.Contains);
        group.Children.AddRange(members);
        group.LayerId = layer.Id;
        // Nested descendants are retagged too, because grouped groups may carry their own
        // children.
        foreach (var descendant in group.Descendants()) descendant.LayerId = layer.Id;
        container.Insert(insertAt, group);
        layer.Touch();
        document.TouchGeometry();
        document.ClearSelection();
        document.SelectNode(group.Id, additive: false);
        document.IsDirty = true;
        return group;
    }

    /// <summary>Dissolves a group, converting each child from the group frame back to the parent frame.</summary>
    public static IReadOnlyList<SdfNode> Ungroup(Document document, Guid groupId)
    {
        var found = SceneCoordinates.Locate(document, groupId) ?? throw new InvalidOperationException("Select a group to ungroup.");
        var layer = found.Layer;
        var group = found.Container.First(n => n.Id == groupId) as GroupNode ?? throw new InvalidOperationException("Select a group to ungroup.");
        if (layer.Locked || group.Locked || found.Ancestors.Any(g => g.Locked)) throw new InvalidOperationException("Unlock the layer and group before ungrouping.");
        // Tracks on the group itself are never converted, so they must be gone first.
        if (document.Timeline.Tracks.Any(t => t.TargetNodeId == group.Id)) throw new InvalidOperationException("Remove the group's animation channels before ungrouping.");
        if (!float.IsFinite(group.Scale) || group.Scale <= 0f) throw new InvalidOperationException("Ungroup requires a positive group scale.");

        var children = group.Children.ToList();
        var childIds = children.Select(c => c.Id).ToHashSet();
        var childTracks = document.Timeline.Tracks.Where(t => childIds.Contains(t.TargetNodeId)).ToList();
        // All new values are computed and checked before any node is changed, so a failed range
        // check leaves the scene untouched.
        var resolved = children.Select(c =>
        {
            var p = ToParent(group, c.Position);
            // Rotations add and scale multiplies, and smoothing and carve offset are scaled
            // together with size.
            return (Node: c, Position: p, Rotation: c.Rotation + group.Rotation, Scale: c.Scale * group.Scale,
                Smoothing: c.Smoothing * group.Scale, CarveOffset: c.CarveOffset * group.Scale);
        }).ToList();
        // Keys is null for tracks whose property ConvertKeys does not handle. Those tracks are
        // left as they are.
        var keys = childTracks.Select(t => (Track: t, Keys: ConvertKeys(t, group))).ToList();
        if (resolved.Any(p => !AnimationProperties.IsFiniteValue(p.Position) || !float.IsFinite(p.Rotation) || !float.IsFinite(p.Scale)
            || !float.IsFinite(p.Smoothing) || !float.IsFinite(p.CarveOffset))
            || keys.Any(k => k.Keys is not null && k.Keys.Any(key => !IsFinite(key.Value))))
            throw new InvalidOperationException("Ungrouping would move objects outside the supported coordinate range.");
        foreach (var (node, position, rotation, scale, smoothing, carve) in resolved) { node.Position = position; node.Rotation = rotation; node.Scale = scale; node.Smoothing = smoothing; node.CarveOffset = carve; }
        // This runs after the loop above, so the group's own blend mode, smoothing and carve
        // offset replace the scaled values on the first child.
        if (children.Count > 0) { children[0].BlendMode = group.BlendMode; children[0].Smoothing = group.Smoothing; children[0].CarveOffset = group.CarveOffset; }
        foreach (var (track, list) in keys)
        {
            if (list is not null) track.ReplaceKeyframes(list);
        }
        // Children take the group's index in their original order.
        var index = found.Container.IndexOf(group);
        found.Container.RemoveAt(index);
        found.Container.InsertRange(index, children);
        layer.Touch();
        document.TouchGeometry();
        document.ClearSelection();
        foreach (var child in children) document.SelectNode(child.Id, additive: true);
        document.IsDirty = true;
        return children;
    }

    /// <summary>Hit test limited to the children of one group — used for group isolation.</summary>
    public static SdfNode? HitTestInGroup(Document document, Guid groupId, Vec2 worldPoint)
    {
        var found = SceneCoordinates.Locate(document, groupId);
        if (found?.Container.FirstOrDefault(n => n.Id == groupId) is not GroupNode group) return null;
        if (!found.Layer.Visible || found.Layer.Locked) return null;

        // The world point is mapped into the group's local frame, where the children's SDFs are
        // defined.
        var frame = found.ParentFrame.Enter(group);
        var local = frame.InverseApply(worldPoint);
        SdfNode? best = null;
        var bestSdf = float.MaxValue;
        foreach (var child in group.Children)
        {
            if (!child.Visible || child.Locked) continue;
            var sdf = child.EvaluateSdf(local);
            if (sdf < bestSdf) { bestSdf = sdf; best = child; }
        }
        // The child with the smallest distance wins, and it counts only if the point is inside it
        // or on its edge (sdf <= 0). With no eligible child, bestSdf stays at float.MaxValue and
        // the result is null.
        return bestSdf <= 0 ? best : null;
    }

    /// <summary>Returns the top-level node that is or contains <paramref name="nodeId"/>.</summary>
    public static SdfNode? FindTopLevel(Document document, Guid nodeId)
    {
        // Only top-level nodes of each layer are returned. The first match in layer and node order
        // wins.
        foreach (var layer in document.Layers)
        foreach (var n in layer.Nodes)
        {
            if (n.Id == nodeId) return n;
            if (n is GroupNode g && g.Descendants().Any(d => d.Id == nodeId)) return n;
        }
        return null;
    }

    private static Vec2 ToParent(GroupNode g, Vec2 local)
    {
        // The trig is done in double and narrowed to float at the end. For example, a child at (1,
        // 0) in a group at (10, 0) with rotation 90 and scale 2 maps to (10, 2).
        var rad = g.Rotation * Math.PI / 180.0;
        var c = Math.Cos(rad); var s = Math.Sin(rad);
        var sx = (double)local.X * g.Scale; var sy = (double)local.Y * g.Scale;
        return new Vec2((float)(g.Position.X + sx * c - sy * s), (float)(g.Position.Y + sx * s + sy * c));
    }

    private static List<AnimationKeyframe>? ConvertKeys(AnimationTrack track, GroupNode g)
    {
        // A track is converted only when both the property name and the value type match.
        // Otherwise convert stays null.
        Func<object, object>? convert = track.TargetProperty switch
        {
            "Position" when track.ValueType == typeof(Vec2) => v => ToParent(g, (Vec2)v),
            "Rotation" when track.ValueType == typeof(float) => v => (float)v + g.Rotation,
            "Scale" or "Smoothing" or "CarveOffset" when track.ValueType == typeof(float) => v => (float)v * g.Scale,
            _ => null
        };
        // Each keyframe is copied with its converted value, and the track itself is replaced later
        // in Ungroup.
        return convert is null ? null : track.GetKeyframes().Select(k => k with { Value = convert(k.Value) }).ToList();
    }

    /// <summary>
    /// Value types other than float and Vec2 are treated as finite.
    /// </summary>
    private static bool IsFinite(object value) => value switch
    {
        float number => float.IsFinite(number),
        Vec2 point => float.IsFinite(point.X) && float.IsFinite(point.Y),
        _ => true
    };

    private static string NextGroupName(Document document)
    {
        // Names are collected from every layer, including nested nodes, and compared ordinally, so
        // matching is case-sensitive.
        var used = document.Layers.SelectMany(l => l.AllNodesDeep()).Select(n => n.Name)
            .ToHashSet(StringComparer.Ordinal);
        // The set of used names is finite, so the loop always reaches a free "Group n".
        for (var i = 1; ; i++)
        {
            var name = $"Group {i}";
            if (!used.Contains(name)) return name;
        }
    }
}
