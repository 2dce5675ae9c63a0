Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' =================================================================
    '  ADVANCED FX CONTROLS
    ' =================================================================
    ' The cards' sliders and boxes are bound to the view model in the XAML. The handlers below
    ' write the check boxes and combo boxes the XAML names to them; those show the active layer's
    ' values through one-way bindings. Handlers raised while InitializeComponent runs find no view
    ' model yet and do nothing.

    ''' <summary>
    ''' Shows the card chosen in the layers panel's effect list over the canvas and hides the
    ''' others; "(none)" hides them all.
    ''' </summary>
    Private Sub CmbLayerEffect_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim chosen = TryCast(TryCast(CmbLayerEffect.SelectedItem, ComboBoxItem)?.Tag, String)
        For Each card In New StackPanel() {ModShadow, ModGlow, ModIW, ModStroke, ModColorOver, ModGradOver, ModBevel,
                                           ModSatin, ModLongShadow, ModRipples, ModNoise, ModTexture}
            card.Visibility = If(card.Name = chosen, Visibility.Visible, Visibility.Collapsed)
        Next
    End Sub

    ''' <summary>
    ''' Repaints an effect swatch from the view model's colour, so it follows both the picker and a
    ''' change of active layer. Other property names are ignored.
    ''' </summary>
    Private Sub UpdateEffectSwatch(propertyName As String)
        Dim swatch As System.Windows.Shapes.Rectangle
        Dim c As PhantomCanvas.Core.Common.ColorRgba
        Select Case propertyName
            Case "ShadowColor" : swatch = SwatchShadow : c = _viewModel.ShadowColor
            Case "GlowColor" : swatch = SwatchGlow : c = _viewModel.GlowColor
            Case "InnerGlowColor" : swatch = SwatchInnerGlow : c = _viewModel.InnerGlowColor
            Case "InnerShadowColor" : swatch = SwatchInnerShadow : c = _viewModel.InnerShadowColor
            Case Else : Return
        End Select
        swatch.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
    End Sub

    ' ── Glow ──
    ' ── Inner Glow ──
    ' ── Inner Shadow ──
    ' The XAML gives the three enable boxes this one handler.
    Private Sub ChkInnerGlowEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        Dim isOn = CType(sender, CheckBox).IsChecked = True
        If sender Is ChkGlowEnabled Then
            _viewModel.GlowEnabled = isOn
        ElseIf sender Is ChkInnerShadowEnabled Then
            _viewModel.InnerShadowEnabled = isOn
        Else
            _viewModel.InnerGlowEnabled = isOn
        End If
    End Sub

    ' ── Layer Stroke ──
    Private Sub ChkLayerStrokeEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.LayerStrokeEnabled = ChkLayerStrokeEnabled.IsChecked = True
    End Sub

    Private Sub CmbLayerStrokePosition_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.LayerStrokePosition = CmbLayerStrokePosition.SelectedIndex
    End Sub

    ' ── Color Overlay ──
    Private Sub ChkColorOverlayEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.ColorOverlayEnabled = ChkColorOverlayEnabled.IsChecked = True
    End Sub

    ' ── Gradient Overlay ──
    Private Sub ChkGradientOverlayEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.GradientOverlayEnabled = ChkGradientOverlayEnabled.IsChecked = True
    End Sub

    Private Sub CmbGradientOverlayStyle_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.GradientOverlayStyle = CmbGradientOverlayStyle.SelectedIndex
    End Sub

    ' ── Bevel ──
    Private Sub ChkBevelEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.BevelEnabled = ChkBevelEnabled.IsChecked = True
    End Sub

    ' ── Satin ──
    Private Sub ChkSatinEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.SatinEnabled = ChkSatinEnabled.IsChecked = True
    End Sub

    ' ── Long Shadow ──
    Private Sub ChkLongShadowEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.LongShadowEnabled = ChkLongShadowEnabled.IsChecked = True
    End Sub

    ' ── Ripples ──
    Private Sub ChkRippleEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.RippleEnabled = ChkRippleEnabled.IsChecked = True
    End Sub

    ' ── Noise ──
    Private Sub ChkNoiseEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.NoiseEnabled = ChkNoiseEnabled.IsChecked = True
    End Sub

    ' ── Texture ──
    Private Sub ChkTextureEnabled_Checked(sender As Object, e As RoutedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.TextureEnabled = ChkTextureEnabled.IsChecked = True
    End Sub

    Private Sub CmbTextureFit_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.TextureFit = CmbTextureFit.SelectedIndex
    End Sub

    Private Sub CmbTextureBlend_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _viewModel Is Nothing Then Return
        _viewModel.TextureBlend = CmbTextureBlend.SelectedIndex
    End Sub

    ' ── Info ──

End Class
