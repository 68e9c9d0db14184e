<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BaseService
    Inherits System.ServiceProcess.ServiceBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'Override dispose to clean up component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub ServiceMain()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' As with Visual Basic 6, more than one service
        ' may run within a single process. To add
        ' another service to this process, change the
        ' following line to create a second service
        ' object. For example,
        '
        ' ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BaseService()}

        ' Run blocks until every service in the array has stopped. OnStart and OnStop are called
        ' by the Service Control Manager in the meantime.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'BaseService
        '
        Me.ServiceName = My.Application.Info.AssemblyName

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        MyBase.OnStart(args)
        ' Startup is not done here. It is passed to qMaster as an "Initialize" command with an
        ' empty argument.
        qMaster.EnqueueCommand("Initialize", "")

    End Sub

    Protected Overrides Sub OnStop()
        ' Stop is passed on the same way, as a "Quit" command. Nothing is unloaded directly in
        ' this method.
        qMaster.EnqueueCommand("Quit", "")
    End Sub

End Class
