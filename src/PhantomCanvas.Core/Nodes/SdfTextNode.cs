/*
 * Signed distance field for a line of text, with the glyph shapes delegated to SdfGlyphLibrary.
 * EvaluateSdf undoes Position, Rotation and Scale, asks EvaluateText for the distance in unscaled
 * text units, and multiplies by |Scale|. GetBounds asks MeasureText with size and spacing already
 * scaled, and Clone copies the settings and every text property.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class SdfTextNode : SdfNode
{
    public string Text { get; set; } = "Text";
    public string FontName { get; set; } = "Arial";
    public float FontSize { get; set; } = 50f;
    public float LetterSpacing { get; set; } = 5f;
    public bool FillEnabled { get; set; } = true;

    public override float EvaluateSdf(Vec2 worldPoint)
    {
        Vec2 p = worldPoint - Position;
        if (System.Math.Abs(Rotation) > 0.001f)
        {
            float rad = Rotation * MathF.PI / 180f;
            float c = MathF.Cos(-rad);
            float s = MathF.Sin(-rad);
            p = new Vec2(p.X * c - p.Y * s, p.X * s + p.Y * c);
        }

        if (System.Math.Abs(Scale - 1f) > 0.001f)
        {
            p = new Vec2(p.X / Scale, p.Y / Scale);
        }

        // Zero scale or a non-positive font size means nothing is drawn, so infinite distance is
        // returned before the glyph library is called; the divided point from the step above is
        // not used in that case.
        if (Scale == 0f || FontSize <= 0f)
        {
            return float.PositiveInfinity;
        }

        // Multiplying by |Scale| turns the unscaled text distance back into canvas units while
        // keeping its sign.
        return SdfGlyphLibrary.EvaluateText(p, Text, FontSize, LetterSpacing, FontName, FillEnabled) * MathF.Abs(Scale);
    }

    public override Aabb GetBounds()
    {
        // Bounds are in canvas units, so FontSize and LetterSpacing are multiplied by Scale here,
        // instead of dividing the point as EvaluateSdf does.
        return SdfGlyphLibrary.MeasureText(Text, FontSize * Scale, LetterSpacing * Scale, Position, Rotation, FontName);
    }

    public override SdfNode Clone()
    {
        return new SdfTextNode
        {
            Name = Name,
            Visible = Visible,
            Locked = Locked,
            LayerId = LayerId,
            Position = Position,
            Rotation = Rotation,
            Scale = Scale,
            BlendMode = BlendMode,
            Smoothing = Smoothing,
            CarveOffset = CarveOffset,
            FillColor = FillColor,
            StrokeColor = StrokeColor,
            StrokeEnabled = StrokeEnabled,
            Text = Text,
            FontName = FontName,
            FontSize = FontSize,
            LetterSpacing = LetterSpacing,
            FillEnabled = FillEnabled
        };
    }
}
