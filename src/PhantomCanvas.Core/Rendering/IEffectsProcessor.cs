using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Core.Rendering;

/// <summary>
/// Builds the effects buffer for a document.
/// </summary>
public interface IEffectsProcessor
{
    float[] BuildEffectsBuffer(Document document);
}
