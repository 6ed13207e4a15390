''' <summary>
''' The service: its start as mono-service runs it, its timers when the time service is down, its
''' log and its installer. One class, as the tests share the log file.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' The folder of the test assembly, made the current directory below so the service's log path
    ''' resolves inside it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(ServiceTests).Assembly.Location)
    Private ReadOnly Service As Global.BriveRiaConnectService.BriveRiaConnectService

    Public Sub New()
        ' The log path is built for Windows; here it is a file of the current folder.
        Directory.SetCurrentDirectory(Folder)
        ' Set before the service is built, because building it also builds its connector and that
        ' connector's SOAP client.
        PointAtStandIn()
        Service = New Global.BriveRiaConnectService.BriveRiaConnectService
        ' Logs is fixed when the service object is built, so LogFile is valid only from here on;
        ' deleting it gives each test an empty start.
        File.Delete(LogFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the service also disposes its component list before the log is removed.
        Service.Dispose()
        File.Delete(LogFile)
    End Sub

    Private ReadOnly Property LogFile As String
        Get
            ' The same path the service writes to, including the month that was fixed when Service
            ' was built.
            Return Service.GetPhysicalPath() & Service.Logs
        End Get
    End Property

    Private Function Run(handler As String) As Object
        ' The handlers are private, so they are called by reflection on the test thread. The
        ' Elapsed handlers take (sender, e), so they get two Nothing arguments, and checkLogFile
        ' takes none, so Take(0) passes an empty array.
        Return GetType(Global.BriveRiaConnectService.BriveRiaConnectService).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Service, {Nothing, Nothing}.Take(If(handler = "checkLogFile", 0, 2)).ToArray())
    End Function

    Private Function SyncTimer() As System.Timers.Timer
        ' VB compiles a Friend WithEvents field into a property, so it is read with GetProperty
        ' and NonPublic binding.
        Return GetType(Global.BriveRiaConnectService.BriveRiaConnectService).GetProperty("SyncTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service)
    End Function

    <Fact>
    Public Sub StartedByMonoServiceTheLicenceIsRefusedAndItStopsItself()
        Dim timeService As New TimeServiceStandIn.TimeServiceStandIn(18100)
        timeService.Start()
        Dim exe = Path.Combine(Folder, "BriveRiaConnectService.exe")
        Dim lockFile = Path.Combine(Folder, "service.lock")
        ' mono-service does not start while the lock of a killed run is left.
        File.Delete(lockFile)
        ' --no-daemon keeps mono-service in the foreground, -l names the lock file deleted above,
        ' and -d sets the working folder so the log lands beside the exe.
        Dim process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono-service", "--no-daemon -l:" & lockFile & " -d:" & Folder & " " & exe) With {.UseShellExecute = False})
        Try
            ' The 40 s deadline covers the 10000 ms start timer plus the licence call. The loop
            ' polls every 500 ms until the Stop line appears.
            Dim deadline = Now.AddSeconds(40)
            While Now < deadline AndAlso Not (File.Exists(LogFile) AndAlso File.ReadAllText(LogFile).Contains("Service Stop"))
                Thread.Sleep(500)
            End While
            ' checkLogFile finds the Start line under 2 MB and writes nothing, and a refused
            ' licence calls Me.Stop without a sync, so the log holds exactly two lines.
            Dim lines = File.ReadAllLines(LogFile)
            Assert.EndsWith(" - Service Start", lines(0))
            Assert.EndsWith(" - Service Stop", lines(1))
        Finally
            If Not process.HasExited Then process.Kill()
            timeService.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TimeServiceDownAtStartIsLoggedAndTheSyncLoopRetries()
        ' Nothing in this test answers at the time service's URL, so the handler body throws and
        ' its catch runs.
        Run("StartTimer_Elapsed")
        Assert.Contains("ERRO: StartTimer_Elapsed - ", File.ReadAllText(LogFile))
        Assert.True(SyncTimer().Enabled)

        Run("SyncTimer_Elapsed")
        Assert.Contains("Erro - SyncTimer_Elapsed - ", File.ReadAllText(LogFile))
        Assert.True(SyncTimer().Enabled)
        ' GetTimmerConfig was never reached, so the interval keeps the designer's 60000 ms.
        Assert.Equal(60000.0, SyncTimer().Interval)
    End Sub

    <Fact>
    Public Sub LogOverTwoMegabytesIsRestarted()
        ' File.WriteAllText writes 'x' as one byte, so this file is one byte over the 2097152
        ' limit.
        File.WriteAllText(LogFile, New String("x"c, 2097153))
        Run("checkLogFile")
        Dim lines = File.ReadAllLines(LogFile)
        Assert.Single(lines)
        Assert.EndsWith(" O ficheiro de log excedia os 2Mb pelo que foi reiniciado.", lines(0))

        ' A log of 2 MB or less is kept.
        File.WriteAllText(LogFile, New String("x"c, 2097152))
        Run("checkLogFile")
        ' Length equals the limit, and only a length above it triggers the delete.
        Assert.Equal(2097152, New FileInfo(LogFile).Length)
    End Sub

    <Fact>
    Public Sub InstallerRunsTheServiceAsLocalSystemUnderItsName()
        Using installer As New Global.BriveRiaConnectService.ProjectInstaller
            Dim process = installer.Installers.OfType(Of System.ServiceProcess.ServiceProcessInstaller).Single()
            Dim serviceInstaller = installer.Installers.OfType(Of System.ServiceProcess.ServiceInstaller).Single()
            Assert.Equal(System.ServiceProcess.ServiceAccount.LocalSystem, process.Account)
            ' Both sides must use "BriveRiaConnect", the name InitializeComponent gives the
            ' service.
            Assert.Equal(Service.ServiceName, serviceInstaller.ServiceName)
            Assert.Equal(System.ServiceProcess.ServiceStartMode.Automatic, serviceInstaller.StartType)
        End Using
    End Sub

End Class
