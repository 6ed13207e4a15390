' Runs as a Windows service that drives a connector object through load, license check and sync
' steps on timers, appending timestamped lines to a monthly log file beside the executable.
' OnStart arms StartTimer, whose handler does the first sync and then starts SyncTimer, whose
' handler repeats the same steps and restarts itself. Both handlers and OnStop take one lock and
' check a stopping flag, so syncs never overlap and none begins once OnStop has run.
Imports System.ServiceProcess
Imports System.Timers
Imports System.IO


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BriveRiaConnectService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Shared by both timer handlers and OnStop; every use of it happens inside the syncGate lock.
    ''' </summary>
    Dim connector As New LanteTra.LanteTra

    ' Held by each timer run and by OnStop, so a stop waits for a running sync and no run follows it.
    Private ReadOnly syncGate As New Object
    ''' <summary>
    ''' Set under the lock by OnStop; an Elapsed event already queued at that moment sees it and
    ''' returns without syncing.
    ''' </summary>
    Private stopping As Boolean

    ''' <summary>
    ''' Built once when the service object is created, so the file name carries the month and year
    ''' of construction, not of each write.
    ''' </summary>
    Public Logs As String = "\Logs\Logs_" & Today.ToString("MM-yyyy") & ".log"



    Sub New()
        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Function GetPhysicalPath() As String
        Dim fullPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim index = fullPath.LastIndexOf("\")
        ' Keeps the trailing backslash: for D:\svc\app.exe the last backslash is at index 6, so
        ' the first seven characters, D:\svc\, are returned.
        Return fullPath.Substring(0, index + 1)
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. When your service is started, Windows calls OnStart.
        stopping = False
        ' The first sync runs one StartTimer interval (10000 ms) after start, not inside OnStart.
        StartTimer.Start()

        My.Computer.FileSystem.WriteAllText(GetPhysicalPath() & Logs, Now.ToString("yyyy-MM-dd HH:mm:ss - ") & "Service Start" & vbCrLf, True)
    End Sub

    Protected Overrides Sub OnStop()
        SyncLock syncGate
            stopping = True
            StartTimer.Stop()
            SyncTimer.Stop()
            'fazer disconnect das sessões
            connector.DisconnectAll()
        End SyncLock

        My.Computer.FileSystem.WriteAllText(GetPhysicalPath() & Logs, Now.ToString("yyyy-MM-dd HH:mm:ss - ") & "Service Stop" & vbCrLf, True)

    End Sub

    Private Sub StartTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles StartTimer.Elapsed
        SyncLock syncGate
            If stopping Then Return
            Try
                ' Stopping it makes this a one-shot run, since the timer otherwise keeps firing.
                StartTimer.Stop()
                checkLogFile()

                connector.LoadXML()

                If connector.LoadLicenses Then
                    connector.syncAll("")

                    Dim timer As Integer = connector.GetTimmerConfig()

                    ' A value of 0 keeps the current interval, 60000 ms unless an earlier run
                    ' changed it.
                    If timer <> 0 Then
                        SyncTimer.Interval = timer
                    End If

                    SyncTimer.Start()

                Else
                    ' Without loaded licenses no periodic sync is armed and the service stops
                    ' itself.
                    Me.Stop()
                End If

            Catch ex As Exception
                ' Periodic attempts still begin after a failed first run.
                SyncTimer.Start()
                My.Computer.FileSystem.WriteAllText(GetPhysicalPath() & Logs, Now.ToString("yyyy-MM-dd HH:mm:ss - ") & "ERRO: StartTimer_Elapsed - " & ex.Message & vbCrLf, True)
            End Try
        End SyncLock

    End Sub

    Private Sub SyncTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles SyncTimer.Elapsed
        SyncLock syncGate
            If stopping Then Return
            Try
                ' Stopped during the run so the next tick can't start another sync; both exit
                ' paths start it again.
                SyncTimer.Stop()
                checkLogFile()

                connector.LoadXML()

                If connector.LoadLicenses Then

                    'corre todos os comando em loop
                    connector.syncAll("")

                    Dim timer As Integer = connector.GetTimmerConfig()

                    If timer <> 0 Then
                        SyncTimer.Interval = timer
                    End If

                End If

                SyncTimer.Start()

            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(GetPhysicalPath() & Logs, Now.ToString("yyyy-MM-dd HH:mm:ss -") & " Erro - SyncTimer_Elapsed - " & ex.Message & vbCrLf, True)
                SyncTimer.Start()
            End Try
        End SyncLock
    End Sub

    Private Sub checkLogFile()
        Try
            ' If the file does not exist yet, reading Length throws and the catch writes an error
            ' line, which creates the file.
            Dim logFile As FileInfo = New FileInfo(GetPhysicalPath() & Logs)


            ' 2097152 bytes is 2 x 1024 x 1024; past it the file is deleted and restarted with a
            ' notice line.
            If logFile.Length > 2097152 Then
                logFile.Delete()
                My.Computer.FileSystem.WriteAllText(GetPhysicalPath() & Logs, Now.ToString("yyyy-MM-dd HH:mm:ss -") & " O ficheiro de log excedia os 2Mb pelo que foi reiniciado." & vbCrLf, True)
            End If

        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(GetPhysicalPath() & Logs, Now.ToString("yyyy-MM-dd HH:mm:ss -") & " Erro - checkLogFile - " & ex.Message & vbCrLf, True)
        End Try
    End Sub

    'Service overrides dispose to clean up the component list.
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

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BriveRiaConnectService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer. 
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SyncTimer = New System.Timers.Timer()
        Me.StartTimer = New System.Timers.Timer()
        CType(Me.SyncTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StartTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SyncTimer
        '
        Me.SyncTimer.Interval = 60000.0R
        '
        'StartTimer
        '
        Me.StartTimer.Interval = 10000.0R
        '
        'BriveRiaConnectService
        '
        Me.ServiceName = "BriveRiaConnect"
        CType(Me.SyncTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StartTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents SyncTimer As System.Timers.Timer
    Friend WithEvents StartTimer As System.Timers.Timer

End Class
