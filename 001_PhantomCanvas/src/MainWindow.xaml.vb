Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Phantom_Canvas.ViewModels
Imports PhantomCanvas.Application.Services
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Infrastructure.Controls

Partial Public Class MainWindow
    Inherits Window

    Private _canvasEdit As DocumentEdit
    Private _propertyEdit As DocumentEdit
    Private _propertyTextBox As TextBox
    Private _propertySlider As Slider
    Private _recovery As RecoveryService
    Private _recoveryTimer As DispatcherTimer
    Private _recoveredSource As String
    Private _closeApproved As Boolean
    Private _closingInProgress As Boolean

    ''' <summary>
    ''' The zoom limits are Single, not Double. 0.1F cannot be stored exactly, and widened to Double
    ''' it reads about 0.100000001490116. A Double zoom compared against MinZoom can therefore fall
    ''' a hair below or above the limit. 800.0F is exact.
    ''' </summary>
    Private Const MinZoom As Single = 0.1F
    Private Const MaxZoom As Single = 800.0F

    Private _viewModel As ModularMainViewModel
    Private _bmp As WriteableBitmap
    ''' <summary>
    ''' Each element is a 32-bit unsigned value, so a buffer of W × H elements takes 4·W·H bytes.
    ''' For example, 1920 × 1080 comes to about 8.3 MB. Resize it whenever the element count it must
    ''' hold changes.
    ''' </summary>
    Private _frame() As UInt32

    Private _isPanning As Boolean
    Private _panStart As Point
    Private _panOffsetStart As Vec2

    Private _isDraggingSelection As Boolean
    Private _dragStart As Point

    Private _isRotating As Boolean
    Private _isScaling As Boolean
    Private _rotateStart As Point
    Private _scaleStart As Point
    ''' <summary>
    ''' Pivot stored in world coordinates, while the rotate and scale start points are screen
    ''' Points. Mixing the two spaces without converting gives wrong transforms when panned or
    ''' zoomed.
    ''' </summary>
    Private _pivotWorld As Vec2

    Private _selectionAdorner As SelectionAdorner

    Private _isPainting As Boolean
    Private _strokePoints As List(Of Vec2)
    Private _strokeSegments As List(Of CapsuleNode)
    Private _segmentStart As Vec2
    Private _lastPoint As Vec2
    Private _lastDir As Vector
    Private _currentSegment As CapsuleNode
    Private _previewStroke As StrokeNode
    ''' <summary>
    ''' An Integer index; code that reads it must check it against the list's bounds before use.
    ''' </summary>
    Private _previewSegIndex As Integer
    Private _minSegmentLenWorld As Double

    Private _isShapeBuilding As Boolean
    Private _shapePoints As List(Of Vec2)
    ''' <summary>
    ''' ReadOnly means this Random can only be assigned in its declaration or a constructor. Every
    ''' use shares that one instance.
    ''' </summary>
    Private ReadOnly _rand As Random

    ''' <summary>
    ''' Angle step in degrees, not radians. A 15-degree step is about 0.2618 radians.
    ''' </summary>
    Private _snapAngleDeg As Double
    Private _snapUnits As Double
    Private _snapMoveEnabled As Boolean
    Private _snapRotateEnabled As Boolean
    Private _snapScaleEnabled As Boolean
    ''' <summary>
    ''' A percentage step. 10 would mean steps of 10 % of the original size, a factor of 0.1.
    ''' </summary>
    Private _snapScaleStepPct As Double

    Private _activeHandle As HandleType
    Private _isDraggingControlPoint As Boolean
    Private _dragControlPointNodeId As Guid
    Private _dragControlPointIndex As Integer
    Private _dragControlPointStart As Point

    Private _renderTimer As DispatcherTimer
    ''' <summary>
    ''' An idle interval of 15 ms allows at most about 1000 / 15 ≈ 66.7 renders per second. This is
    ''' just over a 60 Hz refresh, so one redraw can land in each frame.
    ''' </summary>
    Private Const IdleRenderIntervalMilliseconds As Double = 15.0

    ''' <summary>
    ''' ReadOnly fixes the list reference after construction, but not its contents. Empty it with
    ''' Clear rather than assigning a new list, which the compiler would reject outside a
    ''' constructor.
    ''' </summary>
    Private ReadOnly _dirtyWorld As List(Of Aabb)
    Private _currentStrokeGroupId As Guid

    ''' <summary>
    ''' Screen-space pivot, kept apart from _pivotWorld so pointer angles can be measured without a
    ''' conversion on each move.
    ''' </summary>
    Private _rotatePivotScreen As Point
    Private _rotateStartAngle As Double

    ''' <summary>
    ''' WithEvents lets these controls' events be wired with Handles clauses. Assigning a new object
    ''' to one of these fields moves every such handler to the new object. Assigning Nothing
    ''' detaches them, so reassign these fields only on purpose.
    ''' </summary>
    Friend WithEvents MenuNew As MenuItem
    Friend WithEvents MenuOpen As MenuItem
    Friend WithEvents MenuSave As MenuItem
    Friend WithEvents MenuSaveAs As MenuItem
    Friend WithEvents MenuImportSvg As MenuItem
    Friend WithEvents MenuExportPng As MenuItem
    Friend WithEvents MenuExportSvg As MenuItem
    Friend WithEvents MenuExportDistanceField As MenuItem
    Friend WithEvents MenuExportDistanceAtlas As MenuItem
    Friend WithEvents MenuExportGif As MenuItem
    Friend WithEvents MenuExportVideo As MenuItem
    Friend WithEvents MenuExportPngSequence As MenuItem
    Friend WithEvents MenuExportSpriteSheet As MenuItem
    Friend WithEvents MenuExit As MenuItem
    Friend WithEvents MenuUserGuide As MenuItem
    Friend WithEvents MenuLicense As MenuItem
    Friend WithEvents ZoomText As TextBlock
    Friend WithEvents DocumentNameText As TextBlock
    Friend WithEvents DocumentStateText As TextBlock
    Friend WithEvents BtnSelect As Button
    Friend WithEvents BtnAddCircle As Button
    Friend WithEvents BtnAddEllipse As Button
    Friend WithEvents BtnAddRect As Button
    Friend WithEvents BtnAddCapsule As Button
    Friend WithEvents BtnAddAnnulus As Button
    Friend WithEvents BtnAddPolygon As Button
    Friend WithEvents BtnAddPolyCurve As Button
    Friend WithEvents BtnAddBezier As Button
    Friend WithEvents BtnAddText As Button
    Friend WithEvents BtnShapeBuilder As Button
    Friend WithEvents BtnBrush As Button
    Friend WithEvents BtnDuplicate As Button
    Friend WithEvents BtnDelete As Button
    Friend WithEvents ViewportHost As Border
    Friend WithEvents ViewportImage As Image
    Friend WithEvents OverlayCanvas As Canvas
    Friend WithEvents IsolationBar As Border
    Friend WithEvents IsolationPathText As TextBlock
    Friend WithEvents ExitGroupButton As Button
    Friend WithEvents EmptyState As Border
    Friend WithEvents BtnAddLayer As Button
    Friend WithEvents BtnRemoveLayer As Button
    Friend WithEvents BtnLayerUp As Button
    Friend WithEvents BtnLayerDown As Button
    Friend WithEvents LstLayers As ListBox
    Friend WithEvents TreeLayers As TreeView
    Friend WithEvents TxtLayerName As TextBox
    Friend WithEvents CmbLayerBlendMode As ComboBox
    Friend WithEvents CmbMoveTarget As ComboBox
    Friend WithEvents BtnMoveToLayer As Button
    Friend WithEvents ChkShadowEnabled As CheckBox
    Friend WithEvents TxtShadowOffsetX As TextBox
    Friend WithEvents TxtShadowOffsetY As TextBox
    Friend WithEvents SldShadowSoft As Slider
    Friend WithEvents LblShadowSoft As TextBlock
    Friend WithEvents SldShadowOpacity As Slider
    Friend WithEvents LblShadowOpacity As TextBlock
    Friend WithEvents SwatchShadow As Rectangle
    Friend WithEvents BtnPickShadow As Button
    Friend WithEvents ChkGlowEnabled As CheckBox
    Friend WithEvents TxtGlowWidth As TextBox
    Friend WithEvents SldGlowIntensity As Slider
    Friend WithEvents LblGlowIntensity As TextBlock
    Friend WithEvents SwatchGlow As Rectangle
    Friend WithEvents BtnPickGlow As Button
    Friend WithEvents ChkInnerGlowEnabled As CheckBox
    Friend WithEvents TxtInnerGlowWidth As TextBox
    Friend WithEvents SldInnerGlowIntensity As Slider
    Friend WithEvents LblInnerGlowIntensity As TextBlock
    Friend WithEvents SwatchInnerGlow As Rectangle
    Friend WithEvents BtnPickInnerGlow As Button
    Friend WithEvents ChkInnerShadowEnabled As CheckBox
    Friend WithEvents TxtInnerShadowOffsetX As TextBox
    Friend WithEvents TxtInnerShadowOffsetY As TextBox
    Friend WithEvents SldInnerShadowSoft As Slider
    Friend WithEvents LblInnerShadowSoft As TextBlock
    Friend WithEvents SldInnerShadowOpacity As Slider
    Friend WithEvents LblInnerShadowOpacity As TextBlock
    Friend WithEvents SwatchInnerShadow As Rectangle
    Friend WithEvents BtnPickInnerShadow As Button
    Friend WithEvents ChkLayerStrokeEnabled As CheckBox
    Friend WithEvents SldLayerStrokeWidth As Slider
    Friend WithEvents CmbLayerStrokePosition As ComboBox
    Friend WithEvents SldLayerStrokeOpacity As Slider
    Friend WithEvents BtnPickLayerStroke As Button
    Friend WithEvents ChkColorOverlayEnabled As CheckBox
    Friend WithEvents SldColorOverlayOpacity As Slider
    Friend WithEvents BtnPickColorOverlay As Button
    Friend WithEvents ChkGradientOverlayEnabled As CheckBox
    Friend WithEvents CmbGradientOverlayStyle As ComboBox
    Friend WithEvents SldGradientOverlayAngle As Slider
    Friend WithEvents SldGradientOverlayOpacity As Slider
    Friend WithEvents BtnPickGradientStart As Button
    Friend WithEvents BtnPickGradientEnd As Button
    Friend WithEvents ChkBevelEnabled As CheckBox
    Friend WithEvents SldBevelSize As Slider
    Friend WithEvents SldBevelAngle As Slider
    Friend WithEvents SldBevelOpacity As Slider
    Friend WithEvents BtnPickBevelHighlight As Button
    Friend WithEvents BtnPickBevelShadow As Button
    Friend WithEvents ChkSatinEnabled As CheckBox
    Friend WithEvents SldSatinDistance As Slider
    Friend WithEvents SldSatinAngle As Slider
    Friend WithEvents SldSatinSoft As Slider
    Friend WithEvents SldSatinOpacity As Slider
    Friend WithEvents BtnPickSatin As Button
    Friend WithEvents ChkLongShadowEnabled As CheckBox
    Friend WithEvents SldLongShadowLength As Slider
    Friend WithEvents SldLongShadowAngle As Slider
    Friend WithEvents SldLongShadowOpacity As Slider
    Friend WithEvents SldLongShadowFade As Slider
    Friend WithEvents BtnPickLongShadow As Button
    Friend WithEvents ChkRippleEnabled As CheckBox
    Friend WithEvents SldRippleCount As Slider
    Friend WithEvents SldRippleSpacing As Slider
    Friend WithEvents SldRippleWidth As Slider
    Friend WithEvents SldRippleOpacity As Slider
    Friend WithEvents SldRippleFade As Slider
    Friend WithEvents BtnPickRipple As Button
    Friend WithEvents ChkNoiseEnabled As CheckBox
    Friend WithEvents SldNoiseAmount As Slider
    Friend WithEvents SldNoiseGrain As Slider
    Friend WithEvents TxtNoiseSeed As TextBox
    Friend WithEvents ChkTextureEnabled As CheckBox
    Friend WithEvents BtnLoadTexture As Button
    Friend WithEvents CmbTextureFit As ComboBox
    Friend WithEvents CmbTextureBlend As ComboBox
    Friend WithEvents SldTextureScale As Slider
    Friend WithEvents TxtTextureOffsetX As TextBox
    Friend WithEvents TxtTextureOffsetY As TextBox
    Friend WithEvents SldTextureOpacity As Slider
    Friend WithEvents PropInfo As TextBlock
    Friend WithEvents AlignCameraCheck As CheckBox
    Friend WithEvents AlignLeftButton As Button
    Friend WithEvents AlignCenterYButton As Button
    Friend WithEvents DistributeCentersXButton As Button
    Friend WithEvents DistributeGapsXButton As Button
    Friend WithEvents GroupButton As Button
    Friend WithEvents UngroupButton As Button
    Friend WithEvents EnterGroupButton As Button
    Friend WithEvents GroupHintText As TextBlock
    Friend WithEvents TxtName As TextBox
    Friend WithEvents TxtType As TextBox
    Friend WithEvents TxtPosX As TextBox
    Friend WithEvents TxtPosY As TextBox
    Friend WithEvents TxtScale As TextBox
    Friend WithEvents TxtW As TextBox
    Friend WithEvents TxtH As TextBox
    Friend WithEvents TxtRadius As TextBox
    Friend WithEvents GroupModifierPanel As StackPanel
    Friend WithEvents GroupOffsetBox As TextBox
    Friend WithEvents GroupOutlineBox As TextBox
    Friend WithEvents SldSmooth As Slider
    Friend WithEvents LblSmooth As TextBlock
    Friend WithEvents SwatchFill As Rectangle
    Friend WithEvents BtnPickFill As Button
    Friend WithEvents SldOpacity As Slider
    Friend WithEvents LblOpacity As TextBlock
    Friend WithEvents ChkStroke As CheckBox
    Friend WithEvents SwatchStroke As Rectangle
    Friend WithEvents BtnPickStroke As Button
    Friend WithEvents RbOpUnion As RadioButton
    Friend WithEvents RbOpIntersect As RadioButton
    Friend WithEvents RbOpSubtract As RadioButton
    Friend WithEvents RbOpCarve As RadioButton
    Friend WithEvents SldCarveOffset As Slider
    Friend WithEvents LblCarveOffset As TextBlock
    Friend WithEvents ChkSnapMove As CheckBox
    Friend WithEvents TxtSnapUnits As TextBox
    Friend WithEvents ChkSnapRotate As CheckBox
    Friend WithEvents TxtSnapAngle As TextBox
    Friend WithEvents ChkSnapScale As CheckBox
    Friend WithEvents TxtSnapScalePct As TextBox
    Friend WithEvents BtnApplyProps As Button
    Friend WithEvents BtnResetProps As Button
    Friend WithEvents SwatchBrushColor As Rectangle
    Friend WithEvents BtnPickBrushColor As Button
    Friend WithEvents SelectionStatusText As TextBlock
    Friend WithEvents StatusText As TextBlock

    ''' <summary>
    ''' DwmFlush is resolved from dwmapi.dll at run time, so the empty body never runs. The call
    ''' blocks the calling thread until the Desktop Window Manager's next composition pass. The
    ''' Integer result is an HRESULT, where 0 means success. Calling it on the UI thread stalls
    ''' input and rendering for up to one display refresh, so keep it off paths that must stay
    ''' responsive.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("dwmapi.dll", EntryPoint:="DwmFlush")>
    Private Shared Function DwmFlush() As Integer
    End Function
End Class
