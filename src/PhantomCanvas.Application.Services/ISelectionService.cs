/*
 * Tracks which nodes of a document are selected and raises SelectionChanged with that document. It
 * also maps a screen point to a node by hit testing against the viewport size.
 */
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Rendering;

namespace PhantomCanvas.Application.Services;

public interface ISelectionService
{
    event Action<Core.Scene.Document>? SelectionChanged;
    void Clear(Core.Scene.Document document);
    void SelectNode(Core.Scene.Document document, Guid nodeId, bool addToSelection = false);
    void DeselectNode(Core.Scene.Document document, Guid nodeId);
    HitTestResult HitTest(Core.Scene.Document document, Vec2 screenPoint, int viewportWidth, int viewportHeight);
    /// <summary>
    /// addOrToggle defaults to false, just as SelectNode's addToSelection does.
    /// </summary>
    void SelectAtScreen(Core.Scene.Document document, Vec2 screenPoint, int viewportWidth, int viewportHeight, bool addOrToggle = false);
    IEnumerable<SdfNode> GetSelected(Core.Scene.Document document);
    bool IsSelected(Core.Scene.Document document, Guid nodeId);
}
