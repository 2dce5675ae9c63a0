/*
 * Controls playback of a document by elapsed time, play, pause, stop and seek, evaluates the
 * document at a given time, and records keyframes for its nodes.
 */
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Core.Animation;

namespace PhantomCanvas.Application.Services;

public interface IAnimationService
{
    void Update(Document document, float deltaTime);
    void Play(Document document);
    void Pause(Document document);
    void Stop(Document document);
    void Seek(Document document, float time);
    Document Evaluate(Document document, float time);
    /// <summary>
    /// The two overloads name the property either by string or by a typed
    /// AnimationProperty&lt;T&gt;, and easing defaults to Linear.
    /// </summary>
    void AddKeyframe<T>(Document document, Guid nodeId, string property, float time, T value, EasingType easing = EasingType.Linear);
    void AddKeyframe<T>(Document document, Guid nodeId, AnimationProperty<T> property, float time, T value, EasingType easing = EasingType.Linear);
    void CaptureKeyframes(Document document, IEnumerable<Guid> nodeIds, float time);
}
