Imports Xunit
Imports Phantom_Canvas.ViewModels

Public Class SmokeTests
    <Fact>
    Public Sub ViewModelStarts()
        Dim vm As New ModularMainViewModel()
        Assert.NotNull(vm)
    End Sub
End Class
