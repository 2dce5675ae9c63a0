using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>Result of an SVG import: a layer plus best-effort fidelity notes.</summary>
public sealed record SvgImportResult(
    IReadOnlyList<Layer> Layers,
    IReadOnlyList<SvgImportIssue> Issues,
    ColorRgba? Background = null)
{
    public int ShapeCount => Layers.Sum(l => l.Nodes.Sum(Count));
    static int Count(SdfNode n) => n is GroupNode g ? g.Children.Sum(Count) : 1;
}

/// <summary>One flagged SVG feature the importer could not represent exactly.</summary>
public sealed record SvgImportIssue(string Feature, string Target, string Treatment)
{
    public override string ToString() => $"{Feature} ({Target}): {Treatment}";
}
