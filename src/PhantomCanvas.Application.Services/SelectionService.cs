/*
 * Edits the document's SelectedNodes collection and raises SelectionChanged after edits. Clicks on
 * the canvas go through HitTest, which defers to the rendering service, and then through
 * SelectAtScreen, which selects, toggles or clears.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Rendering;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Service for managing selection state.
/// </summary>
public sealed class SelectionService : ISelectionService
{
    private readonly IRenderingService _rendering;

    public SelectionService(IRenderingService rendering)
    {
        _rendering = rendering;
    }

    public event Action<Document>? SelectionChanged;

    public void Clear(Document document)
    {
        // An empty selection returns early, so clearing twice raises the event only once.
        if (document.SelectedNodes.Count == 0)
            return;

        document.ClearSelection();
        SelectionChanged?.Invoke(document);
    }

    public void SelectNode(Document document, Guid nodeId, bool addToSelection = false)
    {
        var node = document.FindNode(nodeId);
        // Ids not found in the document are ignored silently and raise no event.
        if (node == null)
            return;

        if (!addToSelection)
        {
            document.SelectedNodes.Clear();
            document.SelectedNodes.Add(nodeId);
        }
        else
        {
            // With addToSelection set, this toggles: Remove succeeds for an already-selected node
            // and drops it, otherwise the node is added.
            if (!document.SelectedNodes.Remove(nodeId))
            {
                document.SelectedNodes.Add(nodeId);
            }
        }

        // The event fires for any found node, even when selecting the sole selected node leaves
        // the set unchanged.
        SelectionChanged?.Invoke(document);
    }

    public void DeselectNode(Document document, Guid nodeId)
    {
        if (document.SelectedNodes.Remove(nodeId))
        {
            SelectionChanged?.Invoke(document);
        }
    }

    public HitTestResult HitTest(Document document, Vec2 screenPoint,
        int viewportWidth, int viewportHeight)
    {
        return _rendering.HitTest(document, screenPoint, viewportWidth, viewportHeight);
    }

    public void SelectAtScreen(Document document, Vec2 screenPoint,
        int viewportWidth, int viewportHeight, bool addOrToggle = false)
    {
        var result = HitTest(document, screenPoint, viewportWidth, viewportHeight);
        // A hit selects, or toggles when addOrToggle is set. A miss clears the selection only
        // without the modifier, so a modified click on empty canvas keeps the current selection.
        if (result.Node != null)
        {
            SelectNode(document, result.Node.Id, addOrToggle);
        }
        else if (!addOrToggle)
        {
            Clear(document);
        }
    }

    public IEnumerable<SdfNode> GetSelected(Document document)
    {
        return document.GetSelectedNodes();
    }

    public bool IsSelected(Document document, Guid nodeId)
    {
        return document.SelectedNodes.Contains(nodeId);
    }
}
