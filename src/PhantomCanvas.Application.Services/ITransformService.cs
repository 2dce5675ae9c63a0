/*
 * Declares transforms in two styles. Begin opens a session with a mode and a world-space pivot.
 * UpdateMove, UpdateRotate and UpdateScale take no document, so they act on the session Begin
 * opened, and Commit or Cancel ends it. Move, Rotate and Scale apply a change directly to a given
 * document.
 */
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Application.Services;

public enum TransformMode
{
    Move,
    Rotate,
    Scale
}

public enum ObjectAlignment
{
    Left,
    CenterX,
    Right,
    Top,
    CenterY,
    Bottom
}

public enum ObjectDistribution
{
    HorizontalCenters,
    VerticalCenters,
    HorizontalGaps,
    VerticalGaps
}

public interface ITransformService
{
    event Action<Core.Scene.Document>? TransformPreviewed;
    event Action<Core.Scene.Document>? TransformCommitted;

    void Begin(Core.Scene.Document document, TransformMode mode, Vec2 pivotWorld);
    void UpdateMove(Vec2 deltaWorld);
    void UpdateRotate(float deltaDegrees);
    void UpdateScale(float scaleX, float scaleY);
    void Commit();
    void Cancel();

    void Move(Core.Scene.Document document, Vec2 deltaWorld);
    void Rotate(Core.Scene.Document document, float deltaDegrees, Vec2 pivotWorld);
    void Scale(Core.Scene.Document document, float scaleX, float scaleY, Vec2 pivotWorld);
}
