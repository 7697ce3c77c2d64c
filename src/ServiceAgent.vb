Imports System.Threading

Module ServiceAgent

    ' The API host name
    Public Const ApiHostName As String = "api.updates.example"
    Public Const AutomaticUpdateInterval As Integer = 86400

    ' Is the service running?
    Public ServiceRunning As Boolean = False

    Private LastAutomaticUpdate As DateTime

    Sub ServiceAgentMain()

        ' Log the application start
        If Not EventLog.SourceExists("ServiceAgent") Then
            EventLog.CreateEventSource("ServiceAgent", "Application")
        End If

        ' Create the EventLogHandle
        Dim EventLogHandle As EventLog = New EventLog("Application", ".", "ServiceAgent")

        ' Launch the MSI updater
        Dim AutomaticUpdateURI As New Uri("https://" + ApiHostName + "/serviceagent/v2")
        Dim AutomaticUpdateThread As New Thread( _
            Sub()
                ServiceAgentAutomaticUpdate(EventLogHandle, LastAutomaticUpdate)
            End Sub)
        AutomaticUpdateThread.Start()

        ' Run in a loop until the service stops
        While ServiceRunning

            ' Test to see if we need to run the updater
            If (UnixEpoch(Now) - UnixEpoch(LastAutomaticUpdate) > AutomaticUpdateInterval) AndAlso Not AutomaticUpdateThread.IsAlive Then

                ' Launch the MSI updater
                AutomaticUpdateThread = New Thread( _
                    Sub()
                        ServiceAgentAutomaticUpdate(EventLogHandle, LastAutomaticUpdate)
                    End Sub)
                AutomaticUpdateThread.Start()

            End If

            ' Just sleep
            Thread.Sleep(10000)

        End While

    End Sub

    Function RandomNumber(Min As Integer, Max As Integer) As Integer

        ' Create an instance of the randomnator
        Dim Generator As System.Random = New System.Random()

        ' Return the random number
        Return Generator.Next(Min, Max)

    End Function

    Public Function ServiceAgentAutomaticUpdate(EventLogHandle As EventLog, ByRef LastAutomaticUpdate As DateTime) As Boolean

        ' Catch in process issues and exit safely
        Try

            ' Generate a random delay
            Dim UpdateDelay As Integer = RandomNumber(1, 10)

            ' Fetch the update information and wait for it
            Logger("Performing Automatic Update check (with " & UpdateDelay & " second delay)", EventLogHandle)
            Thread.Sleep(UpdateDelay * 1000)

            ' Try and run the update
            Dim UpdateSuccess As Boolean
            Dim Uri As New Uri("https://" + ApiHostName + "/serviceagent/update")
            UpdateSuccess = PerformAutomaticUpdate(Uri, EventLogHandle)
            If UpdateSuccess Then
                LastAutomaticUpdate = DateAndTime.Now
            End If
            Return UpdateSuccess

        Catch ex As Exception
            Logger("ERROR: Failed to run Automatic Update check (" & ex.Message & ")!", EventLogHandle)
            Return False
        End Try

    End Function

    Public Sub Logger(Message As String, Optional EventLogHandle As EventLog = Nothing)

        If Not EventLogHandle Is Nothing Then
            EventLogHandle.WriteEntry(Message)
        End If

    End Sub

    Private Function UnixEpoch(InputDate As DateTime) As Double

        Dim EpochStart As New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Local)

        Return (InputDate.ToUniversalTime - EpochStart).TotalSeconds


    End Function

End Module
