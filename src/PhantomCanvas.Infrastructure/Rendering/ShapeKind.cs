using GpuRenderer;

namespace PhantomCanvas.Infrastructure.Rendering;

/// <summary>Record kinds of the packed scene, as the GPU kernels read them (SceneLayout).</summary>
internal enum ShapeKind
{
    Circle = SceneLayout.KindCircle,
    RoundedRect = SceneLayout.KindRect,
    Ellipse = SceneLayout.KindEllipse,
    Capsule = SceneLayout.KindCapsule,
    Annulus = SceneLayout.KindAnnulus,
    RegularPolygon = SceneLayout.KindRegularPolygon,
    Text = SceneLayout.KindText,
    Polygon = SceneLayout.KindPolygon,
    Group = SceneLayout.KindGroupStart,
    GroupEnd = SceneLayout.KindGroupEnd
}
