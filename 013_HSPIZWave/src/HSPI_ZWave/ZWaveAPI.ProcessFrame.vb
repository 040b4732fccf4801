' Opens the Z-Wave controller's serial port and moves frames between it and the rest of the class.
' RThreadProc_Serial waits until the configured port is present and opens it at 115200 baud, 8
' data bits, no parity and one stop bit. Its loop then feeds each received byte to ProcessByte and
' writes queued TransmitQ items, returning to the Restart label to reopen the port after errors.
' Frames passed to ProcessFrame go through the synchronized FramesQ to a worker thread, which
' sends them to the request or response dispatcher. The RR_ handlers shown fill the
' Response_Frame_Object that a caller registered under ResponseKey(function, 0) before the reply
' arrived.
Option Strict Off
Option Explicit On


Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.IO

Imports System.IO.Ports

Imports System.Runtime.CompilerServices
Imports System.Text
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums


Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI


#Region "Variables"


#Region "Serial Port"

#End Region



#End Region

#Region "Properties"




#End Region

#Region "Threading Server"

#End Region


#Region "Threading Receive / Serial Port"


#End Region

#Region "Threading Others (below)"

#End Region


#Region "Standard/General Receive Functions"


    ''' <summary>
    ''' Receive thread body. It returns only on ExitReceiveThread, Disabled, plugin shutdown, a
    ''' failed second open, a thread abort, or an ObjectDisposedException without the closed-handle
    ''' message. Other errors loop back to Restart. PortInitStatus reports progress to other code:
    ''' empty while pending, "ok" once open, "shutdown" on exit, or the error text.
    ''' </summary>
    Private Sub RThreadProc_Serial()
        Dim BytesRead As Integer
        Dim SerialReadError As Boolean

        ' The status stays empty until the port opens ("ok") or the open fails with a message.
        PortInitStatus = "" 'Reset this - used by initialization at port add/enable

