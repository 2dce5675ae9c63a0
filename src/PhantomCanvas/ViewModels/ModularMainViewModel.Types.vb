Imports Prism.Events
Imports System.ComponentModel
Imports System.Windows
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports Prism.Commands

Namespace ViewModels
Partial Public Class ModularMainViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Value type, so a copy taken from a collection is independent; setting its fields does not
    ''' change the stored entry.
    ''' </summary>
    Public Structure ControlPointInfo
        Public NodeId As Guid
        Public Index As Integer
        Public WorldPosition As Vec2
        Public IsControl As Boolean
    End Structure

    ''' <summary>
    ''' An unassigned variable of this type defaults to Gif, the zero member.
    ''' </summary>
    Private Enum AnimationExportKind
        Gif
        Video
        PngSequence
        SpriteSheet
    End Enum

    ''' <summary>
    ''' Closed-path templates in the PolyCurveNode layout: each corner anchor is followed by two
    ''' handles on the straight edge to the next corner. Callers copy the points before use.
    ''' </summary>
    Private NotInheritable Class RectTemplates
        ''' <summary>A 100 by 100 rectangle centred on the origin, in twelve points.</summary>
        Public Shared ReadOnly Rect12 As Vec2() = {
            New Vec2(-50, -50), New Vec2(-25, -50), New Vec2(25, -50),
            New Vec2(50, -50), New Vec2(50, -25), New Vec2(50, 25),
            New Vec2(50, 50), New Vec2(25, 50), New Vec2(-25, 50),
            New Vec2(-50, 50), New Vec2(-50, 25), New Vec2(-50, -25)}
    End Class

End Class

End Namespace
