Imports Pixonix.Licensing
Imports System.Reflection

''' <summary>
''' Centralised licensing facade for the application.
''' Holds the product constants and owns the static <see cref="LicenseClient"/> instance.
''' </summary>
Public NotInheritable Class AppLicense
    Private Const ServerUrl As String = "https://licensing.example"
    Private Const PublicKey As String = "YOUR_LICENSE_PUBLIC_KEY"
    Private Const ProductId As Integer = 96
    Private Const AppId As String = "YOUR_APP_ID"
    Public Const StoreUrl As String = "https://licensing.example/"

    ''' <summary>
    ''' The client is built by CreateClient on the first read of Client, including reads made
    ''' through CanExport or StartupCheckAsync, and Lazy's default mode runs that factory only once
    ''' even when first reads overlap.
    ''' </summary>
    Private Shared ReadOnly _client As New Lazy(Of LicenseClient)(AddressOf CreateClient)

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so everything is reached
    ''' through shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Client As LicenseClient
        Get
            Return _client.Value
        End Get
    End Property

    Public Shared ReadOnly Property CanExport As Boolean
        Get
            ' Reads only the client's current Status and makes no server call of its own.
            Return Client.Status.IsLicensed
        End Get
    End Property

    Private Shared Function CreateClient() As LicenseClient
        ' Either ?. step yields Nothing when there is no entry assembly or no file-version
        ' attribute, and the If below then passes an empty string.
        Dim appVersion As String = Assembly.GetEntryAssembly()?.GetCustomAttribute(Of AssemblyFileVersionAttribute)()?.Version
        Return New LicenseClient(New LicenseOptions() With {
            .ServerUrl = ServerUrl,
            .PublicKey = PublicKey,
            .ProductIds = New List(Of Integer) From {ProductId},
            .AppId = AppId,
            .AppVersion = If(appVersion, "")
        })
    End Function

    Public Shared Async Function StartupCheckAsync() As Task(Of LicenseStatus)
        Try
            ' Any exception from the check is swallowed, and the caller gets whatever Status the
            ' client already held.
            Return Await Client.StartupCheckAsync(Nothing)
        Catch
            Return Client.Status
        End Try
    End Function
End Class
