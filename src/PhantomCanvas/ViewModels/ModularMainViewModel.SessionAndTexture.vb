' Holds the session, texture-effect, brush and layer-selection part of the main view model. Every
' document change goes through DocumentSession. Edits are opened by BeginDocumentEdit, either
' directly, through ExecuteDocumentEdit, or held open across a transform gesture. When the session
' replaces its document, BindSessionDocument repoints _currentDocument, the active layer and the
' timeline, then raises every dependent property, while the shared _bindingDocument flag keeps
' setters echoed back by the UI from opening edits. The texture effect is edited on a cached copy
' that LoadStyle reloads from the active layer and ApplyTexture hands back. The constructor builds
' the services, then the first document, then the session, and only then the commands.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Infrastructure.Services

Namespace ViewModels
Partial Public Class ModularMainViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    '================================================================================================================================================================
    ' EFFECTS PROPERTIES
    '================================================================================================================================================================
#Region "Effects"

    ' The per-type effect caches
    Private _layerStroke As New StrokeEffect With {.Enabled = False}
    Private _colorOverlay As New ColorOverlayEffect With {.Enabled = False}
    Private _gradientOverlay As New GradientOverlayEffect With {.Enabled = False}
    Private _bevel As New BevelEmbossEffect With {.Enabled = False}
    Private _satin As New SatinEffect With {.Enabled = False}
    Private _longShadow As New LongShadowEffect With {.Enabled = False}
    Private _ripple As New RippleEffect With {.Enabled = False}
    Private _noise As New NoiseEffect With {.Enabled = False}
    ''' <summary>
    ''' _texture is the cache this file reloads and edits. RefreshTextureProperties replaces the
    ''' whole instance with LoadStyle's clone, so code must read the field each time rather than
    ''' keep a reference to an older instance.
    ''' </summary>
    Private _texture As New ImageTextureEffect With {.Enabled = False}

    ' Returns a copy of the layer's existing effect of the same type so its
    ' properties flow into the editing caches. When the layer has no such
    ' effect a disabled copy of the current cache is returned.
    Private Function LoadStyle(Of T As LayerEffect)(current As T) As T
        ' With no active layer the effects service is not asked and existing stays Nothing, so the
        ' current cache becomes the source.
        Dim existing = If(_activeLayer Is Nothing, Nothing, _effectsService.GetEffect(Of T)(_activeLayer))
        Dim source As LayerEffect = If(existing, current)
        Dim result As T = DirectCast(source.Clone(), T)
        ' Example: the layer has a texture effect with Scale 2, so the cache becomes a clone with
        ' Scale 2 and the layer's own Enabled state. If the layer has none, the result is a clone
        ' of the current cache with its settings kept but Enabled False, so switching layers
        ' carries the last settings over while the effect stays off.
        If existing Is Nothing Then result.Enabled = False
        Return result
    End Function

#End Region
    '================================================================================================================================================================
    ' LIVE DOCUMENT TRANSFORMS
    '================================================================================================================================================================
#Region "Live Document Transforms"

    Public ReadOnly Property Session As DocumentSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>
    ''' True only while a document is loaded and its timeline is previewing. The value is read from
    ''' the timeline rather than stored here, which is why OnTimelineStateChanged raises it again.
    ''' </summary>
    Public ReadOnly Property IsAnimationPreview As Boolean
        Get
            Return _currentDocument IsNot Nothing AndAlso
                   _currentDocument.Timeline.IsPreviewing
        End Get
    End Property

    ''' <summary>
    ''' Content edits need both no running export and no preview. BeginDocumentEdit throws when this
    ''' is False, so callers check it first.
    ''' </summary>
    Public ReadOnly Property CanEditContent As Boolean
        Get
            Return IsEditingEnabled AndAlso Not IsAnimationPreview
        End Get
    End Property

    Public ReadOnly Property UndoLabel As String
        Get
            Return _session.UndoLabel
        End Get
    End Property

    Public ReadOnly Property RedoLabel As String
        Get
            Return _session.RedoLabel
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt from the session's labels on every read. The entry whose index equals
    ''' HistoryPosition gets a dot, the others three spaces so the text lines up. Example: labels
    ''' Add circle and Move with position 1 give "   Add circle" and "● Move".
    ''' </summary>
    Public ReadOnly Property HistoryEntries As ObservableCollection(Of String)
        Get
            Return New ObservableCollection(Of String)(
                _session _
                .HistoryLabels _
                .Select(Function(label, index) If(index = _session.HistoryPosition, "● ", "   ") & label))
        End Get
    End Property

    Public Property UndoCommand As ICommand
    Public Property RedoCommand As ICommand

    ''' <summary>
    ''' Runs once from the constructor, after _currentDocument, _activeLayer and TimelineViewModel
    ''' exist. The active layer id is written into the document before the session wraps it, so the
    ''' session's document records which layer is active and BindSessionDocument can look it up
    ''' later.
    ''' </summary>
    Private Sub InitializeSession()
        _currentDocument.ActiveLayerId = _activeLayer?.Id
        _session = New DocumentSession(_currentDocument, True)
        TimelineViewModel.Session = _session
        UndoCommand = New RelayCommand(AddressOf Undo, AddressOf CanUndo)
        RedoCommand = New RelayCommand(AddressOf Redo, AddressOf CanRedo)
        ' From here on, a document swap inside the session rebinds this view model, and each
        ' history change refreshes labels, the timeline and commands.
        AddHandler _session.DocumentReplaced, AddressOf BindSessionDocument
        AddHandler _session.HistoryChanged, AddressOf OnHistoryChanged
        AddHandler TimelineViewModel.PropertyChanged, AddressOf OnTimelineStateChanged
        InitializeArrangeCommands()
        InitializeIsolationCommands()
    End Sub

    ' Set while BindSessionDocument rebinds, so setters pushed back by the UI open no edits.
    Private _bindingDocument As Boolean
    ' The edit a transform gesture holds open from Begin* until CommitTransform/CancelTransform.
    Private _transformEdit As DocumentEdit

    ''' <summary>
    ''' Returns Nothing while BindSessionDocument runs, so callers must accept a Nothing edit.
    ''' Outside a rebind, an edit attempted during export or preview throws instead of being
    ''' ignored.
    ''' </summary>
    Public Function BeginDocumentEdit(label As String) As DocumentEdit
        If _bindingDocument Then Return Nothing
        If Not CanEditContent Then Throw New InvalidOperationException("Stop animation preview before editing base values.")
        Return _session.BeginEdit(label)
    End Function

    ''' <summary>
    ''' Quiet counterpart of BeginDocumentEdit for setters: it returns without acting while binding
    ''' or when content can't be edited. The action runs inside the Using block, so if it throws,
    ''' Commit is skipped and the edit is disposed uncommitted. Using accepts a Nothing edit, and
    ''' the later check only guards Commit.
    ''' </summary>
    Private Sub ExecuteDocumentEdit(label As String, action As Action)
        If _bindingDocument OrElse Not CanEditContent Then Return
        Using edit = BeginDocumentEdit(label)
            action()
            If edit Is Nothing Then Return
            edit.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Every edit command is disabled during export or animation preview before its own condition
    ''' is asked. Its action opens its own labelled edit, so that label names the undo step.
    ''' </summary>
    Private Function CreateEditCommand(action As Action, Optional canExecute As Func(Of Boolean) = Nothing) As ICommand
        ' Example: DeleteCommand's predicate is asked only after the export and preview checks
        ' pass. A command built without a predicate is enabled whenever those two checks pass.
        Return New RelayCommand(action,
                                Function() IsEditingEnabled AndAlso
                                           CanEditContent AndAlso
                                           If(canExecute Is Nothing, True, canExecute()))
    End Function

    ''' <summary>
    ''' Opens the edit that a transform gesture keeps open across its previews, and only one may be
    ''' open at a time. If the transform service refuses to begin, the edit is closed uncommitted
    ''' and the field cleared before the exception propagates, so the next gesture isn't blocked by
    ''' "already active".
    ''' </summary>
    Private Sub BeginTransformEdit(label As String, mode As TransformMode, pivot As Vec2)
        If _transformEdit IsNot Nothing Then
            Throw New InvalidOperationException("A transform is already active.")
        End If
        _transformEdit = BeginDocumentEdit(label)
        Try
            _transformService.Begin(_currentDocument, mode, pivot)
        Catch
            FinishTransformEdit(False)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Clears _transformEdit before touching the edit, so the gesture counts as finished from that
    ''' point on. With no open edit it does nothing. Passing False disposes without committing,
    ''' which the Catch in BeginTransformEdit relies on.
    ''' </summary>
    Private Sub FinishTransformEdit(commit As Boolean)
        Dim edit = _transformEdit
        _transformEdit = Nothing
        If edit Is Nothing Then Return
        If commit Then edit.Commit()
        edit.Dispose()
    End Sub

    ''' <summary>
    ''' Raised for any timeline property, not only preview changes. Raising the preview-derived
    ''' properties again and requerying commands keeps edit commands in step with whether a preview
    ''' is playing.
    ''' </summary>
    Private Sub OnTimelineStateChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged(NameOf(IsAnimationPreview))
        OnPropertyChanged(NameOf(CanEditContent))
        OnPropertyChanged(NameOf(ArrangeHint))
        RequeryCommands()
    End Sub

    ''' <summary>
    ''' Runs after each history change, including undo and redo. It refreshes the timeline view, the
    ''' undo and redo labels, the marked history list and CurrentDocument, then requeries commands.
    ''' </summary>
    Private Sub OnHistoryChanged()
        TimelineViewModel.Refresh()
        OnPropertyChanged(NameOf(UndoLabel))
        OnPropertyChanged(NameOf(RedoLabel))
        OnPropertyChanged(NameOf(HistoryEntries))
        OnPropertyChanged(NameOf(CurrentDocument))
        RequeryCommands()
    End Sub

    ''' <summary>
    ''' Handler for the session's DocumentReplaced event. The flag stays set for the whole rebind
    ''' and is cleared in Finally even if a handler throws, so setters the UI calls in answer to
    ''' these notifications return without opening edits.
    ''' </summary>
    Private Sub BindSessionDocument()
        _bindingDocument = True
        Try
            _currentDocument = _session.Document
            ' A missing or stale ActiveLayerId falls back to the first layer, and an empty layer
            ' list leaves _activeLayer Nothing with index -1. Example: the id names a deleted
            ' layer, FindLayer returns Nothing, and the first layer is chosen and its id written
            ' back.
            _activeLayer = _currentDocument.FindLayer(If(_currentDocument.ActiveLayerId, Guid.Empty))
            If _activeLayer Is Nothing Then _activeLayer = _currentDocument.Layers.FirstOrDefault()
            _selectedLayerIndex = If(_activeLayer Is Nothing, -1, _currentDocument.Layers.IndexOf(_activeLayer))
            _currentDocument.ActiveLayerId = _activeLayer?.Id
            TimelineViewModel.Document = _currentDocument
            ' The backing fields above were written directly, not through setters, so every
            ' property that depends on them is raised by hand here.
            For Each [property] In {NameOf(CurrentDocument), NameOf(Layers), NameOf(LayerDisplayNames),
                                  NameOf(SelectedNodes), NameOf(ActiveLayer), NameOf(ActiveLayerName),
                                  NameOf(SelectedLayerIndex), NameOf(ActiveLayerBlendMode),
                                  NameOf(CameraX), NameOf(CameraY), NameOf(CameraWidth),
                                  NameOf(CameraHeight), NameOf(CameraZoom), NameOf(IsAnimationPreview),
                                  NameOf(CanEditContent)}
                OnPropertyChanged([property])
            Next
            ' Effect caches are reloaded from the new active layer after the notifications.
            ' Isolation and the selected-node views are then revalidated against the new document
            ' before commands are requeried.
            RefreshEffectProperties()
            RevalidateIsolation()
            RaiseSelectedPropertiesChanged()
            RequeryCommands()
        Finally
            _bindingDocument = False
        End Try
    End Sub

#End Region
    '================================================================================================================================================================
    ' TEXTURE PROPERTIES
    '================================================================================================================================================================
#Region "Texture"

    ''' <summary>
    ''' Hands the whole _texture cache to ApplyLayerStyle. Every texture setter passes this method
    ''' as its apply step.
    ''' </summary>
    Private Sub ApplyTexture()
        ApplyLayerStyle(_texture)
    End Sub

    ''' <summary>
    ''' Decodes an image file (TIFF, PNG, JPEG, BMP, GIF, WebP, HEIC, or anything
    ''' else WIC supports on the running OS) into an <see cref="ImageTexture"/>
    ''' for the texture effect. Multi-frame images load their first frame.
    ''' </summary>
    Public Shared Function DecodeTextureFile(path As String) As ImageTexture
        Const MaxDimension = ImageTexture.MaxSide
        Dim frame As BitmapSource
        ' BitmapCacheOption.OnLoad decodes the frame fully while the stream is open, so frame
        ' stays usable after the Using block closes the file.
        Using stream = System.IO.File.OpenRead(path)
            Dim decoder = BitmapDecoder.Create(stream,
                                               BitmapCreateOptions.PreservePixelFormat,
                                               BitmapCacheOption.OnLoad)
            ' A decoder with no frames is reported as invalid data rather than indexing past the
            ' end. Multi-frame files keep only frame 0.
            If decoder.Frames.Count = 0 Then
                Throw New InvalidDataException("The file contains no image.")
            End If
            frame = decoder.Frames(0)
        End Using
        ' The limit is checked on the decoded frame's size before conversion, so an oversized file
        ' fails before the pixel buffer is allocated.
        If frame.PixelWidth > MaxDimension OrElse frame.PixelHeight > MaxDimension Then
            Throw New InvalidDataException(
                $"The image is {frame.PixelWidth}×{frame.PixelHeight}; textures can be at most {MaxDimension} pixels per side.")
        End If
        ' Whatever format the file was stored in, the frame is converted once to 32-bit BGRA with
        ' alpha, which is the layout ImageTexture receives.
        Dim converted = New FormatConvertedBitmap(frame, PixelFormats.Bgra32, Nothing, 0)
        ' Holds one UInteger per pixel, and the stride is width*4 bytes. Example: a 300×200 image
        ' fills 60,000 entries with a 1,200-byte stride.
        Dim pixels(frame.PixelWidth * frame.PixelHeight - 1) As UInteger
        converted.CopyPixels(pixels, frame.PixelWidth * 4, 0)
        Return New ImageTexture(frame.PixelWidth, frame.PixelHeight, pixels)
    End Function

    ''' <summary>
    ''' A Nothing image is rejected before any edit opens.
    ''' </summary>
    Public Sub SetTextureImage(image As ImageTexture, name As String)
        If image Is Nothing Then Throw New ArgumentNullException(NameOf(image))
        ' The mutation, ApplyTexture and the names to raise form one labelled edit.
        ' TextureImageName, TextureEnabled and TexturePreview are all raised because the lambda
        ' changes the name, the flag and the image together.
        EditLayerStyle("Load texture image",
                       Sub()
                           _texture.Image = image
                           ' A Nothing name is stored as an empty string; assigning an image also
                           ' switches the texture effect on.
                           _texture.ImageName = If(name, String.Empty)
                           _texture.Enabled = True
                       End Sub,
                       AddressOf ApplyTexture,
                       NameOf(TextureImageName), NameOf(TextureEnabled), NameOf(TexturePreview))
    End Sub

    Public Property TextureEnabled As Boolean
        Get
            Return _texture.Enabled
        End Get
        Set(value As Boolean)
            ' Toggling changes only Enabled; the image and the other settings stay in the cache.
            EditLayerStyle("Edit texture enabled",
                           Sub() _texture.Enabled = value,
                           AddressOf ApplyTexture,
                           NameOf(TextureEnabled))
        End Set
    End Property

    Public ReadOnly Property TextureImageName As String
        Get
            ' Example: ImageName "bricks" with a 256×128 image gives "bricks (256×128)". An empty
            ' name gives "Image (256×128)", and no image gives "No image".
            If _texture.Image Is Nothing Then Return "No image"
            Dim name = If(String.IsNullOrEmpty(_texture.ImageName), "Image", _texture.ImageName)
            Return $"{name} ({_texture.Image.Width}×{_texture.Image.Height})"
        End Get
    End Property

    Public ReadOnly Property TexturePreview As ImageSource
        Get
            Dim image = _texture.Image
            If image Is Nothing Then Return Nothing
            ' Builds a new WPF bitmap from a copy of the texture pixels on every read, at 96 DPI
            ' with a stride of width*4. Freezing makes it immutable and usable from other threads.
            Dim bitmap = BitmapSource.Create(image.Width, image.Height, 96, 96,
                                             PixelFormats.Bgra32, Nothing, image.CopyPixels(),
                                             image.Width * 4)
            bitmap.Freeze()
            Return bitmap
        End Get
    End Property

    Public Property TextureFit As Integer
        Get
            Return CInt(_texture.Fit)
        End Get
        Set(value As Integer)
            ' Only 0 and 1 are passed on as TextureFit values. Anything else returns before an
            ' edit opens, so a bad UI value creates no undo step.
            If value < 0 OrElse value > 1 Then Return
            EditLayerStyle("Edit texture fit",
                           Sub() _texture.Fit = CType(value, PhantomCanvas.Core.Effects.TextureFit),
                           AddressOf ApplyTexture,
                           NameOf(TextureFit))
        End Set
    End Property

    Public Property TextureBlend As Integer
        Get
            Return CInt(_texture.Blend)
        End Get
        Set(value As Integer)
            ' Only 0..3 are accepted as TextureBlend values. Other values are ignored.
            If value < 0 OrElse value > 3 Then Return
            EditLayerStyle("Edit texture blend",
                           Sub() _texture.Blend = CType(value, PhantomCanvas.Core.Effects.TextureBlend),
                           AddressOf ApplyTexture,
                           NameOf(TextureBlend))
        End Set
    End Property

    Public Property TextureScale As Single
        Get
            Return _texture.Scale
        End Get
        Set(value As Single)
            ' Rejects NaN, infinities, zero and negatives. For example, 0 or -1 leaves the scale
            ' unchanged and opens no edit.
            If Not Single.IsFinite(value) OrElse value <= 0 Then Return
            EditLayerStyle("Edit texture scale",
                           Sub() _texture.Scale = value,
                           AddressOf ApplyTexture,
                           NameOf(TextureScale))
        End Set
    End Property

    Public Property TextureOffsetX As Single
        Get
            Return _texture.Offset.X
        End Get
        Set(value As Single)
            ' Each axis rebuilds the Vec2 from the new value and the other stored axis. Both axes
            ' share one edit label.
            If Not Single.IsFinite(value) Then Return
            EditLayerStyle("Edit texture offset",
                           Sub() _texture.Offset = New Vec2(value, _texture.Offset.Y),
                           AddressOf ApplyTexture,
                           NameOf(TextureOffsetX))
        End Set
    End Property

    Public Property TextureOffsetY As Single
        Get
            Return _texture.Offset.Y
        End Get
        Set(value As Single)
            If Not Single.IsFinite(value) Then Return
            EditLayerStyle("Edit texture offset",
                           Sub() _texture.Offset = New Vec2(_texture.Offset.X, value),
                           AddressOf ApplyTexture,
                           NameOf(TextureOffsetY))
        End Set
    End Property

    Public Property TextureOpacity As Single
        Get
            Return _texture.Opacity
        End Get
        Set(value As Single)
            EditLayerStyle("Edit texture opacity",
                           Sub() _texture.Opacity = value,
                           AddressOf ApplyTexture,
                           NameOf(TextureOpacity))
        End Set
    End Property

#End Region
    '================================================================================================================================================================
    ' REFRESH EFFECT PROPERTIES
    '================================================================================================================================================================
#Region "RefreshEffectProperties"

    ''' <summary>
    ''' Reloads the texture cache from the active layer, then raises every texture property, because
    ''' the whole cache instance may have been replaced.
    ''' </summary>
    Private Sub RefreshTextureProperties()
        _texture = LoadStyle(_texture)
        For Each [property] In {NameOf(TextureEnabled), NameOf(TextureImageName), NameOf(TexturePreview),
                                NameOf(TextureFit), NameOf(TextureBlend), NameOf(TextureScale),
                                NameOf(TextureOffsetX), NameOf(TextureOffsetY), NameOf(TextureOpacity)}
            OnPropertyChanged([property])
        Next
    End Sub

#End Region
    '================================================================================================================================================================
    ' EXPORT / IMPORT STATE
    '================================================================================================================================================================
#Region "Export State"

    ''' <summary>
    ''' Cancelled by CancelExport. The field may be Nothing, which the ?. in CancelExport tolerates.
    ''' </summary>
    Private _exportCancellation As System.Threading.CancellationTokenSource

    ''' <summary>
    ''' False while an export runs. CanEditContent and every edit command test this, so no document
    ''' edit starts mid-export.
    ''' </summary>
    Public ReadOnly Property IsEditingEnabled As Boolean
        Get
            Return Not _isExporting
        End Get
    End Property

    Public Sub CancelExport()
        If _isExporting Then _exportCancellation?.Cancel()
    End Sub

    Public ReadOnly Property ExportStatus As String
        Get
            Return _exportStatus
        End Get
    End Property

    Public Function HasUnsavedChanges() As Boolean
        Return _session.HasUnsavedChanges()
    End Function

