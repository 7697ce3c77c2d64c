Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Module AutoUpdate

    Private Const ERROR_SUCCESS As Integer = 0

    Private Declare Function MsiInstallProduct Lib "msi.dll" Alias "MsiInstallProductA" ( _
                             ByVal packagePath As String, ByVal commandLine As String) As UInteger

    Public Enum INSTALLUILEVEL
        INSTALLUILEVEL_NOCHANGE = 0    ' UI unchanged
        INSTALLUILEVEL_DEFAULT = 1     ' default UI is used
        INSTALLUILEVEL_NONE = 2        ' completely silent installation
        INSTALLUILEVEL_BASIC = 3       ' simple progress and error handling
        INSTALLUILEVEL_REDUCED = 4     ' authored UI, wizard dialogs suppressed
        INSTALLUILEVEL_FULL = 5        ' authored UI with wizards, progress, errors
        INSTALLUILEVEL_ENDDIALOG = 128    ' display success/failure dialog at end of install
        INSTALLUILEVEL_PROGRESSONLY = 64    ' display only progress dialog
        INSTALLUILEVEL_HIDECANCEL = 32    ' do not display the cancel button in basic UI
        INSTALLUILEVEL_SOURCERESONLY = 256    ' force display of source resolution even if quiet
    End Enum

    Private Declare Function MsiSetInternalUI Lib "msi.dll" (ByVal dwUILevel As INSTALLUILEVEL, ByRef phWnd As IntPtr) As Integer

    Private Class VersionInfo

        Public Property version As String
        Public Property url As String
        Public Property size As Integer
        Public Property sha256 As String

    End Class

    Private Class VersionJson

        Public Property winx64 As VersionInfo
        Public Property winx32 As VersionInfo

    End Class

    Private Function InstallMSI(MSIFile As String) As Boolean

        ' Set the internal UI mode
        Dim phWnd As IntPtr
        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE Or INSTALLUILEVEL.INSTALLUILEVEL_SOURCERESONLY, phWnd)

        ' Run the install
        Dim result As Integer = MsiInstallProduct(MSIFile, "")

        ' Return the result
        If result = ERROR_SUCCESS Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function RemoveMSI(MSIFile As String) As Boolean

        ' Run the uninstall
        Dim result As Integer = MsiInstallProduct(MSIFile, "REMOVE=ALL")

        ' Return the result
        If result = ERROR_SUCCESS Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function IsInternetAvailableByDns(HostName As String) As Boolean

        Try
            Dns.GetHostEntry(HostName)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function PerformAutomaticUpdate(UpdateUri As Uri, Optional EventLogHandle As EventLog = Nothing) As Boolean

        ' Fetch the update information
        Dim JSONString As String = FetchUriAsString(UpdateUri)

        ' Did we get the data?
        If JSONString Is Nothing Then
            Logger("ERROR: Failed to fetch Automatic Update data!", EventLogHandle)
            Return False
        End If

        ' Catch any in process errors and exit safely
        Try

            ' Get the assemblies
            Dim AgentVersion As Version

            ' Test to see if we have Internet access
            If IsInternetAvailableByDns(UpdateUri.Host) = False Then
                Logger("ERROR: Unable to resolve DNS for " + UpdateUri.Host + "!", EventLogHandle)
                Return False
            End If

            ' De-serialize the json
            Dim VersionJson As VersionJson = JsonConvert.DeserializeObject(Of VersionJson)(JSONString)

            ' Make sure we have the right bit of the VersionJson
            Dim VersionInfo As VersionInfo = Nothing

            If Environment.Is64BitOperatingSystem Then
                VersionInfo = VersionJson.winx64
            Else
                VersionInfo = VersionJson.winx32
            End If

            ' Make sure we found VersionInfo
            If VersionInfo Is Nothing Then
                Logger("ERROR: Unable to determine update information for current architecture!", EventLogHandle)
                Return False
            End If

            ' Turn the version info into a correct format
            Dim UpdateVersion As Version

            ' Quick test - if the version is the same, then we don't really have any updates!
            If VersionInfo.version = GetApplicationVersion() Then
                Logger("Application version is current", EventLogHandle)
                Return True
            End If

            ' Get the application and difference versions
            UpdateVersion = New Version(VersionInfo.version)
            AgentVersion = New Version(GetApplicationVersion())

            ' Compare the assemblies to see if we need to run
            If UpdateVersion.CompareTo(AgentVersion) <= 0 Then
                Logger("Application version is current", EventLogHandle)
                Return True
            End If

            ' Get the folder to store the update in
            Dim UpdatePath As String = Path.GetDirectoryName(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData)
            If Directory.Exists(UpdatePath) = False Then
                Directory.CreateDirectory(UpdatePath)
            End If

            ' Get the downloaded file name
            Dim UpdateFile As String = Path.GetFileName(VersionInfo.url)

            Dim UpdateFullFilename As String = UpdatePath + "\" + UpdateFile

            ' If we've already file, test the file is good to use again, if not delete it
            If File.Exists(UpdateFullFilename) Then
                Dim ExistingFile As Byte() = My.Computer.FileSystem.ReadAllBytes(UpdateFullFilename)
                If Not ExistingFile.Length = VersionInfo.size Then
                    File.Delete(UpdateFullFilename)
                Else
                    If Not HashSHA256ByteArray(ExistingFile).ToLower = VersionInfo.sha256.ToLower Then
                        File.Delete(UpdateFullFilename)
                    End If
                End If

            End If

            ' If the file doesn't exist, try and download it and do size/hash checks on it
            If File.Exists(UpdateFullFilename) = False Then

                ' Make sure the file downloads
                Dim DownloadFile As Byte() = FetchUriAsByteArray(New Uri(VersionInfo.url))

                ' Try and make sure it downloaded correctly
                If DownloadFile Is Nothing OrElse DownloadFile.Length = 0 Then
                    Logger("ERROR: Automatic Update failed! Unable to fetch update MSI.", EventLogHandle)
                    Return False
                End If

                ' Test the size
                If DownloadFile.Length <> VersionInfo.size Then
                    Logger("ERROR: Automatic Update failed! Downloaded file size incorrect.", EventLogHandle)
                    Return False
                End If

                ' Hash the file
                Dim DownloadHash As String = HashSHA256ByteArray(DownloadFile)

                ' Tett the hash against the VersionInfo
                If Not DownloadHash.ToLower = VersionInfo.sha256.ToLower Then
                    Logger("ERROR: Automatic Update failed! Download file checksum incorrect.", EventLogHandle)
                    Return False
                End If

                ' Save downloaded update
                My.Computer.FileSystem.WriteAllBytes(UpdateFullFilename, DownloadFile, False)

                ' Final test and exit safety
                If Not File.Exists(UpdateFullFilename) Then
                    Logger("ERROR: Failed to write MSI update file to " + UpdateFullFilename, EventLogHandle)
                    Return False
                End If

            End If

            ' Final test
            If Not File.Exists(UpdateFullFilename) Then
                Logger("ERROR: Couldn't locate MSI file at " + UpdateFullFilename, EventLogHandle)
                Return False
            End If

            ' If we got here then everyhting is good to install!
            Logger("Starting installation of new version", EventLogHandle)
            If InstallMSI(UpdateFullFilename) = False Then
                Logger("ERROR: Failed to install MSI!", EventLogHandle)
                Return False
            End If

            Return True

        Catch ex As Exception
            GoTo HandleException
        End Try

        Exit Function

