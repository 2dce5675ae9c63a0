/*
 * Edits a Document's scene: creates documents, adds each shape kind to a layer, deletes and
 * duplicates the selection, moves nodes between layers, and applies property, move, rotate and
 * scale edits to nodes found by id. Every add method picks its layer the same way: the active
 * layer if it resolves, else the last layer, else a newly added "Layer 1". Delete and duplicate go
 * through SceneCoordinates.Locate, so they reach nodes held inside groups as well as top-level
 * ones. Rotate and scale share GetSelectionCenter as their default pivot.
 */
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Service for handling scene modification operations like adding, deleting, and duplicating nodes.
/// </summary>
public class DocumentService : IDocumentService
{
    public Document CreateDocument(string name = "Untitled")
    {
        return new Document { Name = name };
    }

    public void AddCircle(Document document, Vec2 position, float radius)
    {
        // The number is the count of nodes in every layer's Nodes list plus one, so with three
        // nodes across all layers the new one is named "Circle 4".
        var node = new CircleNode 
        { 
            Name = $"Circle {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position, 
            Radius = radius 
        };
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddEllipse(Document document, Vec2 position, Vec2 radii)
    {
        var node = new EllipseNode 
        { 
            Name = $"Ellipse {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            Radii = radii
        };
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddRectangle(Document document, Vec2 position, Vec2 size, float cornerRadius = 0)
    {
        var node = new RectNode 
        { 
            Name = $"Rectangle {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            Size = size,
            CornerRadius = cornerRadius
        };
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddCapsule(Document document, Vec2 position, Vec2 size)
    {
        var node = new CapsuleNode 
        { 
            Name = $"Capsule {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            Size = size
        };
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddAnnulus(Document document, Vec2 position, float outerRadius, float innerRadius)
    {
        var node = new AnnulusNode 
        { 
            Name = $"Annulus {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position, 
            OuterRadius = outerRadius,
            InnerRadius = innerRadius
        };
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddBezier(Document document, Vec2 position, Vec2 start, Vec2 control, Vec2 end, float thickness)
    {
        var node = new BezierNode 
        { 
            Name = $"Bezier {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            Thickness = thickness
        };
        // Points is emptied first so that it ends up holding exactly start, control and end, in
        // that order, whatever the new node held before.
        node.Points.Clear();
        node.Points.Add(start);
        node.Points.Add(control);
        node.Points.Add(end);
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddText(Document document, Vec2 position, string text, float fontSize = 50)
    {
        var node = new SdfTextNode 
        { 
            Name = $"Text {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            Text = text,
            FontSize = fontSize
        };
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddPolyNode(Document document, Vec2 position, List<Vec2> vertices)
    {
        var node = new PolyNode 
        { 
            Name = $"Shape {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            FillColor = ColorRgba.White,
            StrokeColor = ColorRgba.Black,
            StrokeEnabled = false
        };
        // The caller's vertices are copied into the node's own list, so later changes to the
        // passed list do not alter the node; fill is white and stroke is off.
        node.Vertices.AddRange(vertices);
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void AddPolyCurveNode(Document document, Vec2 position, List<Vec2> points)
    {
        var node = new PolyCurveNode 
        { 
            Name = $"PolyCurve {document.Layers.SelectMany(l => l.Nodes).Count() + 1}",
            Position = position,
            FillColor = ColorRgba.White,
            StrokeColor = ColorRgba.Black,
            StrokeEnabled = false
        };
        node.Points.AddRange(points);
        (document.FindLayer(document.ActiveLayerId ?? Guid.Empty) ?? document.Layers.LastOrDefault() ?? document.AddLayer("Layer 1")).AddNode(node);
        document.IsDirty = true;
    }

    public void DeleteSelectedNodes(Document document)
    {
        // Ids that Locate cannot resolve are skipped, but the whole selection is still cleared
        // afterwards.
        foreach (var id in document.SelectedNodes.ToList())
        {
            var location = SceneCoordinates.Locate(document, id);
            if (location != null)
            {
                // Removes from the list that actually holds the node, which can be a group's
                // children rather than the layer's top level.
                location.Container.RemoveAll(n => n.Id == id);
                location.Layer.Touch();
            }
        }
        // Geometry is touched once after all removals instead of per node.
        document.TouchGeometry();
        document.SelectedNodes.Clear();
        document.IsDirty = true;
    }

    public void DuplicateSelectedNodes(Document document)
    {
        // Each selected node is cloned independently, so if a group and one of its children are
        // both selected, both get copies.
        var sourceNodes = document.GetSelectedNodes().ToList();
        var newIds = new List<Guid>();

        foreach (var node in sourceNodes)
        {
            var clone = node.Clone();
            clone.Name += " Copy";
            var location = SceneCoordinates.Locate(document, node.Id);
            if (location != null)
            {
                // The copy is offset by (20, 20) via TranslateInWorld in the source's parent
                // frame, so nodes inside transformed groups use that frame's coordinates rather
                // than a raw shift of Position.
                clone.Position = SceneCoordinates.TranslateInWorld(location.ParentFrame, node.Position, 20, 20);
                clone.LayerId = location.Layer.Id;
                // A cloned group's descendants must also carry the layer id of the layer the copy
                // lands in.
                if (clone is GroupNode cloned)
                {
                    foreach (var child in cloned.Descendants()) child.LayerId = location.Layer.Id;
                }
                // Inserting right after the source keeps the copy directly above it in the same
                // container.
                location.Container.Insert(location.Container.IndexOf(node) + 1, clone);
                location.Layer.Touch();
                newIds.Add(clone.Id);
            }
        }

        // The selection is replaced by the clones, so a follow-up move or delete acts on the
        // copies.
        document.ClearSelection();
        foreach (var newId in newIds)
        {
            document.SelectNode(newId, true);
        }
        document.IsDirty = true;
    }

    public void MoveNodesToLayer(Document document, IEnumerable<Guid> nodeIds, Guid targetLayerId)
    {
        var targetLayer = document.FindLayer(targetLayerId);
        // An unknown target layer leaves the document unchanged and not marked dirty.
        if (targetLayer == null) return;

        var movedNodes = new List<SdfNode>();
        foreach (var layer in document.Layers)
        {
            // Only nodes in each layer's top-level Nodes list match, so ids of children nested in
            // groups are not moved. Matches are collected with ToList before removal so the
            // layer's list is not changed while it is being read.
            var nodesToMove = layer.Nodes.Where(n => nodeIds.Contains(n.Id)).ToList();
            movedNodes.AddRange(nodesToMove);
            foreach (var node in nodesToMove)
            {
                layer.RemoveNode(node);
            }
        }

        // Nodes are appended in layer order, then list order, so a node already in the target
        // layer is removed and re-added at its end.
        foreach (var node in movedNodes)
        {
            node.LayerId = targetLayerId;
            targetLayer.AddNode(node);
        }
        document.IsDirty = true;
    }

    /// <summary>
    /// Looks up a public property by exact name on the node's runtime type via reflection. Returns
    /// false when the node is missing, the property is missing or read-only, or SetValue throws
    /// (for example on a wrong value type); the exception is swallowed and IsDirty is set only on
    /// success.
    /// </summary>
    public bool UpdateNodeProperty(Document document, Guid nodeId, string propertyName, object? value)
    {
        var node = document.FindNode(nodeId);
        if (node == null) return false;

        try
        {
            var property = node.GetType().GetProperty(propertyName);
            if (property != null && property.CanWrite)
            {
                property.SetValue(node, value);
                document.IsDirty = true;
                return true;
            }
        }
        catch { }

        return false;
    }

    public void TranslateNodes(Document document, IEnumerable<Guid> nodeIds, Vec2 delta)
    {
        // Missing and locked nodes are skipped; the document is marked dirty even if nothing
        // moved.
        foreach (var nodeId in nodeIds)
        {
            var node = document.FindNode(nodeId);
            if (node != null && !node.Locked)
            {
                node.Position += delta;
            }
        }
        document.IsDirty = true;
    }

    public void RotateNodes(Document document, IEnumerable<Guid> nodeIds, float deltaRotation, Vec2? pivotPoint = null)
    {
        // The pivot is computed once before any node moves, from all found nodes including locked
        // ones.
        var pivot = pivotPoint ?? GetSelectionCenter(document, nodeIds);
        
        foreach (var nodeId in nodeIds)
        {
            var node = document.FindNode(nodeId);
            if (node != null && !node.Locked)
            {
                // Rotation is in degrees. Each node also orbits the pivot: with pivot (0, 0), a
                // node at (10, 0) and a delta of 90 ends near (0, 10).
                node.Rotation += deltaRotation;
                var relativePos = node.Position - pivot;
                // A node within 0.001 of the pivot keeps its position but still gets the rotation
                // added.
                if (relativePos.Length > 0.001f)
                {
                    var radians = deltaRotation * MathF.PI / 180f;
                    var cos = MathF.Cos(radians);
                    var sin = MathF.Sin(radians);
                    var rotated = new Vec2(
                        relativePos.X * cos - relativePos.Y * sin,
                        relativePos.X * sin + relativePos.Y * cos
                    );
                    node.Position = pivot + rotated;
                }
            }
        }
        document.IsDirty = true;
    }

    public void ScaleNodes(Document document, IEnumerable<Guid> nodeIds, Vec2 scaleFactor, Vec2? pivotPoint = null)
    {
        var pivot = pivotPoint ?? GetSelectionCenter(document, nodeIds);
        foreach (var nodeId in nodeIds)
        {
            var node = document.FindNode(nodeId);
            if (node != null && !node.Locked)
            {
                // Positions are scaled about the pivot: pivot (0, 0), factor (2, 0.5), node at (4,
                // 4) moves to (8, 2).
                var relativePos = node.Position - pivot;
                node.Position = pivot + new Vec2(relativePos.X * scaleFactor.X, relativePos.Y * scaleFactor.Y);

                // Only the first matching type branch runs. Single-radius shapes take the larger
                // factor, so a radius-10 circle under (2, 0.5) becomes 20; two-axis sizes scale
                // per axis. Node types not listed only move.
                if (node is CircleNode circle) circle.Radius *= Math.Max(scaleFactor.X, scaleFactor.Y);
                else if (node is RectNode rect) rect.Size = new Vec2(rect.Size.X * scaleFactor.X, rect.Size.Y * scaleFactor.Y);
                else if (node is CapsuleNode capsule) capsule.Size = new Vec2(capsule.Size.X * scaleFactor.X, capsule.Size.Y * scaleFactor.Y);
                else if (node is AnnulusNode annulus)
                {
                    annulus.OuterRadius *= Math.Max(scaleFactor.X, scaleFactor.Y);
                    annulus.InnerRadius *= Math.Max(scaleFactor.X, scaleFactor.Y);
                }
                else if (node is EllipseNode ellipse) ellipse.Radii = new Vec2(ellipse.Radii.X * scaleFactor.X, ellipse.Radii.Y * scaleFactor.Y);
                else if (node is RegularPolygonNode poly) poly.Radius *= Math.Max(scaleFactor.X, scaleFactor.Y);
                else if (node is BezierNode bezier) 
                {
                    // Points, vertices and curve points are scaled about the node's own origin,
                    // not the pivot, since the node's position is already handled above.
                    bezier.Thickness *= Math.Max(scaleFactor.X, scaleFactor.Y);
                    for(int i=0; i<bezier.Points.Count; i++) {
                        var p = bezier.Points[i];
                        bezier.Points[i] = new Vec2(p.X * scaleFactor.X, p.Y * scaleFactor.Y);
                    }
                }
                else if (node is PolyNode pNode)
                {
                    for(int i=0; i<pNode.Vertices.Count; i++) {
                        var p = pNode.Vertices[i];
                        pNode.Vertices[i] = new Vec2(p.X * scaleFactor.X, p.Y * scaleFactor.Y);
                    }
                }
                else if (node is PolyCurveNode pcNode)
                {
                    for(int i=0; i<pcNode.Points.Count; i++) {
                        var p = pcNode.Points[i];
                        pcNode.Points[i] = new Vec2(p.X * scaleFactor.X, p.Y * scaleFactor.Y);
                    }
                }
                else if (node is SdfTextNode textNode) textNode.FontSize *= Math.Max(scaleFactor.X, scaleFactor.Y);
            }
        }
        document.IsDirty = true;
    }

    public void SetNodePosition(Document document, Guid nodeId, Vec2 position)
    {
        var node = document.FindNode(nodeId);
        // Locked or missing nodes are ignored, and the document is marked dirty only when a
        // position was set.
        if (node != null && !node.Locked)
        {
            node.Position = position;
            document.IsDirty = true;
        }
    }

    public void SetNodeRotation(Document document, Guid nodeId, float rotation)
    {
        var node = document.FindNode(nodeId);
        // Sets an absolute rotation in degrees, without moving the node, under the same locked and
        // missing rules.
        if (node != null && !node.Locked)
        {
            node.Rotation = rotation;
            document.IsDirty = true;
        }
    }

    /// <summary>
    /// Convert a world-space point into the given group's local space (inverse of the group's
    /// translate/rotate/scale world transform).
    /// </summary>
    private static Vec2 ToLocal(in Vec2 world, in Vec2 groupPos, float groupRotDeg, float groupScale)
    {
        // Steps run in the reverse order of ToWorld: remove translation, rotate by the negative
        // angle, divide by scale. Group at (10, 0), 90 degrees, scale 2: world (10, 4) gives (0,
        // 4), then (4, 0), then (2, 0).
        var p = world - groupPos;
        // Near-zero angles and near-one scales skip the trig or division.
        if (MathF.Abs(groupRotDeg) > 0.0001f)
        {
            var r = -groupRotDeg * MathF.PI / 180f;
            var c = MathF.Cos(r);
            var s = MathF.Sin(r);
            p = new Vec2(p.X * c - p.Y * s, p.X * s + p.Y * c);
        }
        if (MathF.Abs(groupScale - 1f) > 0.0001f) p = new Vec2(p.X / groupScale, p.Y / groupScale);
        return p;
    }

    /// <summary>
    /// Forward-transform a local point into world (the group's translate/rotate/scale).
    /// </summary>
    private static Vec2 ToWorld(in Vec2 local, in Vec2 groupPos, float groupRotDeg, float groupScale)
    {
        var p = local;
        // Scale first, then rotate, then translate: local (2, 0) with the same group gives (4, 0),
        // then (0, 4), then (10, 4), the inverse of ToLocal.
        if (MathF.Abs(groupScale - 1f) > 0.0001f) p = new Vec2(p.X * groupScale, p.Y * groupScale);
        if (MathF.Abs(groupRotDeg) > 0.0001f)
        {
            var r = groupRotDeg * MathF.PI / 180f;
            var c = MathF.Cos(r);
            var s = MathF.Sin(r);
            p = new Vec2(p.X * c - p.Y * s, p.X * s + p.Y * c);
        }
        return p + groupPos;
    }

    public void DuplicateLayer(Document document, Guid layerId)
    {
        var layer = document.FindLayer(layerId);
        if (layer == null) return;

        // The clone goes directly after the source layer; if the found layer is not in Layers by
        // reference, it is appended at the end instead.
        var clone = layer.Clone();
        var index = document.Layers.IndexOf(layer);
        if (index != -1)
        {
            document.Layers.Insert(index + 1, clone);
        }
        else
        {
            document.Layers.Add(clone);
        }
        document.IsDirty = true;
        // Geometry is touched because the copied nodes add to the scene's content.
        document.TouchGeometry();
    }

    private static Vec2 GetSelectionCenter(Document document, IEnumerable<Guid> nodeIds)
    {
        // Ids that do not resolve are dropped; an id given twice counts twice in the average.
        var nodes = nodeIds.Select(id => document.FindNode(id)).Where(n => n != null).ToList();
        // With no resolved nodes the pivot falls back to the origin.
        if (nodes.Count == 0) return new Vec2(0, 0);
        
        // Sums are kept in double and cast back to float at the end. Nodes at (0, 0) and (10, 4)
        // give a center of (5, 2).
        double sumX = 0, sumY = 0;
        foreach (var n in nodes)
        {
            sumX += n!.Position.X;
            sumY += n!.Position.Y;
        }
        return new Vec2((float)(sumX / nodes.Count), (float)(sumY / nodes.Count));
    }
}
