Imports System.Diagnostics

''' <summary>004 TSUpdatesCheck: the touch shell's helper in its three modes.</summary>
Public Class TSUpdatesCheckTests

    ''' <summary>
    ''' Relative folder resolved inside the sandbox through sb(...); the tests append file names and
    ''' subfolders to it, so it must end with a slash.
    ''' </summary>
    Private Shared ReadOnly Messages As String = "Users/user/AppData/Local/MellaDor/TouchSmart/SmartCenter/Messages/"
    ''' <summary>
    ''' The helper's log, polled by the startup test because the relaunched instance runs apart from
    ''' the call that started it.
    ''' </summary>
    Private Const Log As String = "ProgramData/MellaDor/TSUpdatesCheck/logs/TSUpdatesCheck.log"

    ''' <summary>
    ''' Builds a fresh sandbox: a one-unit check interval and memory alert level so memory alerts
    ''' arrive quickly, a CPU alert level the sample never exceeds, and support and shell paths
    ''' pointing at the stub binaries, so launches are recorded in sb.Calls.
    ''' </summary>
    Private Shared Function Machine() As Sandbox
        Dim sb As New Sandbox()
        Dim stubs As String = Path.Combine(Sandbox.Root, "stubs", "bin")
        sb.Import("[HKLM\Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM]" & vbLf & """debug""=""True""" & vbLf & """locale""=""en-us""" & vbLf &
                  "[HKLM\Software\MellaDor\TouchSmart\ResourceMonitor]" & vbLf & """checkInterval""=dword:00000001" & vbLf & """memoryAlertLevel""=dword:00000001" & vbLf &
                  """memoryCheckDuration""=dword:00000002" & vbLf & """cpuAlertLevel""=dword:00000064" & vbLf &
                  "[HKLM\Software\MellaDor\HPActiveSupport]" & vbLf & """Path""=""" & stubs & "/""" & vbLf &
                  "[HKLM\Software\Microsoft\Windows\CurrentVersion\App Paths\SmartCenter.exe]" & vbLf & """Path""=""" & stubs & """" & vbLf)
        ' The folder must exist before the helper runs, since every notice is written here and the
        ' reply test nests a subfolder in it.
        Directory.CreateDirectory(sb(Messages))
        ' Seeded with zero angles; the background test waits for the memory angle to leave zero as
        ' proof the meter is updated.
        sb.Write("Users/user/AppData/Local/MellaDor/TouchSmart/SmartCenter/Smartlets/ResourceMeterData.xml", "<ResourceMeterData><CPUAngle>0</CPUAngle><MemoryAngle>0</MemoryAngle></ResourceMeterData>")
        Return sb
    End Function

    ''' <summary>
    ''' A missing file reads as empty, so WaitFor predicates can poll before the helper has written
    ''' anything without throwing.
    ''' </summary>
    Private Shared Function Text(file As String) As String
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>Starts the shell stand-in, then the helper in background mode.</summary>
    Private Shared Function Background(sb As Sandbox, ByRef shell As Process) As Process
        ' The shell stub is started directly, not through sb.Start, and gets the sandbox directory
        ' in SANDBOX.
        Dim psi As New ProcessStartInfo(Path.Combine(Sandbox.Root, "stubs", "bin", "SmartCenter.exe")) With {.UseShellExecute = False}
        psi.EnvironmentVariables("SANDBOX") = sb.Dir
        shell = Process.Start(psi)
        ' The helper starts only after a SmartCenter process is visible, so the background
        ' instance runs alongside a shell it can end with.
        Assert.True(Sandbox.WaitFor(Function() Process.GetProcessesByName("SmartCenter").Length > 0))
        Return sb.Start("--forms", "TSUpdatesCheck.exe", "background")
    End Function

    Private Shared Sub EndShell(helper As Process, shell As Process)
        ' Kills every process named SmartCenter, not only the one passed in, then requires the
        ' helper to exit within 20 seconds as proof it ends with the shell.
        For Each running As Process In Process.GetProcessesByName("SmartCenter")
            running.Kill()
        Next
        Assert.True(helper.WaitForExit(20000))
        shell.WaitForExit() ' gone before the next test looks for a shell
    End Sub

    <Fact>
    Public Sub StartupStartsTheHelperAgainInBackgroundMode()
        Using sb As Sandbox = Machine()
            Dim output As String = Nothing
            ' Startup must itself exit with 0; the relaunch is then confirmed only by the mode
            ' written to the log.
            Assert.Equal(0, sb.Run(output, "--forms", "TSUpdatesCheck.exe", "startup"))
            Assert.True(Sandbox.WaitFor(Function() Text(sb(Log)).Contains("launch param is background")))
        End Using
    End Sub

    <Fact>
    Public Sub LaunchHPSAOpensTheShellMinimizedAndTheSupportApplication()
        Using sb As Sandbox = Machine()
            Dim output As String = Nothing
            ' The mode exits with 0 first; the recorded calls are then awaited, and shown as the
            ' failure message if they never appear.
            Assert.Equal(0, sb.Run(output, "--forms", "TSUpdatesCheck.exe", "launchHPSA"))
            ' both are started without waiting for them
            Assert.True(Sandbox.WaitFor(Function() sb.Calls.Contains("SmartCenter.exe minimize" & vbLf) AndAlso sb.Calls.Contains("GARRIRA.exe /L Maintain" & vbLf)), sb.Calls)
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundPostsNoticesAndAlertsFollowsSettingsAndEndsWithTheShell()
        Using sb As Sandbox = Machine()
            ' The first line opts the user in and two updates follow, so an updates notice rather
            ' than an opt-in notice is expected.
            sb.Write("appupdates", "opted-in" & vbLf & "TouchSmart Photo update" & vbLf & "Other update" & vbLf)
            Dim shell As Process = Nothing
            Dim helper As Process = Background(sb, shell)

            ' Waiting on the memory alert gives the helper time to sample; the updates notice is
            ' then read without its own wait.
            Assert.True(Sandbox.WaitFor(Function() Text(sb(Messages & "memoryCritical.xml")).Contains("2050")))
            Dim updates As String = Text(sb(Messages & "TouchSmartUpdates.xml"))
            Assert.Contains("<Priority>High</Priority>", updates)
            Assert.Contains("<Title>Updates are available</Title>", updates)
            Assert.Contains("Context=""updates""", updates)
            Assert.Contains("<Title>Memory is running low</Title>", Text(sb(Messages & "memoryCritical.xml")))
            Assert.False(IO.File.Exists(sb(Messages & "cpuCritical.xml"))) ' never above 100 %
            Assert.True(Sandbox.WaitFor(Function() Not Text(sb("Users/user/AppData/Local/MellaDor/TouchSmart/SmartCenter/Smartlets/ResourceMeterData.xml")).Contains("<MemoryAngle>0</MemoryAngle>")))

            ' the user's threshold, changed while it runs, is used from the next sample: the alert is withdrawn
            sb.Import("[HKCU\Software\MellaDor\TouchSmart\ResourceMonitor]" & vbLf & """memoryAlertLevel""=dword:00000064" & vbLf)
            ' Withdrawal shows as changed content in the same file, not as the file being removed.
            Assert.True(Sandbox.WaitFor(Function() Text(sb(Messages & "memoryCritical.xml")).Contains("01/01/1980")))

            EndShell(helper, shell)
        End Using
    End Sub

    <Fact>
    Public Sub NotOptedInGetsOneOptInNoticeAnsweredThroughTheRepliesFolder()
        Using sb As Sandbox = Machine()
            Dim shell As Process = Nothing
            Dim helper As Process = Background(sb, shell)

            Assert.True(Sandbox.WaitFor(Function() IO.File.Exists(sb(Messages & "updatesOptIn.xml"))))
            Dim notice As String = Text(sb(Messages & "updatesOptIn.xml"))
            Assert.Contains("<Priority>Medium</Priority>", notice)
            Assert.Contains("Context=""optIn""", notice)
            Assert.False(IO.File.Exists(sb(Messages & "TouchSmartUpdates.xml")))

            ' the shell's reply: the file is made, then written; the helper acts when it changes
            Dim reply As String = sb.Write(Messages & "00000000-0000-0000-0000-000000000001/reply.xml", "")
            ' The pause keeps the write a separate, later change from the creation.
            Threading.Thread.Sleep(2000)
            IO.File.WriteAllText(reply, "<Message UserResponse=""Deleted"" Context=""optIn"" />")
            ' Handling is seen as the reply file disappearing.
            Assert.True(Sandbox.WaitFor(Function() Not IO.File.Exists(reply)))
            EndShell(helper, shell)

            ' answered: the next run posts no opt-in notice
            IO.File.Delete(sb(Messages & "updatesOptIn.xml"))
            helper = Background(sb, shell)
            ' The memory alert appearing shows the second instance is running its checks, so the
            ' opt-in absence is checked only after that.
            Assert.True(Sandbox.WaitFor(Function() IO.File.Exists(sb(Messages & "memoryCritical.xml"))))
            Assert.False(IO.File.Exists(sb(Messages & "updatesOptIn.xml")))
            EndShell(helper, shell)
        End Using
    End Sub

End Class
