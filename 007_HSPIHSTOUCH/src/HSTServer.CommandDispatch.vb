Imports System.Net.Sockets
Imports System.Threading
Imports HomeSeerAPI

Partial Friend Class HSTServer

#Region "Message Parsing"

    ''' <summary>
    ''' Runs one queued client message. A repeat of the last acknowledged id is answered again
    ''' without running, and then cmd_type picks CONNECT, COMMAND/COMMAND_NOACK or DISCONNECT. Any
    ''' other type is dropped with no reply. Every exception inside ends at the catch at the bottom,
    ''' which only logs, so a command that throws sends the client nothing.
    ''' </summary>
    Protected Sub HandleRcvCommandQ(ByVal Command_Args As Command_Data, ByRef sender As ClientConnection)
        Try
            'If this command id was the same as sender's Last_OK_Trans_ID, then this is a repeat of a command already processed
            If Command_Args.sender.Last_OK_Trans_ID = Command_Args.id Then
                ' ReplySuccess is called instead of dispatching again, so a resent command has no
                ' second effect here.
                ReplySuccess(Command_Args)
                hs.WriteLog("HSTouch Server Warning", "Client command retry")
                Return
            End If

            ' The type is trimmed and upper-cased, so "connect " and "Connect" both match.
            Select Case Command_Args.cmd_type.Trim.ToUpper()
                Case "CONNECT"
                    ' A missing parameter string becomes empty so the Trim calls below cannot hit
                    ' Nothing, and the request is then refused as nameless.
                    If Command_Args.parms Is Nothing Then Command_Args.parms = ""
                    WriteDebug("CONNECT from client: " & Command_Args.parms.Trim())
                    System.Console.WriteLine("CONNECT from client: " & Command_Args.parms.Trim() & " IP:" & sender.RemoteIPAddress.ToString())

                    ' An empty name ends CONNECT with only a log line. No name is set, no ok reply
                    ' is sent and the table is not searched for duplicates.
                    If Command_Args.parms.Trim() = "" Then
                        hs.WriteLog("HSTouch Server Warning", "Client connect request without a client name.")
                        'Since connect has not added the client to the table, let's not attempt to disconnect it.
                        Exit Select
                    Else
                        'Check if the name has the Client ip an port in its name, if it does, we don't want to use that as the clients
                        'name, we want to use the name from the part after the ':'
                        If Command_Args.parms.Trim.Contains(":") Then
                            'oCommand.id and oCommand.parms look like this originally 
                            'The ID is created on the ClientConnection through a rnd number generator, the clientname is passed by the client
                            'CONNECT|180|MYClient:2306:6:1.0.0.214:1:HS3
                            Dim parts As String() = Split(Command_Args.parms.Trim, ":")
                            Command_Args.sender.Name = parts(0).Trim & ":" & parts(1).Trim
                            hs.WriteLog("HSTouch Server", "Client " & parts(0).Trim & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ") named " & parts(1).Trim & " has CONNECTED.")
                            'Also set the type in teh clientConnection
                            If UBound(parts) > 3 Then
                                ' Reached only with at least five fields (UBound above 3), and
                                ' parts(4) is the last one read, so five are enough. Converting a
                                ' string to these enums needs numeric text such as the "6" in the
                                ' example. A non-numeric field throws to the outer catch, which
                                ' skips the ok reply and the duplicate search.
                                Command_Args.sender.Client_Type = CType(parts(2).Trim, ClientConnection.Client_Types)
                                Command_Args.sender.Client_Version = parts(3).Trim
                                Command_Args.sender.Client_Platform = CType(parts(4).Trim, ClientConnection.Client_Platforms)
                                ' Designer clients skip the speaker setup below and are checked
                                ' for the HS3 marker instead.
                                If Command_Args.sender.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                                    'Check for a HST Designer2 client, we do not support Designer2 any longer, we want to tell the connected
                                    'Designer2 client and write to the HS Log
                                    Try
                                        ' parts(5) exists only with six or more fields. With
                                        ' exactly five, the index throws and the catch treats the
                                        ' client the same as a designer without the marker.
                                        If parts(5) = "HS3" Then
                                            'We don't do anything if the client is HS3 Designer
                                        Else
                                            hs.WriteLog("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.")
                                            ' Both an unmarked sixth field and a missing one log
                                            ' the same error and disconnect the client.
                                            Command_Args.sender.Disconnect()
                                        End If
                                    Catch ex As Exception
                                        'An older designer sends fewer parts, so reading the HS3 marker fails and lands here
                                        hs.WriteLog("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.")
                                        Command_Args.sender.Disconnect()
                                    End Try
                                Else
                                    'Check if we have speaker enabled on the client - no need to init if we are talking to the Designer
                                    Command_Args.sender.Speaker = New SpeakerClient
                                    ' Every non-designer connect with at least five fields gets a
                                    ' fresh SpeakerClient. It is initialised with parts(1) (2306
                                    ' in the example) and given the full connection name.
                                    If Not Command_Args.sender.Speaker Is Nothing Then
                                        Command_Args.sender.Speaker.Init(parts(1).Trim)
                                        Command_Args.sender.Speaker.client_name = Command_Args.sender.Name
                                    End If
                                End If
                            End If

                        Else
                            ' Without a colon the whole trimmed parameter becomes the name, and
                            ' this code sets no type, version or platform for the client.
                            Command_Args.sender.Name = Command_Args.parms.Trim
                            hs.WriteLog("HSTouch Server", "Client " & Command_Args.parms.Trim & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ") has CONNECTED.")
                        End If
                        ' The reply echoes the message id and ends with STX, as the replies in
                        ' this file do. It is sent before the duplicate search, so the new
                        ' connection is acknowledged whether or not an older one is then dropped.
                        Command_Args.sender.SendData(Command_Args.id & "|ok" & ControlChars.Stx)
                        ' A duplicate has the same name and the same remote IP text but a
                        ' different ConnectionKey; the new connection itself is never matched.
                        SyncLock Me.ClientTable.SyncRoot
                            For Each DEDict As DictionaryEntry In ClientTable
                                Dim DEClient As ClientConnection = DEDict.Value
                                If DEClient.Name = Command_Args.sender.Name And DEClient.RemoteIPAddress.ToString = Command_Args.sender.RemoteIPAddress.ToString _
                                    And DEClient.ConnectionKey <> Command_Args.sender.ConnectionKey Then
                                    hs.WriteLog("HSTouch Server", "This client was already connected, removing old connection.")
                                    ' Exit For right after Remove stops the loop before the
                                    ' enumerator advances over the changed table, which standard
                                    ' collection enumerators reject by throwing. So at most one
                                    ' older connection is removed per CONNECT, and it is not sent
                                    ' a disconnect.
                                    ClientTable.Remove(DEClient.ConnectionKey)
                                    'do not send disconnect to that client - no disconnect command for this will be sent anyway
                                    Exit For
                                End If
                            Next
                        End SyncLock
                    End If
                ' Both types take the same path here; nothing in this method treats COMMAND_NOACK
                ' differently.
                Case "COMMAND", "COMMAND_NOACK"
                    Dim ExecuteTime As New Stopwatch
                    WriteDebug("Client command: (" & Command_Args.sender.Name & ") " & Command_Args.cmd)
                    ExecuteTime.Start()
                    Command_Args.sRet = ""
                    ' The command text is tab-separated. parts(0) is the verb, and the handlers
                    ' read their arguments from the later parts through Command_Args, which is why
                    ' parts is stored there before dispatch.
                    Command_Args.parts = Split(Command_Args.cmd, vbTab)
                    ' The verb is lower-cased and trimmed. Verbs in this outer Select run for any
                    ' client, logged in or not, which is how authenticate and authenticateenc can
                    ' be reached before login.
                    Select Case Command_Args.parts(0).ToLower().Trim()
                        Case "recognize"
                            RecognitionPhrase(Command_Args)

                        Case "getcameras"
                            OtherCommand_CamerasGetList(Command_Args)

                        Case "getinisetting"
                            OtherCommand_GetINISetting(Command_Args)

                        Case "loadconfig"
                            OtherCommand_LoadConfig(Command_Args)

                        Case "sendfile"
                            OtherCommand_SendFile(Command_Args)

                        Case "message"
                            OtherCommand_SendMessage(Command_Args)

                        Case "restartclient"
                            OtherCommand_RestartClient(Command_Args)

                        Case "clients"
                            OtherCommand_Clients(Command_Args)

                        Case "authenticate"
                            OtherCommand_Authenticate(Command_Args)

                        Case "authenticateenc"
                            OtherCommand_AuthenticateENC(Command_Args)

                        Case "debugcomm"
                            OtherCommand_DebugComm(Command_Args)

                        Case "null"
                            OtherCommand_Null(Command_Args)

                        Case "versions"
                            OtherCommand_Versions(Command_Args)
                            'commands after Authentication is done
                        Case Else
                            'If this is not one of the whitelisted commands above,
                            'all of the following need to be run under the "authenticated" condition
                            If Command_Args.sender.IsAuthenticated Then

                                ' Reached only for an authenticated sender. A verb matching none
                                ' of these cases falls through with no reply and nothing logged
                                ' but the timing line.
                                Select Case Command_Args.parts(0).ToLower().Trim()
                                    'Energy improvements
                                    Case "energygetgraph"
                                        EnergyCommand_GetGraph(Command_Args)

                                    Case "energygetgraphs"
                                        EnergyCommand_GetGraphTypes(Command_Args)

                                    Case "energygetavailabledevices"
                                        EnergyCommand_GetAvailableEnergyDevices(Command_Args)

                                    Case "energygetall"
                                        EnergyCommand_GetAll(Command_Args)
                                    Case "rssdata"
                                        OtherCommand_RSSData(Command_Args)

                                    Case "gethswebsite"
                                        OtherCommand_GetHSWebSite(Command_Args)

                                    Case "thermostatcommand"
                                        ThermCommand_ThermostatCommand(Command_Args, True)

                                    Case "getthermostatinfo"
                                        ThermCommand_GetThermostatInfo(Command_Args, True)

                                    Case "getallthermostats"
                                        ThermCommand_GetAllThermostats(Command_Args)

                                    Case "getalldevices"
                                        DeviceCommand_GetAllDevices(Command_Args)

                                    Case "getdeviceinfo"
                                        DeviceCommand_GetDeviceInfo(Command_Args)

                                    Case "getdevicevalue"
                                        DeviceCommand_GetDeviceValue(Command_Args)

                                    Case "getdevicecapistatus"
                                        DeviceCommand_GetDeviceCAPIStatus(Command_Args)

                                    Case "getdevicecapistatusall"
                                        DeviceCommand_GetDeviceCAPIStatusAll(Command_Args)

                                    Case "getdevicecontrol"
                                        DeviceCommand_GetDeviceControl(Command_Args)

                                    Case "getdevicecontrolall"
                                        DeviceCommand_GetDeviceControlAll(Command_Args)

                                    Case "getimage"
                                        OtherCommand_GetImage(Command_Args)

                                    Case "getfile"
                                        OtherCommand_GetFile(Command_Args)

                                    Case "getallevents"
                                        EventCommand_GetAllEvents(Command_Args)

                                    Case "geteventinfo"
                                        ' geteventinfo, capihandleircommand, execx10 and
                                        ' devicestatus only write a log line and send the client
                                        ' no reply.
                                        hs.WriteLog("HSTouch Server", "geteventinfo requested, currently not supported")

                                    Case "setdevicevalue"
                                        DeviceCommand_SetDeviceValue(Command_Args)

                                    Case "capihandlestatus"
                                        DeviceCommand_CAPIHandleStatus(Command_Args)

                                    Case "capihandlebutton"
                                        DeviceCommand_CAPIHandleButton(Command_Args)

                                    Case "capihandleircommand"
                                        hs.WriteLog("HSTouch Server", "ERROR, capihandleircommand not implemented")

                                    Case "runscript"
                                        OtherCommand_RunScript(Command_Args)

                                    Case "getallscripts"
                                        ' getallscripts is answered inline: the id, a bar, the
                                        ' GetScripts text and STX.
                                        Command_Args.sender.SendData(Command_Args.id & "|" & GetScripts() & ControlChars.Stx)
                                    Case "triggerevent"
                                        EventCommand_TriggerEvent(Command_Args)

                                    Case "execx10"
                                        hs.WriteLog("HSTouch Server", "ERROR, execx10 not implemented")
                                        Try
                                        Catch ex As Exception
                                            hs.WriteLog("HSTouch Server Warning", "Could not execute remote command ExecX10: " & ex.Message)
                                        End Try

                                    Case "devicestatus"
                                        hs.WriteLog("HSTouch Server", "devicestatus requested, unsupported command")
                                        Try
                                        Catch ex As Exception
                                            hs.WriteLog("HSTouch Server Warning", "Could not execute remote command DeviceStatus: " & ex.Message)
                                        End Try

                                    Case "musiccount"
                                        MusicCommand_MusicCount(Command_Args)

                                    Case "musiczonecount"
                                        MusicCommand_MusicZoneCount(Command_Args)

                                    Case "playerstatus"
                                        MusicCommand_PlayerStatus(Command_Args)

                                    Case "playercommand"
                                        MusicCommand_PlayerCommand(Command_Args)

                                    Case "playerplay"
                                        MusicCommand_PlayerPlay(Command_Args)

                                    Case "playerplaylist"
                                        MusicCommand_PlayerPlayList(Command_Args)
                                        'end player commands

                                    Case "playergetlist"
                                        ' Only playergetlist has its own catch. Its failure is
                                        ' therefore answered with id|Error instead of reaching the
                                        ' outer catch, which would leave the client without a
                                        ' reply.
                                        Try
                                            MusicCommand_PlayerGetList(Command_Args)
                                        Catch ex As Exception

                                            Command_Args.sender.SendData(Command_Args.id & "|Error")
                                        End Try
                                End Select
                            Else
                                ' An unauthenticated client sending a verb outside the open list
                                ' gets id|Unauthorized with STX and a log line naming it, and the
                                ' command is not run.
                                Command_Args.sender.SendData(Command_Args.id & "|Unauthorized" & vbStx)
                                hs.WriteLog("HSTouch Server ERROR", Command_Args.sender.Name & " command refused.  Client is not logged in.")
                            End If
                    End Select
                    ' Timing is logged for every COMMAND, run or refused, but not when a handler
                    ' throws, because the outer catch skips these lines.
                    ExecuteTime.Stop()
                    WriteDebug("Command took " & ExecuteTime.ElapsedMilliseconds & " milliseconds")

                Case "DISCONNECT"
                    WriteDebug(Command_Args.sender.Name & " Client Requested Disconnect.")
                    ' DISCONNECT only asks the connection to close; nothing here removes it from
                    ' ClientTable.
                    Command_Args.sender.Disconnect()
            End Select
            Return
        Catch ex As Exception
            ' The message and stack trace are logged together, so the failing handler can be found
            ' from the log alone.
            hs.WriteLog("HSTouch Server ERROR", "Exception in HandleRcvCommandQ(1):" & ex.Message & ":" & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Methods and Actions"

    'This is called to check for any disconnect connnects that were not properly removed from teh list
    'apparently TcpListener_AcceptClient does not always delete the client reference correctly.
    'after this sub finished the dead clients will be removed next time PollControlQFct is run.
    Protected Sub DisconnectAllClients()
        ' Calls Disconnect on every entry that is still connected and not yet marked
        ' ReadyToRemove. A failure on one client is swallowed so the rest are still closed, and
        ' all entries stay in ClientTable.
        Try
            ' The same SyncRoot guards the CONNECT duplicate removal and every sender below, so
            ' the table cannot change during this loop.
            SyncLock Me.ClientTable.SyncRoot
                For Each DEDict As DictionaryEntry In Me.ClientTable
                    If Not DEDict.Value Is Nothing Then
                        Dim DEClient As ClientConnection = DEDict.Value
                        If Not DEClient Is Nothing AndAlso DEClient.Connected And Not DEClient.ReadyToRemove Then
                            Try
                                DEClient.Disconnect()
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Broadcasts to clients that are authenticated, not marked ReadyToRemove and on the Windows or
    ''' CE5 platform. The text is sent as given, so any STX terminator must already be in
    ''' strMessage.
    ''' </summary>
    Friend Sub SendToWindowsWindowsCEClients(ByVal strMessage As String)
        ' send the message to all connected clients
        ' Lock the client list for this
        SyncLock Me.ClientTable.SyncRoot

            For Each DEDict As DictionaryEntry In Me.ClientTable
                Dim DEClient As ClientConnection = DEDict.Value
                Try
                    ' Each client has its own Try, so one failed send does not stop the broadcast
                    ' to the rest. SendData runs while the lock is held, so a slow client delays
                    ' every other user of the table.
                    If Not DEClient Is Nothing AndAlso DEClient.IsAuthenticated And Not DEClient.ReadyToRemove Then
                        Try
                            If DEClient.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Windows Or DEClient.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Then
                                DEClient.SendData(strMessage)
                            End If
                        Catch ex As Exception

                        End Try


                    End If
                Catch ex As Exception

                End Try
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Same filter as above without the platform test, but designer clients are left out. gDebug
    ''' guards the per-client debug line so the message is not logged once per client otherwise.
    ''' </summary>
    Friend Sub SendToClients(ByVal strMessage As String)
        ' send the message to all connected clients
        ' Lock the client list for this
        SyncLock Me.ClientTable.SyncRoot
            Try
                For Each DEDict As DictionaryEntry In Me.ClientTable
                    Dim DEClient As ClientConnection = DEDict.Value
                    Try
                        If Not DEClient Is Nothing AndAlso Not DEClient.ReadyToRemove And DEClient.IsAuthenticated And Not DEClient.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                            Try
                                If gDebug Then WriteDebug("SendToClient " & DEClient.Name & " Data:" & strMessage)
                                DEClient.SendData(strMessage)
                            Catch ex As Exception

                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception

            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Mirror of SendToClients: only authenticated designer clients that are not ReadyToRemove
    ''' receive the text.
    ''' </summary>
    Friend Sub SendToDesignerClients(ByVal strMessage As String)
        ' send the message to designer only
        ' Lock the client list for this
        SyncLock Me.ClientTable.SyncRoot
            For Each DEDict As DictionaryEntry In Me.ClientTable
                Dim DEClient As ClientConnection = DEDict.Value
                Try
                    If Not DEClient Is Nothing AndAlso Not DEClient.ReadyToRemove And DEClient.IsAuthenticated And DEClient.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                        Try
                            If gDebug Then WriteDebug("SendToDesignerClient " & DEClient.Name & " Data:" & strMessage)
                            DEClient.SendData(strMessage)
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
            Next

        End SyncLock
    End Sub

    'Client Actions are sent to a client or clients and allows hte client to dismiss dialogs, etc.

    Friend Function ClientAction(ByVal ActionNum As Actions, ByVal strDestination As String, Optional ByVal parm1 As String = "", Optional ByVal parm2 As String = "") As Boolean
        ' A Nothing destination is treated as empty, which means broadcast.
        If strDestination Is Nothing Then strDestination = ""

        Dim CliConnection As ClientConnection
        Dim DEClient As DictionaryEntry
        Dim str As String = ""
        ' The text is "CLIENTACTION|", the enum member's name from ToString, parm1, parm2 and STX.
        ' With parm1 "x" and parm2 empty it reads CLIENTACTION|<name>|x|| followed by STX. Unlike
        ' the senders above, there is no IsAuthenticated or client type test, so designers and
        ' clients not yet logged in receive it too.
        SyncLock Me.ClientTable.SyncRoot
            For Each DEClient In ClientTable
                CliConnection = DEClient.Value
                If Not CliConnection Is Nothing AndAlso Not CliConnection.ReadyToRemove Then
                    Try
                        'Send to ALL clients that are connected
                        If strDestination.Trim = "" Then
                            str = "CLIENTACTION|" & ActionNum.ToString & "|" & parm1 & "|" & parm2 & ControlChars.Stx
                            WriteDebug("Client action to single client from ALL: " & str)
                            CliConnection.SendData(str)
                        Else
                            'Send to a specific client
                            If strDestination.ToLower.Trim = CliConnection.Name.ToLower.Trim Then
                                ' The name compare is trimmed and case-insensitive, and the loop
                                ' does not stop on a match, so every client with that name gets
                                ' the action.
                                str = "CLIENTACTION|" & ActionNum.ToString & "|" & parm1 & "|" & parm2 & ControlChars.Stx
                                WriteDebug("Client action to single client from SINGLE: " & str)
                                CliConnection.SendData(str)

                            End If
                        End If
                    Catch ex As Exception
                        hs.WriteLog("HSTouch Server Error", "Sending ClienAction to " & strDestination & ", exception on " & CliConnection.Name & ", :" & ex.Message)
                        ' The first send that throws ends the whole loop with False, so clients
                        ' later in the table get nothing.
                        Return False
                    End Try
                End If
            Next
        End SyncLock
        ' True is returned whenever no send threw, including when no client had the destination
        ' name.
        Return True

    End Function

    ''' <summary>
    ''' Handles restarts and upgrades of clients, for a more seamless
    ''' and less disruptive upgrade process
    ''' </summary>
    ''' <param name="strDestination">name of single client or all clients broadcast</param>
    ''' <returns>true if connected client else false</returns>
    ''' <remarks></remarks>
    Friend Function RestartClientFromAPI(ByVal strDestination As String) As Boolean
        'Broadcast to all connected clients or send to a single one
        If strDestination Is Nothing Then strDestination = ""
        Dim CliConnection As ClientConnection
        Dim DEClient As DictionaryEntry
        ' Follows the same rules as ClientAction: blank means every non-removed client, and a name
        ' matches case-insensitively after trimming. The only difference is the fixed text
        ' RESTARTCLIENT| plus STX.
        SyncLock Me.ClientTable.SyncRoot
            For Each DEClient In ClientTable
                CliConnection = DEClient.Value
                If Not CliConnection Is Nothing AndAlso Not CliConnection.ReadyToRemove Then
                    Try
                        'Send to ALL clients that are connected
                        If strDestination.Trim = "" Then
                            CliConnection.SendData("RESTARTCLIENT|" & ControlChars.Stx)
                        Else
                            'Send to a specific client
                            If strDestination.ToLower.Trim = CliConnection.Name.ToLower.Trim Then
                                CliConnection.SendData("RESTARTCLIENT|" & ControlChars.Stx)
                            End If
                        End If
                    Catch ex As Exception
                        hs.WriteLog("HSTouch Server Error", "Sending RestartClient command to " & strDestination & ", exception on " & CliConnection.Name & ", :" & ex.Message)
                        ' As in ClientAction, one failed send aborts the loop and skips all
                        ' clients after it.
                        Return False
                    End Try
                End If
            Next
        End SyncLock
        ' True also when no connected client matched the destination name.
        Return True
    End Function
#End Region

End Class
