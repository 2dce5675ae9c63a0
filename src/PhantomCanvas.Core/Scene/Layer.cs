using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Scene;

/// <summary>A layer: an ordered list of shapes with its own translation, rotation, blend mode and effects.</summary>
public class Layer
{
    public Guid Id { get; init; } = Guid.NewGuid();
    public string Name { get; set; } = "Layer";
    public bool Visible { get; set; } = true;
    public bool Locked { get; set; }

    /// <summary>The layer's translation.</summary>
    public Vec2 Transform { get; set; }

    /// <summary>The layer's rotation in degrees.</summary>
    public float Rotation { get; set; }

    public LayerBlendMode BlendMode { get; set; } = LayerBlendMode.Normal;

    /// <summary>Counts the changes announced through <see cref="Touch"/>, so caches can tell the layer changed.</summary>
    public int Version { get; private set; }

    public List<SdfNode> Nodes { get; } = new();
    public List<LayerEffect> Effects { get; } = new();

    public void Touch() => Version++;

    /// <summary>Appends a shape, marking it and any group descendants as belonging to this layer.</summary>
    public void AddNode(SdfNode node)
    {
        node.LayerId = Id;
        if (node is GroupNode group)
        {
            foreach (var descendant in group.Descendants()) descendant.LayerId = Id;
        }

        Nodes.Add(node);
        Touch();
    }

    public void RemoveNode(SdfNode node)
    {
        if (Nodes.Remove(node)) Touch();
    }

    /// <summary>Every shape in the layer, each group followed by its descendants.</summary>
    public IEnumerable<SdfNode> AllNodesDeep()
    {
        foreach (var node in Nodes)
        {
            yield return node;
            if (node is GroupNode group)
            {
                foreach (var descendant in group.Descendants()) yield return descendant;
            }
        }
    }

    public T? GetEffect<T>() where T : LayerEffect => Effects.OfType<T>().FirstOrDefault();

    public IEnumerable<T> GetEffects<T>() where T : LayerEffect => Effects.OfType<T>();

    public void AddEffect(LayerEffect effect)
    {
        Effects.Add(effect);
        Touch();
    }

    public void RemoveEffect(LayerEffect effect)
    {
        if (Effects.Remove(effect)) Touch();
    }

    /// <summary>A deep copy with fresh layer and shape ids.</summary>
    public Layer Clone()
    {
        var clone = CloneCore(preserveIds: false);
        clone.Name = Name + " Copy";
        return clone;
    }

    /// <summary>A deep copy that keeps the layer and shape ids, for evaluating animation.</summary>
    internal Layer CloneForEvaluation() => CloneCore(preserveIds: true);

    private Layer CloneCore(bool preserveIds)
    {
        var clone = new Layer
        {
            Id = preserveIds ? Id : Guid.NewGuid(),
            Name = Name,
            Visible = Visible,
            Locked = Locked,
            Transform = Transform,
            Rotation = Rotation,
            BlendMode = BlendMode
        };

        foreach (var node in Nodes)
        {
            clone.AddNode(preserveIds ? node.CloneForEvaluation() : node.Clone());
        }

        foreach (var effect in Effects)
        {
            clone.Effects.Add(effect.Clone());
        }

        return clone;
    }
}
