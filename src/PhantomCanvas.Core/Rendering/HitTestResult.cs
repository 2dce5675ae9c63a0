using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Rendering;

/// <summary>
/// Hit test result.
/// </summary>
/// <param name="Node">The node found under the point, if any.</param>
/// <param name="Distance">That node's SDF distance at the point.</param>
/// <param name="Path">
/// The nodes under the point, outermost container first and <paramref name="Node"/> last.
/// </param>
public record HitTestResult(SdfNode? Node, float Distance, List<SdfNode>? Path = null);