HandleException:

        Return False

    End Function

    Private Function GetApplicationVersion() As String
        Dim VersionMajor As Integer = [Assembly].GetExecutingAssembly().GetName().Version.Major

        Dim VersionMinor As Integer = [Assembly].GetExecutingAssembly().GetName().Version.Minor

        Dim VersionBuild As Integer = [Assembly].GetExecutingAssembly().GetName().Version.Build

        Return Join(New Object() {VersionMajor, VersionMinor, VersionBuild}, ".")
    End Function

    Private Function FetchUriAsString(RequestUri As Uri) As String

        ' Try and fetch the RequestUri
        Try

            ' Create an instance of the webclient and the event handler
            Dim WebClient As WebClient = NewNetWebClient()

            ' Return the string of the answer
            Return WebClient.DownloadString(RequestUri)

        Catch ex As Exception
            Logger("ERROR: Unable to fetch URL (" + ex.Message + ")")
            GoTo HandleException
        End Try

        Exit Function

HandleException:

        Return Nothing

    End Function

    Private Function FetchUriAsByteArray(RequestUri As Uri) As Byte()

        ' Try and fetch the RequestUri
        Try

            ' Create an instance of the webclient and the event handler
            Dim WebClient As WebClient = NewNetWebClient()

            ' Return the data of the answer
            Return WebClient.DownloadData(RequestUri)

        Catch ex As Exception
            Logger("ERROR: Unable to fetch URL (" + ex.Message + ")")
            GoTo HandleException
        End Try

        Exit Function

HandleException:

        Return Nothing

    End Function

    Private Function NewNetWebClient() As WebClient
        Dim WebClient As New WebClient()

        ' Set the User-Agent
        WebClient.Headers.Add("User-Agent", "DorneZaServiceAgent/" + GetApplicationVersion())

        Return WebClient
    End Function

    Private Function HashSHA256(Filename As String) As String

        Try

            Dim Hasher As SHA256 = SHA256Managed.Create()
            Dim InputStream As FileStream = File.OpenRead(Filename)
            InputStream.Position = 0
            Dim HashValue As Byte() = Hasher.ComputeHash(InputStream)
            InputStream.Close()

            Dim i As Integer = 0
            Dim FingerPrint As String = ""
            For i = 0 To (HashValue.Length - 1)
                FingerPrint += HashValue(i).ToString("X2")
            Next

            Return FingerPrint.ToLower

        Catch ex As Exception

            GoTo ExceptionHandler
        End Try

        Exit Function

ExceptionHandler:
        Return Nothing

    End Function

    Private Function HashSHA256String(Data As String) As String

        Try

            Dim Hasher As SHA256 = SHA256Managed.Create()
            Dim HashValue As Byte() = Hasher.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(Data))

            Dim i As Integer = 0
            Dim FingerPrint As String = ""
            For i = 0 To (HashValue.Length - 1)
                FingerPrint += HashValue(i).ToString("X2")
            Next

            Return FingerPrint.ToLower

        Catch ex As Exception

            GoTo ExceptionHandler
        End Try

        Exit Function

ExceptionHandler:
        Return Nothing

    End Function

    Private Function HashSHA256ByteArray(Data As Byte()) As String

        Try

            Dim Hasher As SHA256 = SHA256Managed.Create()
            Dim HashValue As Byte() = Hasher.ComputeHash(Data)

            Dim i As Integer = 0
            Dim FingerPrint As String = ""
            For i = 0 To (HashValue.Length - 1)
                FingerPrint += HashValue(i).ToString("X2")
            Next

            Return FingerPrint.ToLower

        Catch ex As Exception

            GoTo ExceptionHandler
        End Try

        Exit Function

ExceptionHandler:
        Return Nothing

    End Function

End Module
