' Summarises SVG export issues in one of three states: no issues, all issues rasterizable (vectors
' kept with targeted raster layers), or some issues not rasterizable, which offers full-document
' rasterization. The constructor fills the title, details and list from the issues, and callers
' read RasterizeRequested afterwards.
Imports System.Windows
Imports PhantomCanvas.Infrastructure.Services

Public Partial Class SvgExportIssuesWindow
    Inherits Window

    Public Property RasterizeRequested As Boolean

    Public Sub New(issues As IReadOnlyList(Of SvgExportIssue))
        InitializeComponent()
        ' Nothing and an empty list both count as no issues: the rasterize button is hidden and
        ' the constructor returns early.
        If issues Is Nothing OrElse issues.Count = 0 Then
            TitleText.Text = "Fidelity ready"
            DetailsText.Text = "This document can be exported as pure SVG vectors."
            IssuesList.ItemsSource = New String() {"No fidelity corrections were required."}
            RasterizeButton.Visibility = Visibility.Collapsed
            Return
        End If
        ' A single non-rasterizable issue switches to the full-rasterization message.
        If issues.All(Function(i) i.Rasterizable) Then
            TitleText.Text = "Exported with fidelity corrections"
            DetailsText.Text = "The SVG preserves editable vectors, with targeted raster layers only where required."
            IssuesList.ItemsSource = issues.Select(Function(i) i.ToString()).ToArray()
        Else
            TitleText.Text = "SVG export requires rasterization"
            DetailsText.Text = "The file can still be exported by enabling complete rasterization, which will aliminate all vector information by embedding the document as PNG"
            DetailsText.Inlines.Add(New Documents.LineBreak())
            DetailsText.Inlines.Add(New Documents.LineBreak())
            DetailsText.Inlines.Add(New Documents.Run("The following features cannot be rendered as vectors:"))
            IssuesList.ItemsSource = issues.Select(Function(l) "• " & l.ToString()).ToArray()
            RasterizeButton.Content = "Rasterize complete document"
        End If
    End Sub
End Class
