' Shows a bitmap and lets the user click a pixel to pick its color. A click inside the image maps
' display coordinates to bitmap pixels, stores that pixel in PickedColor and closes the dialog
' with DialogResult True.
Imports System.Windows
Imports System.Windows.Media
Imports System.Drawing
Imports System.Drawing.Imaging

Imports System.Windows.Input
Imports Color = System.Windows.Media.Color


Public Class PickColorDialog
    Private ReadOnly _bmp As Bitmap

    Public Sub New(bmp As Bitmap)
        InitializeComponent()
        _bmp = bmp
        Img.Source = BitmapHelper.ToBitmapSource(bmp)
    End Sub

    Public ReadOnly Property PickedColor As System.Drawing.Color

    Private Sub OnMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim pos = e.GetPosition(Img)
        Dim wb = CType(Img.Source, Media.Imaging.BitmapSource)
        ' Scales the display position to pixel coordinates: a click at X=100 on an image shown 200
        ' wide with 400 pixels gives sx=200.
        Dim sx As Integer = CInt(pos.X * wb.PixelWidth / Img.ActualWidth)
        Dim sy As Integer = CInt(pos.Y * wb.PixelHeight / Img.ActualHeight)
        ' Rounding near the far edge can reach Width, so out-of-range clicks are ignored and the
        ' dialog stays open.
        If sx >= 0 AndAlso sx < _bmp.Width AndAlso sy >= 0 AndAlso sy < _bmp.Height Then
            _PickedColor = _bmp.GetPixel(sx, sy)
            DialogResult = True
        End If
    End Sub

    Private Sub OnCancel(s As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

End Class
