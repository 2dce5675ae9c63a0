namespace PhantomCanvas.Infrastructure.Services;

using System.Linq;

public sealed record SvgExportIssue(string Feature, string Target, string Treatment, bool Rasterizable = true)
{
    public override string ToString() => $"{Feature} ({Target}): {Treatment}";
}

/// <param name="Issues">Effects that would need to be baked in (rasterizing the file).</param>
public sealed record SvgExportResult(string Svg, System.Collections.Generic.IReadOnlyList<SvgExportIssue> Issues)
{
    public bool CanRasterize => Issues.Any(i => i.Rasterizable);
}
