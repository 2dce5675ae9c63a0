Imports Prism.Ioc
Imports Prism.DryIoc
Imports System.Windows

Namespace Phantom_Canvas
    Public Class App
        Inherits Prism.DryIoc.PrismApplication

        ''' <summary>
        ''' Registers nothing with the container, so nothing can be resolved from it beyond what
        ''' Prism itself provides.
        ''' </summary>
        Protected Overrides Sub RegisterTypes(containerRegistry As IContainerRegistry)

        End Sub

        ''' <summary>
        ''' Prism calls this during startup to create the main window.
        ''' </summary>
        Protected Overrides Function CreateShell() As Window
            Return New MainWindow()
        End Function

        Protected Overrides Sub OnInitialized()
            MyBase.OnInitialized()
        End Sub

        ''' <summary>
        ''' Custom entry point; WPF windows require a single-threaded apartment thread.
        ''' </summary>
        <STAThread>
        Public Shared Sub Main()
            Dim splash As New SplashScreen("splash.png")
            splash.Show(True) ' Showing with 'True' here auto-closes the splash screen
            Dim appInstance = New App()
            ' Resources are assigned before Run, so they already exist when the shell window is
            ' created.
            appInstance.Resources = New AppResources()
            appInstance.Run()
        End Sub

    End Class
End Namespace
