Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Turns GDI+ bitmaps into WPF image sources.
''' </summary>
Public NotInheritable Class BitmapHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Copies the bitmap through an in-memory PNG, so the source keeps the bitmap's pixel size and
    ''' colours (PickColorDialog maps clicks back to the bitmap's pixels).
    ''' </summary>
    Public Shared Function ToBitmapSource(bmp As System.Drawing.Bitmap) As BitmapSource
        Using stream As New MemoryStream()
            bmp.Save(stream, ImageFormat.Png)
            stream.Position = 0
            Return BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
        End Using
    End Function
End Class
