' Connects this CM15A plug-in process to a host application and keeps it alive until the link
' drops or a shutdown is requested. Command-line arguments of the form key=value choose the server
' address and the instance. Two TCP service clients are opened to the same endpoint, one for the
' host application API and one for the callback API, and both hand the shared plugin object to the
' builder. After a successful connect the host proxy is stored in the shared hs field and the
' plug-in registers itself, then the module polls the connection. On exit it disconnects both
' clients, halts oComm and ends the process.
Imports System.Console



Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

Module Main
    Public WithEvents client As Global.HSCF.Communication.ScsServices.Client.IScsServiceClient(Of HomeSeerAPI.IHSApplication)
    Private WithEvents clientCallback As IScsServiceClient(Of IAppCallbackAPI)

    Private host As HomeSeerAPI.IHSApplication

    Friend colTrigs_Sync As SortedList
    Friend colTrigs As SortedList

    Friend colActs_Sync As SortedList
    Friend colActs As SortedList


    Sub Main()
        Dim server As String = "127.0.0.1"
        Dim attempts As Integer

        For Each cmd As String In My.Application.CommandLineArgs
            Dim args() As String = cmd.Split({"="}, StringSplitOptions.None)
            Select Case args(0).ToLower
                Case "server"
                    server = args(1)
                Case "instance"
                    Try
                        Instance = args(1)
                    Catch ex As Exception
                        ' An "instance" argument with no "=value" part leaves Instance as an empty
                        ' string rather than aborting startup.
                        Instance = ""
                    End Try
            End Select
        Next

        plugin = New HSPI

        WriteLine("Connecting to server at " & server & "...")

        ' Both clients target the same host and port and use the same plugin object as the local
        ' client-side service.
        client = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IHSApplication)(New ScsTcpEndPoint(server, 10400), plugin)
        clientCallback = ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New ScsTcpEndPoint(server, 10400), plugin)

        ' Only failures whose message mentions a timeout are retried, immediately and with the
        ' existing clients; attempts goes 1 to 5, so a fifth timeout falls through to cleanup.
        attempts = 1
        While True
            Try
                client.Connect()
                clientCallback.Connect()
                host = client.ServiceProxy
                Dim s As Double
                ' Reading APIVersion makes a call through each proxy, so an unusable connection
                ' raises here inside the Try instead of later.
                s = host.APIVersion

                callback = clientCallback.ServiceProxy
                s = callback.APIVersion

            Catch ex As Exception
                WriteLine("Cannot connect attempt " & attempts.ToString & ": " & ex.Message)
                If ex.Message.ToLower.Contains("timeout occurred.") Then
                    attempts += 1
                    If attempts < 6 Then
                        Continue While
                    End If
                End If
                If client IsNot Nothing Then
                    client.Dispose()
                    client = Nothing
                End If

                If clientCallback IsNot Nothing Then
                    clientCallback.Dispose()
                    clientCallback = Nothing
                End If

                ' Waiting 4 seconds keeps the error message on screen before Main returns and the
                ' process exits.
                wait(4)
                Return
            End Try
            Exit While
        End While

        Try

            hs = host
            host.Connect("CM15A", "")

            WriteLine("Connected, waiting to be initialized...")

            ' Polls every 30 ms; the loop ends when the host client leaves the Connected state or
            ' bShutDown is set.
            Do
                Threading.Thread.Sleep(30)
                'wait here until shutdown
            Loop While client.CommunicationState = Global.HSCF.Communication.Scs.Communication.CommunicationStates.Connected And bShutDown = False

            ' bShutDown still False means the loop ended because the connection dropped, so the
            ' plug-in's IO is shut down here instead.
            If bShutDown = False Then
                plugin.ShutdownIO()
                WriteLine("Connection lost, exiting")
            Else
                WriteLine("Shutting down plugin")
            End If

            client.Disconnect()
            clientCallback.Disconnect()
            oComm.Halt()
            oComm = Nothing
            End

        Catch ex As Exception
            WriteLine("Cannot connect(2): " & ex.Message)
        End Try

        End

    End Sub

    Private Sub client_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles client.Disconnected
        WriteLine("Disconnected from server - client")

    End Sub

    Private Sub wait(ByVal secs As Integer)
        Threading.Thread.Sleep(secs * 1000)
    End Sub


End Module
