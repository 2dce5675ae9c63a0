' Handles file work, rendering choice and the selection read-outs of the main view model. Save,
' load and export calls work on the current document through persistence, export and image
' services. Every export first passes the optional ExportAuthorizer gate. Each Selected* property
' reads from the first selected node and writes through ExecuteDocumentEdit, mostly by way of
' UpdateSelectedProperties, which loops over every selected node. The layer effect settings live
' in backing fields: the Update* methods push them into the active layer, and
' RefreshEffectProperties pulls them back and announces them.
Imports System.Collections.ObjectModel
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Effects
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Infrastructure.Rendering
Imports PhantomCanvas.Infrastructure.Services
Imports Phantom_Canvas.Interop
Imports System.Windows.Media

Namespace ViewModels
    Partial Public Class ModularMainViewModel
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Used by SaveProject and LoadProject, so it must be set before either is called.
        ''' </summary>
        Private _persistenceService As IPersistenceService
        ''' <summary>
        ''' Used only by ExportPngAsync, so it must be set before a PNG export.
        ''' </summary>
        Private _animationExportService As IAnimationExportService

        ''' <summary>
        ''' Builds a separate RenderingService for each export, so export drawing does not touch the
        ''' interactive _renderingService. A _selectedRenderer of "cpu", "CPU" or any other casing
        ''' picks the CPU renderer; any other value, Nothing included, gives the GPU renderer,
        ''' because String.Equals with Nothing returns False.
        ''' </summary>
        Private Function CreateExportRenderer() As IRenderingService
            Dim svc As New RenderingService()
            If String.Equals(_selectedRenderer, "CPU", StringComparison.OrdinalIgnoreCase) Then
                svc.SetRenderer(New WpfCpuRenderer())
            Else
                svc.SetRenderer(New WpfGpuRenderer())
            End If
            Return svc
        End Function

        ''' <summary>
        ''' Switches the interactive renderer by name, ignoring case. rendererName must not be
        ''' Nothing, because ToUpper is called on it directly; a name other than GPU or CPU falls
        ''' through to the GPU renderer.
        ''' </summary>
        Private Sub SetRenderer(rendererName As String)
            Select Case rendererName.ToUpper()
                Case "GPU"
                    _renderingService.SetRenderer(New WpfGpuRenderer())
                Case "CPU"
                    _renderingService.SetRenderer(New WpfCpuRenderer())
                Case Else
                    ' Default to GPU renderer
                    _renderingService.SetRenderer(New WpfGpuRenderer())
            End Select
        End Sub

        Private Sub ExecuteNewDocument()
            CurrentDocument = _documentService.CreateDocument("Untitled")
        End Sub

        ''' <summary>
        ''' Only raises PropertyChanged under a name that is not a real property. A PropertyChanged
        ''' listener must treat it as a request and then call ExportPngAsync with a path.
        ''' ExecuteExportSvg, ExecuteSaveProject and ExecuteOpenProject use the same pattern.
        ''' </summary>
        Private Sub ExecuteExportPng()
            OnPropertyChanged("RequestExportPng")
        End Sub

        ''' <summary>
        ''' When left as Nothing, exports are allowed. When set, its return value decides each
        ''' export at the moment the export is called.
        ''' </summary>
        Public Property ExportAuthorizer As Func(Of Boolean)

        Private Const ExportNotLicensedMessage As String = "Exporting needs an activated licence. You can keep editing and saving projects without one."

        ''' <summary>
        ''' OrElse short-circuits, so the delegate is invoked only when one is assigned.
        ''' </summary>
        Private Function IsExportAuthorized() As Boolean
            Return ExportAuthorizer Is Nothing OrElse ExportAuthorizer.Invoke()
        End Function

        ''' <summary>
        ''' Called first by every Export*Async method, before any document data is read. A refused
        ''' export therefore throws InvalidOperationException with the licence message and writes
        ''' nothing. Saving and preview do not call it.
        ''' </summary>
        Private Sub RequireExportAuthorized()
            If Not IsExportAuthorized() Then
                Throw New InvalidOperationException(ExportNotLicensedMessage)
            End If
        End Sub

        Public Function ExportPngAsync(path As String) As Task
            RequireExportAuthorized()

            ' The output pixel size comes from the render camera. CInt rounds to the nearest
            ' integer, with ties going to even, so a size of 1920.6 × 1080.5 exports as 1921 ×
            ' 1080.
            Dim camera = _currentDocument.RenderCamera
            ' The export cannot be cancelled from here, because it is handed
            ' CancellationToken.None.
            Return _animationExportService.ExportPngAsync(_currentDocument, path, CInt(camera.Size.X), CInt(camera.Size.Y), Threading.CancellationToken.None)

        End Function

        Private Sub ExecuteExportSvg()
            OnPropertyChanged("RequestExportSvg")
        End Sub

        Private Sub ExecuteSaveProject()
            OnPropertyChanged("RequestSaveProject")
        End Sub

        ''' <summary>
        ''' Saving is refused while the session holds an open edit. The session is checkpointed
        ''' before writing. MarkSaved runs only after the write returns, so if SaveProject throws,
        ''' the session is not marked as saved.
        ''' </summary>
        Public Sub SaveProject(path As String)
            If _session.HasActiveEdit Then
                Throw New InvalidOperationException("Finish the current edit before saving.")
            End If

            _session.Checkpoint("Edit")
            _persistenceService.SaveProject(_currentDocument, path)
            _session.MarkSaved()
            ' Announces CurrentDocument again so bound views read its state after the save.
            OnPropertyChanged(NameOf(CurrentDocument))
        End Sub

        Private Sub ExecuteOpenProject()
            OnPropertyChanged("RequestOpenProject")
        End Sub

        ''' <summary>
        ''' Exports the current document as a distance-field image with a fixed 8.0 argument.
        ''' sixteenBit and multiChannel pass straight through, and multi-channel is off unless asked
        ''' for.
        ''' </summary>
        Public Function ExportDistanceFieldAsync(path As String, sixteenBit As Boolean, Optional multiChannel As Boolean = False) As Task
            RequireExportAuthorized()
            Dim exporter As New SdfImageExportService(_animationService)
            Return exporter.ExportAsync(_currentDocument, path, 8.0F, sixteenBit, Threading.CancellationToken.None, multiChannel)
        End Function

        Public Function ExportDistanceAtlasAsync(path As String, sixteenBit As Boolean, Optional multiChannel As Boolean = False) As Task
            RequireExportAuthorized()
            Dim exporter As New SdfImageExportService(_animationService)
            ' The camera zoom is clamped to at least 0.0001, so a zoom of 0 or below reaches the
            ' exporter as 0.0001, while a zoom of 2.5 passes unchanged.
            Return exporter.ExportAtlasAsync(
                _currentDocument,
                path,
                Math.Max(0.0001F, _currentDocument.RenderCamera.Zoom),
                8.0F,
                sixteenBit,
                1,
                Threading.CancellationToken.None,
                multiChannel)
        End Function

        ''' <summary>
        ''' Import is refused while CanEditContent is false. The file is parsed against the render
        ''' camera before any document change. An import with no layers is returned without calling
        ''' ExecuteDocumentEdit, so no edit is recorded for it.
        ''' </summary>
        Public Function ImportSvg(path As String) As SvgImportResult
            If Not CanEditContent Then
                Throw New InvalidOperationException("Stop animation preview before importing.")
            End If
            Dim result = New SvgImportService().ImportFile(path, _currentDocument.RenderCamera)
            If result.Layers.Count = 0 Then
                Return result
            End If
            ' All layer additions and the change of active layer happen inside one named edit.
            ExecuteDocumentEdit("Import SVG",
                Sub()
                    ' The importer has already put each node in its layer, so each layer is
                    ' added once with its nodes.
                    For Each layer In result.Layers
                        _currentDocument.Layers.Add(layer)
                    Next
                    ' The first imported layer becomes active. Its index is looked up after the
                    ' adds, so it reflects where the layers landed in the document.
                    _activeLayer = result.Layers(0)
                    _selectedLayerIndex = _currentDocument.Layers.IndexOf(_activeLayer)
                    _currentDocument.ActiveLayerId = _activeLayer.Id
                    _currentDocument.IsDirty = True
                    _currentDocument.TouchGeometry()
                    OnPropertyChanged("Layers")
                    OnPropertyChanged("LayerDisplayNames")
                    OnPropertyChanged("SelectedLayerIndex")
                    OnPropertyChanged("ActiveLayerName")
                    OnPropertyChanged("ActiveLayerBlendMode")
                    ' Reloads the effect fields for the newly active layer, then requeries command
                    ' availability.
                    RefreshEffectProperties()
                    RequeryCommands()
                End Sub)
            Return result
        End Function

        ''' <summary>
        ''' Builds the SVG result in memory, without the authorization check or a file write, so a
        ''' preview works even when exports are refused.
        ''' </summary>
        Public Function PreviewSvgExport() As SvgExportResult
            Dim svgExport As New SvgExportService(_animationService)
            Return svgExport.Build(_currentDocument)
        End Function

        Public Function ExportSvgAsync(path As String, rasterizeInexact As Boolean) As Task(Of SvgExportResult)
            RequireExportAuthorized()
            ' CreateExportRenderer is passed as a factory rather than a renderer. Each renderer
            ' the exporter asks for is new and follows the renderer name current at that moment.
            Dim svgExport As New SvgExportService(_animationService, AddressOf CreateExportRenderer)
            Return svgExport.ExportAsync(_currentDocument, path, rasterizeInexact)
        End Function

        ''' <summary>
        ''' The loaded document replaces the current one through the CurrentDocument property, not
        ''' its backing field.
        ''' </summary>
        Public Sub LoadProject(path As String)
            Dim doc = _persistenceService.LoadProject(path)
            CurrentDocument = doc
        End Sub

        ''' <summary>
        ''' The polygon is created inside one named edit, so adding it counts as a single document
        ''' edit.
        ''' </summary>
        Public Sub AddRegularPolygon(sides As Integer, radius As Single)
            ExecuteDocumentEdit("Add regular polygon",
                Sub() CreatePolygon(sides, radius))
        End Sub

        ''' <summary>
        ''' Mirrors the shadow fields onto the active layer: the effect is added when enabled and
        ''' removed when disabled. With no active layer it does nothing. Any exception is caught and
        ''' discarded, so IsDirty is set only when the add or remove returned normally.
        ''' UpdateOuterGlow, UpdateInnerGlow and UpdateInnerShadow follow the same pattern for their
        ''' own effects.
        ''' </summary>
        Private Sub UpdateDropShadow()
            Try
                If _activeLayer Is Nothing Then Return
                If _shadowEnabled Then
                    _effectsService.AddDropShadow(_activeLayer, CoreTypes.CreateVec2(_shadowOffsetX, _shadowOffsetY), _shadowSoftness, _shadowOpacity, _shadowColor)
                Else
                    _effectsService.RemoveEffect(Of DropShadowEffect)(_activeLayer)
                End If
                _currentDocument.IsDirty = True
            Catch
            End Try
        End Sub

        Private Sub UpdateOuterGlow()
            Try
                If _activeLayer Is Nothing Then Return
                If _glowEnabled Then
                    _effectsService.AddOuterGlow(_activeLayer, _glowWidth, _glowIntensity, _glowColor)
                Else
                    _effectsService.RemoveEffect(Of OuterGlowEffect)(_activeLayer)
                End If
                _currentDocument.IsDirty = True
            Catch
            End Try
        End Sub

        Private Sub UpdateInnerGlow()
            Try
                If _activeLayer Is Nothing Then Return
                If _innerGlowEnabled Then
                    _effectsService.AddInnerGlow(_activeLayer, _innerGlowWidth, _innerGlowIntensity, _innerGlowColor)
                Else
                    _effectsService.RemoveEffect(Of InnerGlowEffect)(_activeLayer)
                End If
                _currentDocument.IsDirty = True
            Catch
            End Try
        End Sub

        Private Sub UpdateInnerShadow()
            Try
                If _activeLayer Is Nothing Then Return
                If _innerShadowEnabled Then
                    _effectsService.AddInnerShadow(_activeLayer, CoreTypes.CreateVec2(_innerShadowOffsetX, _innerShadowOffsetY), _innerShadowSoftness, _innerShadowOpacity, _innerShadowColor)
                Else
                    _effectsService.RemoveEffect(Of InnerShadowEffect)(_activeLayer)
                End If
                _currentDocument.IsDirty = True
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Copies each effect on the active layer into the backing fields rather than through the
        ''' properties, then raises every notification at once. When an effect is missing, only its
        ''' Enabled flag is cleared; its other fields keep the values read from the previous layer.
        ''' With no active layer, nothing is reset or announced.
        ''' </summary>
        Private Sub RefreshEffectProperties()
            If _activeLayer Is Nothing Then Return

            Dim dropShadow = _effectsService.GetEffect(Of DropShadowEffect)(_activeLayer)
            If dropShadow IsNot Nothing Then
                _shadowEnabled = dropShadow.Enabled
                _shadowOffsetX = CoreTypes.X(dropShadow.Offset)
                _shadowOffsetY = CoreTypes.Y(dropShadow.Offset)
                _shadowSoftness = dropShadow.Softness
                _shadowOpacity = dropShadow.Opacity
                _shadowColor = dropShadow.Color
            Else
                _shadowEnabled = False
            End If

            Dim outerGlow = _effectsService.GetEffect(Of OuterGlowEffect)(_activeLayer)
            If outerGlow IsNot Nothing Then
                _glowEnabled = outerGlow.Enabled
                _glowWidth = outerGlow.Width
                _glowIntensity = outerGlow.Intensity
                _glowColor = outerGlow.Color
            Else
                _glowEnabled = False
            End If

            Dim innerGlow = _effectsService.GetEffect(Of InnerGlowEffect)(_activeLayer)
            If innerGlow IsNot Nothing Then
                _innerGlowEnabled = innerGlow.Enabled
                _innerGlowWidth = innerGlow.Width
                _innerGlowIntensity = innerGlow.Intensity
                _innerGlowColor = innerGlow.Color
            Else
                _innerGlowEnabled = False
            End If

            Dim innerShadow = _effectsService.GetEffect(Of InnerShadowEffect)(_activeLayer)
            If innerShadow IsNot Nothing Then
                _innerShadowEnabled = innerShadow.Enabled
                _innerShadowOffsetX = CoreTypes.X(innerShadow.Offset)
                _innerShadowOffsetY = CoreTypes.Y(innerShadow.Offset)
                _innerShadowSoftness = innerShadow.Softness
                _innerShadowOpacity = innerShadow.Opacity
                _innerShadowColor = innerShadow.Color
            Else
                _innerShadowEnabled = False
            End If

            OnPropertyChanged(NameOf(ShadowEnabled))
            OnPropertyChanged(NameOf(ShadowOffsetX))
            OnPropertyChanged(NameOf(ShadowOffsetY))
            OnPropertyChanged(NameOf(ShadowSoftness))
            OnPropertyChanged(NameOf(ShadowOpacity))
            OnPropertyChanged(NameOf(ShadowColor))
            OnPropertyChanged(NameOf(GlowEnabled))
            OnPropertyChanged(NameOf(GlowWidth))
            OnPropertyChanged(NameOf(GlowIntensity))
            OnPropertyChanged(NameOf(GlowColor))
            OnPropertyChanged(NameOf(InnerGlowEnabled))
            OnPropertyChanged(NameOf(InnerGlowWidth))
            OnPropertyChanged(NameOf(InnerGlowIntensity))
            OnPropertyChanged(NameOf(InnerGlowColor))
            OnPropertyChanged(NameOf(InnerShadowEnabled))
            OnPropertyChanged(NameOf(InnerShadowOffsetX))
            OnPropertyChanged(NameOf(InnerShadowOffsetY))
            OnPropertyChanged(NameOf(InnerShadowSoftness))
            OnPropertyChanged(NameOf(InnerShadowOpacity))
            OnPropertyChanged(NameOf(InnerShadowColor))
            ' Layer style read-outs are refreshed together with the effects, so both always
            ' reflect the same active layer.
            RefreshLayerStyleProperties()
        End Sub

        ''' <summary>
        ''' Every single-node read-out below uses this method, so with several nodes selected the
        ''' panels show only the first node the selection service yields.
        ''' </summary>
        Public Function GetFirstSelectedNode() As SdfNode
            Return _selectionService.GetSelected(_currentDocument).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Averages the selected node positions after mapping each one through its parent frame.
        ''' With nothing selected it returns the viewport offset. For example, nodes mapped to (0,0)
        ''' and (10,4) give (5,2).
        ''' </summary>
        Public Function GetSelectionCenter() As Vec2
            Dim selected = _selectionService.GetSelected(_currentDocument).ToList()
            If selected.Count = 0 Then
                Return _currentDocument.ViewportOffset
            End If
            Dim sumX As Single = 0
            Dim sumY As Single = 0
            For Each n In selected
                Dim pos = n.Position
                Try
                    ' If the parent frame cannot be resolved and throws ArgumentException, the
                    ' node's local Position is used unchanged in the sum.
                    pos = SceneCoordinates.GetParentFrame(_currentDocument, n).Apply(n.Position)
                Catch ex As ArgumentException
                End Try
                sumX += pos.X
                sumY += pos.Y
            Next
            Dim avgX = sumX / selected.Count
            Dim avgY = sumY / selected.Count
            Return CoreTypes.CreateVec2(avgX, avgY)
        End Function

        ''' <summary>
        ''' A plain mean of each node's local Rotation, not mapped through any frame; for example,
        ''' 30 and 60 give 45. An empty selection returns 0.
        ''' </summary>
        Public Function GetSelectionAverageRotation() As Single
            Dim selected = _selectionService.GetSelected(_currentDocument).ToList()
            If selected.Count = 0 Then Return 0
            Dim sum As Single = 0
            For Each n In selected
                sum += n.Rotation
            Next
            Return sum / selected.Count
        End Function

        ''' <summary>
        ''' Drops selected ids whose nodes are gone, as after removing a layer, and announces the
        ''' selection again.
        ''' </summary>
        Public Sub RefreshSelection()
            ' The stale ids are copied to a list first, so SelectedNodes is not modified while it
            ' is being enumerated.
            For Each id In _currentDocument.SelectedNodes.Where(Function(s) _currentDocument.FindNode(s) Is Nothing).ToList()
                _currentDocument.SelectedNodes.Remove(id)
            Next
            OnPropertyChanged(NameOf(SelectedNodes))
        End Sub

        Public Property SelectedName As String
            Get
                ' Returns an empty string rather than Nothing when nothing is selected, so bound
                ' text fields always receive a string.
                Dim node = GetFirstSelectedNode()
                If node Is Nothing Then Return ""
                Return node.Name
            End Get
            Set(ByVal value As String)
                ExecuteDocumentEdit("Edit selection name",
                    Sub() SetSelectedName(value))
            End Set
        End Property

        Public ReadOnly Property SelectedType As String
            Get
                Dim node = GetFirstSelectedNode()
                If node Is Nothing Then Return ""
                ' Reports the runtime class name of the node, such as the name of its concrete
                ' node type.
                Return node.GetType().Name
            End Get
        End Property

        Public Property SelectedPosX As Single
            Get
                Dim node = GetFirstSelectedNode()
                ' The null-conditional gives Nothing when no node is selected, and If then turns
                ' that into 0.
                Return If(node?.Position.X, 0.0F)
            End Get
            Set(ByVal value As Single)
                ' The setter moves every selected node to the same X, not just the first node that
                ' the getter reads.
                ExecuteDocumentEdit("Edit selection pos x",
                    Sub() SetSelectedPositionX(value))
            End Set
        End Property

        Public Property SelectedPosY As Single
            Get
                Dim node = GetFirstSelectedNode()
                Return If(node?.Position.Y, 0.0F)
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection pos y",
                    Sub() SetSelectedPositionY(value))
            End Set
        End Property

        Public Property SelectedWidth As Single
            Get
                Dim node = GetFirstSelectedNode()
                ' Width and height depend on the node kind. For an ellipse with Radii (3,4), width
                ' reads 6 and height reads 8. Node kinds not listed here read 0.
                If TypeOf node Is RectNode Then Return CType(node, RectNode).Size.X
                If TypeOf node Is EllipseNode Then Return CType(node, EllipseNode).Radii.X * 2
                If TypeOf node Is CapsuleNode Then Return CType(node, CapsuleNode).Size.X
                Return 0.0F
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection width",
                    Sub() SetSelectedWidth(value))
            End Set
        End Property

        Public Property SelectedHeight As Single
            Get
                Dim node = GetFirstSelectedNode()
                If TypeOf node Is RectNode Then Return CType(node, RectNode).Size.Y
                If TypeOf node Is EllipseNode Then Return CType(node, EllipseNode).Radii.Y * 2
                If TypeOf node Is CapsuleNode Then Return CType(node, CapsuleNode).Size.Y
                ' For a Bezier, the height field doubles as its thickness, matching the Bezier
                ' branch in UpdateSelectedProperties.
                If TypeOf node Is BezierNode Then Return CType(node, BezierNode).Thickness
                Return 0.0F
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection height",
                    Sub() SetSelectedHeight(value))
            End Set
        End Property

        Public Property SelectedRadius As Single
            Get
                Dim node = GetFirstSelectedNode()
                ' One field serves three kinds: a circle's radius, an annulus's outer radius and a
                ' text node's font size. UpdateSelectedProperties picks the same property name
                ' when writing.
                If TypeOf node Is CircleNode Then Return CType(node, CircleNode).Radius
                If TypeOf node Is AnnulusNode Then Return CType(node, AnnulusNode).OuterRadius
                If TypeOf node Is SdfTextNode Then Return CType(node, SdfTextNode).FontSize
                Return 0.0F
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection radius",
                    Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, value, Nothing, Nothing, Nothing, Nothing))
            End Set
        End Property

        Public Property SelectedText As String
            Get
                Dim node = GetFirstSelectedNode()
                If TypeOf node Is SdfTextNode Then
                    Return CType(node, SdfTextNode).Text
                End If
                Return ""
            End Get
            Set(ByVal value As String)
                ExecuteDocumentEdit("Edit selection text",
                    Sub() SetSelectedText(value))
            End Set
        End Property

        Private _supportedFonts As ObservableCollection(Of String)

        ''' <summary>
        ''' Built lazily on first read from the installed font families and sorted by their Source
        ''' names. The collection is then cached, so fonts installed later do not appear until the
        ''' view model is recreated.
        ''' </summary>
        Public ReadOnly Property SupportedFonts As ObservableCollection(Of String)
            Get
                If _supportedFonts Is Nothing Then
                    Dim all = Fonts.SystemFontFamilies.Select(Function(f) f.Source).OrderBy(Function(s) s)
                    _supportedFonts = New ObservableCollection(Of String)(all)
                End If
                Return _supportedFonts
            End Get
        End Property

        Public Property SelectedFontName As String
            Get
                Dim node = GetFirstSelectedNode()
                If TypeOf node Is SdfTextNode Then Return CType(node, SdfTextNode).FontName
                Return ""
            End Get
            Set(ByVal value As String)
                ExecuteDocumentEdit("Edit selection font name",
                    Sub() SetSelectedFontName(value))
            End Set
        End Property

        Public Property SelectedLetterSpacing As Single
            Get
                Dim node = GetFirstSelectedNode()
                If TypeOf node Is SdfTextNode Then

                    Return CType(node, SdfTextNode).LetterSpacing
                End If
                Return 0.0F
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection letter spacing",
                    Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, letterSpacing:=value))
            End Set
        End Property

        Public Property SelectedTextFillEnabled As Boolean
            Get
                Dim node = GetFirstSelectedNode()
                If TypeOf node Is SdfTextNode Then

                    Return CType(node, SdfTextNode).FillEnabled
                End If
                ' Non-text nodes, and an empty selection, read True, so a fill toggle bound here
                ' shows as on by default.
                Return True
            End Get
            Set(ByVal value As Boolean)
                ExecuteDocumentEdit("Edit selection text fill enabled",
                    Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, fillEnabled:=value))
            End Set
        End Property

        Public Property SelectedSmoothing As Single
            Get
                Dim node = GetFirstSelectedNode()
                Return If(node?.Smoothing, 0.0F)
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection smoothing",
                    Sub() SetSelectedSmoothing(value))
            End Set
        End Property

        Public Property SelectedCarveOffset As Single
            Get
                Dim node = GetFirstSelectedNode()
                Return If(node?.CarveOffset, 0.0F)
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection carve offset",
                    Sub() UpdateSelectedProperties(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, value, Nothing, Nothing))
            End Set
        End Property

        Public Property SelectedStrokeEnabled As Boolean
            Get
                Dim node = GetFirstSelectedNode()
                ' With nothing selected, the stroke toggle reads True, unlike the numeric
                ' read-outs, which fall back to 0.
                Return If(node?.StrokeEnabled, True)
            End Get
            Set(ByVal value As Boolean)
                ExecuteDocumentEdit("Edit selection stroke enabled",
                    Sub() SetSelectedStrokeEnabled(value))
            End Set
        End Property

        ''' <summary>The stroke width of a Bezier or brush stroke, which is its thickness; other nodes read 0.</summary>
        Public ReadOnly Property SelectedStrokeWidth As Single
            Get
                Dim node = GetFirstSelectedNode()
                If TypeOf node Is BezierNode Then Return CType(node, BezierNode).Thickness
                If TypeOf node Is StrokeNode Then Return CType(node, StrokeNode).Thickness
                Return 0.0F
            End Get
        End Property

        Public Property SelectedOpacity As Single
            Get
                Dim node = GetFirstSelectedNode()
                If node Is Nothing Then Return 1.0F
                ' Opacity is derived from the fill colour's alpha byte: an alpha of 255 reads 1.0
                ' and an alpha of 128 reads about 0.502. With nothing selected it reads 1.
                Return node.FillColor.A / 255.0F
            End Get
            Set(ByVal value As Single)
                ExecuteDocumentEdit("Edit selection opacity",
                    Sub() SetOpacity(value))
            End Set
        End Property

        Private Function GetFirstBlendMode() As BlendMode
            Dim node = GetFirstSelectedNode()
            ' Falls back to Union when nothing is selected, so IsOpUnion reads True and the other
            ' three read False on an empty selection.
            Return If(node Is Nothing, BlendMode.Union, node.BlendMode)
        End Function

        Public Property IsOpUnion As Boolean
            Get
                Return GetFirstBlendMode() = BlendMode.Union
            End Get
            Set(value As Boolean)
                ExecuteDocumentEdit("Edit is op union",
                    Sub() SetOpUnion(value))
            End Set
        End Property

        Public Property IsOpIntersect As Boolean
            Get
                Return GetFirstBlendMode() = BlendMode.Intersect
            End Get
            Set(value As Boolean)
                ExecuteDocumentEdit("Edit is op intersect",
                    Sub() SetOpIntersect(value))
            End Set
        End Property

        Public Property IsOpSubtract As Boolean
            Get
                Return GetFirstBlendMode() = BlendMode.Subtract
            End Get
            Set(value As Boolean)
                ExecuteDocumentEdit("Edit is op subtract",
                    Sub() SetOpSubtract(value))
            End Set
        End Property

        Public Property IsOpCarve As Boolean
            Get
                Return GetFirstBlendMode() = BlendMode.Carve
            End Get
            Set(value As Boolean)
                ExecuteDocumentEdit("Edit is op carve",
                    Sub() SetOpCarve(value))
            End Set
        End Property

        ''' <summary>
        ''' Writes each given value to every selected node through the document service; Nothing
        ''' leaves that property as it is, and a property the node lacks is skipped. Sizes follow the
        ''' read-outs above: width and height are a rect's or capsule's size, an ellipse's diameters
        ''' and a Bezier's thickness (height); radius is a circle's radius, an annulus's outer radius
        ''' or a text's font size; the stroke width is a Bezier's or brush stroke's thickness.
        ''' </summary>
        Public Sub UpdateSelectedProperties(name As String, pos As [Vec2]?, width As Single?, height As Single?, radius As Single?, blendOp As Integer?, carveOffset As Single?, smoothing As Single?, strokeEnabled As Boolean?, Optional text As String = Nothing, Optional letterSpacing As Single? = Nothing, Optional fontName As String = Nothing, Optional fillEnabled As Boolean? = Nothing, Optional rotation As Single? = Nothing, Optional strokeWidth As Single? = Nothing)
            ExecuteDocumentEdit("Update selection properties",
                Sub()
                    Dim doc = _currentDocument
                    ' The selection is copied to a list before any property is written, so changes
                    ' made through the document service cannot disturb the loop.
                    For Each node In _selectionService.GetSelected(doc).ToList()
                        Dim id = node.Id
                        ' Each call boxes its value to Object. A Single? or Boolean? with no value
                        ' boxes to Nothing, so the IsNot Nothing test skips every slot the caller
                        ' left empty, whether it is a nullable or a string.
                        Dim update = Sub(propertyName As String, value As Object)
                                         If value IsNot Nothing Then _documentService.UpdateNodeProperty(doc, id, propertyName, value)
                                     End Sub
                        update("Name", name)
                        If pos.HasValue Then _documentService.SetNodePosition(doc, id, pos.Value)
                        If rotation.HasValue Then _documentService.SetNodeRotation(doc, id, rotation.Value)
                        If TypeOf node Is EllipseNode AndAlso (width.HasValue OrElse height.HasValue) Then
                            Dim radii = CType(node, EllipseNode).Radii
                            ' Width and height are diameters and are halved into radii. A missing
                            ' one yields Nothing through nullable division and keeps the current
                            ' radius. For example, width 10 with no height turns Radii (3,4) into
                            ' (5,4).
                            update("Radii", New Vec2(If(width / 2.0F, radii.X), If(height / 2.0F, radii.Y)))
                        ElseIf (TypeOf node Is RectNode OrElse TypeOf node Is CapsuleNode) AndAlso (width.HasValue OrElse height.HasValue) Then
                            Dim size = If(TypeOf node Is RectNode, CType(node, RectNode).Size, CType(node, CapsuleNode).Size)
                            ' Rect and capsule sizes take the new width and height directly, and a
                            ' missing one keeps the current size component.
                            update("Size", New Vec2(If(width, size.X), If(height, size.Y)))
                        ElseIf TypeOf node Is BezierNode Then
                            ' A Bezier's thickness comes from height alone; a width given for a
                            ' Bezier is not used.
                            update("Thickness", height)
                        End If
                        ' The property name is chosen by node kind: Radius for a circle,
                        ' OuterRadius for an annulus, and FontSize for every other kind.
                        update(If(TypeOf node Is CircleNode, "Radius", If(TypeOf node Is AnnulusNode, "OuterRadius", "FontSize")), radius)
                        ' The integer is cast straight to BlendMode, so it must be one of that
                        ' enum's values.
                        If blendOp.HasValue Then update("BlendMode", CType(blendOp.Value, BlendMode))
                        update("CarveOffset", carveOffset)
                        update("Smoothing", smoothing)
                        update("StrokeEnabled", strokeEnabled)
                        update("Text", text)
                        update("LetterSpacing", letterSpacing)
                        update("FontName", fontName)
                        update("FillEnabled", fillEnabled)
                        ' Written after the height-based Thickness, so when a Bezier gets both
                        ' height and strokeWidth, strokeWidth is the value that remains.
                        update("Thickness", strokeWidth)
                    Next
                    ' Geometry is touched and notifications are raised once after the whole loop,
                    ' not once per node.
                    doc.TouchGeometry()
                    OnPropertyChanged(NameOf(SelectedNodes))
                    RaiseSelectedPropertiesChanged()
                End Sub)
        End Sub

        ''' <summary>
        ''' The target index is rechecked inside the edit. It is then clamped to 0 through Count −
        ''' 1, so a stale _moveTargetIndex can never index past the layer list.
        ''' </summary>
        Private Sub ExecuteMoveToLayer()
            ExecuteDocumentEdit("Move to layer",
                Sub()
                    If Not CanMoveToLayer() Then Return
                    Dim targetIdx = Math.Max(0, Math.Min(_currentDocument.Layers.Count - 1, _moveTargetIndex))
                    Dim targetLayer = _currentDocument.Layers(targetIdx)
                    Dim selectedIds = _selectionService.GetSelected(_currentDocument).Select(Function(n) n.Id).ToList()
                    ' An empty selection ends the edit before anything moves or the active layer
                    ' changes.
                    If selectedIds.Count = 0 Then Return

                    _documentService.MoveNodesToLayer(_currentDocument, selectedIds, targetLayer.Id)

                    ' After the move, the target layer becomes the active layer in both the view
                    ' model and the document. The notifications below let every layer and
                    ' selection panel follow that change.
                    _activeLayer = targetLayer
                    _selectedLayerIndex = targetIdx
                    _currentDocument.ActiveLayerId = targetLayer.Id
                    _currentDocument.IsDirty = True
                    _currentDocument.TouchGeometry()

                    OnPropertyChanged(NameOf(Layers))
                    OnPropertyChanged(NameOf(LayerDisplayNames))
                    OnPropertyChanged(NameOf(SelectedLayerIndex))
                    OnPropertyChanged(NameOf(ActiveLayerName))
                    OnPropertyChanged(NameOf(ActiveLayerBlendMode))
                    OnPropertyChanged(NameOf(SelectedNodes))
                    RefreshEffectProperties()
                    RaiseSelectedPropertiesChanged()
                    RequeryCommands()
                End Sub)
        End Sub

        ''' <summary>
        ''' Requires a document, at least one selected node, and a move target index inside the
        ''' current layer list. ExecuteMoveToLayer checks this again when it runs.
        ''' </summary>
        Private Function CanMoveToLayer() As Boolean
            Return _currentDocument IsNot Nothing AndAlso
                   _currentDocument.GetSelectedNodes().Any() AndAlso
                   _moveTargetIndex >= 0 AndAlso
                   _moveTargetIndex < _currentDocument.Layers.Count
        End Function

    End Class
End Namespace
