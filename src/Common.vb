Imports System.IO
Imports Microsoft.Win32

Namespace Passwordstate
    Public Class Common

        ''' <summary>
        ''' Appends one line, a 24-hour local timestamp followed by Message, to LogName.log inside
        ''' GlobalSettings.AgentFolder. AppendAllText creates the file on first use, so callers only
        ''' need AgentFolder set beforehand.
        ''' </summary>
        Public Shared Sub AddLogging(ByVal LogName As String, ByVal Message As String)
            File.AppendAllText(GlobalSettings.AgentFolder & "\" & LogName & ".log", Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & Environment.NewLine)
        End Sub

        ' Names the .NET Framework 4.5 or later version from the Release value that its setup writes
        Public Shared Function GetDotNetVersion() As String
            ' Releases runs from highest to lowest and each entry pairs with the Versions entry at
            ' the same index, so the first threshold that Release reaches names the newest version
            ' present. For example, 528040 fails 533320, meets 528040 and returns "4.8".
            Dim Releases() As Integer = {533320, 528040, 461808, 461308, 460798, 394802, 394254, 393295, 379893, 378675, 378389}
            Dim Versions() As String = {"4.8.1", "4.8", "4.7.2", "4.7.1", "4.7", "4.6.2", "4.6.1", "4.6", "4.5.2", "4.5.1", "4.5"}
            Dim Release As Integer
            Using NDPKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                ' A missing key makes NDPKey Nothing, and the null-conditional then yields
                ' Nothing, so Release becomes 0. No threshold matches 0, so the function ends with
                ' the "No 4.5 or later" text.
                Release = If(NDPKey?.GetValue("Release"), 0)
            End Using
            For i As Integer = 0 To Releases.Length - 1
                If Release >= Releases(i) Then Return Versions(i)
            Next
            Return "No 4.5 or later version detected"
        End Function

        ''' <summary>
        ''' The four public wrappers differ only in the action and in ReportFailure. The plain forms
        ''' log a failure and clear UpgradeOkayToProccess, while the NoException forms ignore it.
        ''' </summary>
        Public Shared Sub StopWindowService(ByVal ServiceName As String)
            ControlWindowService("stop", ServiceName, True)
        End Sub

        Public Shared Sub StopWindowServiceNoException(ByVal ServiceName As String)
            ControlWindowService("stop", ServiceName, False)
        End Sub

        Public Shared Sub StartWindowService(ByVal ServiceName As String)
            ControlWindowService("start", ServiceName, True)
        End Sub

        Public Shared Sub StartWindowServiceNoException(ByVal ServiceName As String)
            ControlWindowService("start", ServiceName, False)
        End Sub

        ' Runs "net start|stop" for the service, which waits for it; on failure logs why and skips the upgrade's later steps but the services' restart, unless told to pass silently
        Private Shared Sub ControlWindowService(ByVal Action As String, ByVal ServiceName As String, ByVal ReportFailure As Boolean)
            Dim Reason As String
            Try
                ' The quotes keep a name with spaces, such as "Passwordstate Agent Service", as
                ' one argument to net. Redirecting output requires UseShellExecute to be False.
                Dim Info As New ProcessStartInfo("net", Action & " """ & ServiceName & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
                Using NetProcess As Process = Process.Start(Info)
                    ' Both streams are read to the end before waiting for exit, and their combined
                    ' text becomes the logged reason.
                    Reason = NetProcess.StandardOutput.ReadToEnd() & NetProcess.StandardError.ReadToEnd()
                    NetProcess.WaitForExit()
                    ' Only exit code 0 counts as success. Any other code leaves the Using block
                    ' with Reason already set and falls through to the failure handling.
                    If NetProcess.ExitCode = 0 Then Return
                End Using
            Catch ex As Exception
                ' This catches cases where Process.Start or the reads throw, for example when no
                ' net executable is found.
                Reason = ex.Message
            End Try
            If ReportFailure Then
                AddLogging("AgentUpdate", "Could not " & Action & " the " & ServiceName & " service - " & Reason.Trim())
                ' Nothing in this class sets the flag back to True.
                GlobalSettings.UpgradeOkayToProccess = False
            End If
        End Sub

    End Class
End Namespace
