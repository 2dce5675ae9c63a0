' Menu handlers that export the current document as PNG, SVG, a distance field or a distance
' atlas. Each handler checks the licence through EnsureExportLicensed, then asks for a target path
' in a save dialog whose default name comes from the document's name. It then awaits the matching
' view-model export and reports success in StatusText, or shows any exception through
' OutputFaults.Describe in an error box. SVG export first previews the issues and may ask whether
' to embed non-vector layers as images.
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

#Region "File Event Handlers"

    Private Async Sub OnMenuExportPng(sender As Object, e As RoutedEventArgs)
        ' Exporting needs a valid licence.
        If Not EnsureExportLicensed() Then Return

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "PNG Image (*.png)|*.png"
        ' If returns the name unless it is Nothing, so a missing document or name gives
        ' "Untitled.png".
        dlg.FileName = If(_viewModel.CurrentDocument?.Name, "Untitled") & ".png"

        ' ShowDialog returns a nullable Boolean, so cancelling or closing the dialog skips the
        ' export.
        If dlg.ShowDialog(Me) = True Then
            Try
                Await _viewModel.ExportPngAsync(dlg.FileName)
                StatusText.Text = $"Exported PNG: {IO.Path.GetFileName(dlg.FileName)}"
            Catch ex As Exception
                ' Unlike the distance handlers, a failed PNG export leaves StatusText unchanged.
                MessageBox.Show($"Export PNG failed: {Environment.NewLine}{PhantomCanvas.Application.Services.OutputFaults.Describe(ex, True)}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Async Sub OnMenuExportSvg(sender As Object, e As RoutedEventArgs)
        If Not EnsureExportLicensed() Then Return

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "SVG File (*.svg)|*.svg"
        dlg.FileName = If(_viewModel.CurrentDocument?.Name, "Untitled") & ".svg"

        If dlg.ShowDialog(Me) = True Then
            Try
                ' Some layers cannot be expressed as editable vectors. Disclose that
                ' before writing, and ask whether to embed those layers as images —
                ' matching the canvas exactly, at the cost of editability — or to keep
                ' everything as vectors with the discrepancy noted.
                Dim rasterizeNonConformant = False
                ' The preview runs before anything is written, so its issues can decide whether
                ' layers get rasterized.
                Dim preview = _viewModel.PreviewSvgExport()
                If preview.CanRasterize Then
                    ' Only issues that could be fixed by rasterizing are listed, and at most the
                    ' first ten, which keeps the message box a readable size.
                    Dim mismatches = preview.Issues.Where(Function(i) i.Rasterizable).Select(Function(i) i.ToString()).Take(10).ToList()
                    Dim choice = MessageBox.Show(Me,
                        "Some artwork cannot be drawn exactly as SVG vectors:" & Environment.NewLine &
                        Environment.NewLine & String.Join(Environment.NewLine, mismatches.Select(Function(l) "• " & l)) &
                        Environment.NewLine & Environment.NewLine &
                        "Yes: embed the affected layers as images, so they match the canvas but are no longer editable vectors." & Environment.NewLine &
                        "No: keep everything as vectors, with these differences.",
                        "SVG export", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    ' Cancel leaves the handler before ExportSvgAsync is called, so no file is
                    ' written.
                    If choice = MessageBoxResult.Cancel Then Return
                    ' Yes embeds the affected layers as images and No keeps vectors; when no
                    ' prompt appeared, the flag stays False.
                    rasterizeNonConformant = (choice = MessageBoxResult.Yes)
                End If

                Dim result = Await _viewModel.ExportSvgAsync(dlg.FileName, rasterizeNonConformant)

                ' Summarize the export — which layers were embedded as images, and any
                ' other disclosed differences from the canvas.
                Dim fileName = IO.Path.GetFileName(dlg.FileName)
                ' Rasterized layers are recognised only by this exact Feature text, and the next
                ' line treats every other issue as a difference.
                Dim rasterized = result.Issues.Where(Function(i) i.Feature = "Layer embedded as image").Count()
                Dim differences = result.Issues.Where(Function(i) i.Feature <> "Layer embedded as image").ToList()
                ' For example, two embedded layers and three other issues give "Exported SVG:
                ' art.svg · 2 layer(s) as images · 3 difference(s)".
                StatusText.Text = $"Exported SVG: {fileName}" &
                    If(rasterized > 0, $" · {rasterized} layer(s) as images", "") &
                    If(differences.Count > 0, $" · {differences.Count} difference(s)", "")
                ' A rasterize prompt already disclosed kept-as-image layers; surface the
                ' remaining differences in a report.
                If differences.Count > 0 AndAlso (rasterizeNonConformant OrElse Not preview.CanRasterize) Then
                    ' The report lists at most twelve differences; with fifteen it shows twelve
                    ' bullets and then "…and 3 more."
                    Dim lines = differences.Take(12).Select(Function(i) "• " & i.ToString()).ToList()
                    If differences.Count > 12 Then lines.Add($"…and {differences.Count - 12} more.")
                    MessageBox.Show(Me, "The SVG was saved, but it differs from the canvas:" &
                        Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, lines),
                                    "SVG export report",
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Catch ex As Exception
                MessageBox.Show($"Export SVG failed: {Environment.NewLine}{PhantomCanvas.Application.Services.OutputFaults.Describe(ex, True)}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Async Sub OnMenuExportDistanceField(sender As Object, e As RoutedEventArgs)
        ' Distance-field export is an export, so it needs a licence too.
        If Not EnsureExportLicensed() Then Return

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        ' 2x2 filter: pick 8-bit vs 16-bit and distance field vs multi-channel (MSDF).
        dlg.Filter = "8-bit distance field PNG (*.png)|*.png|" &
                     "16-bit distance field PNG (*.png)|*.png|" &
                     "8-bit multi-channel (MSDF) PNG (*.png)|*.png|" &
                     "16-bit multi-channel (MSDF) PNG (*.png)|*.png"
        dlg.FileName = If(_viewModel.CurrentDocument?.Name, "Untitled") & ".sdf.png"
        ' Cancelling returns before the status text is touched.
        If dlg.ShowDialog(Me) <> True Then Return

        Try
            ' The status is set before the await, so it stays visible while the export runs.
            StatusText.Text = "Exporting distance field…"
            ' FilterIndex is 1-based, so index 1 gives (False, False) for 8-bit SDF, 2 gives
            ' (True, False) for 16-bit SDF, 3 gives (False, True) for 8-bit MSDF and 4 gives
            ' (True, True) for 16-bit MSDF.
            Await _viewModel.ExportDistanceFieldAsync(dlg.FileName, (dlg.FilterIndex Mod 2 = 0), (dlg.FilterIndex > 2))
            StatusText.Text = $"Exported distance field: {IO.Path.GetFileName(dlg.FileName)}"
        Catch ex As Exception
            ' This replaces the "Exporting…" text so the status bar does not suggest the export is
            ' still running.
            StatusText.Text = "Distance field export failed"
            MessageBox.Show($"Export distance field failed: {Environment.NewLine}{PhantomCanvas.Application.Services.OutputFaults.Describe(ex, True)}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub OnMenuExportDistanceAtlas(sender As Object, e As RoutedEventArgs)
        If Not EnsureExportLicensed() Then Return

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        ' 2x2 filter: pick 8-bit vs 16-bit and distance field vs multi-channel (MSDF).
        dlg.Filter = "8-bit distance atlas PNG (*.png)|*.png|" &
                     "16-bit distance atlas PNG (*.png)|*.png|" &
                     "8-bit multi-channel (MSDF) atlas PNG (*.png)|*.png|" &
                     "16-bit multi-channel (MSDF) atlas PNG (*.png)|*.png"
        ' The double extension separates atlas output from the single-field ".sdf.png" default.
        dlg.FileName = If(_viewModel.CurrentDocument?.Name, "Untitled") & ".atlas.sdf.png"
        If dlg.ShowDialog(Me) <> True Then Return

        Try
            StatusText.Text = "Exporting distance atlas…"
            ' The flags come from the same filter-order mapping as the distance-field export, so
            ' the four atlas filter entries must stay in that order.
            Await _viewModel.ExportDistanceAtlasAsync(dlg.FileName, (dlg.FilterIndex Mod 2 = 0), (dlg.FilterIndex > 2))
            StatusText.Text = $"Exported distance atlas: {IO.Path.GetFileName(dlg.FileName)}"
        Catch ex As Exception
            StatusText.Text = "Distance atlas export failed"
            MessageBox.Show($"Export distance atlas failed: {Environment.NewLine}{PhantomCanvas.Application.Services.OutputFaults.Describe(ex, True)}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

End Class
