''' <summary>
''' Colour picker used by the main window's swatch buttons. It opens the colour sliders as a modal
''' dialog and hands back the colour they show when Apply is pressed.
''' </summary>
Public NotInheritable Class ColorPickerWindow
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the picked colour, or Nothing when the dialog is cancelled or closed. The sliders
    ''' start from <paramref name="seed"/> when one is given, else from <paramref name="current"/>.
    ''' </summary>
    Public Shared Function GetColor(current As ColorRgba, owner As Window, Optional seed As ColorRgba? = Nothing) As ColorRgba?
        Dim start As ColorRgba = If(seed, current)
        Dim dialog As New ColorSlidersWindow With {.Owner = owner, .CurrentColor = start}
        dialog.SldR.Value = start.R
        dialog.SldG.Value = start.G
        dialog.SldB.Value = start.B
        dialog.SldA.Value = start.A
        If dialog.ShowDialog() <> True Then Return Nothing
        Return New ColorRgba(CByte(dialog.SldR.Value), CByte(dialog.SldG.Value), CByte(dialog.SldB.Value), CByte(dialog.SldA.Value))
    End Function
End Class
