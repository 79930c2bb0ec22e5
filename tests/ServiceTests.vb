Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32
Imports PasswordstateAgentUpgradeService.Passwordstate
Imports Xunit
Imports Service = PasswordstateAgentUpgradeService.PasswordstateAgentUpgradeService

' Each test runs the service's own code on a copy of its build output (the agent folder), with stubs/net for the services
Public Class ServiceTests
    Implements IDisposable
    Private Const NDP As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"
    Private Const AgentService As String = "Passwordstate Agent Service"
    Private Const GatewayService As String = "Passwordstate-Gateway"
    ''' <summary>
    ''' Built is the test run's output folder, and the agent folder is copied from it.
    ''' </summary>
    Private Shared ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own random temp folder,
    ''' which Dispose deletes.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Agent As String = Path.Combine(Work, "agent")
    Private ReadOnly Services As String = Path.Combine(Work, "services")

    Shared Sub New()
        ' Runs once per test process. It puts the stubs folder first on PATH, using the Unix ":"
        ' separator, so the service's "net" calls resolve to the stub.
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(Built, "../../../../stubs")) & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Sub New()
        ' The agent folder is filled by the service's own copy routine, so it also holds the
        ' App_Data database that the Database helper opens.
        Service.CopyNewFiles(New DirectoryInfo(Built), Directory.CreateDirectory(Agent))
        Directory.CreateDirectory(Path.Combine(Agent, "temp"))
        Directory.CreateDirectory(Services)
        ' Each service's state is a file named after the service, and ServiceState reads it back.
        ' Both services start out as "running".
        File.WriteAllText(Path.Combine(Services, AgentService), "running")
        File.WriteAllText(Path.Combine(Services, GatewayService), "running")
        ' Points the stub at this test's service state files.
        Environment.SetEnvironmentVariable("NET_SERVICES_DIR", Services)
        GlobalSettings.AgentFolder = Agent
        ' Shared settings persist between tests in the same process, so they are reset here.
        GlobalSettings.UpgradeInProgress = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Work, True)
    End Sub

    <Fact>
    Public Sub StartsAndMonitorsWhereDotNet45IsInstalled()
        ' 528040 meets the "4.8" threshold in GetDotNetVersion.
        Dim Log As String = StartService(528040)
        Assert.Contains("Passwordstate Agent Update Service Started", Log)
        Assert.Contains("Started Monitoring for any new updates", Log)
    End Sub

    <Fact>
    Public Sub DoesNotMonitorWithoutDotNet45()
        ' Nothing deletes the Release value, so GetDotNetVersion finds 0.
        Dim Log As String = StartService(Nothing)
        Assert.Contains(".NET 4.5 or Greater not Detected", Log)
        Assert.DoesNotContain("Started Monitoring", Log)
    End Sub

    <Fact>
    Public Sub CheckWithNoUpgradeRequired()
        RunCheck()
        Assert.Contains("No upgrade of Agent is required at this time.", ReadLog())
    End Sub

    <Fact>
    Public Sub UpgradeReplacesAgentFilesAndRestartsServices()
        Dim NewFiles As String = Path.Combine(Work, "new")
        Directory.CreateDirectory(Path.Combine(NewFiles, "bin"))
        File.WriteAllText(Path.Combine(NewFiles, "Agent.txt"), "v2")
        File.WriteAllText(Path.Combine(NewFiles, "bin", "Lib.txt"), "v2")
        ZipFile.CreateFromDirectory(NewFiles, Path.Combine(Work, "upgrade.zip"))
        ' The archive holds Agent.txt and bin/Lib.txt at its root, which the asserts then expect
        ' directly under the agent folder.
        SetUpgradeRequired(1)

        Dim StatesDuringDownload As String = ""
        Dim Site As New HttpListener()
        Site.Prefixes.Add("http://127.0.0.1:8765/")
        Site.Start()
        ' Answers only the first request. The states are captured at the moment it arrives, which
        ' lets the assert on StatesDuringDownload show that both services were stopped before the
        ' download.
        Threading.Tasks.Task.Run(
            Sub()
                Dim Context As HttpListenerContext = Site.GetContext()
                StatesDuringDownload = ServiceState(GatewayService) & " " & ServiceState(AgentService)
                Dim Zip As Byte() = File.ReadAllBytes(Path.Combine(Work, "upgrade.zip"))
                Context.Response.OutputStream.Write(Zip, 0, Zip.Length)
                Context.Response.Close()
            End Sub)
        Try
            RunCheck()
        Finally
            ' Closing in Finally frees the port even when RunCheck throws.
            Site.Close()
        End Try

        Dim Log As String = ReadLog()
        For StepNumber As Integer = 1 To 8
            Assert.Contains("Upgrade Step " & StepNumber & " - ", Log)
        Next
        Assert.Equal("stopped stopped", StatesDuringDownload)
        Assert.Equal("running", ServiceState(GatewayService))
        Assert.Equal("running", ServiceState(AgentService))
        Assert.Equal("v2", File.ReadAllText(Path.Combine(Agent, "Agent.txt")))
        Assert.Equal("v2", File.ReadAllText(Path.Combine(Agent, "bin", "Lib.txt")))
        ' Success is judged by the files being replaced, the temp folder being emptied and the
        ' flag being cleared. SQLite integers come back as Int64, hence 0L.
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Agent, "temp")))
        Assert.Equal(0L, UpgradeRequired())
    End Sub

    <Fact>
    Public Sub FailedDownloadLogsErrorRestartsServicesAndKeepsFlag()
        ' No listener is started here, so the download fails. The test then expects the error to
        ' be logged, step 4 never to be reached, both services running again and the flag left at
        ' 1.
        SetUpgradeRequired(1)
        RunCheck()
        Dim Log As String = ReadLog()
        Assert.Contains("An error has occurred executing the call 'UpgradeCheckTimer_Elapsed'", Log)
        Assert.DoesNotContain("Upgrade Step 4", Log)
        Assert.Equal("running", ServiceState(GatewayService))
        Assert.Equal("running", ServiceState(AgentService))
        Assert.Equal(1L, UpgradeRequired())
    End Sub

    <Fact>
    Public Sub ChecksWhileAnUpgradeRunsStartNoOtherUpgrade()
        ' While an upgrade is marked as in progress, two checks must not even create the log.
        GlobalSettings.UpgradeInProgress = True
        SetUpgradeRequired(1)
        RunCheck()
        RunCheck()
        Assert.False(File.Exists(Path.Combine(Agent, "AgentUpdate.log")))
    End Sub

    <Fact>
    Public Sub AgentServiceThatCannotStopSkipsLaterStepsButRestartsServices()
        ' Starting the agent service as "stopped" makes the stop fail. ControlWindowService then
        ' logs the failure and clears UpgradeOkayToProccess, so step 3 is skipped, yet both
        ' services still end up running.
        File.WriteAllText(Path.Combine(Services, AgentService), "stopped")
        SetUpgradeRequired(1)
        RunCheck()
        Dim Log As String = ReadLog()
        Assert.Contains("Could not stop the Passwordstate Agent Service service", Log)
        Assert.DoesNotContain("Upgrade Step 3", Log)
        Assert.Equal("running", ServiceState(GatewayService))
        Assert.Equal("running", ServiceState(AgentService))
    End Sub

    ' The timer handler, as the service's timer calls it
    Private Sub RunCheck()
        ' The handler is a private instance method and is reached through reflection. Sender and
        ' event args are passed as Nothing.
        GetType(Service).GetMethod("UpgradeCheckTimer_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New Service(), {Nothing, Nothing})
    End Sub

    ' Runs the built service under mono-service with .NET's Release value set (or absent) until it has started, and returns its log
    Private Function StartService(Release As Object) As String
        ' The current Release value, or Nothing if it is absent, is saved and restored in Finally
        ' so that the test leaves the registry as it found it.
        Dim Saved As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\" & NDP, "Release", Nothing)
        SetRelease(Release)
        Dim LogFile As String = Path.Combine(Agent, "AgentUpdate.log")
        Try
            ' --no-daemon keeps mono-service in the foreground so that Kill can end it. The lock
            ' file lives in the test folder, and -d runs the service from the agent copy.
            Using Host As Process = Process.Start(New ProcessStartInfo("mono-service", "--no-daemon -l:" & Work & "/lock -d:" & Agent & " PasswordstateAgentUpgradeService.exe") With {.UseShellExecute = False})
                Dim Waited As Integer = 0
                ' Polls every 500 ms for up to 30 s, that is 60 polls, for the log to appear. If
                ' it never appears, ReadLog throws.
                While Not File.Exists(LogFile) AndAlso Waited < 30000
                    Threading.Thread.Sleep(500)
                    Waited += 500
                End While
                ' The extra second lets lines written after the first one, such as "Started
                ' Monitoring", reach the log before the host is killed.
                Threading.Thread.Sleep(1000)
                Host.Kill()
            End Using
        Finally
            SetRelease(Saved)
        End Try
        Return ReadLog()
    End Function

    Private Shared Sub SetRelease(Release As Object)
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(NDP)
            ' Passing False makes deleting an absent value a no-op rather than an error.
            If Release Is Nothing Then Key.DeleteValue("Release", False) Else Key.SetValue("Release", Release)
        End Using
    End Sub

    Private Function ReadLog() As String
        Return File.ReadAllText(Path.Combine(Agent, "AgentUpdate.log"))
    End Function

    Private Function ServiceState(Name As String) As String
        Return File.ReadAllText(Path.Combine(Services, Name)).Trim()
    End Function

    Private Function Database(SQL As String, Optional Value As Object = Nothing) As Object
        ' Opens the database inside this test's agent copy, so changes never leak into other
        ' tests.
        Using CN As New SQLiteConnection("data source=" & Path.Combine(Agent, "App_Data", "PasswordstateAgentUpgrade.db"))
            CN.Open()
            Using CMD As New SQLiteCommand(SQL, CN)
                CMD.Parameters.AddWithValue("@value", Value)
                Return CMD.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Sub SetUpgradeRequired(Value As Integer)
        Database("UPDATE UpgradeStatus SET UpgradeRequired = @value", Value)
    End Sub

    Private Function UpgradeRequired() As Long
        ' ExecuteScalar returns the first column of the first row, so UpgradeStatus is read as a
        ' single row.
        Return Database("SELECT UpgradeRequired FROM UpgradeStatus")
    End Function
End Class
