' Exposes the main view model's layer-style settings and group properties to data binding, and
' re-places nodes that other code adds to the document. Each style keeps a settings object in the
' view model. A setter validates its input, then EditLayerStyle makes the field change, pushes the
' style onto the active layer and raises the change notifications, all inside one
' ExecuteDocumentEdit call. The push stores a clone on the layer while the style is enabled and
' removes the effect when it is disabled. RefreshLayerStyleProperties works the other way: it
' reloads every settings field and re-announces every bound style property.
Imports System.ComponentModel
Imports System.Windows.Media
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Scene

Namespace ViewModels
Partial Public Class ModularMainViewModel
    Implements INotifyPropertyChanged

#Region "Fields"

    ''' <summary>
    ''' Service that stores and removes effects on a layer, keyed by the effect type argument;
    ''' ApplyLayerStyle is its only caller here.
    ''' </summary>
    Private _effectsService As IEffectsService
    ''' <summary>
    ''' Supplies the selected nodes of a document; SetSelectedGroups narrows its result to unlocked
    ''' groups.
    ''' </summary>
    Private _selectionService As ISelectionService
    ''' <summary>
    ''' Document that every method here reads or edits; it must be set before any member is used,
    ''' since no member here checks it for Nothing.
    ''' </summary>
    Private _currentDocument As Document
    ''' <summary>
    ''' Layer that style edits go to; may be Nothing, in which case PlaceNewNode falls back to the
    ''' first layer and ApplyLayerStyle does nothing.
    ''' </summary>
    Private _activeLayer As Layer

#End Region

#Region "Node placement"

    ''' <summary>
    ''' Runs an arbitrary insertion action, then moves whatever it added through NodePlacement, so
    ''' callers that append nodes directly still get nodes placed the same way PlaceNewNode places
    ''' them.
    ''' </summary>
    Private Sub PlaceAddedNodes(add As Action)
        ' Snapshot of every node ID before the action runs; a node counts as new only if its ID is
        ' absent here, so a node added with an ID already in the document is not re-placed.
        Dim existingIds = New HashSet(Of Guid)(_currentDocument.Layers.SelectMany(Function(l) l.Nodes).Select(Function(n) n.Id))
        add.Invoke()
        For Each docLayer In _currentDocument.Layers
            ' ToList materialises the new nodes first because the loop below removes them from the
            ' same collection, which would otherwise break the enumeration.
            Dim addedNodes = docLayer.Nodes.Where(Function(n) Not existingIds.Contains(n.Id)).ToList()
            For Each addedNode In addedNodes
                ' The node is taken out of the layer before Place so it does not stay where the
                ' action put it as well as wherever Place puts it; for example, with one existing
                ' node A and the action adding B, only B is removed and re-placed.
                docLayer.Nodes.Remove(addedNode)
                NodePlacement.Place(_currentDocument, docLayer, _isolatedGroupId, addedNode)
            Next
        Next
    End Sub

    Public Sub PlaceNewNode(node As SdfNode)
        ' Falls back to the first layer when no layer is active; if the document has no layers,
        ' First throws InvalidOperationException.
        Dim target As Layer = If(_activeLayer, _currentDocument.Layers.First())
        NodePlacement.Place(_currentDocument, target, _isolatedGroupId, node)
    End Sub

#End Region

#Region "Groups"

    ''' <summary>
    ''' Offset of the first selected node if it is a group, else 0; the setter writes to every
    ''' unlocked selected group, so with several groups selected the getter shows only the first
    ''' one's value.
    ''' </summary>
    Public Property SelectedGroupOffset As Single
        Get
            Dim group = TryCast(GetFirstSelectedNode(), GroupNode)
            If group IsNot Nothing Then
                Return group.Offset
            End If
            Return 0F
        End Get
        Set(value As Single)
            ' Offset accepts any finite value, including negatives; NaN or an infinity makes
            ' SetSelectedGroups throw.
            SetSelectedGroups("Edit group offset", Sub(g) g.Offset = value, Single.IsFinite(value))
        End Set
    End Property

    Public Property SelectedGroupOutline As Single
        Get
            Dim group = TryCast(GetFirstSelectedNode(), GroupNode)
            If group IsNot Nothing Then
                Return group.Outline
            End If
            Return 0F
        End Get
        Set(value As Single)
            ' Outline must also be non-negative: 0 is accepted, while -1 throws ArgumentException
            ' before anything is changed.
            SetSelectedGroups("Edit group outline", Sub(g) g.Outline = value, Single.IsFinite(value) AndAlso value >= 0F)
        End Set
    End Property

    ''' <summary>
    ''' Shared setter for group properties; validation happens first, so an invalid value throws
    ''' without touching any group, and locked groups are skipped silently.
    ''' </summary>
    Private Sub SetSelectedGroups(label As String, apply As Action(Of GroupNode), valid As Boolean)
        If Not valid Then
            Throw New ArgumentException("Enter a finite value; outline width cannot be negative.")
        End If
        ' The list is built before the edit so the lambda applies to a fixed set of groups.
        Dim groups = _selectionService.GetSelected(_currentDocument).OfType(Of GroupNode)().Where(Function(g) Not g.Locked).ToList()
        ' When no unlocked group is selected, nothing is edited and no notification is raised.
        If groups.Count <> 0 Then
            ExecuteDocumentEdit(label, Sub()
                                           For Each g In groups
                                               apply(g)
                                           Next
                                       End Sub)
            ' Both group properties are re-announced after either one changes, since both getters
            ' read the same first selected node.
            OnPropertyChanged("SelectedGroupOffset")
            OnPropertyChanged("SelectedGroupOutline")
        End If
    End Sub

    ''' <summary>
    ''' Returns the node's own frame: the frame of its parent, as computed by SceneCoordinates,
    ''' entered into the node.
    ''' </summary>
    Private Function NodeFrame(node As SdfNode) As Frame2D
        Return SceneCoordinates.GetParentFrame(_currentDocument, node).Enter(node)
    End Function

