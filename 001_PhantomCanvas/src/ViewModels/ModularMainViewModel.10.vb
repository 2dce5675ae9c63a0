Imports PhantomCanvas.ViewModels.Editor
Imports PhantomCanvas.ViewModels
Imports Prism.Events
Imports System.ComponentModel
Imports System.Windows
Imports PhantomCanvas.Core.Common
Imports PhantomCanvas.Core.Nodes
Imports PhantomCanvas.Core.Scene
Imports PhantomCanvas.Application.Abstractions
Imports PhantomCanvas.Infrastructure.Interfaces
Imports PhantomCanvas.Infrastructure.Rendering.Html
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

End Class

End Namespace