#End Region
    '================================================================================================================================================================
    ' BLEND MODE
    '================================================================================================================================================================
#Region "Blend Mode"

    ''' <summary>
    ''' Reads Normal when there is no active layer. The setter routes through ExecuteDocumentEdit,
    ''' so a change becomes one labelled edit and is ignored during a rebind or while editing is
    ''' blocked.
    ''' </summary>
    Public Property ActiveLayerBlendMode As LayerBlendMode
        Get
            Return If(_activeLayer Is Nothing, LayerBlendMode.Normal, _activeLayer.BlendMode)
        End Get
        Set(value As LayerBlendMode)
            ExecuteDocumentEdit("Edit active layer blend mode", Sub() OnActiveLayerBlendModeChanged(value))
        End Set
    End Property

#End Region
    '================================================================================================================================================================
    ' BRUSH DEFAULTS
    '================================================================================================================================================================
#Region "Brush"

    Private _activeTool As ToolKind = ToolKind.SelectTool
    ''' <summary>
    ''' Choosing a tool is not a document edit: it opens no edit and raises the change on every set,
    ''' even for an unchanged value.
    ''' </summary>
    Public Property ActiveTool As ToolKind
        Get
            Return _activeTool
        End Get
        Set(value As ToolKind)
            _activeTool = value
            OnPropertyChanged(NameOf(ActiveTool))
        End Set
    End Property

    Private _brushSize As Single = 12.0F
    Public Property BrushSize As Single
        Get
            Return _brushSize
        End Get
        Set(value As Single)
            ' Sizes below 1 are raised to 1, and no upper bound is applied here.
            _brushSize = Math.Max(1.0F, value)
            OnPropertyChanged(NameOf(BrushSize))
        End Set
    End Property

    Private _brushColor As ColorRgba = New ColorRgba(255, 255, 255, 64)
    Public Property BrushColor As ColorRgba
        Get
            Return _brushColor
        End Get
        Set(value As ColorRgba)
            _brushColor = value
            OnPropertyChanged(NameOf(BrushColor))
        End Set
    End Property

    Private _brushSpacing As Single = 6.0F
    Public Property BrushSpacing As Single
        Get
            Return _brushSpacing
        End Get
        Set(value As Single)
            ' Spacing may be zero but not negative.
            _brushSpacing = Math.Max(0.0F, value)
            OnPropertyChanged(NameOf(BrushSpacing))
        End Set
    End Property

    Private _brushHardness As Single = 0.8F
    Public Property BrushHardness As Single
        Get
            Return _brushHardness
        End Get
        Set(value As Single)
            _brushHardness = Math.Clamp(value, 0.0F, 1.0F)
            OnPropertyChanged(NameOf(BrushHardness))
        End Set
    End Property

    ''' <summary>
    ''' Opacity has no field of its own; it is the brush colour's alpha scaled to 0..1. Setting it
    ''' rebuilds the colour with the same RGB, and CByte rounds to the nearest byte with ties to
    ''' even. Example: 0.5 gives 127.5, stored as 128 and read back as 128/255 ≈ 0.502. The default
    ''' alpha 64 reads as about 0.251.
    ''' </summary>
    Public Property BrushOpacity As Single
        Get
            Return _brushColor.A / 255.0F
        End Get
        Set(value As Single)
            Dim clamped = Math.Clamp(value, 0.0F, 1.0F)
            _brushColor = New ColorRgba(_brushColor.R, _brushColor.G, _brushColor.B, CByte(clamped * 255.0F))
            ' BrushColor is raised as well, since its alpha byte changed.
            OnPropertyChanged(NameOf(BrushColor))
            OnPropertyChanged(NameOf(BrushOpacity))
        End Set
    End Property

    Private _brushFlow As Single = 0.7F
    Public Property BrushFlow As Single
        Get
            Return _brushFlow
        End Get
        Set(value As Single)
            _brushFlow = Math.Clamp(value, 0.0F, 1.0F)
            OnPropertyChanged(NameOf(BrushFlow))
        End Set
    End Property

    Private _brushTip As Integer = 1
    Public Property BrushTip As Integer
        Get
            Return _brushTip
        End Get
        Set(value As Integer)
            ' Clamped to 0..2, so 5 becomes 2 and -1 becomes 0.
            _brushTip = Math.Max(0, Math.Min(2, value))
            OnPropertyChanged(NameOf(BrushTip))
        End Set
    End Property

    Private _brushSoftSteps As Integer = 4
    Public Property BrushSoftSteps As Integer
        Get
            Return _brushSoftSteps
        End Get
        Set(value As Integer)
            ' Clamped to 1..16 steps.
            _brushSoftSteps = Math.Max(1, Math.Min(16, value))
            OnPropertyChanged(NameOf(BrushSoftSteps))
        End Set
    End Property

    Private _brushTextureDensity As Integer = 12
    Public Property BrushTextureDensity As Integer
        Get
            Return _brushTextureDensity
        End Get
        Set(value As Integer)
            ' Clamped to 1..64.
            _brushTextureDensity = Math.Max(1, Math.Min(64, value))
            OnPropertyChanged(NameOf(BrushTextureDensity))
        End Set
    End Property

    Private _brushJitter As Single = 0.25F
    Public Property BrushJitter As Single
        Get
            Return _brushJitter
        End Get
        Set(value As Single)
            _brushJitter = Math.Clamp(value, 0.0F, 1.0F)
            OnPropertyChanged(NameOf(BrushJitter))
        End Set
    End Property

    Private _strokeAngleThresholdDeg As Double = 10.0
    Public Property StrokeAngleThresholdDeg As Double
        Get
            Return _strokeAngleThresholdDeg
        End Get
        Set(value As Double)
            ' Clamped to 0..90 degrees, then stored and raised only when it differs from the
            ' stored value. Example: 120 becomes 90, and a second 120 raises nothing because it
            ' clamps to the same 90.
            Dim clamped = Math.Max(0.0, Math.Min(90.0, value))
            If Math.Abs(clamped - _strokeAngleThresholdDeg) > Double.Epsilon Then
                _strokeAngleThresholdDeg = clamped
                OnPropertyChanged(NameOf(StrokeAngleThresholdDeg))
            End If
        End Set
    End Property

#End Region
    '================================================================================================================================================================
    ' CONSTRUCTOR
    '================================================================================================================================================================
#Region "Constructor"

    Public Sub New()
        ' The view model builds the services it uses. Rendering starts on the GPU renderer;
        ' RenderCurrentDocument* switch to the CPU renderer when the GPU path fails.
        _renderingService = New RenderingService()
        _selectionService = New SelectionService(_renderingService)
        _transformService = New TransformService(_selectionService)
        _documentService = New DocumentService()
        _effectsService = New EffectsService()
        _animationService = New AnimationService()
        _persistenceService = New PersistenceService()
        _animationExportService = New AnimationExportService(AddressOf CreateExportRenderer, _animationService)
        _selectedRenderer = "GPU"

        ' The timeline view model must exist before InitializeSession, which assigns its Session
        ' and subscribes to its PropertyChanged.
        TimelineViewModel = New TimelineViewModel(_animationService)
        AddHandler TimelineViewModel.AddKeyframeRequested, AddressOf OnAddKeyframeRequested

        AddHandler _selectionService.SelectionChanged,
            Sub(doc)
                ' Selection events for any document other than the current one are ignored, so
                ' events from a document no longer shown don't refresh this view.
                If doc Is _currentDocument Then
                    OnPropertyChanged(NameOf(SelectedNodes))
                    RaiseSelectedPropertiesChanged()
                    RequeryCommands()
                End If
            End Sub
        AddHandler _transformService.TransformPreviewed,
            Sub(d)
                ' Previews update the selection display without requerying commands; the commit
                ' handler below does both.
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
            End Sub
        AddHandler _transformService.TransformCommitted,
            Sub(d)
                OnPropertyChanged(NameOf(SelectedNodes))
                RaiseSelectedPropertiesChanged()
                RequeryCommands()
            End Sub

        ' Initialize rendering pipeline
        SetRenderer(_selectedRenderer)

        ' Create a new document
        _currentDocument = _documentService.CreateDocument("Untitled")
        ' The first layer becomes active before InitializeSession copies its id into the document.
        _activeLayer = _currentDocument.Layers.FirstOrDefault()
        TimelineViewModel.Document = _currentDocument
        InitializeSession()

        ' Initialize commands
        AddCircleCommand = CreateEditCommand(AddressOf ExecuteAddCircle)
        AddEllipseCommand = CreateEditCommand(AddressOf ExecuteAddEllipse)
        AddCapsuleCommand = CreateEditCommand(AddressOf ExecuteAddCapsule)
        AddAnnulusCommand = CreateEditCommand(AddressOf ExecuteAddAnnulus)
        AddRectCommand = CreateEditCommand(AddressOf ExecuteAddRect, Function() True)
        AddPolygonCommand = CreateEditCommand(AddressOf ExecuteAddPolygon, Function() True)
        AddPolyCurveCommand = CreateEditCommand(AddressOf ExecuteAddPolyCurve, Function() True)
        AddBezierCommand = CreateEditCommand(AddressOf ExecuteAddBezier, Function() True)
        AddTextCommand = CreateEditCommand(AddressOf ExecuteAddText, Function() True)

        ' Delete and duplicate need at least one selected node. The predicate reads the live
        ' document each time commands are requeried.
        DeleteCommand = CreateEditCommand(AddressOf ExecuteDelete,
                                          Function() _currentDocument.SelectedNodes.Count > 0)
        DuplicateCommand = CreateEditCommand(AddressOf ExecuteDuplicate,
                                             Function() _currentDocument.SelectedNodes.Count > 0)
        AddLayerCommand = CreateEditCommand(AddressOf ExecuteAddLayer)
        RemoveLayerCommand = CreateEditCommand(AddressOf ExecuteRemoveLayer, AddressOf CanRemoveLayer)
        LayerUpCommand = CreateEditCommand(AddressOf ExecuteLayerUp, AddressOf CanMoveLayerUp)
        LayerDownCommand = CreateEditCommand(AddressOf ExecuteLayerDown, AddressOf CanMoveLayerDown)
        MoveToLayerCommand = CreateEditCommand(AddressOf ExecuteMoveToLayer, AddressOf CanMoveToLayer)
        ' The z move passes -1 for up and 1 for down.
        MoveNodeUpCommand = CreateEditCommand(Sub() MoveSelectedNodesZ(-1), Function() _currentDocument.SelectedNodes.Count > 0)
        MoveNodeDownCommand = CreateEditCommand(Sub() MoveSelectedNodesZ(1), Function() _currentDocument.SelectedNodes.Count > 0)

        ' Tool and file commands are plain RelayCommands, not wrapped by CreateEditCommand's
        ' export and preview checks.
        UseBrushCommand = New RelayCommand(Sub() ActiveTool = ToolKind.Brush)
        UseEraserCommand = New RelayCommand(Sub() ActiveTool = ToolKind.Eraser)
        UseSelectCommand = New RelayCommand(Sub() ActiveTool = ToolKind.SelectTool)
        UseShapeBuilderCommand = New RelayCommand(Sub() ActiveTool = ToolKind.ShapeBuilder)

        NewDocumentCommand = New RelayCommand(AddressOf ExecuteNewDocument)
        ExportPngCommand = New RelayCommand(AddressOf ExecuteExportPng)
        ExportSvgCommand = New RelayCommand(AddressOf ExecuteExportSvg)
        ExportGifCommand = New RelayCommand(AddressOf ExecuteExportGif)
        ExportVideoCommand = New RelayCommand(AddressOf ExecuteExportVideo)
        ExportPngSequenceCommand = New RelayCommand(AddressOf ExecuteExportPngSequence)
        ExportSpriteSheetCommand = New RelayCommand(AddressOf ExecuteExportSpriteSheet)
        SaveProjectCommand = New RelayCommand(AddressOf ExecuteSaveProject)
        OpenProjectCommand = New RelayCommand(AddressOf ExecuteOpenProject)

    End Sub

#End Region
    '================================================================================================================================================================
    ' BINDABLE PROPERTIES
    '================================================================================================================================================================
#Region "Bindable Properties"

    Public Property TimelineViewModel As TimelineViewModel


    Public Property CurrentDocument As Document
        Get
            Return _currentDocument
        End Get
        Set(value As Document)
            ' The setter doesn't assign _currentDocument. It hands the document to the session
            ' together with True when the document isn't dirty, and the fields here change only
            ' through BindSessionDocument. A Nothing value fails at value.IsDirty.
            _session.Reset(value, Not value.IsDirty)
        End Set
    End Property

    Public Property ActiveLayer As Layer
        Get
            Return _activeLayer
        End Get
        Set(value As Layer)
            ' Changes selection state directly, without a DocumentEdit. A layer that isn't in the
            ' document gets index -1 from IndexOf.
            _activeLayer = value
            _selectedLayerIndex = If(value Is Nothing, -1, _currentDocument.Layers.IndexOf(value))
            _currentDocument.ActiveLayerId = value?.Id
            OnPropertyChanged(NameOf(ActiveLayer))
            OnPropertyChanged(NameOf(SelectedLayerIndex))
            OnPropertyChanged(NameOf(ActiveLayerName))
            OnPropertyChanged(NameOf(ActiveLayerBlendMode))
            ' Effect caches and selected-node properties are refreshed for the new layer before
            ' commands are requeried.
            RefreshEffectProperties()
            RaiseSelectedPropertiesChanged()
            RequeryCommands()
        End Set
    End Property

    Private _selectedLayerIndex As Integer = 0
    Public Property SelectedLayerIndex As Integer
        Get
            Return _selectedLayerIndex
        End Get
        Set(value As Integer)
            ' Out-of-range indexes, including -1, are ignored without notification, so the
            ' previous layer stays active.
            If value >= 0 AndAlso value < _currentDocument.Layers.Count Then
                _selectedLayerIndex = value
                _activeLayer = _currentDocument.Layers(value)
                _currentDocument.ActiveLayerId = _activeLayer.Id
                OnPropertyChanged(NameOf(SelectedLayerIndex))
                OnPropertyChanged(NameOf(ActiveLayer))
                OnPropertyChanged(NameOf(ActiveLayerName))
                OnPropertyChanged(NameOf(ActiveLayerBlendMode))
                RefreshEffectProperties()
                RaiseSelectedPropertiesChanged()
                RequeryCommands()
            End If
        End Set
    End Property

    Public Property ActiveLayerName As String
        Get
            Return If(_activeLayer?.Name, "")
        End Get
        Set(value As String)
            ' Renames go through ExecuteDocumentEdit, so each change is one labelled edit and is
            ' ignored during a rebind.
            ExecuteDocumentEdit("Edit active layer name", Sub() OnActiveLayerNameChanged(value))
        End Set
    End Property

    Public ReadOnly Property Layers As ObservableCollection(Of Layer)
        Get
            ' Returns a fresh copy on every read, so bound views see layer changes only after
            ' Layers is raised. Changes to the returned collection don't reach the document's
            ' list.
            Return New ObservableCollection(Of Layer)(_currentDocument.Layers)
        End Get
    End Property


#End Region

End Class

End Namespace
