/*
 * Declares enums for effect kinds, gradient shapes, and texture blending and fit. Effect kinds are
 * numbered 1 to 13, so a zero value matches no named kind.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Effects;

public enum EffectType
{
    DropShadow = 1,
    OuterGlow = 2,
    InnerGlow = 3,
    InnerShadow = 4,
    Stroke = 5,
    ColorOverlay = 6,
    GradientOverlay = 7,
    BevelEmboss = 8,
    Satin = 9,
    LongShadow = 10,
    Ripple = 11,
    Noise = 12,
    ImageTexture = 13,
}

public enum GradientStyle
{
    Linear,
    Radial,
}

public enum TextureBlend
{
    Normal,
    Multiply,
    Screen,
    Overlay,
}

public enum TextureFit
{
    Tile,
    Stretch,
}
