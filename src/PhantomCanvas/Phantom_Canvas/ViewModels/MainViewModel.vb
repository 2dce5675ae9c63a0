Imports System.Collections.ObjectModel
Imports System.Windows.Media

Namespace Phantom_Canvas.ViewModels
    ''' <summary>
    ''' Main ViewModel for the Phantom Canvas application
    ''' </summary>
    Public Class MainViewModel
        Inherits ObservableObject

        ''' <summary>
        ''' Both collections are created once and exposed read-only, so bindings keep one instance
        ''' and rely on the collection's own change events, not PropertyChanged.
        ''' </summary>
        Private _nodes As New ObservableCollection(Of ISdfNode)()
        Private _layers As New ObservableCollection(Of Layer)()

        ''' <summary>
        ''' Zoom starts at 1, meaning no magnification; no setter limits its range, so zero or
        ''' negative values are stored as given.
        ''' </summary>
        Private _zoom As Single = 1
        ''' <summary>
        ''' No initializer, so the offset starts as Vec2's default value.
        ''' </summary>
        Private _offset As Vec2

        ' The global default appearance settings
        Private _fillColor As Color = Colors.Black
        Private _strokeColor As Color = Colors.DarkRed
        Private _strokeEnabled As Boolean = True
        ''' <summary>
        ''' Stroke and shadow start enabled, while both glows start disabled because their Boolean
        ''' fields have no initializer and default to False.
        ''' </summary>
        Private _shadowEnabled As Boolean = True
        Private _shadowOffsetX As Single = 8
        Private _shadowOffsetY As Single = 8
        Private _shadowSoftness As Single = 2.5F
        ''' <summary>
        ''' The opacity and intensity defaults lie between 0 and 1, but the setters store any value
        ''' without restricting it.
        ''' </summary>
        Private _shadowOpacity As Single = 0.4F
        Private _shadowColor As Color = Colors.Black
        Private _glowEnabled As Boolean
        Private _glowWidth As Single = 16
        Private _glowIntensity As Single = 0.6F
        Private _glowColor As Color = Colors.Gold
        ''' <summary>
        ''' Inner glow copies the outer glow's default width, intensity and color, but its fields
        ''' are separate, so the two can differ.
        ''' </summary>
        Private _innerGlowEnabled As Boolean
        Private _innerGlowWidth As Single = 16
        Private _innerGlowIntensity As Single = 0.6F
        Private _innerGlowColor As Color = Colors.Gold

        ''' <summary>
        ''' Does nothing; all state comes from the field initializers above.
        ''' </summary>
        Public Sub New()

        End Sub

        ' The collection of shapes on the canvas
        Public ReadOnly Property Nodes As ObservableCollection(Of ISdfNode)
            Get
                ' Returns the same instance every time; callers add and remove shapes on it
                ' directly.
                Return _nodes
            End Get
        End Property

        ' The collection of layers in the document
        Public ReadOnly Property Layers As ObservableCollection(Of Layer)
            Get
                Return _layers
            End Get
        End Property

        ' The magnification factor for rendering
        Public Property Zoom As Single
            Get
                Return _zoom
            End Get
            Set
                ' SetProperty raises PropertyChanged for "Zoom" only when the value differs, so
                ' assigning the current zoom raises no notification.
                SetProperty(_zoom, Value)
            End Set
        End Property

        Public Property Offset As Vec2
            Get
                Return _offset
            End Get
            Set
                ' Equality uses Vec2's default comparer, so an offset equal to the current one
                ' raises no event.
                SetProperty(_offset, Value)
            End Set
        End Property

        ' The global default appearance settings
        Public Property FillColor As Color
            Get
                Return _fillColor
            End Get
            Set
                ' Assigning the same color again is ignored because Color compares by its channel
                ' values.
                SetProperty(_fillColor, Value)
            End Set
        End Property

        Public Property StrokeColor As Color
            Get
                Return _strokeColor
            End Get
            Set
                SetProperty(_strokeColor, Value)
            End Set
        End Property

        Public Property StrokeEnabled As Boolean
            Get
                Return _strokeEnabled
            End Get
            Set
                ' Each setter passes no name, so CallerMemberName supplies the property's own name
                ' and renaming a property also renames its notification.
                SetProperty(_strokeEnabled, Value)
            End Set
        End Property

        Public Property ShadowEnabled As Boolean
            Get
                Return _shadowEnabled
            End Get
            Set
                SetProperty(_shadowEnabled, Value)
            End Set
        End Property

        Public Property ShadowOffsetX As Single
            Get
                Return _shadowOffsetX
            End Get
            Set
                ' X and Y are separate properties, so moving the shadow diagonally raises two
                ' notifications.
                SetProperty(_shadowOffsetX, Value)
            End Set
        End Property

        Public Property ShadowOffsetY As Single
            Get
                Return _shadowOffsetY
            End Get
            Set
                SetProperty(_shadowOffsetY, Value)
            End Set
        End Property

        Public Property ShadowSoftness As Single
            Get
                Return _shadowSoftness
            End Get
            Set
                SetProperty(_shadowSoftness, Value)
            End Set
        End Property

        Public Property ShadowOpacity As Single
            Get
                Return _shadowOpacity
            End Get
            Set
                SetProperty(_shadowOpacity, Value)
            End Set
        End Property

        Public Property ShadowColor As Color
            Get
                Return _shadowColor
            End Get
            Set
                SetProperty(_shadowColor, Value)
            End Set
        End Property

        Public Property GlowEnabled As Boolean
            Get
                Return _glowEnabled
            End Get
            Set
                SetProperty(_glowEnabled, Value)
            End Set
        End Property

        Public Property GlowWidth As Single
            Get
                Return _glowWidth
            End Get
            Set
                ' The width is kept while GlowEnabled is False, so turning the glow back on
                ' restores the earlier width.
                SetProperty(_glowWidth, Value)
            End Set
        End Property

        Public Property GlowIntensity As Single
            Get
                Return _glowIntensity
            End Get
            Set
                SetProperty(_glowIntensity, Value)
            End Set
        End Property

        Public Property GlowColor As Color
            Get
                Return _glowColor
            End Get
            Set
                SetProperty(_glowColor, Value)
            End Set
        End Property

        Public Property InnerGlowEnabled As Boolean
            Get
                Return _innerGlowEnabled
            End Get
            Set
                SetProperty(_innerGlowEnabled, Value)
            End Set
        End Property

        Public Property InnerGlowWidth As Single
            Get
                Return _innerGlowWidth
            End Get
            Set
                SetProperty(_innerGlowWidth, Value)
            End Set
        End Property

        Public Property InnerGlowIntensity As Single
            Get
                Return _innerGlowIntensity
            End Get
            Set
                SetProperty(_innerGlowIntensity, Value)
            End Set
        End Property

        Public Property InnerGlowColor As Color
            Get
                Return _innerGlowColor
            End Get
            Set
                ' Each color is its own field, so changing one glow color leaves the other
                ' unchanged even though both start Gold.
                SetProperty(_innerGlowColor, Value)
            End Set
        End Property

    End Class
End Namespace
