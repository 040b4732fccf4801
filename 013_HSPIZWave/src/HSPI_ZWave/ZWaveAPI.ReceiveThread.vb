Imports System.Threading

Namespace HSPI_ZWave
Partial Class ZWaveAPI









#Region "Key Generation and Storage"
    Private Function GetSavedKey(ByVal sKey As String) As Byte()
        Dim sAESKey As String

        Dim NewKey(15) As Byte

        ' Get an AES key from the ini file
        sAESKey = GetINISetting("Z-Wave", "Keys2" & sKey, "NOTHING")

        sAESKey = CryptoAPI.DecryptData(sAESKey, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")

        ' A missing entry, a null decrypt result, blank text or "NOTHING" in any case all lead to
        ' a new key being generated and saved.
        If sAESKey Is Nothing Then sAESKey = "NOTHING"
        If String.IsNullOrEmpty(sAESKey.Trim) Then sAESKey = "NOTHING"
        If sAESKey.Trim.ToUpper = "NOTHING" Then
            Dim Buf1(7) As Byte, Buf2(7) As Byte
            ' No previous AES key was found... So Generate one
            PRNGOutput(Buf1)

            PRNGOutput(Buf2)

            ' Bytes 0-7 come from Buf1 and bytes 8-15 from Buf2, giving a 16-byte key.
            For i = 0 To 15
                If i > 7 Then
                    NewKey(i) = Buf2(i - 8)
                Else
                    NewKey(i) = Buf1(i)
                End If
            Next i

            ' Save the new key to the ini file
            sAESKey = ""

            ' The key is saved under "Keys2" plus sKey, so later calls with the same sKey return
            ' this key and do not create another.
            SaveKeys2(NewKey, sKey)
            Return NewKey
        Else
            Return ExtractSavedNetworkKey(sAESKey)
        End If

    End Function
#End Region

    Friend Sub ZW_SecuritySendNonceReport(ByVal NodeID As Byte, ByVal Nonce As Byte())
        Dim Resp() As Byte = Nothing
        Try
            Dim frame() As Byte = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceReportFrame(Nonce)
            MASTER_Send_Data_Security(NodeID, frame, False)

        Catch ex As Exception
            ' Failures are logged and not rethrown, so the caller carries on without the nonce
            ' report.
            LogError("Exception in Z-Wave Security Nonce Thread: " & ex.Message)
        End Try
    End Sub

    Private Sub Reset()
        rcount = 0
        GotCount = False
        GotSOF = False
        If Not FrameBuffer Is Nothing Then FrameBuffer.Clear()
    End Sub

    Private Sub SendACK()

        Dim Frame(0) As Byte
        Frame(0) = &H6

        If gDebugLog Then
            Try
                LogDebugComm(HIDNID() & " S > " & "06 (ACK)")
            Catch
            End Try
        End If

        Try
            Select Case gInterface.ZType
                Case ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
                    ' Write errors are swallowed so the receive path keeps running. Interface
                    ' types other than these two send nothing.
                    zstream.Write(Frame, 0, 1)
                    zstream.Flush()
                Case ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL
                    rs232.Write(Frame, 0, 1)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>Returns the Z-Wave Home ID and node number</summary>
    ''' <returns>String</returns>
    ''' <remarks>Used in logging for easy human readability.</remarks>
    Friend Function HIDNID() As String
        Try
            ' The node is padded to three digits, e.g. node 5 gives "005".
            Return CTRL_HomeID & "-" & CTRL_Node.ToString("000") & ": "
        Catch ex As Exception
            Return "********-000: "
        End Try
    End Function

    Private Sub ProcessByte(ByVal b As Byte)
        Try
            GotByte = True
            If ReceiveTimeout Is Nothing Then
                ReceiveTimeout = New Stopwatch
                ReceiveTimeout.Start()
            End If

            ' A started frame that has not completed within 1500 ms of its SOF is dropped.
            ' ReceiveTimeout is reset only on SOF and here, so it measures time since the last
            ' SOF. The current byte is then read again below as a possible ACK, NAK or SOF. The
            ' partial FrameBuffer is cleared by Reset on the next SOF.
            If GotSOF And ReceiveTimeout.ElapsedMilliseconds > 1499 Then
                If gDebugLog Then LogDebug("Z-Wave Frame Alignment Error Detected - Realignment in progress.")
                GotSOF = False
                GotCount = False
                ReceiveTimeout.Reset()
            End If

            ' Frame layout: SOF, then a length byte, then that many more bytes. The SOF is never
            ' stored, so FrameBuffer(0) is the length and FrameBuffer(1) is the type. For example,
            ' a length of 3 means three more bytes, and the completed array is 4 bytes long.
            If GotSOF And GotCount Then
                rcount -= 1
                FrameBuffer.Add(b)

                If rcount <= 0 Then
                    ' The ACK goes out before ProcessFrame, so a slow or failing handler does not
                    ' delay the acknowledgement.
                    SendACK() ' Acknowledge the good retrieved frame
                    ' A copy is taken because FrameBuffer is cleared and reused for the next frame
                    ' before logging reads Frame(1).
                    Dim Frame() As Byte = FrameBuffer.ToArray
                    FrameBuffer.Clear()

                    ProcessFrame(Frame)

                    If gDebugLog Then
                        Try
                            If Frame(1) = 0 Then
                                LogDebugComm(HIDNID() & "RQ < " & Debug_Frame(Frame))
                            ElseIf Frame(1) = 1 Then
                                LogDebugComm(HIDNID() & "RS < " & Debug_Frame(Frame))
                            Else
                                LogDebugComm(HIDNID() & "R! < " & Debug_Frame(Frame))
                            End If
                        Catch
                        End Try
                    End If

                    GotSOF = False
                    GotCount = False
                End If
            Else

                If GotSOF And Not GotCount Then
                    ' The length byte sets how many bytes remain. It is also kept as element 0 of
                    ' the frame.
                    rcount = b
                    FrameBuffer.Add(b)
                    GotCount = True
                Else
                    Select Case b
                        Case 6
                            GotAck = True
                            GotNak = False
                        Case 1  'SOF
                            Reset()
                            GotSOF = True
                            ReceiveTimeout.Restart()
                        ' 21 is NAK and 24 is CAN. Either one abandons any frame in progress.
                        Case 21, 24 ''see if nak or can (cancel)
                            GotNak = True
                            GotSOF = False
                            If gDebugLog Then LogDebug(">>>>>>>>>>> Got NAK or CAN <<<<<<<<<<<<")
                        Case Else
                            If gDebugLog Then LogDebug(">>>>>>>>>>> Byte Received is 0x" & Hex(b).PadLeft(2, "0"c) & " <<<<<<<<<<<<")
                    End Select
                End If

            End If
        Catch ex As Exception
            LogError("ProcessByte Exception: " & ex.Message)
            ' After any exception the partial frame is discarded, so the next SOF starts clean.
            Reset()
        End Try
    End Sub

    ''' <summary>The thread that handles receives of data from the Z-Wave API</summary>
    Private Sub RThreadProc()
        'Note: This thread is essentially launched in an infinite loop.

        'Assign Managed ID for thread use on thread name for debugging purposes
        Util.ManagedThreadAdd(RThread)

        'Make sure we have an initialized timer
        If ReceiveTimeout Is Nothing Then
            ReceiveTimeout = New Stopwatch
            ReceiveTimeout.Start()
        End If

        ' If the thread is restarted while a frame was half received for over 1500 ms, that
        ' partial frame is dropped before reading resumes.
        If ReceiveTimeout.ElapsedMilliseconds > 1499L Then
            'We've timed out!
            If GotSOF Then
                'Timed out and still waiting for something.  Reset in case we're in an out of sync state.
                If gDebugLog Then LogDebug("Z-Wave Frame Receive Timeout Error Detected - Resetting for SOF.")
                Reset()
            End If
            ReceiveTimeout.Reset()
        End If

        ExecThreadProc_Start_Check()

        Select Case gInterface.ZType
            Case ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
                RThreadProc_Ethernet()
            Case ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL
                RThreadProc_Serial()
            Case Else
                ' With no valid interface type the method returns, so the thread ends at once.
                LogError(gFriendlyName & ": Error starting Z-Wave communication receive thread - no thread was launched due to a missing/invalid interface communications type.")
        End Select
    End Sub

    ''' <summary>Ensures that the Z-Wave receive thread is running.  If not; it will start it.</summary>
    Private Sub RThreadCheck(Optional ByVal Silent As Boolean = False)

        'Check to see whether or not the port is intentionally shutdown...
        If PortInitStatus = "shutdown" Then
            'Do not integrate for now as threads could occasionally terminate during the full shutdown process.
            'Thread termination is caused by Thread.IsAlive if a thread is destroyed and not restarted due to intentional shutting down from a disabled state.
            Exit Sub
        End If

        Dim NeedRestart As Boolean = False

        'First check to make sure we should be running the thread, otherwise bail
        If MyHSPI.bShutDown Then Exit Sub
        ' The shutdown status, a plug-in shutdown or a disabled interface all block a restart.
        ' Only a missing or dead thread is replaced.
        If Disabled Then Exit Sub

        If RThread Is Nothing Then
            NeedRestart = True
        ElseIf Not RThread.IsAlive Then
            NeedRestart = True
        End If

        If NeedRestart Then
            'Likely that the thread crashed, so restart.
            If Not Silent Then
                'Note one instance that re-starting this thread is expected is when re-connecting to downed TCP/IP master
                'so no error log entries are recorded
                LogWarning("------------------------------------------------------------------")
                LogWarning("- Z-Wave Transmit/Receive thread was not running - restarting... -")
                LogWarning("------------------------------------------------------------------")
            End If

            ' This flag must be cleared before Start, or the new thread would see the old exit
            ' request and stop right away.
            ExitReceiveThread = False
            RThread = New Thread(AddressOf RThreadProc)
            RThread.Name = "ZWave_Receive_Thread_" & IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString
            RThread.Start()
        End If

    End Sub

    ''' <summary>Generates a quick DIY frame for a ZW_MEMORY_GET_ID.</summary>
    Private Function Quick_ZW_MEMORY_GET_ID_Frame() As Byte()
        'Function is Node ID Independent as .
        'Also does not need to be part of the ZWaveAPI class,
        'but ideal since it's only used here in the class.

        'The reason why this frame is DIY is due to a slight bit of 
        'circular referencing from the HSPI class by using that approach.

        Dim FrameLen As Byte = 5 ' Not to exceed 255 for other currently released Z-Wave products as this would be a big frame.
        ' The frame holds no SOF byte. The five bytes are length, type, node, function and
        ' checksum.
        Dim Frame(FrameLen - 1) As Byte
        Dim CheckSumFrame(2) As Byte

        Frame(0) = FrameLen
        Frame(1) = 3 'Type = Request 'FUNC_ID_ZW_MEMORY_GET_ID has Zw_type as Request
        CheckSumFrame(0) = 3 'FrameLen
        Frame(2) = 0 'NodeID = 0 'FUNC_ID_ZW_MEMORY_GET_ID has bNodeID = 0
        CheckSumFrame(1) = 0
        Frame(3) = &H20 'FUNC_ID_ZW_MEMORY_GET_ID
        CheckSumFrame(2) = &H20 'FUNC_ID_ZW_MEMORY_GET_ID
        ' The checksum is computed over the three-byte CheckSumFrame.
        Frame(4) = ComputeCheckSum(CheckSumFrame, 0, 3)
        Return Frame
    End Function


    Private Sub RThreadProc_Ethernet()
        'TCP/IP Connectivity to enable Ethernet based communications with Z-Wave

        Dim num As Integer
        Dim bytes(128) As Byte 'Don't let the size exceed 255 for this array
        Dim b(128) As Byte
        Dim lastcon As DateTime = DateTime.MinValue
        Dim AlertInitialReConResult As Boolean = True
        Dim tsCheckDifference As TimeSpan
        Dim MarkedAsConnected As Boolean = True
        Dim RealConnected As Boolean
        Dim lastMegaTrans As transmitq_item = Nothing

        Dim RefreshFirmwareVersion As Stopwatch 'This is an optimization routine for providing more detailed device info in Device Utility

        PortInitStatus = ""
StoppedWorking:
        Do While True
            If Disabled Then Exit Sub
            If ExitReceiveThread Then Exit Sub 'The isn't really required given the main loop... *Was* designed to be fast exit
            ' lastcon keeps the time of the first failed reconnect after the link dropped. It goes
            ' back to MinValue, and the first-failure warning is re-armed, once the port is back.
            If PortWentAway Then
                'Need to make sure that this connection event is synced between RThreadProc_Ethernet and InitProc
                'to try and prevent the PortWentAway and a new transmission event from conflicting with each other
                If lastcon = DateTime.MinValue Then lastcon = DateTime.Now
            Else
                lastcon = DateTime.MinValue
                AlertInitialReConResult = True
            End If

            RealConnected = True

            If ExitReceiveThread Then
                If Not client Is Nothing Then
                    Try
                        client.Client.Disconnect(False)
                    Catch ex As Exception
                    End Try
                End If
            End If

            If Disabled Then Exit Sub
            ' On plug-in shutdown the exit flag is set, so the thread stops here too.
            If MyHSPI.bShutDown Then
                ExitReceiveThread = True
                Exit Do
            End If

            'Check if intentionally shutdown
            Try

                ' Any earlier socket is disconnected before a new TcpClient is built. The
                ' constructor connects synchronously and throws on failure, which goes to the
                ' Catch below.
                If Not client Is Nothing Then
                    Try
                        client.Client.Disconnect(False)
                    Catch ex As Exception

                    End Try
                    client.Close()
                    client = Nothing
                End If

                'Alright give a go at connecting to the socket server...
                client = New System.Net.Sockets.TcpClient(gIPAddress, gEthernetPort)
                If Not client Is Nothing Then
                    If client.Connected Then
                        LogInfo(gFriendlyName & ": Z-Wave Ethernet at IP " & gIPAddress & ", connected to interface ok.")
                        'Successful start of connect 
                        Try
                            client.LingerState.Enabled = True
                            ' Linger enabled with time 0 makes a close reset the connection at
                            ' once, with no lingering wait.
                            client.LingerState.LingerTime = 0
                            ' NoDelay turns off Nagle buffering, so one-byte ACKs and short frames
                            ' go out without delay.
                            client.NoDelay = True
                        Catch ex As Exception

                        End Try
                        zstream = client.GetStream 'The client object for now irrelevant, so don't fret with it.
                        With RThreadProc_ARE
                            .Reset()
                            ' A 250 ms pause before checking for buffered data, to avoid a tight
                            ' reconnect loop.
                            .WaitOne(250, True) 'Taking a short nap, so we don't getting stuck in a digressive loop when formerly connected
                        End With
                    End If
                End If
                If client.Connected Then
                    If AlertInitialReConResult Then
                        ' Only on the first connect after the alert flag is re-armed, data the
                        ' interface held while disconnected is read and thrown away without being
                        ' parsed. Any queued transmits are dropped with it.
                        If (client.Available > 0) Or (zstream.DataAvailable) Then
                            LogInfo(gFriendlyName & ": Processing data buffered by the interface while it was disconnected.")
                            'Transmit Queue would only matter if we were editing the memory, but we need to clear the queue as well
                            If TransmitQ.Count > 0 Then
                                Do Until Not TransmitQ.Count > 0
                                    TransmitQ.TryDequeue(Nothing)
                                Loop
                            End If

                            Dim GotData As Boolean
                            Do
                                num = 0
                                Try
                                    num = zstream.Read(bytes, 0, 128)
                                Catch cex As Exception
                                    LogWarning("Could not read from Z-Wave Ethernet at IP " & gIPAddress & ": " & cex.Message)
                                    LogDebug("Ethernet Receive thread (Z-Wave) error-3: " & cex.Message)
                                End Try
                                GotData = ((client.Connected) AndAlso ((client.Available > 0) Or (zstream.DataAvailable)))
                            Loop Until Not GotData
                        End If
                    End If
                End If

            Catch ex As Exception
                LogWarning(gFriendlyName & ": Cannot connect to Z-Wave Ethernet at IP " & gIPAddress & " port: " & gEthernetPort.ToString & ", Ex=" & ex.Message)
                LogDebug("Ethernet Receive thread (Z-Wave) error-1: " & ex.Message)
                Thread.Sleep(10000)

                PortInitStatus = "Failed to connect to interface at " & gIPAddress

                If PortWentAway Then
                    RealConnected = False
                Else
                    ' If the link had never gone away, a failed connect ends the thread, leaving a
                    ' restart to RThreadCheck. After a drop, the loop keeps retrying about every
                    ' 11 seconds.
                    Exit Do
                End If
            End Try

            If Not RealConnected Then
                tsCheckDifference = DateTime.Now.Subtract(lastcon)
                ' The first failure is always logged. After that a warning repeats only when the
                ' elapsed Minutes part is a multiple of 10 and the Seconds part is exactly 0.
                If AlertInitialReConResult Or ((tsCheckDifference.Minutes Mod 10 = 0) AndAlso (tsCheckDifference.Seconds = 0)) Then
                    AlertInitialReConResult = False
                    LogWarning(gFriendlyName & ": The Ethernet interface at (" & gIPAddress & " port: " & gEthernetPort.ToString & ") was not successfully connected.  Will keep attempting to connect...")
                End If

                'It might be a good idea to maximize the Thread.Sleep time to discourage excessive CPU burn if the socketserver was not 
                'programmed nicely.  Ideally the Thread.Sleep time would be set to at least 3 seconds to allow values up to as high 
                'a comfortable value to be 10 seconds, but that's a scenario where the TCP/IP / Ethernet connect isn't normal
                With RThreadProc_ARE
                    .Reset()
                    .WaitOne(1000, True)
                End With
                Continue Do
            Else
                'So we have something connected, but is it really the Z-Wave?
                PortInitStatus = "ok" 'Do NOT change this is it has it's usefulness laid out in the ZWave Port Initialization process.
                ZWaveAPIThread_Start_Check() 'Is the Send and Assembler Thread Running?
                'This part's added to trigger port init inbound for Ethernet
                Threading.ThreadPool.QueueUserWorkItem(AddressOf InitProc, Me)
            End If


            Dim InstablePortCheck As Boolean

            'Extra loading of AudibleTraceRouteTimer to AudibleTRZW as a local
            'variable to spare the clunky and ugly private variable of a
            'rarely used timer in a good portion of the threaded receive event.
            Dim AudibleTR As Stopwatch

            AudibleTR = New Stopwatch

            AudibleTR.Start() 'Needed so the start of the stopwatch is after the init process is started
            'Enter Ethernet Receive Thread Infinite Loop
            Try
                Do Until (False)
                    ' No client, a closed socket or a status other than "ok" all jump back to the
                    ' outer loop, which reconnects after a 5-second wait.
                    InstablePortCheck = client Is Nothing
                    If Not InstablePortCheck Then InstablePortCheck = Not client.Connected 'Connected represents the Z-Wave end of the socket server
                    If Not InstablePortCheck Then InstablePortCheck = (PortInitStatus <> "ok")

                    If InstablePortCheck Then
                        'This is an uncured disconnected instance
                        LogWarning("Trying to re-connect to Ethernet interface at IP " & gIPAddress & "...")
                        Thread.Sleep(5000)
                        AudibleTR.Restart()
                        GoTo StoppedWorking
                    End If

                    num = 0

                    ' Read is called only when bytes are waiting, so it never blocks the loop that
                    ' also sends.
                    If client.Available > 0 Then
                        Try
                            num = zstream.Read(bytes, 0, 128)

                        Catch cex As Exception
                            LogWarning("Could not read from Z-Wave Ethernet at IP " & gIPAddress & ": " & cex.Message)
                            LogDebug("Ethernet Receive thread (Z-Wave) error-3: " & cex.Message)
                        End Try

                        If num <> 0 Then
                            For n = 0 To num - 1
                                ProcessByte(bytes(n))
                            Next
                        End If
                        AudibleTR.Restart() 'Restart the audible heartbeat property until the next heartbeat occurance
                    End If

                    ' Sends wait while an inbound frame is being received, so a write is not mixed
                    ' into an unfinished read.
                    If (TransmitQ.Count > 0) And (Not GotSOF) Then
                        'Process next item in transmit queue
                        Try
                            Dim TransCount As Integer = 0
                            If TransmitQ.TryDequeue(lastMegaTrans) Then
                                If gDebugLog Then LogDebugComm(HIDNID() & " S > " & Debug_Frame(lastMegaTrans.buf))
                                ' The flags are cleared before the write, so they reflect only the
                                ' reply to this frame.
                                GotAck = False
                                GotNak = False
                                GotByte = False
                                zstream.Write(lastMegaTrans.buf, 0, lastMegaTrans.count)
                                zstream.Flush()
                            End If
                        Catch ex As Exception
                            PortInitStatus = "Error sending to Ethernet"
                            LogError(gFriendlyName & ": Exception transmitting to IP " & gIPAddress & ": " & ex.Message)

                            'FIFO clear to buffered instructions (not a mirror - had tested it, unless a CRC/Parity error happens or it's certain it will drop the FIFO buffer, avoiding re-writes is ideal)
                            If TransmitQ.Count > 0 Then
                                Do Until Not TransmitQ.Count > 0
                                    TransmitQ.TryDequeue(Nothing)
                                Loop
                            End If

                            ' After a write failure all queued frames are discarded, since they
                            ' were meant for the dead connection, and the socket is rebuilt.
                            PortWentAway = True
                            GoTo StoppedWorking
                        End Try
                        AudibleTR.Restart()
                    Else
                        If num <> 0 Then
                            'Something Received, why idle?  Keep Reading.
                        Else
                            ' This 10 ms sleep happens only when nothing was read or sent, which
                            ' keeps CPU use low when idle.
                            Thread.Sleep(10) 'To help keep the thread CPU usage light

                            'Request the Firmware Version from the Z-Wave API
                            If AudibleTR.ElapsedMilliseconds >= 30000 Then 'This ideally triggers after 30 seconds of no inbound activity
                                AudibleTR.Restart()
                                FUNC_ID_ZW_GET_VERSION(False)
                            End If
                        End If
                    End If

                    If ExitReceiveThread Or Disabled Then
                        If Not client Is Nothing Then
                            Try
                                client.Client.Disconnect(False)
                            Catch ex As Exception

                            End Try
                            client.Close()
                            client = Nothing
                        End If
                        ' "shutdown" stops RThreadCheck from restarting this thread.
                        PortInitStatus = "shutdown"
                        LogInfo(gFriendlyName & ": Exiting Ethernet Communications Thread")
                        Exit Do
                    End If

                Loop
            Catch ex As ThreadAbortException
                'Nothing needed, just exit the thread
            Catch ex As Exception
                PortInitStatus = "Error in Ethernet recieve"
                LogDebug("Ethernet Receive thread (Z-Wave) error-4: " & ex.Message)
                ' Any other receive error is treated as a lost link, and the outer loop
                ' reconnects.
                PortWentAway = True
                Continue Do
            End Try
            ' This point is reached only after the inner loop exits on purpose, which ends the
            ' thread.
            Exit Do
        Loop
    End Sub

End Class
End Namespace
