' Shows the machine's licence status from the shared AppLicense.Client and lets the user activate
' a key, re-check the licence or deactivate it. The constructor wires the buttons and paints the
' status once. Each licensing call then goes through RunAsync: SetBusy locks the controls, the
' client call is awaited, ShowStatus repaints from the client's fresh Status, and ShowResult
' reports the outcome. The _busy and _closed flags carry state across those awaits, so repeated
' clicks are ignored and a window closed mid-call is not updated.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Pixonix.Licensing

''' <summary>The licence window — shows the machine's licence status and
''' accepts an activation key.</summary>
Partial Public Class LicenseWindow
    Inherits Window

    ''' <summary>
    ''' Set only by SetBusy; while true, RunAsync returns at once, so a second click during a
    ''' pending call starts nothing.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Checked after the await in RunAsync, so a reply arriving after the user closed the window
    ''' neither repaints it nor sets DialogResult.
    ''' </summary>
    Private _closed As Boolean

    ''' <param name="intro">Optional explanatory line shown above the status,
    ''' e.g. why the dialog was opened.</param>
    Public Sub New(Optional intro As String = Nothing)
        InitializeComponent()

        If Not String.IsNullOrWhiteSpace(intro) Then
            IntroText.Text = intro
            IntroText.Visibility = Visibility.Visible
        End If

        ' KeyBox.Text is read at click time, not at wiring time. Only activation closes the dialog
        ' on success; checking and deactivating keep it open to show the result.
        AddHandler ActivateButton.Click, Async Sub(s, e) Await RunAsync(Function() AppLicense.Client.ActivateAsync(KeyBox.Text), closeOnSuccess:=True)
        AddHandler CheckButton.Click, Async Sub(s, e) Await RunAsync(Function() AppLicense.Client.ValidateAsync(), closeOnSuccess:=False)
        AddHandler DeactivateButton.Click, AddressOf OnDeactivate
        AddHandler CloseButton.Click, Sub(s, e) Close()
        AddHandler StoreLink.Click, Sub(s, e) OpenStore()
        AddHandler Loaded, Sub(s, e) KeyBox.Focus()
        AddHandler Closed, Sub(s, e) _closed = True

        ShowStatus(AppLicense.Client.Status)
    End Sub

    ' -------------------------------------------------------------------------
    '  Display
    ' -------------------------------------------------------------------------

    Private Sub ShowStatus(status As LicenseStatus)
        Select Case status.State
            Case LicenseState.Active
                StateText.Text = "Licensed"
            Case LicenseState.GraceOffline
                StateText.Text = "Verification needed"
            Case LicenseState.RevokedOrDeactivated
                StateText.Text = "Licence no longer valid"
            Case Else
                StateText.Text = "Not activated"
        End Select
        MessageText.Text = status.Message

        ' A short "detail" list for whatever of the grant the server hands us.
        Dim details As New List(Of String)()
        ' An empty LicenseKey means no key is held on this machine, which also hides the Check and
        ' Deactivate buttons below.
        If status.LicenseKey.Length > 0 Then details.Add("Key: " & status.MaskedKey)
        If Not String.IsNullOrWhiteSpace(status.Tier) Then details.Add("Edition: " & status.Tier)
        If status.SeatsTotal > 0 Then details.Add($"Computers: {status.SeatsUsed} of {status.SeatsTotal}")
        ' The offline deadline appears only while licensed; it is converted to local time and
        ' shown in the short date format.
        If status.IsLicensed AndAlso status.ExpiresAt.HasValue Then
            details.Add("Works offline until " & status.ExpiresAt.Value.ToLocalTime().ToString("d"))
        End If
        DetailsText.Text = String.Join(Environment.NewLine, details)
        ' Collapsing the block when the list is empty avoids leaving a blank gap in the layout.
        DetailsText.Visibility = If(details.Count > 0, Visibility.Visible, Visibility.Collapsed)

        ' Once licensed, the activation key is no longer of interest — collapse
        ' the key field to a compact management page.
        ActivatePanel.Visibility = If(status.IsLicensed, Visibility.Collapsed, Visibility.Visible)
        CheckButton.Visibility = If(status.LicenseKey.Length > 0, Visibility.Visible, Visibility.Collapsed)
        DeactivateButton.Visibility = If(status.LicenseKey.Length > 0, Visibility.Visible, Visibility.Collapsed)
        ActivateButton.IsDefault = Not status.IsLicensed
    End Sub

    Private Sub SetBusy(busy As Boolean)
        _busy = busy
        ActivateButton.IsEnabled = Not busy
        CheckButton.IsEnabled = Not busy
        DeactivateButton.IsEnabled = Not busy
        KeyBox.IsEnabled = Not busy
        ' Assigning Nothing clears the window's own cursor override, so the default cursor
        ' returns.
        Cursor = If(busy, Cursors.Wait, Nothing)
        ' The previous result is hidden when a new call starts, so a stale message is not shown
        ' beside a pending one; ShowResult makes it visible again.
        If busy Then ResultText.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowResult(text As String, isError As Boolean)
        ResultText.Text = text
        ResultText.Foreground = If(isError,
            New SolidColorBrush(Color.FromRgb(&HFF, &HB4, &HA8)),
            New SolidColorBrush(Color.FromRgb(&HA8, &HE6, &HB4)))
        ResultText.Visibility = Visibility.Visible
    End Sub

    ' -------------------------------------------------------------------------
    '  Actions
    ' -------------------------------------------------------------------------

    ''' <summary>Runs one licensing operation, refreshes the status display, and
    ''' optionally closes the window on success.</summary>
    Private Async Function RunAsync(operation As Func(Of Task(Of LicenseResult)), closeOnSuccess As Boolean) As Task
        If _busy Then Return
        SetBusy(True)

        Dim result As LicenseResult = Nothing
        Try
            result = Await operation()
        Catch ex As Exception
            ShowResult("The licence server could not be reached. " & ex.Message, True)
        Finally
            ' Runs whether or not the call throws, so the controls are always re-enabled before
            ' any further display work.
            SetBusy(False)
        End Try
        If result Is Nothing OrElse _closed Then Return

        ShowStatus(AppLicense.Client.Status)
        If result.Success AndAlso closeOnSuccess Then
            ' Setting DialogResult closes a window opened with ShowDialog and hands True back to
            ' the caller.
            DialogResult = True
        Else
            ' For example, a successful Check shows "The licence was verified." as a non-error,
            ' while a failed activation shows the server's message as an error.
            ShowResult(If(result.Success, "The licence was verified.", result.Message), Not result.Success)
        End If
    End Function

    Private Async Sub OnDeactivate(sender As Object, e As RoutedEventArgs)
        ' Any answer other than OK returns before RunAsync, so nothing is sent to the client.
        If MessageBox.Show(Me,
                "Deactivate Phantom Canvas on this computer? Exporting will be disabled until a key is activated again.",
                Title, MessageBoxButton.OKCancel, MessageBoxImage.Question) <> MessageBoxResult.OK Then Return
        Await RunAsync(Function() AppLicense.Client.DeactivateAsync(), closeOnSuccess:=False)
    End Sub

    Private Sub OpenStore()
        Try
            ' UseShellExecute lets the system open the address in the default browser; any failure
            ' to start is caught and ignored, so the dialog stays open.
            Process.Start(New ProcessStartInfo("https://shop.example/") With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub
End Class
