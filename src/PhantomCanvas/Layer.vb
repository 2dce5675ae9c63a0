Imports System.Windows.Media
' ── Layer ──
Public Class Layer
    Public Property Name As String = "Layer"
    ''' <summary>
    ''' Scene.Nodes hands out this list of the first layer directly, so edits made through that
    ''' facade land here.
    ''' </summary>
    Public Property Nodes As New List(Of ISdfNode)()
    ''' <summary>
    ''' Scene.Evaluate and Scene.Query skip a layer whose Visible is False, so its nodes add neither
    ''' distance nor hits.
    ''' </summary>
    Public Property Visible As Boolean = True

    ' Transform: translates all nodes in this layer without moving individual coordinates.
    Public Property Transform As Transform2D

    ' Layer FX
    Public Property BlendMode As LayerBlendMode = LayerBlendMode.Normal
    ''' <summary>
    ''' Scene.Evaluate reads none of the shadow, glow or inner glow settings, so changing them
    ''' leaves distances untouched.
    ''' </summary>
    Public Property ShadowEnabled As Boolean = False
    Public Property ShadowOffsetX As Single = 8.0F
    Public Property ShadowOffsetY As Single = 8.0F
    Public Property ShadowSoftness As Single = 2.5F
    Public Property ShadowOpacity As Single = 0.4F
    Public Property ShadowColor As System.Windows.Media.Color = Colors.Black
    Public Property GlowEnabled As Boolean = False
    Public Property GlowWidth As Single = 16.0F
    Public Property GlowIntensity As Single = 0.6F
    Public Property GlowColor As System.Windows.Media.Color = Colors.Gold

    ' Inner Glow
    Public Property InnerGlowEnabled As Boolean = False
    Public Property InnerGlowWidth As Single = 16.0F
    Public Property InnerGlowIntensity As Single = 0.6F
    Public Property InnerGlowColor As System.Windows.Media.Color = Colors.Gold
End Class