' Every recovery path jumps here, so any existing port object is closed before a new SerialPort is
' built for the same name.
Restart:

        If rs232 IsNot Nothing Then
            Try  'Make sure serial port is closed.
                rs232.Close()
            Catch ex As Exception
            End Try
        End If

        ' The exit flags are checked after the close, so a stopping thread still releases the
        ' port.
        If ExitReceiveThread Then
            Exit Sub
        End If

        If Disabled Then
            Exit Sub
        End If

        Dim PortNames() As String = Nothing
        Dim GoAhead As Boolean
        GoAhead = True
        Dim CheckTime As DateTime = Date.Now

        ' Polls until the configured port name appears in the system's port list. On Linux,
        ' /dev/ttyAMA0 and /dev/ttyACM0 are accepted without consulting the list.
        Do

            Try
                PortNames = Util.GetPortNamesWrapper()
            Catch ex As Exception
            End Try

            If IsLinux Then
                If gCOMPort.ToLower = "/dev/ttyama0" Or gCOMPort.ToLower = "/dev/ttyacm0" Then
                    Exit Do
                End If
            End If

            ' The match is trimmed and case-insensitive, and null entries are skipped. For
            ' example, a listed "com3 " matches a configured "COM3".
            If PortNames IsNot Nothing AndAlso PortNames.Length > 0 Then
                For Each pn As String In PortNames
                    If pn Is Nothing Then
                        Continue For
                    End If

                    If pn.Trim.ToLower = gCOMPort.Trim.ToLower Then
                        Exit Do
                    End If
                Next
            End If

            ' The exit flags are re-checked on each poll so the wait can be abandoned. Plugin
            ' shutdown also sets ExitReceiveThread, so other code sees this thread as stopped.
            If ExitReceiveThread Then Exit Sub
            If Disabled Then Exit Sub
            If MyHSPI.bShutDown Then
                ExitReceiveThread = True
                Exit Sub
            End If

            Dim TimeElapsed As TimeSpan = DateTime.Now.Subtract(CheckTime)
            ' AndAlso binds tighter than Or, so the test is GoAhead Or (minute test AndAlso second
            ' test). The warning is logged on the first pass, then again when a poll lands on
            ' second 0 of a ten-minute mark; at an elapsed 20:00.4, Minutes is 20 and Seconds is
            ' 0, so it logs.
            If (GoAhead) Or (TimeElapsed.Minutes Mod 10 = 0) AndAlso TimeElapsed.Seconds = 0 Then
                GoAhead = False
                Util.LogWarning(gFriendlyName & ": The serial port (" & gCOMPort & ") was not found in the system.  Will keep waiting for it...")
            End If

            ' The event is reset before waiting so a stale signal cannot end the wait at once. The
            ' pause lasts up to 1.2 s, or less if another thread sets the event.
            RThreadProc_ARE.Reset()
            RThreadProc_ARE.WaitOne(1200, True)

        Loop

        Try
            ' Port parameters are assigned before Open; encoding, RTS/DTR and handshake are set
            ' after it.
            rs232 = New SerialPort()

            rs232.PortName = gCOMPort
            rs232.BaudRate = 115200

            rs232.Parity = Parity.None

            rs232.DataBits = 8
            rs232.StopBits = StopBits.One

            ' On Linux the device file must exist. If it does not, the thread sleeps 1 s and goes
            ' back to Restart, which runs the port-list wait again.
            If IsLinux Then
                If File.Exists(gCOMPort) = False Then
                    Util.LogWarning(gFriendlyName & ": Cannot configure COM port " & gCOMPort & ", port does not exist in system, waiting then retrying...")
                    Threading.Thread.Sleep(1000)
                    GoTo Restart
                End If
            End If

            rs232.Open()

            rs232.Encoding = System.Text.Encoding.Default

            rs232.RtsEnable = True
            rs232.DtrEnable = True
            rs232.Handshake = Handshake.None
        Catch ex As Exception
            Console.WriteLine("Error opening com port: " & ex.Message & " Trace:" & ex.StackTrace)
            Util.LogWarning(gFriendlyName & ": Cannot configure COM port " & gCOMPort & ", will attempt an open.")
            RThreadProc_ARE.Reset()
            RThreadProc_ARE.WaitOne(1200, True)
            Try
                rs232.Open()
            Catch ex2 As Exception
                Util.LogDebug(gFriendlyName & ": Exception starting the Z-Wave receive thread for COM: " & ex2.Message)
                Util.LogError(gFriendlyName & ": Cannot open COM port " & gCOMPort & ", exiting. Ex=" & ex2.Message)
                PortInitStatus = "Cannot open COM port " & gCOMPort & ": " & ex2.Message 'this is checked in the initialization proc
                ExitReceiveThread = True
                Exit Sub
            End Try
        End Try

        ' The main loop checks this value on each pass, so other code that changes it forces a
        ' reopen through Restart.
        PortInitStatus = "ok"

        ZWaveAPIThread_Start_Check()

        ' PortWentAway is set only by the InvalidOperationException path. After that kind of
        ' reconnection InitProc is not queued again; in every other case it runs on the thread
        ' pool so this thread goes straight on to reading.
        If PortWentAway Then
            PortWentAway = False
        Else
            Threading.ThreadPool.QueueUserWorkItem(Sub() InitProc(), Me)
        End If

        Dim tsm As transmitq_item = Nothing

        Try
            Do
                ' Any PortInitStatus other than "ok" makes the loop reopen the port.
                If PortInitStatus <> "ok" Then GoTo Restart

                ' On shutdown or disable, the port is closed and disposed (each step's errors
                ' ignored) and the thread ends with status "shutdown".
                If (ExitReceiveThread) Or (Disabled) Then
                    PortInitStatus = "shutdown"
                    Util.LogInfo(gFriendlyName & ": Exiting COM Device Thread")
                    Try
                        If Not (rs232 Is Nothing) Then
                            Try
                                rs232.Close()
                            Catch ex As Exception
                            End Try

                            Try
                                rs232.Dispose()
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If

                ' Drains all bytes available now, one at a time, through ProcessByte. A read
                ' exception only ends the draining for this pass; it does not restart the port.
                If rs232.IsOpen AndAlso rs232.BytesToRead > 0 Then

                    Do
                        Try
                            SerialReadError = False
                            BytesRead = rs232.ReadByte()
                        Catch ex As Exception
                            SerialReadError = True
                        End Try

                        If SerialReadError Then
                            Exit Do
                        End If

                        ProcessByte(Convert.ToByte(BytesRead))
                    Loop While rs232.BytesToRead > 0
                End If

                ' At most one queued item is written per pass, and only while GotSOF is false.
                ' GotAck, GotNak and GotByte are cleared just before the write, so later values of
                ' those flags follow this transmission.
                If TransmitQ.Count > 0 And Not GotSOF Then
                    Try
                        If TransmitQ.TryDequeue(tsm) Then
                            If gDebugLog Then LogDebugComm(HIDNID() & " S > " & Debug_Frame(tsm.buf))
                            GotAck = False
                            GotNak = False
                            GotByte = False


                            ' Writes the first tsm.count bytes of the buffer. If the dequeue or
                            ' write throws, the error is logged and the port is reopened through
                            ' Restart.
                            rs232.Write(tsm.buf, 0, tsm.count)
                        End If
                    Catch ex As Exception
                        Util.LogError(gFriendlyName & ": Exception transmitting from port " & gCOMPort & ": " & ex.Message)
                        GoTo Restart
                    End Try

                Else
                    ' The 20 ms sleep happens only when nothing was transmitted and no bytes are
                    ' waiting, so busy passes do not pause.
                    If rs232.BytesToRead = 0 Then
                        Threading.Thread.Sleep(20)
                    End If
                End If

            Loop

        Catch ex As Threading.ThreadAbortException
            ' A thread abort ends the thread without closing the port.
            Exit Sub

        Catch ex As ObjectDisposedException

            ' A closed safe handle is handled like a lost port: unless the plugin is shutting
            ' down, the status is set and the thread reopens the port. Any other
            ' ObjectDisposedException ends the thread.
            If ex.Message.Contains("Safe handle has been closed") Then
                If MyHSPI.bShutDown Then
                    Exit Sub
                End If
                Util.LogWarning(gFriendlyName & ": Exception(3) with COM port (" & gCOMPort & "): " & ex.Message)
                Util.LogDebug("=========================================================================================================")
                Util.LogDebug("=========================================================================================================")
                Util.LogDebug("Serial Receive (3) Reading COM port: " & ex.Message)
                Util.LogDebug("=========================================================================================================")
                Util.LogDebug("=========================================================================================================")
                PortInitStatus = "COM Error" 'sets up the polling, waiting for the port to be found back again - assumes USB types.
                GoTo Restart
            Else
                Exit Sub
            End If

        Catch ex As InvalidOperationException
            Util.LogWarning(gFriendlyName & ": Exception(2) with COM port (" & gCOMPort & "): " & ex.Message)
            Util.LogDebug("=========================================================================================================")
            Util.LogDebug("=========================================================================================================")
            Util.LogDebug("Serial Receive (2) Reading COM port: " & ex.Message)
            Util.LogDebug("=========================================================================================================")
            Util.LogDebug("=========================================================================================================")
            PortInitStatus = "Error reading COM Port" 'sets up the polling, waiting for the port to be found back again - assumes USB types.
            ' This path falls through to the GoTo Restart below, and PortWentAway stops InitProc
            ' from being queued again after the reopen.
            PortWentAway = True

        Catch ex As Exception
            Util.LogWarning(gFriendlyName & ": Exception(1) with COM port (" & gCOMPort & "): " & ex.Message)
            Util.LogDebug("=========================================================================================================")
            Util.LogDebug("=========================================================================================================")
            Util.LogDebug("Serial Receive (1) Reading COM port: " & ex.Message)
            Util.LogDebug("=========================================================================================================")
            Util.LogDebug("=========================================================================================================")
            ' This path also reopens the port, and because PortWentAway stays false, InitProc is
            ' queued again once the port is open.
            PortInitStatus = "Error with COM Port" 'sets up the polling, waiting for the port to be found back again - assumes USB types.
        End Try

        ' Only the InvalidOperationException and general-exception branches reach this line, and
        ' both reopen the port.
        GoTo Restart

    End Sub

    ''' <summary>
    ''' Prepares, only when needed, the worker thread (replacing it if it has died), the wake event
    ''' and the synchronized queue. It then queues the frame and signals the worker, so the caller
    ''' does no frame parsing. A Nothing frame is dropped after this setup.
    ''' </summary>
    Private Sub ProcessFrame(ByVal frame() As Byte) 'Slow down the amount of processing that has to be done by receiving serial thread.

        Dim GetProcessFrameThread As Boolean = False

        Try

            If ProcessFrame_Thread Is Nothing Then

                GetProcessFrameThread = True


            Else

                If ProcessFrame_Thread.IsAlive = False Then

                    GetProcessFrameThread = True


                End If

            End If

            If GetProcessFrameThread Then

                ' The counters restart each time a new worker is created, so they only count
                ' frames handled by the current worker.
                Frame_Request_Count = 0
                Frame_Response_Count = 0

                ProcessFrame_Thread = New Threading.Thread(AddressOf ProcessFrame_Proc)
                ' IIf returns Object, so ToString is needed. An empty gFriendlyName gives the name
                ' "ZWave_Frame_Thread_Main".
                ProcessFrame_Thread.Name = "ZWave_Frame_Thread_" & IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString
                ProcessFrame_Thread.Start()

            End If

            If AREV_ProcessFrame Is Nothing Then
                AREV_ProcessFrame = New Threading.AutoResetEvent(False)
            End If

            'Load up the frames into a local queue to avoid processing the frames here

            If FramesQ Is Nothing Then
                ' FramesQReal is the plain queue behind FramesQ; both threads use only the
                ' Synchronized wrapper. The creation is keyed on FramesQ being Nothing.
                FramesQReal = New Queue
                FramesQ = Queue.Synchronized(FramesQReal)
            End If


            If frame Is Nothing Then
                If gDebugLog Then LogDebug(gFriendlyName & ": Frame passed to ProcessFrame is NOTHING")
                Exit Sub
            End If

            Try
                If gDebugLog Then LogDebug(gFriendlyName & ": FRAME BEING PLACED IN FramesQ!")
                ' An enqueue failure is only logged. The event is still set below, and the worker
                ' then finds nothing new.
                FramesQ.Enqueue(frame)
            Catch ex As Exception
                If gDebugLog Then LogDebug(gFriendlyName & ": Exception Enqueuing frame in the FramesQ: " & ex.Message)
            End Try


            ' Wakes the worker at once instead of leaving the frame until its 200 ms wait runs
            ' out.
            AREV_ProcessFrame.Set()

            ExecThreadProc_Start_Check()

        Catch ex As Exception
            If gDebugLog Then LogDebug("Exception in ProcessFrame: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Worker loop. It registers the thread with ManagedThreadAdd, then takes frames from FramesQ
    ''' one at a time. Byte 1 selects the path: 1 goes to ProcessFrame_Response, 0 goes to
    ''' ProcessFrame_Request, and other values are logged. Exceptions from the handlers are
    ''' swallowed, so one bad frame does not stop the loop.
    ''' </summary>
    Private Sub ProcessFrame_Proc()

        ManagedThreadAdd(ProcessFrame_Thread)
        Dim frame_copy() As Byte

        Try

            Do

                If FramesQ.Count >= 1 Then

                    frame_copy = FramesQ.Dequeue

                    If frame_copy Is Nothing Then Continue Do
                    ' A one-byte frame passes this check but fails at frame_copy(1); the Try below
                    ' catches that and only logs it.
                    If frame_copy.Length < 1 Then Continue Do

                    Try

                        ' Byte 0 is not examined here. A frame with byte 1 = 1 counts as a
                        ' response, and one with byte 1 = 0 counts as a request.
                        Select Case frame_copy(1)

                            Case 1

                                If gDebugLog Then LogDebug(gFriendlyName & ": PROCESSING - RESPONSE - Frame")

                                Frame_Response_Count += 1

                                Try
                                    ProcessFrame_Response(frame_copy)
                                Catch ex As Exception

                                End Try

                            Case 0


                                If gDebugLog Then LogDebug(gFriendlyName & ": PROCESSING - REQUEST - Frame")

                                Frame_Request_Count += 1

                                Try
                                    ProcessFrame_Request(frame_copy)
                                Catch ex As Exception

                                End Try


                            Case Else
                                If gDebugLog Then LogDebug(gFriendlyName & ": UNKNOWN FRAME TYPE RECEIVED: " & Debug_Frame(frame_copy))
                        End Select

                    Catch ex As Exception
                        If gDebugLog Then LogDebug(gFriendlyName & ": ProcessFrame_Proc: EXCEPTION!=" & ex.Message)
                    End Try

                End If

                ' While frames are still queued the loop skips the wait. When the queue is empty
                ' it waits up to 200 ms or until ProcessFrame signals.
                If FramesQ.Count > 0 Then Continue Do

                AREV_ProcessFrame.WaitOne(200, True)

            Loop
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            If gDebugLog Then LogDebug(gFriendlyName & ": ProcessFrame_Proc Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches a response frame by the function ID in byte 2, calling each handler with
    ''' RR.Response. Frames shorter than 3 bytes are ignored. For example, byte 2 equal to
    ''' FUNC.ZW_GET_ROUTING_INFO goes to RR_ZW_GET_ROUTING_INFO.
    ''' </summary>
    Private Sub ProcessFrame_Response(ByVal frame() As Byte)

        If frame Is Nothing Then Exit Sub
        If frame.Length < 3 Then Exit Sub

        If gDebugLog Then LogDebug("Process response frame")

        Select Case frame(2)

            Case FUNC.ZW_GET_VERSION   '21
                RR_ZW_GET_VERSION(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_STORE_NODEINFO  '131
                RR_ZW_STORE_NODEINFO(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_ARE_NODES_NEIGHBORS  '188
                RR_ZW_ARE_NODES_NEIGHBORS(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_IS_FAILED_NODE_ID '98  '0x62
                RR_ZW_IS_FAILED_NODE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_IsNodeWithinDirectRange '93   '(0x5D)
                RR_ZW_IS_NODE_WITHIN_DIRECT_RANGE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_NEIGHBOR_COUNT  '187     '(BB)
                RR_ZW_GET_NEIGHBOR_COUNT(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_ASSIGN_RETURN_ROUTE  '70
                RR_ZW_ASSIGN_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE  '81
                RR_ZW_ASSIGN_SUC_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_SUC_NODE_ID ' 86 '(0x56)
                RR_ZW_GET_SUC_NODE_ID(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_LAST_WORKING_ROUTE  '146
                RR_ZW_GET_LAST_WORKING_ROUTE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_SET_LAST_WORKING_ROUTE  '147
                RR_ZW_SET_LAST_WORKING_ROUTE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_DELETE_RETURN_ROUTE '71  '(0x47),
                RR_ZW_DELETE_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_DELETE_SUC_RETURN_ROUTE '85  '(0x55),
                RR_ZW_DELETE_SUC_RETURN_ROUTE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.SERIAL_API_GET_CAPABILITIES  '7  (07)
                RR_SERIAL_API_GET_CAPABILITIES(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_CONTROLLER_CAPABILITIES '5   (0x05)
                RR_ZW_GET_CONTROLLER_CAPABILITIES(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_RF_POWER_LEVEL_SET '23  (0x17)
                RR_ZW_RF_POWER_LEVEL_SET(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_RFRegion_SET '11
                RR_ZW_RFRegion_SET(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_RF_POWER_LEVEL_GET '186 (0xBA)
                RR_ZW_RF_POWER_LEVEL_GET(ZW_ControllerConst.RR.Response, frame)

                '====================================================================================================================
                'Control Frames
                '====================================================================================================================

            Case FUNC.ZW_REMOVE_FAILED_NODE_ID '97
                ' Remove-failed-node and replace-failed-node share one handler; the Boolean
                ' argument is True only for the replace case.
                RR_ZW_REMOVE_FAILED_NODE_ID(ZW_ControllerConst.RR.Response, frame, False)

            Case FUNC.ZW_REPLACE_FAILED_NODE '99
                RR_ZW_REMOVE_FAILED_NODE_ID(ZW_ControllerConst.RR.Response, frame, True)

            Case FUNC.ZW_REMOVE_NODE_FROM_NETWORK '75  (0x4B)

                RR_ZW_REMOVE_NODE_FROM_NETWORK(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_SET_LEARN_MODE '80
                RR_ZW_SET_LEARN_MODE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_SEND_SUC_ID '87
                RR_ZW_SendSUCID(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_SET_SUC_NODE_ID '84
                RR_ZW_SET_SUC_NODEID(ZW_ControllerConst.RR.Response, frame)


                '====================================================================================================================
                'Send data
                '====================================================================================================================

            Case FUNC.ZW_SEND_DATA '19
                ' All send-data variants share RR_ZW_SEND_DATA, with SDMetaMulti naming the
                ' variant. The multi-bridge case passes SendData_Multi, the same value as plain
                ' multi.
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData)

            Case FUNC.ZW_SEND_DATA_BRIDGE '169 //FUNC_ID_ZW_SEND_DATA_BRIDGE
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData_Bridge)

            Case FUNC.ZW_SEND_DATA_META '24

                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData_Meta)

            Case FUNC.ZW_SEND_DATA_MULTI '20
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData_Multi)

            Case FUNC.ZW_SEND_DATA_MULTI_BRIDGE '171
                RR_ZW_SEND_DATA(ZW_ControllerConst.RR.Response, frame, ZW_ControllerConst.SDMetaMulti.SendData_Multi)

            Case FUNC.ZW_SEND_TEST_FRAME '190
                RR_ZW_SEND_TEST_FRAME(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_SEND_NODE_INFORMATION '18
                RR_ZW_SEND_NODE_INFORMATION(ZW_ControllerConst.RR.Response, frame)

                '====================================================================================================================

            Case FUNC.SERIAL_API_GET_INIT_DATA '2
                RR_SERIAL_API_GET_INIT_DATA(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_RANDOM '28    (0x1C)
                RR_ZW_GET_RANDOM(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_NODE_PROTOCOL_INFO '65 (0x41),
                RR_ZW_GET_NODE_PROTOCOL_INFO(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_REQUEST_NETWORK_UPDATE   '83
                RR_ZW_REQUEST_NETWORK_UPDATE(ZW_ControllerConst.RR.Response, frame)

                '====================================================================================================================

            Case FUNC.ZW_REQUEST_NODE_INFO '96  (0x60)
                RR_ZW_REQUEST_NODE_INFO(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.SERIAL_API_APPL_NODE_INFORMATION '3  (0x03)
                RR_SERIAL_API_APPL_NODE_INFORMATION(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.MEMORY_GET_ID '32
                RR_MEMORY_GET_ID(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET '37
                RR_SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.NVR_GET_VALUE  '40
                RR_NVR_GET_VALUE(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.ZW_GET_ROUTING_INFO '128
                RR_ZW_GET_ROUTING_INFO(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.MEMORY_GET_BUFFER 'FUNC_ID_MEMORY_GET_BUFFER          0x23,
                RR_MEMORY_GET_BUFFER(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.MEMORY_PUT_BUFFER 'FUNC_ID_MEMORY_PUT_BUFFER          0x24,
                RR_MEMORY_PUT_BUFFER(ZW_ControllerConst.RR.Response, frame)

            Case FUNC.NVRAM_BACKUP_RESTORE_BUFFER '46
                RR_NVRAM_BACKUP_RESTORE_BUFFER(ZW_ControllerConst.RR.Response, frame)

            Case Else
                ' Unknown function IDs are logged whether or not gDebugLog is on.
                LogDebug("ProcessFrame_RESPONSE ---UNKNOWN--- Type: " & vblib.Hex(frame(2)) & ", Frame=" & Debug_Frame(frame))

        End Select

    End Sub

    ''' <summary>
    ''' Returns True when some entry is registered under ResponseKey(FuncID, SendID), whether or not
    ''' that entry has been completed.
    ''' </summary>
    Private Function CheckResponse(ByVal FuncID As FUNC, ByVal SendID As Byte) As Boolean

        If Response(ResponseKey(FuncID, SendID)) Is Nothing Then
            CheckResponse = False
        Else
            CheckResponse = True
        End If


    End Function

    ''' <summary>
    ''' Handles a frame only if a caller has registered an entry under (ZW_GET_ROUTING_INFO, 0);
    ''' otherwise the frame is dropped with a debug note. Request frames are only logged. A response
    ''' fills the entry's Frame, StatusBytes, Received and Complete.
    ''' </summary>
    Private Sub RR_ZW_GET_ROUTING_INFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

        Try


            If Response(ResponseKey(FUNC.ZW_GET_ROUTING_INFO, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": GET_ROUTING_INFO " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            If RR = ZW_ControllerConst.RR.Request Then

                If gDebugLog Then LogDebug(gFriendlyName & ": REQUEST: GET_ROUTING_INFO, Frame=" & Debug_Frame(Frame))

            ElseIf RR = ZW_ControllerConst.RR.Response Then

                If gDebugLog Then LogDebug(gFriendlyName & ": RESPONSE: GET_ROUTING_INFO, Frame=" & Debug_Frame(Frame))

                Dim RFO As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_GET_ROUTING_INFO, 0))

                If RFO IsNot Nothing Then
                    With RFO

                        ' An entry whose FuncID is not ZW_GET_ROUTING_INFO is left untouched.
                        If Not .FuncID = FUNC.ZW_GET_ROUTING_INFO Then
                            Exit Sub
                        End If

                        .Received = True
                        .Frame = Frame

                        ' Length > 31 guarantees that indices 3 through 31 exist, since 3 + 29 =
                        ' 32. A 32-byte frame therefore copies bytes 3–31; a shorter frame leaves
                        ' StatusBytes as it was but is still marked Complete.
                        If Frame.Length > 31 Then
                            ReDim .StatusBytes(28)
                            Array.Copy(Frame, 3, .StatusBytes, 0, 29)
                        End If

                        ' Complete is assigned after Received, Frame and StatusBytes.
                        .Complete = True

                        Response(ResponseKey(FUNC.ZW_GET_ROUTING_INFO, 0)) = RFO

                    End With
                End If

            End If

        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing GET_ROUTING_INFO/" & RR.ToString & "=" & ex.Message)

            Exit Sub
        End Try

    End Sub

    '================================================================================================================
    Private Sub RR_MEMORY_GET_ID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

        '---------------------------------------------------------------------------------
        ' DOC: SDS10139-3-SerialAPI_ZW_Host

        ' For this function, the RR = 1 version is the response to the function.
        '===============================================================================================================

        Try
            ' Processes the reply only when an entry is registered under (MEMORY_GET_ID, 0). The
            ' response gives the controller's home ID from bytes 3–6 and its node ID from byte 7,
            ' and these decide whether Root is rebuilt.
            If Response(ResponseKey(FUNC.MEMORY_GET_ID, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": MEMORY_GET_ID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If

            If RR = ZW_ControllerConst.RR.Request Then

                If gDebugLog Then LogDebug(gFriendlyName & ": REQUEST: MEMORY_GET_ID, Frame=" & Debug_Frame(Frame))

            ElseIf RR = ZW_ControllerConst.RR.Response Then

                If gDebugLog Then LogDebug(gFriendlyName & ": RESPONSE: MEMORY_GET_ID, Frame=" & Debug_Frame(Frame))

                Dim RFO As Response_Frame_Object = Response(ResponseKey(FUNC.MEMORY_GET_ID, 0))

                If RFO IsNot Nothing Then
                    With RFO

                        .Frame = Frame

                        Try

                            ' Bytes 3–6 fill the home ID array in order and byte 7 is the node ID.
                            ' A frame shorter than 8 bytes throws here and goes to the Error_Abort
                            ' path.
                            mvarCTRL_HomeID(0) = Frame(3)
                            mvarCTRL_HomeID(1) = Frame(4)
                            mvarCTRL_HomeID(2) = Frame(5)
                            mvarCTRL_HomeID(3) = Frame(6)

                            mvarCTRL_Node = Frame(7)

                            Util.LogDebug("  ")
                            Util.LogDebug("FUNC_ID_MEMORY_GET_ID Response received: NodeID=" & mvarCTRL_Node.ToString & ", HomeID=" & HomeIDRawToString(mvarCTRL_HomeID))
                            Util.LogDebug("  ")

                            'Now that we have the HomeID and NodeID, set the new root object

                            If Root Is Nothing Then
                                Root = New clsZWaveRoot_3dot0(mvarCTRL_Node, mvarCTRL_HomeID)
                                RootSet = True
                            Else
                                ' Root is replaced only when the node ID or home ID differs, so a
                                ' repeated identical response keeps the existing Root. RootSet is
                                ' set True whenever Root is created or replaced.
                                If Root.NodeID <> mvarCTRL_Node Or Root.HomeID <> CTRL_HomeID Then
                                    Root = New clsZWaveRoot_3dot0(mvarCTRL_Node, mvarCTRL_HomeID)
                                    RootSet = True
                                End If
                            End If


                        Catch Ex As Exception
                            ' On a parse failure the entry is flagged Error_Abort and Received and
                            ' Complete stay False, which is how a waiter can tell failure from
                            ' success.
                            .Error_Abort = True
                            Exit Sub
                        End Try

                        ' Received and Complete are set only after the IDs and Root are updated.
                        .Received = True
                        .Complete = True


                        Response(ResponseKey(FUNC.MEMORY_GET_ID, 0)) = RFO


                    End With
                End If

            End If

        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing MEMORY_GET_ID/" & RR.ToString & "=" & ex.Message)

            Exit Sub
        End Try

    End Sub


#End Region


End Class
End Namespace
