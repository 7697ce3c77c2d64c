Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports Newtonsoft.Json
Imports Xunit

' The rules and error paths of PerformAutomaticUpdate, against answers crafted by a listener on this machine
Public Class UpdateRuleTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own log, random package
    ''' and random file name.
    ''' </summary>
    Private ReadOnly Log As EventLog = NewApplicationLog()
    Private ReadOnly Package As Byte() = NewPackage()
    Private ReadOnly PackageName As String = Path.GetRandomFileName() & ".msi"
    Private ReadOnly UpdateFile As String = Path.Combine(Path.GetDirectoryName(FileIO.SpecialDirectories.AllUsersApplicationData), PackageName)
    Private ReadOnly BaseUri As String

    Public Sub New()
        ' Port 0 lets the system pick a free port. Stopping the probe frees that port for the
        ' HttpListener.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        BaseUri = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/"
        Probe.Stop()
    End Sub

    ''' <summary>
    ''' Size and hash are parameters, so a test can make them disagree with the bytes actually
    ''' served.
    ''' </summary>
    Private Function Entry(Size As Integer, Sha256 As String) As Object
        Return New With {.version = "1.0.1", .url = BaseUri & PackageName, .size = Size, .sha256 = Sha256}
    End Function

    Private Function BothArchitectures(Size As Integer, Sha256 As String) As Object
        Return New With {.winx64 = Entry(Size, Sha256), .winx32 = Entry(Size, Sha256)}
    End Function

    Private Shared Function Hash(Data As Byte()) As String
        ' Gives uppercase hex with the dashes removed: bytes AB and 01 become "AB-01" and then
        ' "AB01".
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Data)).Replace("-", "")
    End Function

    ' Answers /update with Json and anything else with Served, or 404 when there is none; then runs the check
    Private Function Check(Json As Object, Served As Byte()) As Boolean
        ' Leaving the Using closes the listener. GetContext then throws, and the empty Catch ends
        ' the answering thread.
        Using Listener As New HttpListener()
            Listener.Prefixes.Add(BaseUri)
            Listener.Start()
            Dim Answers As New Thread(
                Sub()
                    Try
                        While True
                            Dim Context As HttpListenerContext = Listener.GetContext()
                            Dim Body As Byte() = If(Context.Request.Url.AbsolutePath = "/update", Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(Json)), Served)
                            If Body Is Nothing Then
                                ' Served is Nothing, so the package URL answers 404 and the
                                ' download fails.
                                Context.Response.StatusCode = 404
                            Else
                                Context.Response.OutputStream.Write(Body, 0, Body.Length)
                            End If
                            Context.Response.Close()
                        End While
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            Answers.Start()
            ' Runs only after the answering thread is started, so the check's first request is
            ' answered.
            Return PerformAutomaticUpdate(New Uri(BaseUri & "update"), Log)
        End Using
    End Function

    <Fact>
    Public Sub NoEntryForThisArchitectureFails()
        Dim Other As Object = Entry(Package.Length, Hash(Package))
        ' Only the other architecture's key is present. CObj gives both branches the type Object,
        ' because the two anonymous types differ.
        Assert.False(Check(If(Environment.Is64BitOperatingSystem, CObj(New With {.winx32 = Other}), New With {.winx64 = Other}), Package))
        Assert.Equal(1, Messages("ERROR: Unable to determine update information for current architecture!"))
    End Sub

    <Theory>
    <InlineData(False, 0, False, "ERROR: Automatic Update failed! Unable to fetch update MSI.")>
    <InlineData(True, 1, False, "ERROR: Automatic Update failed! Downloaded file size incorrect.")>
    <InlineData(True, 0, True, "ERROR: Automatic Update failed! Download file checksum incorrect.")>
    Public Sub ADownloadThatFailsOrDiffersIsNeitherSavedNorInstalled(Serve As Boolean, SizeOffset As Integer, OtherHash As Boolean, Expected As String)
        ' The hash of one zero byte differs from the package's hash, so only the checksum test
        ' fails.
        Dim Sha256 As String = If(OtherHash, Hash(New Byte() {0}), Hash(Package))
        ' In order, the rows give: the package not served, a size one byte too large, and a wrong
        ' hash.
        Assert.False(Check(BothArchitectures(Package.Length + SizeOffset, Sha256), If(Serve, Package, Nothing)))
        Assert.Equal(1, Messages(Expected))
        ' A failed download leaves nothing in the update folder and starts no installation.
        Assert.False(File.Exists(UpdateFile))
        Assert.Equal(0, Messages("Starting installation of new version"))
    End Sub

    ' A file already in the update folder: a stale one is replaced by the download, a good one is installed as it is
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub AFileInTheUpdateFolderIsReusedOnlyWhenItsSizeAndHashMatch(Stale As Boolean)
        ' The clone keeps Package untouched while its copy is altered.
        Dim Existing As Byte() = CType(Package.Clone(), Byte())
        ' Flipping the low bit of the first byte changes 0x37 to 0x36. The size stays the same but
        ' the hash differs.
        If Stale Then Existing(0) = Existing(0) Xor CByte(1)
        File.WriteAllBytes(UpdateFile, Existing)
        ' For a good file Served is Nothing, so any download would fail. Success therefore shows
        ' the existing file was reused.
        Assert.True(Check(BothArchitectures(Package.Length, Hash(Package)), If(Stale, Package, Nothing)))
        Assert.Equal(Package, File.ReadAllBytes(UpdateFile))
        Assert.Equal(1, Messages("Starting installation of new version"))
        Assert.Equal(0, Messages("ERROR:"))
        ' The update folder is shared between tests, so the file is removed.
        File.Delete(UpdateFile)
    End Sub

End Class
