Imports System.ComponentModel
Imports System.IO
Imports PasswordstateAgentUpgradeService.Passwordstate

''' <summary>
''' Windows service that polls a local SQLite flag and acts when the flag reads "1": it stops the
''' gateway and agent services, downloads and unpacks an upgrade archive over the agent folder,
''' restarts both services and then clears the flag.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class PasswordstateAgentUpgradeService
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Builds the two timers through InitializeComponent; nothing else runs until OnStart enables
    ''' the startup timer.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only arms the 5-second startup timer, so OnStart returns quickly to the service control
    ''' manager while the real initialisation runs later on the timer's thread.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            Initialise_Timer.Enabled = True
            Initialise_Timer.Start()
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'OnStart' for Passwordstate Agent Update Service - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' In practice this fires once, because InitialiseService stops this timer as its first step.
    ''' </summary>
    Private Sub Initialise_Timer_Elapsed(sender As Object, e As EventArgs) Handles Initialise_Timer.Elapsed
        Try
            InitialiseService()
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'Initialise_Timer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    Sub InitialiseService()
        ' Stopping first keeps initialisation from repeating every 5 seconds, even if a later step
        ' throws.
        Initialise_Timer.Stop()

        Try
            ' Sets TLS 1.2 for every later HTTPS request made by this process, including the
            ' upgrade download.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            ' AgentFolder is the directory of the running executable. It is the root for the
            ' database path, the temp folder and the copy target used by the other methods.
            GlobalSettings.AgentFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location)

            Common.AddLogging("AgentUpdate", "Passwordstate Agent Update Service Started")

            ' Compares against the exact text from Common.GetDotNetVersion; any other result
            ' leaves OkayToProccess unchanged.
            If Common.GetDotNetVersion = "No 4.5 or later version detected" Then
                Common.AddLogging("AgentUpdate", ".NET 4.5 or Greater not Detected. Please install and restart the Passwordstate Agent Windows Service.")
                GlobalSettings.OkayToProccess = False
            End If

            If GlobalSettings.OkayToProccess Then
                Common.AddLogging("AgentUpdate", "Started Monitoring for any new updates - database check every 5 minutes.")
                ' 300000 ms is 5 minutes, which replaces the 60000 ms set in InitializeComponent.
                UpgradeCheckTimer.Interval = 300000
                UpgradeCheckTimer.Enabled = True
                UpgradeCheckTimer.Start()
            End If

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'InitialiseService' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a pool thread and can raise it again while a slow
    ''' upgrade is still running. The UpgradeInProgress flag stops a second tick from starting
    ''' another pass.
    ''' </summary>
    Private Sub UpgradeCheckTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles UpgradeCheckTimer.Elapsed
        Try
            Dim SQLtemp As String = ""
            Dim UpgradeRequired As String = ""

            If GlobalSettings.UpgradeInProgress = False Then
                ' The Using block closes the database connection before any service is stopped.
                Using CN As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgentUpgrade.db")
                    CN.Open()
                    Dim CMDtemp As New SQLite.SQLiteCommand(CN)

                    SQLtemp = "SELECT UpgradeRequired "
                    SQLtemp += "FROM [UpgradeStatus]"
                    CMDtemp.CommandText = SQLtemp

                    Dim READERtemp As SQLite.SQLiteDataReader
                    READERtemp = CMDtemp.ExecuteReader()
                    ' If the table has several rows, the last row read wins. An empty table leaves
                    ' UpgradeRequired as "", which falls to the no-upgrade branch.
                    While READERtemp.Read
                        UpgradeRequired = READERtemp("UpgradeRequired")
                    End While
                    READERtemp.Close()

                End Using

                Common.AddLogging("AgentUpdate", "Checking if upgrade of Agent required - database check every 5 minutes.")

                ' The column value was converted to text on assignment, so an integer 1 in the
                ' table matches "1".
                If UpgradeRequired = "1" Then
                    Common.AddLogging("AgentUpdate", "Upgrade required for Passwordstate Remote Site Locations Agent - starting upgrade now.")
                    GlobalSettings.UpgradeInProgress = True
                    ' Steps 1 to 5 and step 8 are gated on UpgradeOkayToProccess. If
                    ' DownloadUpgradeFile clears it, extraction, deletion and the completion mark
                    ' are skipped.
                    GlobalSettings.UpgradeOkayToProccess = True

                    ' Step 1 - Stopping Gateway Service
                    If GlobalSettings.UpgradeOkayToProccess Then
                        Common.AddLogging("AgentUpdate", "Upgrade Step 1 - Stopping Passwordstate-Gateway Service.")
                        ' Both services are stopped before step 4 copies new files into the agent
                        ' folder.
                        Common.StopWindowServiceNoException("Passwordstate-Gateway")
                    End If


                    ' Step 2 - Stopping Agent Service
                    If GlobalSettings.UpgradeOkayToProccess Then
                        Common.AddLogging("AgentUpdate", "Upgrade Step 2 - Stopping Passwordstate Agent Service.")
                        Common.StopWindowService("Passwordstate Agent Service")
                    End If


                    ' Step 3 - downloading file from website
                    If GlobalSettings.UpgradeOkayToProccess Then
                        Common.AddLogging("AgentUpdate", "Upgrade Step 3 - Downloading upgrade file.")
                        DownloadUpgradeFile()
                        ' Each of steps 3 to 5 is followed by a 10-second pause, so a successful
                        ' run waits at least 30 seconds before the restarts.
                        Threading.Thread.Sleep(10000)
                    End If


                    ' Step 4 - extracting file into Temp folder
                    If GlobalSettings.UpgradeOkayToProccess Then
                        Common.AddLogging("AgentUpdate", "Upgrade Step 4 - Extracting upgrade file.")
                        ExtractUpgradeFile()
                        Threading.Thread.Sleep(10000)
                    End If


                    ' Step 5 - Deleting downloaded file from Temp folder
                    If GlobalSettings.UpgradeOkayToProccess Then
                        Common.AddLogging("AgentUpdate", "Upgrade Step 5 - Deleting upgrade file.")
                        ' Removes the zip and the extract subfolder but keeps the temp folder
                        ' itself, because the second argument is False.
                        DeleteFilesInFolder(GlobalSettings.AgentFolder & "\temp\", False)
                        Threading.Thread.Sleep(10000)
                    End If


                    ' Step 6 - Starting Gateway Service
                    Common.AddLogging("AgentUpdate", "Upgrade Step 6 - Starting Passwordstate-Gateway Service.")
                    ' Steps 6 and 7 are not gated, so both services are started again even when
                    ' earlier steps were skipped.
                    Common.StartWindowServiceNoException("Passwordstate-Gateway")


                    ' Step 7 - Starting Agent Service
                    Common.AddLogging("AgentUpdate", "Upgrade Step 7 - Starting Passwordstate Agent Service.")
                    Common.StartWindowService("Passwordstate Agent Service")


                    ' Step 8 - Marking the upgrade as complete
                    If GlobalSettings.UpgradeOkayToProccess Then
                        GlobalSettings.UpgradeInProgress = False
                        SetUpgradeCompleteinDB()
                        Common.AddLogging("AgentUpdate", "Upgrade Step 8 - Passwordstate Remote Site Locations Agent upgrade complete.")
                    End If

                Else
                    Common.AddLogging("AgentUpdate", "No upgrade of Agent is required at this time.")
                End If

                ' Cleared after every completed pass, including the no-upgrade case, so the next
                ' tick can check again.
                GlobalSettings.UpgradeInProgress = False
            End If

        Catch ex As Exception
            ' A failure mid-upgrade may leave the services stopped, so both are started again
            ' before the flags are reset.
            If GlobalSettings.UpgradeInProgress Then
                Common.StartWindowServiceNoException("Passwordstate-Gateway")
                Common.StartWindowService("Passwordstate Agent Service")
            End If
            GlobalSettings.UpgradeInProgress = False
            GlobalSettings.UpgradeOkayToProccess = False
            Common.AddLogging("AgentUpdate", "An error has occurred executing the call 'UpgradeCheckTimer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace)

            EventLog.WriteEntry("An error has occurred executing the call 'UpgradeCheckTimer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets UpgradeRequired to 0 on every row of UpgradeStatus, so the next poll takes the
    ''' no-upgrade branch.
    ''' </summary>
    Sub SetUpgradeCompleteinDB()
        Dim SQL As String = ""
        Using cn As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgentUpgrade.db")

            SQL = "UPDATE [UpgradeStatus] SET UpgradeRequired = 0"
            Dim cmd As New SQLite.SQLiteCommand(SQL, cn)

            cn.Open()
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the target path under the agent's temp folder and empties that folder first, so the
    ''' existence check afterwards can only find a file written by this download.
    ''' </summary>
    Sub DownloadUpgradeFile()
        Dim AgentUpgradePath As String = GlobalSettings.AgentFolder & "\temp\"
        Dim AgentUpgradeDestinationFile As String = AgentUpgradePath & "agent_upgrade.zip"

        DeleteFilesInFolder(AgentUpgradePath, False)

        Dim client As New WebDownload
        client.Timeout = 3600000 ' 1 hour in milliseconds

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' The download URL comes from the UpgradeFileUrl key in the application settings.
        Dim url As String = Configuration.ConfigurationManager.AppSettings("UpgradeFileUrl")

        client.DownloadFile(url, AgentUpgradeDestinationFile)

        ' Checking if we successfully downloaded (or attempted to... there are a number of other reasons we could fail) the file
        If (IO.File.Exists(AgentUpgradeDestinationFile) = False) Then
            Common.AddLogging("AgentUpdate", "Agent Upgrade Error - could not find file '" & AgentUpgradeDestinationFile & "'.")
            GlobalSettings.UpgradeOkayToProccess = False
        End If
    End Sub


    ''' <summary>
    ''' Deletes the top-level files, then each subfolder with its contents; a missing folder does
    ''' nothing. With DeleteFolderAsWell True, the emptied folder is removed as well.
    ''' </summary>
    Shared Sub DeleteFilesInFolder(ByVal FolderPath As String, ByVal DeleteFolderAsWell As Boolean)
        If Directory.Exists(FolderPath) Then
            Dim FolderInfo As New DirectoryInfo(FolderPath)

            For Each FolderFiles As FileInfo In FolderInfo.GetFiles
                FolderFiles.Delete()
            Next

            For Each SubFolder As DirectoryInfo In FolderInfo.GetDirectories
                SubFolder.Delete(True)
            Next

            If DeleteFolderAsWell Then
                If Directory.Exists(FolderPath) Then Directory.Delete(FolderPath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ExtractToDirectory throws if an entry would overwrite an existing file, so it depends on the
    ''' temp folder having been emptied before the download. Any exception here reaches the Catch in
    ''' UpgradeCheckTimer_Elapsed, which restarts the services.
    ''' </summary>
    Shared Sub ExtractUpgradeFile()
        Dim AgentUpgradeSourceFile As String = GlobalSettings.AgentFolder & "\temp\agent_upgrade.zip"
        Dim UpgradeExtractPath As String = GlobalSettings.AgentFolder & "\temp\extract\"

        IO.Compression.ZipFile.ExtractToDirectory(AgentUpgradeSourceFile, UpgradeExtractPath)

        Dim Source As New DirectoryInfo(UpgradeExtractPath)
        Dim Dest As New DirectoryInfo(GlobalSettings.AgentFolder)
        CopyNewFiles(Source, Dest)
    End Sub

    ''' <summary>
    ''' Recursively mirrors source into target and overwrites files with the same name.
    ''' CreateSubdirectory returns the folder if it already exists. Target files that are not in the
    ''' source are left in place.
    ''' </summary>
    Shared Sub CopyNewFiles(ByVal source As DirectoryInfo, ByVal target As DirectoryInfo)
        ' Copy each file into the new directory.
        For Each fi In source.GetFiles
            fi.CopyTo(Path.Combine(target.ToString(), fi.Name), True)
        Next fi

        ' Copy each subdirectory using recursion.
        For Each subdir In source.GetDirectories
            Dim nextTargetSubDir = target.CreateSubdirectory(subdir.Name)
            CopyNewFiles(subdir, nextTargetSubDir)
        Next subdir
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Disposes the designer container only on an explicit Dispose; the base class disposal
            ' still runs if that throws.
            If (disposing AndAlso (components IsNot Nothing)) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        ' Entry point; hands a single service instance to the service control manager, and Run
        ' blocks until the service stops.
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New PasswordstateAgentUpgradeService()})
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Initialise_Timer = New System.Timers.Timer()
        Me.UpgradeCheckTimer = New System.Timers.Timer()
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpgradeCheckTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Initialise_Timer
        '
        Me.Initialise_Timer.Interval = 5000.0R
        '
        'UpgradeCheckTimer
        '
        Me.UpgradeCheckTimer.Interval = 60000.0R
        '
        'PasswordstateAgentUpgradeService
        '
        Me.ServiceName = "Passwordstate Agent Upgrade Service"
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpgradeCheckTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Initialise_Timer drives InitialiseService 5 seconds after start and is then stopped.
    ''' </summary>
    Friend WithEvents Initialise_Timer As System.Timers.Timer
    ''' <summary>
    ''' UpgradeCheckTimer is the polling timer. Its 60-second designer interval becomes 5 minutes
    ''' once initialisation passes the .NET check.
    ''' </summary>
    Friend WithEvents UpgradeCheckTimer As System.Timers.Timer

End Class
