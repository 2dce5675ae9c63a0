Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

    ' Startup licence check: show a notice if not licensed, otherwise nothing.
    Private Async Function CheckLicenseAtStartupAsync() As Task
        ' Only the status bar changes here. Each export handler still checks the licence itself.
        Dim status = Await AppLicense.StartupCheckAsync()

        If Not status.IsLicensed Then
            StatusText.Text = "Not activated: exporting is disabled. Projects can still be saved (Help → Licence…)."
        End If
    End Function

End Class
