using PhantomCanvas.Core.Animation;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Scene;

/// <summary>A project: its layers, timeline, export camera, view and selection.</summary>
public class Document
{
    /// <summary>Creates an empty document holding one layer, "Layer 1".</summary>
    public Document()
    {
        AddLayer("Layer 1");
    }

    public string Name { get; set; } = "Untitled";
    public List<Layer> Layers { get; } = new();
    public Timeline Timeline { get; set; } = new();
    public bool IsDirty { get; set; }
    public string? FilePath { get; set; }
    public Vec2 CanvasSize { get; set; } = new(1920, 1080);
    public ColorRgba BackgroundColor { get; set; } = new(64, 64, 64, 255);
    public Camera RenderCamera { get; set; } = new();

    /// <summary>The world point at the centre of the editor view.</summary>
    public Vec2 ViewportOffset { get; set; }

    public float ViewportZoom { get; set; } = 1f;

    /// <summary>The ids of the selected shapes.</summary>
    public HashSet<Guid> SelectedNodes { get; } = new();

    public Guid? ActiveLayerId { get; set; }

    /// <summary>Finds a shape by id anywhere in the document, including inside groups.</summary>
    public SdfNode? FindNode(Guid id) =>
        Layers.SelectMany(l => l.AllNodesDeep()).FirstOrDefault(n => n.Id == id);

    public Layer? FindLayer(Guid id) => Layers.FirstOrDefault(l => l.Id == id);

    /// <summary>Appends a new, visible layer.</summary>
    public Layer AddLayer(string name)
    {
        var layer = new Layer { Name = name };
        Layers.Add(layer);
        return layer;
    }

    /// <summary>The selected shapes that still exist.</summary>
    public IEnumerable<SdfNode> GetSelectedNodes() =>
        SelectedNodes.Select(FindNode).OfType<SdfNode>().ToArray();

    public void ClearSelection() => SelectedNodes.Clear();

    /// <summary>Selects a shape, adding it to the selection or replacing the selection.</summary>
    public void SelectNode(Guid id, bool additive)
    {
        if (!additive) SelectedNodes.Clear();
        SelectedNodes.Add(id);
    }

    /// <summary>Marks the scene geometry as changed, so every layer reads as changed to caches.</summary>
    public void TouchGeometry()
    {
        foreach (var layer in Layers) layer.Touch();
    }

    /// <summary>
    /// A deep copy keeping every layer and shape id, with its own timeline, for animation to
    /// write into without touching the authored document.
    /// </summary>
    public Document CreateEvaluationCopy()
    {
        var copy = new Document
        {
            Name = Name,
            FilePath = FilePath,
            IsDirty = IsDirty,
            CanvasSize = CanvasSize,
            BackgroundColor = BackgroundColor,
            RenderCamera = new Camera { Position = RenderCamera.Position, Size = RenderCamera.Size, Zoom = RenderCamera.Zoom },
            ViewportOffset = ViewportOffset,
            ViewportZoom = ViewportZoom,
            ActiveLayerId = ActiveLayerId,
            Timeline = new Timeline
            {
                CurrentTime = Timeline.CurrentTime,
                Duration = Timeline.Duration,
                Loop = Timeline.Loop,
                IsPlaying = Timeline.IsPlaying,
                IsPreviewing = Timeline.IsPreviewing,
                Tracks = Timeline.Tracks.ToList()
            }
        };
        copy.Layers.Clear();
        foreach (var layer in Layers) copy.Layers.Add(layer.CloneForEvaluation());
        foreach (var id in SelectedNodes) copy.SelectedNodes.Add(id);
        return copy;
    }
}
