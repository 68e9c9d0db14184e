Imports System.ServiceProcess
Imports System.Configuration.Install

Public Class BaseInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub
End Class

''' <summary>
''' ServiceName must stay "UCGateway" to match the installer's name.
''' </summary>
Public Class BaseService

    Protected Overrides Sub OnStart(ByVal args() As String)
        MyBase.OnStart(args)
        ' Start and stop only pass a command name to qMaster.
        qMaster.EnqueueCommand("Initialize", "")
    End Sub

    Protected Overrides Sub OnStop()
        qMaster.EnqueueCommand("Quit", "")
    End Sub

End Class
