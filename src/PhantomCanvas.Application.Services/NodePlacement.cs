using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Places a new node into a layer, or into the isolated group when one is
/// given, converting its world-space position, rotation and scale into the
/// frame of the container it is added to (see <see cref="GroupNode"/>).
/// </summary>
public static class NodePlacement
{
    public static void Place(Document document, Layer layer, Guid? isolatedGroupId, SdfNode node)
    {
        var targetLayer = layer;
        var container = layer.Nodes;
        var frame = Frame2D.Of(layer);

        if (isolatedGroupId is { } groupId)
        {
            var found = SceneCoordinates.Locate(document, groupId);
            if (found?.Container.FirstOrDefault(n => n.Id == groupId) is GroupNode group)
            {
                targetLayer = found.Layer;
                container = group.Children;
                frame = found.ParentFrame.Enter(group);
            }
        }

        var position = frame.InverseApply(node.Position);
        var scale = node.Scale / frame.Scale;
        if (!float.IsFinite(scale) || scale <= 0f) throw new InvalidOperationException("The new object would have an invalid scale in this group.");
        node.Position = position;
        node.Rotation -= frame.Rotation;
        node.Scale = scale;
        node.LayerId = targetLayer.Id;
        if (node is GroupNode placedGroup)
            foreach (var descendant in placedGroup.Descendants())
                descendant.LayerId = targetLayer.Id;

        container.Add(node);
        targetLayer.Touch();
        document.TouchGeometry();
        document.IsDirty = true;
    }
}
