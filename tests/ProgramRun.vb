Imports System.IO
Imports System.Threading

' Starts the built program and the update API stand-in as their users do, each writing to an
' Application event log kept in a new folder (Mono's local event log), and reads what they wrote.
Module ProgramRun

    Public ReadOnly StubsFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))

    Public Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ' Points this process, and the programs that it starts, at an empty Application log
    Public Function NewApplicationLog() As EventLog
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & NewFolder())
        EventLog.CreateEventSource("ServiceAgent", "Application")
        Return New EventLog("Application", ".", "ServiceAgent")
    End Function

    ' How many of the messages that the source ServiceAgent wrote start with Start
    Public Function Messages(Start As String) As Integer
        Using Log As New EventLog("Application")
            Return Log.Entries.Cast(Of EventLogEntry)().Count(Function(Entry) Entry.Source = "ServiceAgent" AndAlso Entry.Message.StartsWith(Start))
        End Using
    End Function

    ' Waits for Condition; one that throws, as a log read while it is written may, does not hold yet
    Public Function WaitUntil(Condition As Func(Of Boolean), Optional Seconds As Integer = 30) As Boolean
        Dim Deadline As DateTime = Now.AddSeconds(Seconds)
        Do
            Try
                If Condition() Then Return True
            Catch ex As Exception
            End Try
            Thread.Sleep(250)
        Loop While Now < Deadline
        Return False
    End Function

    Public Function Start(FileName As String, Arguments As String) As Process
        Dim Info As New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Return Process.Start(Info)
    End Function

    ' Random bytes after the signature that begins every Windows Installer package
    Public Function NewPackage() As Byte()
        Dim Package(4095) As Byte
        Call New Random().NextBytes(Package)
        Array.Copy(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}, Package, 8)
        Return Package
    End Function

    ' A folder holding one package, named as the update API stand-in reads its version
    Public Function NewPackageFolder(Version As String) As String
        Dim Folder As String = NewFolder()
        File.WriteAllBytes(Path.Combine(Folder, "DorneZaServiceAgent-" & Version & ".msi"), NewPackage())
        Return Folder
    End Function

    ' Starts stubs/update_api.py on https://api.updates.example, once it serves
    Public Function StartUpdateApi(PackageFolder As String) As Process
        Dim Server As Process = Start("python3", """" & Path.Combine(StubsFolder, "update_api.py") & """ """ & PackageFolder & """")
        If Server.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("update API stand-in did not start")
        Return Server
    End Function

End Module
