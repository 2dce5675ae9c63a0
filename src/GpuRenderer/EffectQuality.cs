/*
 * Declares two effect quality levels, Final and Interactive.
 */
namespace GpuRenderer;

public enum EffectQuality
{
    Final,
    Interactive
}
