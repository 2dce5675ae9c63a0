' Holds the main editor window's state as fields. That state covers document edits and recovery, a
' writable bitmap with a pixel array, and flags and anchor points for panning, selection dragging,
' rotating, scaling, painting, shape building and control-point dragging. It also keeps snapping
' settings and a render timer, and imports the Desktop Window Manager flush function.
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

    Private Const MinZoom As Single = 0.1F
    Private Const MaxZoom As Single = 800.0F

    Private _viewModel As ModularMainViewModel
    Private _bmp As WriteableBitmap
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
    Private _pivotWorld As Vec2

    Private _selectionAdorner As SelectionAdorner

    Private _isPainting As Boolean
    Private _strokePoints As New List(Of Vec2)
    Private _strokeSegments As New List(Of CapsuleNode)
    Private _segmentStart As Vec2
    Private _lastPoint As Vec2
    Private _lastDir As Vector
    Private _currentSegment As CapsuleNode
    Private _previewStroke As StrokeNode
    Private _previewSegIndex As Integer
    Private _minSegmentLenWorld As Double

    Private _isShapeBuilding As Boolean
    Private _shapePoints As New List(Of Vec2)
    ''' <summary>
    ''' ReadOnly keeps one Random instance for the window's whole lifetime instead of seeding a new
    ''' one on each use.
    ''' </summary>
    Private ReadOnly _rand As New Random()

    ''' <summary>
    ''' Snap step defaults are 15 degrees for rotation, 10 units for movement and 25 percent for
    ''' scaling. The three enable flags below are Booleans with no initializer, so they start False
    ''' and snapping is off.
    ''' </summary>
    Private _snapAngleDeg As Double = 15.0
    Private _snapUnits As Double = 10.0
    Private _snapMoveEnabled As Boolean
    Private _snapRotateEnabled As Boolean
    Private _snapScaleEnabled As Boolean
    Private _snapScaleStepPct As Double = 25.0

    Private _activeHandle As HandleType
    Private _isDraggingControlPoint As Boolean
    Private _dragControlPointNodeId As Guid
    Private _dragControlPointIndex As Integer
    Private _dragControlPointStart As Point

    Private _renderTimer As DispatcherTimer
    ''' <summary>
    ''' A 15 ms interval gives about 1000 / 15 ≈ 66.7 ticks per second.
    ''' </summary>
    Private Const IdleRenderIntervalMilliseconds As Double = 15.0

    Private ReadOnly _dirtyWorld As New List(Of Aabb)
    Private _currentStrokeGroupId As Guid

    Private _rotatePivotScreen As Point
    Private _rotateStartAngle As Double

    ''' <summary>
    ''' DwmFlush from dwmapi.dll blocks until the Desktop Window Manager's next composition pass and
    ''' returns an HRESULT, declared here as Integer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("dwmapi.dll", EntryPoint:="DwmFlush")>
    Private Shared Function DwmFlush() As Integer
    End Function
End Class
