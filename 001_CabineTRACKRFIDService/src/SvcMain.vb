' Runs as a Windows service that, when started, sets up application-wide logging and then starts
' the ServiceManager that does the real work. Log entries go to disk, to the event log, and also
' to the console when the process runs interactively. The constructor makes sure the event source
' exists before anything is logged. Startup failures are logged and not rethrown, so OnStart still
' returns normally. OnStop stops the manager only if one was obtained.
Imports System.ServiceProcess
Imports RenleTro


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    Protected Const RFIDSvc_EventLogName As String = "CabineTRACK"
    Protected mServiceMgr As ServiceManager

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

        Me.EventLog.Log = RFIDSvc_EventLogName
        ' The source is registered under the CabineTRACK log only when it is missing, so later
        ' runs reuse the existing registration.
        If (Not System.Diagnostics.EventLog.SourceExists("CabineTRACK RFID Service")) Then
            System.Diagnostics.EventLog.CreateEventSource("CabineTRACK RFID Service", RFIDSvc_EventLogName)
        End If
    End Sub


    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (Me.components Is Nothing) Then
                    Me.components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub


    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts only this one service.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'SvcMain
        '
        Me.ServiceName = "CabineTRACK RFID Service"

    End Sub


    Protected Overrides Sub OnStart(ByVal args() As String)
        Me.EventLog.WriteEntry("OnStart called", Diagnostics.EventLogEntryType.Information)

        Try
            EnableLogger()
            GlobalApplicationLog.AddLog(New DiskLog(Logger.LogLevel.Info))
            If Environment.UserInteractive Then
                GlobalApplicationLog.AddLog(New ConsoleLog(Logger.LogLevel.Info))
            End If
            GlobalApplicationLog.AddLog(New EventLogLog(Logger.LogLevel.Info, "CabineTRACK RFID Service", RFIDSvc_EventLogName))

            'This does the real work of the service
            StartRFIDServer()

        Catch ex As Exception
            ' Errors from logger setup end up here, because StartRFIDServer catches its own
            ' errors.
            GlobalApplicationLog.Log(Logger.LogLevel.Error, String.Format(My.Resources.RFIDSvc_StartFailed, ex.ToString))
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Me.EventLog.WriteEntry("OnStop called", Diagnostics.EventLogEntryType.Information)

        ' Nothing when the start failed before the service manager was taken.
        If mServiceMgr IsNot Nothing Then mServiceMgr.Stop()
    End Sub

    Protected Sub StartRFIDServer()
        Try
            GlobalApplicationLog.Log(Logger.LogLevel.Info, My.Resources.Svc_StartingServer)
            ' The field is assigned before Start is called, so if Start throws, OnStop will still
            ' call Stop on this instance.
            mServiceMgr = ServiceManager.GetInstance()
            mServiceMgr.Start()
            GlobalApplicationLog.Log(Logger.LogLevel.Info, My.Resources.Svc_ServerStarted)
        Catch ex As Exception
            GlobalApplicationLog.Log(Logger.LogLevel.Error, String.Format(My.Resources.Svc_ErrorStartingServer, ex.ToString))
        End Try
    End Sub
End Class
