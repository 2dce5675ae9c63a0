Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Converter that maps time to timeline position in pixels
    ''' </summary>
    Public Class TimeToPositionConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' Expects three values in order: time, total time and total width; the result is time's
        ''' share of the total, scaled to the width.
        ''' </summary>
        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' Fewer than three inputs, or any binding not yet resolved, yields position 0 rather
            ' than an error.
            If values.Length < 3 OrElse values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue OrElse values(2) Is DependencyProperty.UnsetValue Then
                Return 0.0
            End If

            Try
                Dim time As Single = System.Convert.ToSingle(values(0))
                Dim totalTime As Single = System.Convert.ToSingle(values(1))
                Dim totalWidth As Double = System.Convert.ToDouble(values(2))

                ' Guards the division, so a zero or negative total time puts every item at 0.
                If totalTime <= 0 Then Return 0.0

                ' Example: time 2 of total 8 across width 400 gives 0.25 * 400 = 100.
                Return (time / totalTime) * totalWidth
            Catch
                ' Any conversion failure, such as a non-numeric string, also falls back to 0.
                Return 0.0
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            ' One-way only: a position cannot be turned back into the three inputs.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