#End Region

#Region "Layer styles"

    ''' <summary>
    ''' Common path for every style setter: change mutates the view model's settings field, apply
    ''' copies it to the active layer, and the listed names are announced, all inside one
    ''' ExecuteDocumentEdit call. The order matters: apply must see the new field value, and
    ''' notifications come last so bound getters read the updated settings.
    ''' </summary>
    Private Sub EditLayerStyle(label As String, change As Action, apply As Action, ParamArray names As String())
        ExecuteDocumentEdit(label, Sub()
                                       change.Invoke()
                                       apply.Invoke()
                                       For Each name In names
                                           OnPropertyChanged(name)
                                       Next
                                   End Sub)
    End Sub

    ''' <summary>
    ''' Pushes one style's settings to the active layer. With no active layer, nothing is stored and
    ''' IsDirty is left alone, though the field change made by EditLayerStyle stays in the view
    ''' model.
    ''' </summary>
    Private Sub ApplyLayerStyle(Of T As LayerEffect)(settings As T)
        If _activeLayer IsNot Nothing Then
            If settings.Enabled Then
                ' A clone is stored rather than the field's own instance, so later edits to the
                ' field reach the layer only through another call here.
                _effectsService.SetEffect(Of T)(_activeLayer, DirectCast(settings.Clone(), T))
            Else
                ' Disabling removes the whole effect from the layer; its settings stay in the
                ' view-model field, so re-enabling stores them again unchanged.
                _effectsService.RemoveEffect(Of T)(_activeLayer)
            End If
            ' Set both when storing and when removing, since either one alters the layer.
            _currentDocument.IsDirty = True
        End If
    End Sub

    Private Sub ApplyLayerStroke()
        Me.ApplyLayerStyle(Of StrokeEffect)(_layerStroke)
    End Sub

    Private Sub ApplyColorOverlay()
        Me.ApplyLayerStyle(Of ColorOverlayEffect)(_colorOverlay)
    End Sub

    Private Sub ApplyGradientOverlay()
        Me.ApplyLayerStyle(Of GradientOverlayEffect)(_gradientOverlay)
    End Sub

    Private Sub ApplyBevel()
        Me.ApplyLayerStyle(Of BevelEmbossEffect)(_bevel)
    End Sub

    ''' <summary>
    ''' Builds a display brush from a colour, passing alpha first as FromArgb expects; freezing
    ''' makes the brush immutable and usable from any thread. A new brush is built on each read of a
    ''' brush property.
    ''' </summary>
    Private Shared Function ToBrush(c As ColorRgba) As Brush
        Dim brush As New SolidColorBrush(System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B))
        brush.Freeze()
        Return brush
    End Function

    Public Property LayerStrokeEnabled As Boolean
        Get
            Return _layerStroke.Enabled
        End Get
        Set(value As Boolean)
            ' Enabling or disabling goes through the same apply step as any other edit, which is
            ' what adds the effect to the layer or removes it.
            EditLayerStyle("Edit layer stroke enabled", Sub() _layerStroke.Enabled = value, AddressOf ApplyLayerStroke, "LayerStrokeEnabled")
        End Set
    End Property

    Public Property LayerStrokeWidth As Single
        Get
            Return _layerStroke.Width
        End Get
        Set(value As Single)
            ' Widths of 0 and up are accepted; negative, NaN or infinite values are ignored
            ' silently, unlike the group setters, which throw. The same check guards the size,
            ' distance, softness, length, spacing and width setters below.
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit layer stroke width", Sub() _layerStroke.Width = value, AddressOf ApplyLayerStroke, "LayerStrokeWidth")
            End If
        End Set
    End Property

    Public Property LayerStrokePosition As Integer
        Get
            Return CInt(_layerStroke.Position)
        End Get
        Set(value As Integer)
            ' Only 0, 1 and 2 are cast to StrokePosition; any other integer, such as 3, is
            ' ignored.
            If value >= 0 AndAlso value <= 2 Then
                EditLayerStyle("Edit layer stroke position", Sub() _layerStroke.Position = CType(value, StrokePosition), AddressOf ApplyLayerStroke, "LayerStrokePosition")
            End If
        End Set
    End Property

    Public Property LayerStrokeOpacity As Single
        Get
            Return _layerStroke.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit layer stroke opacity", Sub() _layerStroke.Opacity = value, AddressOf ApplyLayerStroke, "LayerStrokeOpacity")
        End Set
    End Property

    Public Property LayerStrokeColor As ColorRgba
        Get
            Return _layerStroke.Color
        End Get
        Set(value As ColorRgba)
            ' Colour setters also announce the matching brush name, because the brush property is
            ' derived from the colour and has no setter of its own to raise it.
            EditLayerStyle("Edit layer stroke color", Sub() _layerStroke.Color = value, AddressOf ApplyLayerStroke, "LayerStrokeColor", "LayerStrokeBrush")
        End Set
    End Property

    Public ReadOnly Property LayerStrokeBrush As Brush
        Get
            Return ToBrush(_layerStroke.Color)
        End Get
    End Property

    Public Property ColorOverlayEnabled As Boolean
        Get
            Return _colorOverlay.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit color overlay enabled", Sub() _colorOverlay.Enabled = value, AddressOf ApplyColorOverlay, "ColorOverlayEnabled")
        End Set
    End Property

    Public Property ColorOverlayOpacity As Single
        Get
            Return _colorOverlay.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit color overlay opacity", Sub() _colorOverlay.Opacity = value, AddressOf ApplyColorOverlay, "ColorOverlayOpacity")
        End Set
    End Property

    Public Property ColorOverlayColor As ColorRgba
        Get
            Return _colorOverlay.Color
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit color overlay color", Sub() _colorOverlay.Color = value, AddressOf ApplyColorOverlay, "ColorOverlayColor", "ColorOverlayBrush")
        End Set
    End Property

    Public ReadOnly Property ColorOverlayBrush As Brush
        Get
            Return ToBrush(_colorOverlay.Color)
        End Get
    End Property

    Public Property GradientOverlayEnabled As Boolean
        Get
            Return _gradientOverlay.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit gradient overlay enabled", Sub() _gradientOverlay.Enabled = value, AddressOf ApplyGradientOverlay, "GradientOverlayEnabled")
        End Set
    End Property

    Public Property GradientOverlayAngle As Single
        Get
            Return _gradientOverlay.Angle
        End Get
        Set(value As Single)
            ' Angles only need to be finite; any finite value, such as 720 or -45, is passed on as
            ' given.
            If Single.IsFinite(value) Then
                EditLayerStyle("Edit gradient overlay angle", Sub() _gradientOverlay.Angle = value, AddressOf ApplyGradientOverlay, "GradientOverlayAngle")
            End If
        End Set
    End Property

    Public Property GradientOverlayOpacity As Single
        Get
            Return _gradientOverlay.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit gradient overlay opacity", Sub() _gradientOverlay.Opacity = value, AddressOf ApplyGradientOverlay, "GradientOverlayOpacity")
        End Set
    End Property

    Public Property GradientOverlayStartColor As ColorRgba
        Get
            Return _gradientOverlay.StartColor
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit gradient start color", Sub() _gradientOverlay.StartColor = value, AddressOf ApplyGradientOverlay, "GradientOverlayStartColor", "GradientOverlayStartBrush")
        End Set
    End Property

    Public Property GradientOverlayEndColor As ColorRgba
        Get
            Return _gradientOverlay.EndColor
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit gradient end color", Sub() _gradientOverlay.EndColor = value, AddressOf ApplyGradientOverlay, "GradientOverlayEndColor", "GradientOverlayEndBrush")
        End Set
    End Property

    Public ReadOnly Property GradientOverlayStartBrush As Brush
        Get
            Return ToBrush(_gradientOverlay.StartColor)
        End Get
    End Property

    Public ReadOnly Property GradientOverlayEndBrush As Brush
        Get
            Return ToBrush(_gradientOverlay.EndColor)
        End Get
    End Property

    Public Property BevelEnabled As Boolean
        Get
            Return _bevel.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit bevel enabled", Sub() _bevel.Enabled = value, AddressOf ApplyBevel, "BevelEnabled")
        End Set
    End Property

    Public Property BevelSize As Single
        Get
            Return _bevel.Size
        End Get
        Set(value As Single)
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit bevel size", Sub() _bevel.Size = value, AddressOf ApplyBevel, "BevelSize")
            End If
        End Set
    End Property

    Public Property BevelAngle As Single
        Get
            Return _bevel.Angle
        End Get
        Set(value As Single)
            If Single.IsFinite(value) Then
                EditLayerStyle("Edit bevel light angle", Sub() _bevel.Angle = value, AddressOf ApplyBevel, "BevelAngle")
            End If
        End Set
    End Property

    Public Property BevelOpacity As Single
        Get
            Return _bevel.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit bevel opacity", Sub() _bevel.Opacity = value, AddressOf ApplyBevel, "BevelOpacity")
        End Set
    End Property

    Public Property BevelHighlightColor As ColorRgba
        Get
            Return _bevel.HighlightColor
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit bevel highlight color", Sub() _bevel.HighlightColor = value, AddressOf ApplyBevel, "BevelHighlightColor", "BevelHighlightBrush")
        End Set
    End Property

    Public Property BevelShadowColor As ColorRgba
        Get
            Return _bevel.ShadowColor
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit bevel shadow color", Sub() _bevel.ShadowColor = value, AddressOf ApplyBevel, "BevelShadowColor", "BevelShadowBrush")
        End Set
    End Property

    Public ReadOnly Property BevelHighlightBrush As Brush
        Get
            Return ToBrush(_bevel.HighlightColor)
        End Get
    End Property

    Public ReadOnly Property BevelShadowBrush As Brush
        Get
            Return ToBrush(_bevel.ShadowColor)
        End Get
    End Property

    Public Property GradientOverlayStyle As Integer
        Get
            Return CInt(_gradientOverlay.Style)
        End Get
        Set(value As Integer)
            ' Only 0 and 1 are cast to GradientStyle; other integers are ignored.
            If value >= 0 AndAlso value <= 1 Then
                EditLayerStyle("Edit gradient style", Sub() _gradientOverlay.Style = CType(value, GradientStyle), AddressOf ApplyGradientOverlay, "GradientOverlayStyle")
            End If
        End Set
    End Property

    Private Sub ApplySatin()
        Me.ApplyLayerStyle(Of SatinEffect)(_satin)
    End Sub

    Public Property SatinEnabled As Boolean
        Get
            Return _satin.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit satin enabled", Sub() _satin.Enabled = value, AddressOf ApplySatin, "SatinEnabled")
        End Set
    End Property

    Public Property SatinDistance As Single
        Get
            Return _satin.Distance
        End Get
        Set(value As Single)
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit satin distance", Sub() _satin.Distance = value, AddressOf ApplySatin, "SatinDistance")
            End If
        End Set
    End Property

    Public Property SatinAngle As Single
        Get
            Return _satin.Angle
        End Get
        Set(value As Single)
            If Single.IsFinite(value) Then
                EditLayerStyle("Edit satin angle", Sub() _satin.Angle = value, AddressOf ApplySatin, "SatinAngle")
            End If
        End Set
    End Property

    Public Property SatinSoftness As Single
        Get
            Return _satin.Softness
        End Get
        Set(value As Single)
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit satin softness", Sub() _satin.Softness = value, AddressOf ApplySatin, "SatinSoftness")
            End If
        End Set
    End Property

    Public Property SatinOpacity As Single
        Get
            Return _satin.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit satin opacity", Sub() _satin.Opacity = value, AddressOf ApplySatin, "SatinOpacity")
        End Set
    End Property

    Public Property SatinColor As ColorRgba
        Get
            Return _satin.Color
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit satin color", Sub() _satin.Color = value, AddressOf ApplySatin, "SatinColor", "SatinBrush")
        End Set
    End Property

    Public ReadOnly Property SatinBrush As Brush
        Get
            Return ToBrush(_satin.Color)
        End Get
    End Property

    Private Sub ApplyLongShadow()
        Me.ApplyLayerStyle(Of LongShadowEffect)(_longShadow)
    End Sub

    Public Property LongShadowEnabled As Boolean
        Get
            Return _longShadow.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit long shadow enabled", Sub() _longShadow.Enabled = value, AddressOf ApplyLongShadow, "LongShadowEnabled")
        End Set
    End Property

    Public Property LongShadowLength As Single
        Get
            Return _longShadow.Length
        End Get
        Set(value As Single)
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit long shadow length", Sub() _longShadow.Length = value, AddressOf ApplyLongShadow, "LongShadowLength")
            End If
        End Set
    End Property

    Public Property LongShadowAngle As Single
        Get
            Return _longShadow.Angle
        End Get
        Set(value As Single)
            If Single.IsFinite(value) Then
                EditLayerStyle("Edit long shadow angle", Sub() _longShadow.Angle = value, AddressOf ApplyLongShadow, "LongShadowAngle")
            End If
        End Set
    End Property

    Public Property LongShadowOpacity As Single
        Get
            Return _longShadow.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit long shadow opacity", Sub() _longShadow.Opacity = value, AddressOf ApplyLongShadow, "LongShadowOpacity")
        End Set
    End Property

    Public Property LongShadowFade As Single
        Get
            Return _longShadow.Fade
        End Get
        Set(value As Single)
            EditLayerStyle("Edit long shadow fade", Sub() _longShadow.Fade = value, AddressOf ApplyLongShadow, "LongShadowFade")
        End Set
    End Property

    Public Property LongShadowColor As ColorRgba
        Get
            Return _longShadow.Color
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit long shadow color", Sub() _longShadow.Color = value, AddressOf ApplyLongShadow, "LongShadowColor", "LongShadowBrush")
        End Set
    End Property

    Public ReadOnly Property LongShadowBrush As Brush
        Get
            Return ToBrush(_longShadow.Color)
        End Get
    End Property

    Private Sub ApplyRipple()
        Me.ApplyLayerStyle(Of RippleEffect)(_ripple)
    End Sub

    Public Property RippleEnabled As Boolean
        Get
            Return _ripple.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit ripple enabled", Sub() _ripple.Enabled = value, AddressOf ApplyRipple, "RippleEnabled")
        End Set
    End Property

    Public Property RippleCount As Integer
        Get
            Return _ripple.Count
        End Get
        Set(value As Integer)
            ' Counts from 0 through 64 inclusive are accepted; 65 or -1 is ignored.
            If value >= 0 AndAlso value <= 64 Then
                EditLayerStyle("Edit ripple count", Sub() _ripple.Count = value, AddressOf ApplyRipple, "RippleCount")
            End If
        End Set
    End Property

    Public Property RippleSpacing As Single
        Get
            Return _ripple.Spacing
        End Get
        Set(value As Single)
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit ripple spacing", Sub() _ripple.Spacing = value, AddressOf ApplyRipple, "RippleSpacing")
            End If
        End Set
    End Property

    Public Property RippleWidth As Single
        Get
            Return _ripple.Width
        End Get
        Set(value As Single)
            If Single.IsFinite(value) AndAlso Not (value < 0F) Then
                EditLayerStyle("Edit ripple width", Sub() _ripple.Width = value, AddressOf ApplyRipple, "RippleWidth")
            End If
        End Set
    End Property

    Public Property RippleOpacity As Single
        Get
            Return _ripple.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit ripple opacity", Sub() _ripple.Opacity = value, AddressOf ApplyRipple, "RippleOpacity")
        End Set
    End Property

    Public Property RippleFade As Single
        Get
            Return _ripple.Fade
        End Get
        Set(value As Single)
            EditLayerStyle("Edit ripple fade", Sub() _ripple.Fade = value, AddressOf ApplyRipple, "RippleFade")
        End Set
    End Property

    Public Property RippleColor As ColorRgba
        Get
            Return _ripple.Color
        End Get
        Set(value As ColorRgba)
            EditLayerStyle("Edit ripple color", Sub() _ripple.Color = value, AddressOf ApplyRipple, "RippleColor", "RippleBrush")
        End Set
    End Property

    Public ReadOnly Property RippleBrush As Brush
        Get
            Return ToBrush(_ripple.Color)
        End Get
    End Property

    Private Sub ApplyNoise()
        Me.ApplyLayerStyle(Of NoiseEffect)(_noise)
    End Sub

    Public Property NoiseEnabled As Boolean
        Get
            Return _noise.Enabled
        End Get
        Set(value As Boolean)
            EditLayerStyle("Edit noise enabled", Sub() _noise.Enabled = value, AddressOf ApplyNoise, "NoiseEnabled")
        End Set
    End Property

    Public Property NoiseAmount As Single
        Get
            Return _noise.Amount
        End Get
        Set(value As Single)
            EditLayerStyle("Edit noise amount", Sub() _noise.Amount = value, AddressOf ApplyNoise, "NoiseAmount")
        End Set
    End Property

    Public Property NoiseGrainSize As Single
        Get
            Return _noise.GrainSize
        End Get
        Set(value As Single)
            ' Unlike the other size checks, zero is rejected too: 0 and negatives are ignored,
            ' while 0.01 is accepted.
            If Single.IsFinite(value) AndAlso Not (value <= 0F) Then
                EditLayerStyle("Edit noise grain size", Sub() _noise.GrainSize = value, AddressOf ApplyNoise, "NoiseGrainSize")
            End If
        End Set
    End Property

    Public Property NoiseSeed As Integer
        Get
            Return _noise.Seed
        End Get
        Set(value As Integer)
            EditLayerStyle("Edit noise seed", Sub() _noise.Seed = value, AddressOf ApplyNoise, "NoiseSeed")
        End Set
    End Property

    ''' <summary>
    ''' Reloads each style's settings field through LoadStyle, passing the current instance, then
    ''' announces every style property so the bindings re-read them. It neither calls the Apply
    ''' methods nor uses ExecuteDocumentEdit, so nothing is written back to the layer and IsDirty is
    ''' not touched here.
    ''' </summary>
    Private Sub RefreshLayerStyleProperties()
        _layerStroke = Me.LoadStyle(Of StrokeEffect)(_layerStroke)
        _colorOverlay = Me.LoadStyle(Of ColorOverlayEffect)(_colorOverlay)
        _gradientOverlay = Me.LoadStyle(Of GradientOverlayEffect)(_gradientOverlay)
        _bevel = Me.LoadStyle(Of BevelEmbossEffect)(_bevel)
        _satin = Me.LoadStyle(Of SatinEffect)(_satin)
        _longShadow = Me.LoadStyle(Of LongShadowEffect)(_longShadow)
        _ripple = Me.LoadStyle(Of RippleEffect)(_ripple)
        _noise = Me.LoadStyle(Of NoiseEffect)(_noise)
        ' Texture properties are refreshed after the fields are reloaded and before the
        ' notifications are raised.
        RefreshTextureProperties()
        ' Together the two arrays name each style property in this file, but not group offset or
        ' outline. A new or renamed style property must be added here as well as in its setter, or
        ' its binding will show stale values after a refresh.
        For Each name In New String() {"GradientOverlayStyle", "SatinEnabled", "SatinDistance", "SatinAngle", "SatinSoftness", "SatinOpacity", "SatinColor", "SatinBrush", "LongShadowEnabled", "LongShadowLength", "LongShadowAngle", "LongShadowOpacity", "LongShadowFade", "LongShadowColor", "LongShadowBrush", "RippleEnabled", "RippleCount", "RippleSpacing", "RippleWidth", "RippleOpacity", "RippleFade", "RippleColor", "RippleBrush", "NoiseEnabled", "NoiseAmount", "NoiseGrainSize", "NoiseSeed"}
            OnPropertyChanged(name)
        Next
        For Each name In New String() {"LayerStrokeEnabled", "LayerStrokeWidth", "LayerStrokePosition", "LayerStrokeOpacity", "LayerStrokeColor", "LayerStrokeBrush", "ColorOverlayEnabled", "ColorOverlayOpacity", "ColorOverlayColor", "ColorOverlayBrush", "GradientOverlayEnabled", "GradientOverlayAngle", "GradientOverlayOpacity", "GradientOverlayStartColor", "GradientOverlayEndColor", "GradientOverlayStartBrush", "GradientOverlayEndBrush", "BevelEnabled", "BevelSize", "BevelAngle", "BevelOpacity", "BevelHighlightColor", "BevelShadowColor", "BevelHighlightBrush", "BevelShadowBrush"}
            OnPropertyChanged(name)
        Next
    End Sub

#End Region

End Class
End Namespace
