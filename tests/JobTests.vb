Imports System.IO
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test for each thing the agent does, through the program as it joins its own parts
Public Class JobTests

    ''' <summary>
    ''' Messages counts entries that start with this text, so the text after "with" in the agent's
    ''' message does not matter.
    ''' </summary>
    Private Const CheckStarted As String = "Performing Automatic Update check (with "

    <Fact>
    Public Sub DebugRunsTheAgentInTheForeground()
        ' The Application log starts empty, so counts begin at zero. Tests cannot run in parallel
        ' because the environment variable that picks the log folder is process-wide.
        NewApplicationLog()
        Dim Program As Process = Start("mono", "DorneZaServiceAgent.exe debug")
        Try
            Assert.True(WaitUntil(Function() Messages(CheckStarted) = 1))
            Assert.False(Program.HasExited)
        Finally
            ' The kill is in Finally so the agent never outlives the test, even when an assertion
            ' fails.
            Program.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub RunsUnderMonoServiceAndStopsOnTerm()
        NewApplicationLog()
        Dim LockFile As String = Path.Combine(NewFolder(), "service.lock")
        ' mono-service returns after starting the agent in the background. Waiting on it only
        ' waits for the launcher, and the agent's process id arrives later in the lock file.
        Start("mono-service", "-l:" & LockFile & " DorneZaServiceAgent.exe").WaitForExit()
        ' The lock file can exist before the id is written, so the wait also requires it to have
        ' content.
        Assert.True(WaitUntil(Function() File.Exists(LockFile) AndAlso File.ReadAllText(LockFile).Trim() <> ""))
        Dim Pid As String = File.ReadAllText(LockFile).Trim()
        Try
            Assert.True(WaitUntil(Function() Messages(CheckStarted) = 1))
        Finally
            ' TERM is sent even when no check began, so the background agent is always asked to
            ' stop.
            Start("kill", "-TERM " & Pid).WaitForExit()
        End Try
        ' The agent has stopped when its /proc entry is gone, or when the state field after the
        ' name's closing parenthesis is Z: it has exited but has not yet been reaped.
        Assert.True(WaitUntil(Function() Not File.Exists("/proc/" & Pid & "/stat") OrElse File.ReadAllText("/proc/" & Pid & "/stat").Contains(") Z ")))
    End Sub

    <Fact>
    Public Sub CreatesItsSourceInTheApplicationLogAndLogsEachStep()
        ' This sets the folder without creating the source, so the agent itself must register it.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & NewFolder())
        Dim Program As Process = Start("mono", "DorneZaServiceAgent.exe debug")
        Try
            ' No update server runs, so the first fetch fails. That logged error proves the agent
            ' could write to the log.
            Assert.True(WaitUntil(Function() Messages("ERROR: Failed to fetch Automatic Update data!") = 1))
            Assert.Equal("Application", EventLog.LogNameFromSourceName("ServiceAgent", "."))
        Finally
            Program.Kill()
        End Try
    End Sub

    ' One check, as the agent's loop starts it, against the update API stand-in offering the packages in Folder
    Private Function CheckAgainst(Folder As String, ByRef LastCheck As DateTime) As Boolean
        Dim Log As EventLog = NewApplicationLog()
        Dim Server As Process = StartUpdateApi(Folder)
        Try
            ' Runs the check inside this test process. LastCheck is passed on ByRef, so the test
            ' sees what the check stores there.
            Return ServiceAgentAutomaticUpdate(Log, LastCheck)
        Finally
            Server.Kill()
        End Try
    End Function

    <Fact>
    Public Sub AVersionThatIsNotNewerIsCurrent()
        Dim LastCheck As DateTime
        Assert.True(CheckAgainst(NewPackageFolder("0.9.5"), LastCheck))
        ' A successful check moves LastCheck off its default.
        Assert.NotEqual(DateTime.MinValue, LastCheck)
        Assert.Equal(1, Messages("Application version is current"))
    End Sub

    <Fact>
    Public Sub ANewerPackageIsDownloadedVerifiedSavedAndInstalled()
        Dim Folder As String = NewPackageFolder("1.0.1")
        ' Nothing is passed through a temporary, so whatever the check stores in LastCheck is
        ' dropped.
        Assert.True(CheckAgainst(Folder, Nothing))
        Assert.Equal(1, Messages("Starting installation of new version"))
        Assert.Equal(0, Messages("ERROR:"))
        ' The download is expected in the parent folder of AllUsersApplicationData, under the
        ' package's own file name.
        Dim Saved As String = Path.Combine(Path.GetDirectoryName(FileIO.SpecialDirectories.AllUsersApplicationData), "DorneZaServiceAgent-1.0.1.msi")
        Assert.Equal(File.ReadAllBytes(Path.Combine(Folder, "DorneZaServiceAgent-1.0.1.msi")), File.ReadAllBytes(Saved))
    End Sub

    <Fact>
    Public Sub APackageThatWindowsInstallerRejectsFailsTheCheck()
        Dim Folder As String = NewFolder()
        ' 4096 zero bytes lack the header that NewPackage writes. Version 1.0.2 is still
        ' downloaded, and the installer then rejects it.
        File.WriteAllBytes(Path.Combine(Folder, "DorneZaServiceAgent-1.0.2.msi"), New Byte(4095) {})
        Dim LastCheck As DateTime
        Assert.False(CheckAgainst(Folder, LastCheck))
        ' A failed check leaves LastCheck at its default.
        Assert.Equal(DateTime.MinValue, LastCheck)
        Assert.Equal(1, Messages("ERROR: Failed to install MSI!"))
    End Sub

    <Fact>
    Public Sub AfterASuccessfulCheckTheNextTurnStartsNoOther()
        NewApplicationLog()
        Dim Server As Process = StartUpdateApi(NewPackageFolder("0.9.5"))
        Dim Program As Process = Start("mono", "DorneZaServiceAgent.exe debug")
        Try
            Assert.True(WaitUntil(Function() Messages("Application version is current") = 1))
            ' During these 12 seconds the agent's loop may take further turns. If the count stays
            ' at one, no new check started.
            Thread.Sleep(12000)
            Assert.Equal(1, Messages(CheckStarted))
        Finally
            Program.Kill()
            Server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AfterAFailedCheckTheNextTurnStartsAnother()
        NewApplicationLog()
        Dim Program As Process = Start("mono", "DorneZaServiceAgent.exe debug")
        Try
            ' With no server running, every check fails. A second start within WaitUntil's 30
            ' seconds shows that failure leads to a retry.
            Assert.True(WaitUntil(Function() Messages(CheckStarted) = 2))
        Finally
            Program.Kill()
        End Try
    End Sub

End Class
