Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' =================================================================
    '  ADVANCED FX CONTROLS
    ' =================================================================

    ' ── Glow ──

    ' ── Inner Glow ──

    ' ── Inner Shadow ──

    ' ── Layer Stroke ──

    ' ── Color Overlay ──

    ' ── Gradient Overlay ──

    ' ── Bevel ──

    ' ── Satin ──

    ' ── Long Shadow ──

    ' ── Ripples ──

    ' ── Noise ──

    ' ── Texture ──

    ' ── Info ──

End Class
