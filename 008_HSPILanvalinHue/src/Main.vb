Imports System.Console
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

''' <summary>
''' Start of the plug-in: connects to HomeSeer on port 10400 and waits until shutdown.
''' </summary>
Module Main
    Private client As IScsServiceClient(Of IHSApplication)
    Private clientCallback As IScsServiceClient(Of IAppCallbackAPI)

    Sub Main()
        Dim server As String = "127.0.0.1"
        For Each cmd As String In Environment.GetCommandLineArgs().Skip(1)
            Dim args() As String = cmd.Split({"="}, StringSplitOptions.None)
            Select Case args(0).ToLower
                Case "server" : server = args(1)
                Case "instance" : Instance = If(args.Length > 1, args(1), "")
            End Select
        Next
        Dim plugin As New HSPI
        WriteLine("Connecting to server at " & server & "...")
        client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(server, 10400), plugin)
        clientCallback = ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New ScsTcpEndPoint(server, 10400), plugin)
        For attempts As Integer = 1 To 5
            Try
                client.Connect()
                clientCallback.Connect()
                Exit For
            Catch ex As Exception
                WriteLine("Cannot connect attempt " & attempts & ": " & ex.Message)
                If attempts = 5 OrElse Not ex.Message.ToLower.Contains("timeout occurred.") Then Return
            End Try
        Next
        Dim host As IHSApplication = client.ServiceProxy
        callback = clientCallback.ServiceProxy
        ' hs is set before anything touches LanvalinProperties, whose fields read hs.
        hs = host
        CreateSchema()
        oPlugin = New plugin
        host.Connect(IFACE_NAME, Instance)
        WriteLine("Connected, waiting to be initialized...")
        Do
            Threading.Thread.Sleep(30)
        Loop While client.CommunicationState = HSCF.Communication.Scs.Communication.CommunicationStates.Connected And Not bShutDown
        If Not bShutDown Then
            oPlugin.ShutdownIO()
            WriteLine("Connection lost, exiting")
        End If
        client.Disconnect()
        clientCallback.Disconnect()
        ' The bridge queues and timers run on threads of their own; End stops them all.
        End
    End Sub

    ''' <summary>
    ''' Makes the database folder and the tables that the plug-in reads but never creates.
    ''' </summary>
    Friend Sub CreateSchema()
        IO.Directory.CreateDirectory(hs.GetAppPath() & "/Data/LanvalinHue")
        Using cn = SQLiteFunctions.ConnectDB(), cmd As New System.Data.SQLite.SQLiteCommand(IO.File.ReadAllText(gEXEPath & "/Data/LanvalinHue.sql"), cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
