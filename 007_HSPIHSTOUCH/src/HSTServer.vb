' Runs a TCP server for HSTouch clients on a configurable port (default 10200), keeping each
' accepted connection in ClientTable under an increasing ConnectionKey and handing every received
' line to HandleRcvCommandQ while gDELock is held. Accepting is a chain: each DoAcceptClient call
' drops any older entry with the same remote IP and port, registers the new connection, wires its
' LineReceived and LineDisconnected events, then begins the next accept. Two background threads
' run beside it: one drains EventQueue into HSEventReal, the other replaces gDE every 30 seconds
' while UpdateDevices is True. ClientTable is enumerated and changed only under its SyncRoot, gDE
' is swapped only under gDELock, and both loops stop once gShutDown is True.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System
Imports System.Threading
Imports Scheduler
Imports System.Net.Sockets
Imports System.Net
Imports System.IO.Ports
Imports System.Web
Imports System.Collections


Partial Friend Class HSTServer

    Public FoscamAccess As FoscamFinder
    Public ManualCameraAccess As ManualCamera
    ''' <summary>
    ''' Filled by EventQueueAddEvent from any thread and emptied only by EventThreadProc, so the
    ''' synchronized wrapper is enough for single Enqueue and Dequeue calls.
    ''' </summary>
    Protected EventQueue As Queue = Queue.Synchronized(New Queue)
    Protected EventThread As Threading.Thread
    Protected DeviceEnumUpdateThread As Thread
    ''' <summary>
    ''' While True, each 30-second pass of DeviceEnumUpdateProc replaces gDE; that loop does not
    ''' reset it, so refreshes repeat for as long as it stays True.
    ''' </summary>
    Protected UpdateDevices As Boolean
    Public Const MAX_CONNECTIONS As Int32 = 5
    Protected UnlimitedConnections As Boolean = True
    Protected LockObj As New Object

    ''' <summary>
    ''' Keys are ConnectionKey values and values are ClientConnection objects; the synchronized
    ''' wrapper does not make enumeration thread-safe, so every loop over it runs inside SyncLock on
    ''' SyncRoot.
    ''' </summary>
    Public ClientTable As Hashtable
    Protected Listener As TcpListener
    Protected ListenerThread As Thread
    Protected HandleRcvCommandQThread As Threading.Thread
    Public gDE As Scheduler.Classes.clsDeviceEnumeration = Nothing
    Protected RcvCommandQ As Queue
    Protected RcvCommandTrigger As Threading.AutoResetEvent
    Public DevicesDirty As Boolean
    Protected LastDeviceChangeUpdate As DateTime = Now
    ''' <summary>
    ''' Held while gDE is replaced and while each received command is handled, so a command never
    ''' sees the enumerator swapped partway through.
    ''' </summary>
    Public gDELock As New Object
    Protected Const PORT_NUM As Int32 = 10200
    Public Const THERM_UPDATE_TIME As Int32 = 120000 ' Timer interval 2 minutes

    Friend Sub New()

        ClientTable = Hashtable.Synchronized(New Hashtable)

        RcvCommandQ = Queue.Synchronized(New Queue)
        RcvCommandTrigger = New Threading.AutoResetEvent(False)

        ' Started first, but ConnectionListener waits until AppStarting is False before it binds
        ' the port.
        ListenerThread = New Thread(AddressOf ConnectionListener)
        ListenerThread.Name = "Connection Listener Thread"
        ListenerThread.Start()

        Try
            ' If reading the setting throws, gFoscamDiscover keeps its earlier value; the string
            ' result is converted when compared with True below.
            gFoscamDiscover = hs.GetINISetting("Settings", "gFoscamDiscover", "True", "hspi_HSTouch.ini")
        Catch ex As Exception
        End Try

        FoscamAccess = New FoscamFinder
        If gFoscamDiscover = True Then
            FoscamAccess.init()
        End If
        ManualCameraAccess = New ManualCamera
        ManualCameraAccess.LoadCameras()

        ' 120000 ms gives a two-minute thermostat refresh; TimeTimer ticks once a second.
        ThermostatUpdateTimer.Interval = THERM_UPDATE_TIME
        ThermostatUpdateTimer.Start()
        TimeTimer.Interval = 1000
        TimeTimer.Start()
        EventThread = New Threading.Thread(AddressOf EventThreadProc)
        EventThread.Name = "HSTouch Event Handler"
        EventThread.Start()
        DeviceEnumUpdateThread = New Threading.Thread(AddressOf DeviceEnumUpdateProc)
        DeviceEnumUpdateThread.Name = "HSTouch Device Enum Handler"
        DeviceEnumUpdateThread.Start()

        Get_Music_Plugs()

    End Sub
    Private WithEvents AuthTimer As New System.Timers.Timer
    Private Sub AuthTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles AuthTimer.Elapsed
    End Sub
    ''' <summary>
    ''' Marks unauthenticated clients that are not already flagged for removal and have been
    ''' connected more than 60 seconds, collecting them first because removing entries while
    ''' enumerating the hashtable would throw. For example, ConnectTime 10:00:00 and Now 10:01:01
    ''' gives 61 seconds, which is stale; exactly 60 seconds is kept.
    ''' </summary>
    Sub CheckClientsAuthorized()
        Try
            Dim client As ClientConnection
            Dim stale As New ArrayList
            SyncLock (ClientTable.SyncRoot)
                For Each entry As DictionaryEntry In ClientTable
                    client = entry.Value
                    If client Is Nothing = False Then
                        If client.IsAuthenticated = False And client.ReadyToRemove = False Then
                            If DateDiff(DateInterval.Second, client.ConnectTime, Now) > 60 Then
                                stale.Add(client)
                            End If
                        End If
                    End If
                Next
                For Each client In stale
                    Try
                        client.Disconnect()
                    Catch ex As Exception
                    End Try
                    ' Removal happens even when Disconnect throws, so a broken socket cannot keep
                    ' its table entry.
                    ClientTable.Remove(client.ConnectionKey)
                Next
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Signalled on every enqueue so EventThreadProc wakes at once instead of waiting out its
    ''' one-second timeout.
    ''' </summary>
    Private AREV_EVentQueue As New AutoResetEvent(False)
    Private fnum As Integer

    Private client_tag As Integer = 1
    Private image_cache As SortedList = SortedList.Synchronized(New SortedList)
    Private LastDeviceChangeData As String = ""
    Private dvCache As New SortedList
    ''' <summary>
    ''' The whole parameter array is queued as one item and later passed unchanged to HSEventReal.
    ''' </summary>
    Sub EventQueueAddEvent(ByVal parms() As Object)
        EventQueue.Enqueue(parms)
        AREV_EVentQueue.Set()
    End Sub
    Private Sub EventThreadProc()
        Try
            Do
                If EventQueue.Count > 0 Then
                    Try
                        HSEventReal(EventQueue.Dequeue)
                    Catch ex As Exception
                        WriteDebug("Error processing Event: " & ex.Message)
                    End Try
                Else
                    ' The one-second timeout lets the loop recheck gShutDown even when no events
                    ' arrive; a Set that lands between the Count check and WaitOne leaves the
                    ' event signalled, so that wakeup is not lost.
                    AREV_EVentQueue.WaitOne(1000)
                End If
                If gShutDown = True Then Exit Do

            Loop
        Catch ex As Exception
            ' An exception from HSEventReal is logged and the loop goes on with later events.
            WriteDebug("Error processing Event, thread exiting: " & ex.Message)
        End Try
    End Sub
    Private Sub DeviceEnumUpdateProc()
        Do

            If gShutDown = True Then Exit Sub
            ' Sleeping before the check means the first refresh comes at least 30 seconds after
            ' start, and shutdown is noticed only once per 30-second pass.
            Threading.Thread.Sleep(30000) ' Update Deviceinfo ever 30 sec if device changed. only when device dirty event is set
            If UpdateDevices = False Then
                'No updates pending
            Else
                SyncLock HST_Server.gDELock
                    Console.WriteLine("updating devices")
                    WriteDebug("Updating device enumerator due to a device change.")
                    ' The new enumerator replaces the shared one while gDELock is held, and
                    ' LastDeviceChangeUpdate records when that happened.
                    HST_Server.gDE = hs.GetDeviceEnumerator
                    LastDeviceChangeUpdate = Now
                End SyncLock

            End If

        Loop
    End Sub
    Protected Sub ConnectionListener()

        Try
            '' Wait for the app to start
            Do
                ' Polls every 10 ms until the host application has finished starting.
                Threading.Thread.Sleep(10)
            Loop Until hs.AppStarting = False

            Dim iPort As Integer
            Try
                iPort = hs.GetINISetting("Settings", "PortNumber", PORT_NUM.ToString, "hspi_HSTouch.ini")
            Catch ex As Exception
            End Try
            ' iPort stays 0 when the setting read throws or cannot be converted, and 0 equals
            ' Nothing for an Integer, so that case falls back to 10200.
            If iPort = Nothing Then iPort = PORT_NUM
            Listener = New TcpListener(IPAddress.Any, iPort)
            Listener.ExclusiveAddressUse = False
            Listener.Start()
            ' Only one accept is armed here; every later accept is armed by DoAcceptClient itself.
            Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptClient), Nothing)

            hs.WriteLog("HSTouch Server", "Server started on port " & CStr(iPort))

        Catch ex As Exception
            If gShutDown = False Then
                hs.WriteLog("HSTouch Server Error", "Exception in client listener: " & ex.Message)
            End If
        End Try

    End Sub
    Private Sub DoAcceptClient(ByVal result As IAsyncResult)

        Dim client As TcpClient = Nothing
        Dim c As ClientConnection = Nothing

        ' EndAcceptTcpClient throws once the listener is stopped; client then stays Nothing and
        ' the Else branch tries to re-arm the accept, and any failure there is ignored.
        Try

            ' End the operation. 
            client = Listener.EndAcceptTcpClient(result)
        Catch ex As Exception
            'No one connected to us
        End Try


        If Not client Is Nothing Then

            'Check for double connect
            Dim RemoteIpAddress As IPAddress
            Dim RemotePort As Integer

            Dim ct As ClientConnection
            Dim Rescan As Boolean
            ' Removing an entry invalidates the enumerator, so the loop exits the For and rescans
            ' from the start until a full pass removes nothing; two entries to remove take three
            ' passes.
            Do
                Rescan = False
                SyncLock (ClientTable.SyncRoot)
                    Try
                        For Each entry As DictionaryEntry In ClientTable
                            ct = entry.Value
                            RemoteIpAddress = DirectCast((client.Client.RemoteEndPoint), IPEndPoint).Address
                            RemotePort = DirectCast((client.Client.RemoteEndPoint), IPEndPoint).Port
                            'Scan currently connected clients: if one matches the ip & port of the incoming connection, schedule it for
                            'removal.
                            If ct.RemoteIPAddress.ToString = RemoteIpAddress.ToString And ct.RemotePort = RemotePort Then
                                ' An older entry with the same IP and port as the new socket
                                ' belongs to a connection that has been replaced, so it is marked
                                ' for removal.
                                ct.ReadyToRemove = True
                            End If
                            'if any schedule removal, disconnect and remove it.
                            If ct.ReadyToRemove Then
                                Try
                                    WriteDebug("Removing dead connection: " & ct.ConnectionKey.ToString)
                                    Try
                                        ct.Disconnect()
                                    Catch ex2 As Exception
                                    End Try
                                    ClientTable.Remove(ct.ConnectionKey)
                                    'The table has changed, so scan it again from the start.
                                    Rescan = True
                                Catch ex As Exception

                                End Try
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                End SyncLock
            Loop While Rescan

            Try
                c = New ClientConnection(client)

                hs.WriteLog("HSTouch Server", "Opening connection from:" & c.RemoteIPAddress.ToString & "/" & c.RemotePort.ToString)

                SyncLock ClientTable.SyncRoot
                    Try
                        ' Keys come from ConnectionKeyNum and increase by one per client; if Add
                        ' fails, for example on a duplicate key, the next number is tried once
                        ' before the failure is logged.
                        c.ConnectionKey = ConnectionKeyNum
                        ConnectionKeyNum = ConnectionKeyNum + 1
                        WriteDebug("Adding client " & c.RemoteIPAddress.ToString & " to client table with key " & ConnectionKeyNum.ToString)
                        ClientTable.Add(c.ConnectionKey, c)
                    Catch ex As Exception
                        WriteDebug("Error adding client to client table: " & ex.Message)
                        Try
                            ClientTable.Remove(c.ConnectionKey)
                        Catch ex10 As Exception

                        End Try
                        Try
                            c.ConnectionKey = ConnectionKeyNum
                            ConnectionKeyNum = ConnectionKeyNum + 1
                            ClientTable.Add(c.ConnectionKey, c)
                        Catch ex11 As Exception
                            hs.WriteLog("HSTouch Server Error", "Client at " & c.RemoteIPAddress.ToString & "/" & c.RemotePort.ToString & " could not be added: " & ex11.Message)
                        End Try
                    End Try

                End SyncLock

                ' Handlers are attached only after the table insert, so a disconnect event always
                ' finds the entry it needs to remove.
                AddHandler c.LineReceived, AddressOf OnLineReceived
                AddHandler c.LineDisconnected, AddressOf OnLineDisconnected

            Catch ex As Exception

            End Try

            Try
                ' Start the async request for another client.
                Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptClient), c)
                c.ReadData()
            Catch ex As Exception

            End Try

        Else
            Try
                Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptClient), c)
            Catch ex As Exception

            End Try
        End If 'not nothing

    End Sub
    ''' <summary>
    ''' Order matters: the thermostat timer stops first, clients are sent CLOSE while still
    ''' connected, then they are dropped before the listener stops; each step has its own Try so one
    ''' failure does not skip the rest.
    ''' </summary>
    Friend Sub Shutdown()
        Try
            ThermostatUpdateTimer.Enabled = False
            SendToClients("CLOSE|" & vbStx)
        Catch ex As Exception
        End Try
        Try
            DisconnectAllClients()
        Catch ex As Exception
        End Try
        Try

            Listener.Stop()
        Catch ex As Exception
        End Try
        Try


            Listener = Nothing
            ' Waking any thread blocked on RcvCommandTrigger lets it see the shutdown and leave.
            RcvCommandTrigger.Set() ' remove threads from waiting state to allow shutdown


        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Detaches this server's handlers so the connection raises nothing more here, disconnects its
    ''' Speaker if present, removes its table entry and logs the disconnect unless shutting down.
    ''' </summary>
    Protected Sub OnLineDisconnected(ByRef UserConn As ClientConnection)

        Console.WriteLine("Client disconnected IP: " & UserConn.RemoteIPAddress.ToString)
        Try
            RemoveHandler UserConn.LineReceived, AddressOf OnLineReceived
            RemoveHandler UserConn.LineDisconnected, AddressOf OnLineDisconnected

            If UserConn.Speaker Is Nothing = False Then
                Try
                    UserConn.Speaker.Disconnect()
                Catch ex As Exception
                End Try
            End If

            Dim Ipname As String = UserConn.ConnectionID.Address.ToString

            SyncLock ClientTable.SyncRoot
                ClientTable.Remove(UserConn.ConnectionKey)

            End SyncLock
            If gShutDown = False Then
                ' A name such as " Kitchen : Tablet " becomes "Kitchen:Tablet" and is logged as
                ' client Kitchen named Tablet; with more colons only the first two parts are kept,
                ' so "a:b:c" becomes "a:b".
                If UserConn.Name.Trim.Contains(":") Then
                    Dim n = Split(UserConn.Name.Trim, ":")
                    UserConn.Name = n(0).Trim & ":" & n(1).Trim
                    hs.WriteLog("HSTouch Server", "Client " & n(0).Trim & " named " & n(1).Trim & " has DISCONNECTED.")
                Else
                    hs.WriteLog("HSTouch Server", "Client " & UserConn.Name.Trim & " has DISCONNECTED.")
                End If

            End If
            ' UserConn is ByRef, so this clears the caller's variable as well.
            UserConn = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records the id as the last successful transaction before sending "id|OK" with the STX
    ''' terminator.
    ''' </summary>
    Protected Sub ReplySuccess(ByVal Command_Args As Command_Data)
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        Command_Args.sender.SendData(Command_Args.id & "|OK" & vbStx)
    End Sub
    ''' <summary>
    ''' Commands run on the calling thread while gDELock is held, so commands from different clients
    ''' never overlap and a gDE refresh waits until the current command is done.
    ''' </summary>
    Protected Sub OnLineReceived(ByRef sender As ClientConnection, ByVal Command_Args As Command_Data)
        SyncLock HST_Server.gDELock
            HandleRcvCommandQ(Command_Args, sender)
        End SyncLock

    End Sub
End Class
