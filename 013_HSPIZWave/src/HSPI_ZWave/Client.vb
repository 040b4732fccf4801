' Starts the plugin process and keeps it alive while it is connected to the host. Main reads an
' optional server address from the command line and opens two TCP service clients to that host on
' port 10400: one for the application API and one for the callback API, both given the shared
' plugin instance. Once both connect, Main publishes the proxies to globals, builds the data
' objects, registers with the host and loads INI settings, then waits until the connection drops.
' The Disconnected handler shuts down the interfaces of every network the data manager holds.
#Region "Imports"
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

#End Region
Namespace HSPI_ZWave
Module Client

    Public WithEvents client As IScsServiceClient(Of IHSApplication)
    Private WithEvents clientCallback As IScsServiceClient(Of IAppCallbackAPI)
    Private host As IHSApplication
    Public plugin As New HSPI

    ''' <summary>
    ''' Writes details of any exception that escapes all other handlers to the console; Main
    ''' registers it before doing anything else.
    ''' </summary>
    Private Sub MYExceptionHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Dim ex As Exception = e.ExceptionObject

        Console.WriteLine(Now.ToString & vbCrLf & ex.Message & vbCrLf & "ZWave Plugin Exception: " & vbCrLf & "Source: " & ex.Source & vbCrLf & "Target: " & ex.TargetSite.ToString & vbCrLf & "Stack trace: " & vbCrLf & ex.StackTrace & vbCrLf & vbCrLf & "Please specify what you were doing at the time of this error:" & vbCrLf)

    End Sub

    Public Sub Main()
        Dim ad As AppDomain
        Try
            ad = AppDomain.CurrentDomain
            AddHandler ad.UnhandledException, AddressOf MYExceptionHandler
        Catch ex As Exception

        End Try


        Dim server As String = "127.0.0.1"

        For Each arg As String In My.Application.CommandLineArgs
            Dim s As String() = arg.Split({"="}, StringSplitOptions.None)
            Select Case s(0).ToLower
                Case "server"
                    server = s(1)
                Case Else
            End Select
        Next
        gExePath = My.Application.Info.DirectoryPath

        Console.WriteLine("Connecting to server at " & server & "...")

        client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(server, 10400), plugin)
        clientCallback = ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New ScsTcpEndPoint(server, 10400), plugin)
        ' Only timeouts are retried, using the same client objects. tryCount goes 2, 3, 4, 5 on
        ' the first four timeouts and continues; the fifth makes it 6, so it falls through. Any
        ' other error, or a fifth timeout, disposes both clients, waits 4 seconds and leaves Main.
        Dim tryCount As Integer = 1
        While True
            Try
                client.Connect()
                clientCallback.Connect()
                host = client.ServiceProxy

                ' Reading APIVersion through each proxy makes a call over each connection, so a
                ' dead channel fails inside this Try rather than later.
                Dim apiVersion As Double = host.APIVersion
                callback = clientCallback.ServiceProxy
                apiVersion = callback.APIVersion
            Catch ex As Exception
                Console.WriteLine("Cannot connect attempt " & tryCount.ToString & ": " & ex.Message)
                If ex.Message.ToLower.Contains("timeout occurred.") Then
                    tryCount = tryCount + 1
                    If tryCount < 6 Then Continue While
                End If

                If client IsNot Nothing Then
                    client.Dispose()
                    client = Nothing
                End If
                If clientCallback IsNot Nothing Then
                    clientCallback.Dispose()
                    clientCallback = Nothing
                End If
                DoWait(4000)
                Exit Sub
            End Try
            ' Reached only once both connections and both proxy reads have succeeded.
            Exit While
        End While

        Try
            callback = callback 'referenced to init so it works in other modules, and by saying 'callback' it's referenced in this module also.

            ' Other modules reach the host through hs, so it must be set before the objects below
            ' are built and before settings are read.
            hs = host
            ' Each object is built in its own Try, so a failure is logged and startup continues
            ' with the remaining steps.
            Try
                DM = New clsZWDataManager
            Catch ex As Exception
                LogError("Exception loading the Data Manager: " & ex.Message)
            End Try
            Try
                It = New clsZWaveProductIS
            Catch ex As Exception
                LogError("Exception loading product information (IS) file: " & ex.Message)
            End Try
            Try
                CCUse = New clsCommandClassUse
            Catch ex As Exception
                LogError("Exception initializing Command Class Use Flags: " & ex.Message)
            End Try
            ' Registers with the host under the name "Z-Wave" before the settings are loaded.
            host.Connect("Z-Wave", "")
            Try
                gDebugLog = Convert.ToBoolean(GetINISetting("Settings", "Debug", "False"))
            Catch ex As Exception
                gDebugLog = False
            End Try
            Try
                gDeviceDebug = Convert.ToBoolean(GetINISetting("Settings", "gDeviceDebug", "False"))
            Catch ex As Exception
                gDeviceDebug = False
            End Try

            Try
                ' The INI value is read as an integer, and unparseable text falls back to 8000.
                ' Any other value is logged, and one below 1000 is first raised, so 500 becomes
                ' 1000.
                gSendTimeout = Convert.ToInt32(GetINISetting("Settings", "gSendTimeout", 8000.ToString))
            Catch ex As Exception
                gSendTimeout = 8000
            End Try
            If gSendTimeout <> 8000 Then
                If gSendTimeout < 1000 Then gSendTimeout = 1000
                LogInfo("Note, Z-Wave send timeout is currently at " & gSendTimeout.ToString & " seconds, which is not the default")
            End If
            Try
                gEnablePolling = Convert.ToBoolean(GetINISetting("Settings", "gEnablePolling", "True"))
            Catch ex As Exception
                gEnablePolling = True
            End Try


            Console.WriteLine("Connected, waiting to be initialized...")

            ' The startup thread parks here, checking every 200 ms until the client leaves the
            ' Connected state or ForceDisconnect is set. After that, both clients are disconnected
            ' and End terminates the whole process.
            Do
                Threading.Thread.Sleep(200)
            Loop While client.CommunicationState = HSCF.Communication.Scs.Communication.CommunicationStates.Connected And ForceDisconnect = False

            Console.WriteLine("Connection lost, exiting")
            client.Disconnect()
            clientCallback.Disconnect()
            DoWait(1000)
            End
        Catch ex As Exception
            Console.WriteLine("Cannot connect(2): " & ex.Message)
            DoWait(500)
            End
        End Try
    End Sub
    ''' <summary>
    ''' Builds one line per operating-system thread of this process, giving its id, privileged
    ''' processor time, state and a name looked up by GetThreadNameByID. Any error, including a
    ''' Nothing collection from GetProcessThreads, yields "".
    ''' </summary>
    Function DumpThreads() As String
        'For some reason, the .Net classes cannot get both a process and a thread's name

        Try


            Dim theProcess As Integer = System.Diagnostics.Process.GetCurrentProcess.Id
            Dim pts As System.Diagnostics.ProcessThreadCollection = GetProcessThreads(theProcess)

            Dim s As String = ""
            For Each th As ProcessThread In pts
                If th IsNot Nothing Then
                    s &= String.Format("Id: {0}, Time: {1}, State: {2}, Name: {3}" & vbCrLf, th.Id, th.PrivilegedProcessorTime.ToString, th.ThreadState, GetThreadNameByID(th.Id))
                End If
            Next
            Return s
        Catch ex As Exception

        End Try
        Return ""
    End Function

    Private Function GetProcessThreads(ByVal nProcID As Integer) As ProcessThreadCollection

        Try
            Dim aProc As Process = Process.GetProcessById(nProcID)
            Return aProc.Threads

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' For each network in the data manager, looks up its interface data by HomeID, shuts down
    ''' every interface, then calls Final on gZWave. Each step swallows its own exception, so one
    ''' failing network or interface does not stop the rest; with no networks it returns at once.
    ''' </summary>
    Private Sub client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles client.Disconnected
        Dim zw As clsZWNetwork_V3dot0 = Nothing
        Dim arr As clsZWNetwork_V3dot0() = Nothing
        Dim IFa As ZWaveAPI = Nothing
        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing
        If DM.Network_Count > 0 Then
            arr = DM.Network_Get_All
        Else
            Return
        End If

        If arr Is Nothing Then Exit Sub
        For Each zw In arr
            If zw Is Nothing Then Continue For
            Try
                IFStuff = DM.IFStuff_Get(zw.HomeID)
            Catch ex As Exception
                'ok
                IFStuff = Nothing
            End Try
            If IFStuff Is Nothing Then Continue For
            If IFStuff.gZWave IsNot Nothing Then
                ' IFace_Count_MinusOne is used as an inclusive upper bound, so index 0 through the
                ' last interface are all visited.
                For i As Integer = 0 To IFStuff.IFace_Count_MinusOne
                    IFa = IFStuff.IFace_Get_ByIndex(i)
                    If IFa Is Nothing Then Continue For
                    Try
                        IFa.ShutDown_ZWaveAPI()
                    Catch ex As Exception
                        'ok
                    End Try
                Next
            End If
            Try
                IFStuff.gZWave.Final()
            Catch ex As Exception

            End Try
        Next
        Return

    End Sub

End Module
End Namespace
