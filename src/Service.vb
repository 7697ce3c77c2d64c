Imports System.ServiceProcess
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Public Shared Sub Main()

        ' This will automatically run in debug mode if .Net determines we're running in a dev envrionment
        Dim DebugMode As Boolean = False
        For Each CommandArg As String In Environment.GetCommandLineArgs()

            Select Case CommandArg
                Case "debug"
                    DebugMode = True
                    Exit For
            End Select

        Next

        ' If we're not running in debug, then make sure we run as a service (because of course, we are a service!)
        If DebugMode = False Then
            Dim ServicesToRun() As System.ServiceProcess.ServiceBase

            ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service}

            System.ServiceProcess.ServiceBase.Run(ServicesToRun)

        Else
            ' Enable the service to run
            ServiceRunning = True

            ' Just run the main code directly
            ServiceAgentMain()

        End If

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ServiceAgent
        '
        Me.ServiceName = "ServiceAgent"

    End Sub

    Dim ServiceAgentThread As System.Threading.Thread = Nothing

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Set that the service is running
        ServiceRunning = True

        ' Get the service launced on its own thread
        ServiceAgentThread = New System.Threading.Thread(AddressOf ServiceAgentMain)
        ServiceAgentThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Set that the service is stopped
        ServiceRunning = False

        ' Just force quit the service when we stop
        If Not ServiceAgentThread Is Nothing Then

            ' Forcefully kill the running thread
            If ServiceAgentThread.IsAlive Then

                ' Abort the running thread
                ServiceAgentThread.Abort()

            End If

        End If
    End Sub
End Class
