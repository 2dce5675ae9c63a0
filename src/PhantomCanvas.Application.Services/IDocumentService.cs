/*
 * Declares the edits that create and change nodes and layers in a document. Every add, delete,
 * move and transform method returns void, so any change has to be observed through the document
 * passed in. Only CreateDocument returns a document, and only UpdateNodeProperty returns a result.
 * Transforms come in relative forms over a set of node ids (translate by a delta, or rotate and
 * scale with an optional pivot) and in absolute forms for a single node.
 */
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Application.Services;

public interface IDocumentService
{
    Core.Scene.Document CreateDocument(string name = "Untitled");
    void AddCircle(Core.Scene.Document document, Vec2 position, float radius);
    void AddEllipse(Core.Scene.Document document, Vec2 position, Vec2 radii);
    void AddRectangle(Core.Scene.Document document, Vec2 position, Vec2 size, float cornerRadius = 0);
    void AddCapsule(Core.Scene.Document document, Vec2 position, Vec2 size);
    void AddAnnulus(Core.Scene.Document document, Vec2 position, float outerRadius, float innerRadius);
    void AddBezier(Core.Scene.Document document, Vec2 position, Vec2 start, Vec2 control, Vec2 end, float thickness);
    void AddText(Core.Scene.Document document, Vec2 position, string text, float fontSize = 50.0f);
    void AddPolyNode(Core.Scene.Document document, Vec2 position, List<Vec2> vertices);
    void AddPolyCurveNode(Core.Scene.Document document, Vec2 position, List<Vec2> points);
    void DeleteSelectedNodes(Core.Scene.Document document);
    void DuplicateSelectedNodes(Core.Scene.Document document);
    void MoveNodesToLayer(Core.Scene.Document document, IEnumerable<Guid> nodeIds, Guid targetLayerId);
    /// <summary>
    /// Takes the property name as a string and the value as an untyped object, so neither is
    /// checked at compile time and callers should check the returned bool.
    /// </summary>
    bool UpdateNodeProperty(Core.Scene.Document document, Guid nodeId, string propertyName, object value);
    void TranslateNodes(Core.Scene.Document document, IEnumerable<Guid> nodeIds, Vec2 delta);
    void RotateNodes(Core.Scene.Document document, IEnumerable<Guid> nodeIds, float deltaRotation, Vec2? pivotPoint = null);
    void ScaleNodes(Core.Scene.Document document, IEnumerable<Guid> nodeIds, Vec2 scaleFactor, Vec2? pivotPoint = null);
    void SetNodePosition(Core.Scene.Document document, Guid nodeId, Vec2 position);
    void SetNodeRotation(Core.Scene.Document document, Guid nodeId, float rotation);
    void DuplicateLayer(Core.Scene.Document document, Guid layerId);
}
