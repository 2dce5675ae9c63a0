namespace PhantomCanvas.Core.Rendering;

public enum RenderQuality
{
    /// <summary>Export, and anything that is read rather than watched.</summary>
    Final,

    /// <summary>Live animation preview.</summary>
    Interactive,
}

public static class RenderTuning
{
    /// <summary>Global render-speed mode.</summary>
    public static bool FastMode;
}
