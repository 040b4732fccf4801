' Handles frames from a Z-Wave controller's serial API and builds a few outgoing requests. Every
' frame is matched to a pending Response_Frame_Object held in the shared Response table, keyed by
' function ID plus a send or node ID. Incoming request frames are routed by function ID to RR_
' handlers. The handlers shown copy data from the frame into controller fields such as
' CTRL_ZWLibrary, CTRL_MFG, m_ControllerCaps and ControllerSupports, then set Received, Complete
' or Error_Abort on the pending entry. A handler drops any frame whose key has no registered
' entry, so the sender must register the entry before the controller can reply.
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Xml.Application
Imports HomeSeerAPI
Imports HSPI_ZWave.ZW_ControllerConst

Imports HSPI_ZWave.ZWave_Utils
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports System.Reflection
Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI
#Region "Received Data Processing"

    ' Data Collected by the Plugin

    ' Needs to be remembered

    Private Sub RR_ZW_CONTROLLER_CHANGE(ByVal RR As RR, ByVal Frame As Byte())
        ' Request frames are status callbacks that move the controller-change state forward.
        ' Response frames are only logged.
        Try
            ' Request:  [0]=Length, [1]=Type, [2]=Function ID, [3]=Status, [4]=New Node ID
            ' #REF: INS12350-Serial_API_Host_Appl._Prg._Guide.pdf     Page 80
            ' Response:  [0]=Length, [1]=Type, [2]=Function ID, [3]=Status, [4]=New Node ID
            ' #REF: INS12350-Serial_API_Host_Appl._Prg._Guide.pdf     Page 81

            Dim ResponseNode As Byte = 0
            ' Byte 3 becomes the second half of the lookup key, so callbacks are matched to the
            ' entry registered under that same ID. With a null or short frame the key uses 0.
            If Frame IsNot Nothing AndAlso Frame.Length > 2 Then ResponseNode = Frame(3)
            ' The key must equal the one the sender registered, or the frame is dropped below.
            Dim Response_Key As ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_CONTROLLER_CHANGE, ResponseNode)
            ' An unregistered key means nobody is waiting for this function, so the frame is
            ' logged and discarded instead of creating state.
            If Response(Response_Key) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_CONTROLLER_CHANGE " & RR.ToString & " received, Response not set - frame NOT processed.", Nothing, "")
                Exit Sub
            End If
            ' Only request (callback) frames carry status, so only they update the pending entry.
            If RR = RR.Request Then
                If gDebugLog Then LogDebug(gFriendlyName & ": REQUEST: ZW_CONTROLLER_CHANGE, Frame=" & Debug_Frame(Frame), Nothing, "")
                Dim Response_Frame As Response_Frame_Object = Response(Response_Key)
                If Response_Frame IsNot Nothing Then
                    ' This guards against an entry stored under the key for a different function.
                    If Response_Frame.FuncID = FUNC.ZW_CONTROLLER_CHANGE Then
                        Response_Frame.Frame = Frame
                        ' Byte 4 is stored as Status and byte 3 as Retrn. The
                        ' CONTROLLER_CHANGE_Status compared below is read back from StatusReturn.
                        Response_Frame.StatusReturn.Status = Frame(4)
                        Response_Frame.StatusReturn.Retrn = Frame(3)
                        Response_Frame.Received = True
                        ' DONE finishes the exchange. Byte 5 names the affected node, and Complete
                        ' releases any waiter polling this key.
                        If Response_Frame.StatusReturn.CONTROLLER_CHANGE_Status = ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                            Response_Frame.Node_Affected = Frame(5)
                            Response_Frame.StatusReturn.SetNode = Frame(5)
                            Response_Frame.Complete = True
                        ElseIf Response_Frame.StatusReturn.CONTROLLER_CHANGE_Status = ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Then
                            ' The node byte is copied only when the frame is long enough to hold
                            ' it.
                            If Frame.Length > 5 Then
                                Response_Frame.StatusReturn.SetNode = Frame(5)
                                Response_Frame.Node_Affected = Frame(5)
                            End If
                            ' Byte 6 is a count of trailing bytes starting at byte 7. For example,
                            ' Frame(6)=3 gives a three-element StatusBytes filled from Frame(7) to
                            ' Frame(9). A count larger than the frame holds throws, and the
                            ' exception is swallowed, leaving StatusBytes at the resized length.
                            If Frame.Length > 6 AndAlso Frame(6) > 0 Then
                                Try
                                    ReDim Response_Frame.StatusBytes(Frame(6) - 1)
                                    Array.Copy(Frame, 7, Response_Frame.StatusBytes, 0, Frame(6))
                                Catch ex As Exception
                                End Try
                            End If
                            ' The flag stays on the entry, so a later PROTOCOL_DONE callback on
                            ' the same key knows a controller was being added.
                            If Response_Frame.StatusReturn.CONTROLLER_CHANGE_Status = ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Then Response_Frame.StatusReturn.CONTROLLER_CHANGE_Adding_Controller = True
                        ElseIf Response_Frame.StatusReturn.CONTROLLER_CHANGE_Status = ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE Then
                            ' When a controller was being added, replication is marked as started
                            ' before the protocol-finish wait. Both branches then run the same
                            ' wait for this node.
                            If Response_Frame.StatusReturn.CONTROLLER_CHANGE_Adding_Controller Then
                                Me.m_replicationStatus = HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                                ControllerChangeProtocolWaitForFinish(ResponseNode)
                            Else
                                ControllerChangeProtocolWaitForFinish(ResponseNode)
                            End If
                        End If
                        ' The updated entry is written back under the same key so the table holds
                        ' the latest state.
                        Response(Response_Key) = Response_Frame
                    End If
                End If
            ElseIf RR = RR.Response Then
                If gDebugLog Then LogDebug(gFriendlyName & ": RESPONSE: ZW_CONTROLLER_CHANGE, Frame=" & Debug_Frame(Frame), Nothing, "")
            End If
        Catch ex As Exception
            ' Any exception, including an index past the frame's end, is logged with the frame
            ' type and direction and otherwise ignored.
            LogError(gFriendlyName & ": Exception processing ZW_CONTROLLER_CHANGE/" & RR.ToString & "=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' The response's byte 3 is a bitmask, which is loaded into m_ControllerCaps. Request frames
    ''' are only logged.
    ''' </summary>
    Private Sub RR_ZW_GET_CONTROLLER_CAPABILITIES(ByVal RR As RR, ByVal Frame As Byte())
        Try
            ' Request:  [0]=Length,             [1]=Type, [2]=Function ID
            ' Response:  [0]=Length (3),        [1]=Type, [2]=Function ID, [3]=Bitmask
            '   [3].0=SECONDARY                   (This is an secondary controller)
            '   [3].1=ON_OTHER_NETWORK            (Not ZW_AddNodeToNetwork, ZW_RemoveNodeFromNetwork, ZW_SetLearnMode)
            '   [3].2=NO_NODES_INCLUDED           (Controller is not in a z-wave network)
            '   [3].3=SUC_NODE_ID                 (a node ID has been assigned to SIS)

            Dim Response_Key As ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_GET_CONTROLLER_CAPABILITIES, 0)
            ' The frame is processed only if the sender registered an entry under
            ' (ZW_GET_CONTROLLER_CAPABILITIES, 0).
            If Response(Response_Key) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_GET_CONTROLLER_CAPABILITIES " & RR.ToString & " received, Response not set - frame NOT processed.", Nothing, "")
                Exit Sub
            End If
            ' Incoming requests for this function carry no data and are just logged.
            If RR = RR.Request Then
                If gDebugLog Then LogDebug(gFriendlyName & ": REQUEST: ZW_GET_CONTROLLER_CAPABILITIES, Frame=" & Debug_Frame(Frame), Nothing, "")
            ElseIf RR = RR.Response Then
                If gDebugLog Then LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_CONTROLLER_CAPABILITIES, Frame=" & Debug_Frame(Frame), Nothing, "")
                Dim Response_Frame As Response_Frame_Object = Response(Response_Key)
                If Response_Frame IsNot Nothing Then
                    ' This check makes sure the stored entry belongs to this function before its
                    ' fields are overwritten.
                    If Response_Frame.FuncID = FUNC.ZW_GET_CONTROLLER_CAPABILITIES Then
                        Response_Frame.Frame = Frame
                        ' A frame of three bytes or fewer has no bitmask. The entry is then marked
                        ' Error_Abort instead of Complete, but Received is still set.
                        If Frame.Length > 3 Then
                            Response_Frame.StatusReturn.Retrn = Frame(3)
                            ' The caps object is created on first use and reset on each reply, so
                            ' bits from an earlier reply never carry over.
                            If m_ControllerCaps Is Nothing Then m_ControllerCaps = New clsControllerCaps
                            m_ControllerCaps.Reset()
                            m_ControllerCaps.SetValue = Frame(3)
                            Response_Frame.Complete = True
                        Else
                            Response_Frame.Error_Abort = True
                        End If
                        ' Received is set on both the success and the abort path.
                        Response_Frame.Received = True
                        Response(Response_Key) = Response_Frame
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged with the direction, and the entry keeps whatever flags were
            ' set before the failure.
            LogError(gFriendlyName & ": Exception processing ZW_GET_CONTROLLER_CAPABILITIES/" & RR.ToString & "=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' The response is decoded into the library type (byte 15) and the version text (bytes 3–14).
    ''' The results go to m_LibType, IsBridgeLib and CTRL_ZWLibrary.
    ''' </summary>
    Private Sub RR_ZW_GET_VERSION(ByVal RR As RR, ByVal Frame As Byte())
        Try
            ' The Z-Wave PC Controller Library type is byte 15 of a frame.
            ' Request:  [0]=Length (3),        [1]=Type, [2]=Function ID
            ' Response:  [0]=Length (20),       [1]=Type, [2]=Function ID, [3-14]=Z-Wave Library, [15]=Library Type
            '     [3-14]=  Z-Wave Version String (12 bytes).
            '     [15]=#   Z-Wave PC Controller Library Type
            '       #REF: Serial_API_Host_Appl._Prg._Guide.pdf (INS12350) - Page 51

            Dim Response_Key As ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_GET_VERSION, 0)
            ' The frame is processed only if a waiter registered (ZW_GET_VERSION, 0).
            If Response(Response_Key) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_GET_VERSION " & RR.ToString & " received, Response not set - frame NOT processed.", Nothing, "")
                Exit Sub
            End If
            If RR = RR.Request Then
                If gDebugLog Then LogDebug(gFriendlyName & ": REQUEST: ZW_GET_VERSION, Frame=" & Debug_Frame(Frame), Nothing, "")
            ElseIf RR = RR.Response Then
                If gDebugLog Then LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_VERSION, Frame=" & Debug_Frame(Frame), Nothing, "")
                Dim Response_Frame As Response_Frame_Object = Response(Response_Key)
                If Response_Frame IsNot Nothing Then
                    If Response_Frame.FuncID = FUNC.ZW_GET_VERSION Then
                        Response_Frame.Frame = Frame
                        ' Received is set before parsing, so it holds even if decoding fails in
                        ' the inner Try.
                        Response_Frame.Received = True
                        Dim sLibString As String = ""
                        Dim sLibName As String = ""
                        ' Parse errors are caught here, so the entry is still marked Complete
                        ' below with an empty library string.
                        Try
                            ' The library type is read first. A bridge controller sets IsBridgeLib
                            ' even if the text decoding that follows fails.
                            m_LibType = CType(Frame(15), Zensys.ZWave.Enums.Libraries)
                            If m_LibType = Libraries.ControllerBridgeLib Then
                                IsBridgeLib = True
                                LogInfo("Controller is a BRIDGE controller", Nothing, "")
                            End If
                            ' tmpByte has thirteen elements, and only twelve are copied. The last
                            ' element stays zero.
                            Dim tmpByte(12) As Byte
                            Array.Copy(Frame, 3, tmpByte, 0, 12)
                            ' The system default code page turns the bytes into text, one
                            ' character per byte for single-byte pages.
                            sLibString = System.Text.Encoding.Default.GetString(tmpByte)
                            If StringIsNullOrEmpty(sLibString) Then
                                CTRL_ZWLibrary = ""
                                LogWarning("The PC Controller Z-Wave Library Version information could not be retrieved.", Nothing, "")
                            Else
                                ' A string of eleven or more characters is cut to its first
                                ' eleven, which drops the trailing zero byte and anything after
                                ' it. Shorter strings are only trimmed of whitespace.
                                If sLibString.Length < 11 Then
                                    sLibString = sLibString.Trim
                                Else
                                    sLibString = Left(sLibString, 11)
                                End If
                                CTRL_ZWLibrary = sLibString
                                ' The text is mapped to a number and then to a name. An empty
                                ' result or a name containing "unknown" only produces a warning,
                                ' and CTRL_ZWLibrary keeps the raw text.
                                sLibName = Translate_ZW_Lib(Translate_ZW_Lib_Num(sLibString))
                                If StringIsNullOrEmpty(sLibName) Then
                                    LogWarning("The PC Controller Z-Wave Library Version information could not be translated: " & sLibString, Nothing, "")
                                Else
                                    If sLibName.ToLower.Contains("unknown") Then
                                        LogWarning(gFriendlyName & ": Z-Wave PC Controller Library Version: " & sLibString & " (" & sLibName & ")", Nothing, "")
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            CTRL_ZWLibrary = ""
                            LogWarning("The PC Controller Z-Wave Library Version information could not be retrieved due to error: " & ex.Message, Nothing, "")
                        End Try
                        ' The entry is marked Complete whether or not the version text was
                        ' decoded.
                        Response_Frame.Complete = True
                        Response(Response_Key) = Response_Frame
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_GET_VERSION/" & RR.ToString & "=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' The response is decoded into firmware version, manufacturer, product type, product ID and
    ''' the supported-function bitmask. These fill the CTRL_ fields and ControllerSupports.
    ''' </summary>
    Private Sub RR_SERIAL_API_GET_CAPABILITIES(ByVal RR As RR, ByVal Frame As Byte())
        Try
            ' Contains: 
            '   Host App Version (2)
            '   Host App Revision (1)
            '   Manufacturer ID (2)
            '   Product Type (2)
            '   Product ID (2)
            '   API Mask (32)
            '
            '   Request:  [0]=Length (1),        [1]=Type, [2]=Function ID
            '   Response: [0]=Length (43),       [1]=Type, [2]=Function ID, [3-45]=Data
            '   [3]=App Ver, [4]=App Rev, [5-6]=Manf ID, [7-8]=onject ID, [9-10]=device ID, [11-42]=cmd mask (32)

            Dim Response_Key As ZW_Response_Frame_Keys = ResponseKey(FUNC.SERIAL_API_GET_CAPABILITIES, 0)
            ' The frame is processed only if a waiter registered (SERIAL_API_GET_CAPABILITIES, 0).
            If Response(Response_Key) Is Nothing Then
                LogDebug(gFriendlyName & ": SERIAL_API_GET_CAPABILITIES " & RR.ToString & " received, Response not set - frame NOT processed.", Nothing, "")
                Exit Sub
            End If
            If RR = RR.Request Then
                If gDebugLog Then LogDebug(gFriendlyName & ": REQUEST: SERIAL_API_GET_CAPABILITIES, Frame=" & Debug_Frame(Frame), Nothing, "")
            ElseIf RR = RR.Response Then
                If gDebugLog Then LogDebug(gFriendlyName & ": RESPONSE: SERIAL_API_GET_CAPABILITIES, Frame=" & Debug_Frame(Frame), Nothing, "")
                Dim Response_Frame As Response_Frame_Object = Response(Response_Key)
                If Response_Frame IsNot Nothing Then
                    If Response_Frame.FuncID = FUNC.SERIAL_API_GET_CAPABILITIES Then
                        Response_Frame.Frame = Frame
                        ' Received is set first, so early exits below leave it set with Complete
                        ' still false.
                        Response_Frame.Received = True
                        ' Bytes 3 and 4 are joined as "version.revision", for example 5 and 7 give
                        ' "5.7". A frame shorter than five bytes throws to the outer handler.
                        CTRL_FWVersion = Frame(3).ToString & "." & Frame(4).ToString
                        Try
                            ' Each 16-bit field is big-endian: the first byte is shifted left 8
                            ' and added to the second. For example, bytes 0x01 and 0x2A give
                            ' 0x012A. Each field sits in its own Try, so a short frame sets only
                            ' the missing fields to 0.
                            CTRL_MFG = CUShort((CInt(Frame(5)) << 8) + Frame(6))
                        Catch ex As Exception
                            CTRL_MFG = 0
                        End Try
                        Try
                            CTRL_MFG_ProdType = CUShort((CInt(Frame(7)) << 8) + Frame(8))
                        Catch ex As Exception
                            CTRL_MFG_ProdType = 0
                        End Try
                        Try
                            CTRL_MFG_ProdID = CUShort((CInt(Frame(9)) << 8) + Frame(10))
                        Catch ex As Exception
                            CTRL_MFG_ProdID = 0
                        End Try
                        Try
                            ' The manufacturer is looked up and logged only when an ID was read. A
                            ' missing name is shown as "UNKNOWN".
                            If CTRL_MFG > 0 Then
                                Dim CTRL_MFG_ProdName As String = clsZwave.MfgIDToString(CTRL_MFG)
                                If CTRL_MFG_ProdName Is Nothing Then CTRL_MFG_ProdName = ""
                                If CTRL_MFG_ProdName = "" Then CTRL_MFG_ProdName = "UNKNOWN"
                                LogInfo(gFriendlyName & ": Controller Manufacturer: " & CTRL_MFG_ProdName & ", ID=0x" & Hex(CTRL_MFG_ProdID) & ", Type=0x" & Hex(CTRL_MFG_ProdType), Nothing, "")
                            End If
                        Catch ex As Exception
                        End Try
                        ' Everything from byte 11 on is treated as the function bitmask, capped at
                        ' 32 bytes. For example, a 43-byte frame gives 32 bytes to copy, and a
                        ' 20-byte frame gives 9.
                        If Frame.Length > 11 Then
                            ' Capabilities should be thirty-two (32) bytes.
                            Dim Ctrl_Cap_Bit_Count As Integer = Frame.Length - 11
                            If Ctrl_Cap_Bit_Count > 32 Then Ctrl_Cap_Bit_Count = 32
                            ' The upper bound equals the count, so the array has one more element
                            ' than the bytes copied. That extra element stays zero and is part of
                            ' what BytesInput receives.
                            Dim Capabilites_b(Ctrl_Cap_Bit_Count) As Byte
                            Try
                                Array.Copy(Frame, 11, Capabilites_b, 0, Ctrl_Cap_Bit_Count)
                                ' ControllerSupports is created once and then refilled from each
                                ' reply.
                                If ControllerSupports Is Nothing Then ControllerSupports = New clsControllerSupports
                                ' If BytesInput rejects the bytes, the method exits before
                                ' Complete is set. Waiters then see a received but incomplete
                                ' entry.
                                If ControllerSupports.BytesInput(Capabilites_b) = False Then
                                    LogError(gFriendlyName & ": ERROR - Controller Capabilities bytes were not accepted.  CC Length=" & Capabilites_b.Length.ToString, Nothing, "")
                                    Exit Sub
                                ElseIf gDebugLog Then
                                    ' Only with debug logging on, every FUNC value is checked
                                    ' against the accepted bitmask and each supported one is
                                    ' logged.
                                    For Each ZWF As Zensys.ZWave.Enums.FUNC In [Enum].GetValues(GetType(Zensys.ZWave.Enums.FUNC))
                                        If ControllerSupports.Supports(ZWF) Then
                                            LogInfo(gFriendlyName & ": Controller Supports: " & ZWF.ToString & " = 0x" & Hex(ZWF), Nothing, "")
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                ' A failed copy also exits without marking the entry Complete.
                                LogError(gFriendlyName & ": ERROR - Exception copying controller capabilities array, frame.Length = " & Frame.Length.ToString & ", L=" & Ctrl_Cap_Bit_Count.ToString & ", Ex=" & ex.Message, Nothing, "")
                                Exit Sub
                            End Try
                        End If
                        LogInfo(gFriendlyName & ": Controller firmware version: " & CTRL_FWVersion, Nothing, "")
                        ' Complete is reached only when the bitmask was accepted or the frame had
                        ' no bytes after position 10.
                        Response_Frame.Complete = True
                        Response(Response_Key) = Response_Frame
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing SERIAL_API_GET_CAPABILITIES/" & RR.ToString & "=" & ex.Message, Nothing, "")
        End Try
    End Sub

#End Region

#Region "Frame Processing Subs"

    ''' <summary>
    ''' Routes an incoming request (callback) frame to its handler by the function ID in byte 2.
    ''' Every handler is called with RR.Request.
    ''' </summary>
    Private Sub ProcessFrame_Request(ByVal frame As Byte())
        If frame Is Nothing Then
            Exit Sub
        End If

        ' Frames under three bytes have no function ID and are ignored without logging.
        If frame.Length < 3 Then
            Exit Sub
        End If

        Dim Callback_Key As FUNC
        Try
            ' The cast is used only for the log text. If it fails, the catch logs the raw byte in
            ' hex instead.
            Callback_Key = CType(frame(2), FUNC)

            If gDebugLog Then LogDebug("ProcessFrame_STATUS from interface " & mvarCTRL_Node.ToString & " (" & Util.IIf(String.IsNullOrEmpty(gFriendlyName), "( )", gFriendlyName).ToString & ") Type: " & Callback_Key.ToString & ", Length: " & frame.Length.ToString & ", Frame=" & Debug_Frame(frame), Nothing, "")
        Catch ex As Exception
            If gDebugLog Then LogDebug("ProcessFrame_STATUS from interface " & mvarCTRL_Node.ToString & " (" & Util.IIf(String.IsNullOrEmpty(gFriendlyName), "( )", gFriendlyName).ToString & ") Type: " & Hex(frame(2)) & ", Length: " & frame.Length.ToString & ", Frame=" & Debug_Frame(frame), Nothing, "")
        End Try

        ' The raw byte is compared with FUNC values. Bytes with no case are logged as unknown and
        ' dropped.
        Select Case frame(2)
            Case FUNC.ZW_STORE_NODEINFO : RR_ZW_STORE_NODEINFO(RR.Request, frame)
            ' Remove-failed and replace-failed share one handler, and the Boolean tells it which
            ' operation it is.
            Case FUNC.ZW_REMOVE_FAILED_NODE_ID : RR_ZW_REMOVE_FAILED_NODE_ID(RR.Request, frame, False)
            Case FUNC.ZW_REPLACE_FAILED_NODE : RR_ZW_REMOVE_FAILED_NODE_ID(RR.Request, frame, True)
            Case FUNC.ZW_ADD_NODE_TO_NETWORK : RR_ZW_ADD_NODE_TO_NETWORK(RR.Request, frame)
            Case FUNC.ZW_REMOVE_NODE_FROM_NETWORK : RR_ZW_REMOVE_NODE_FROM_NETWORK(RR.Request, frame)
            Case FUNC.ZW_APPLICATION_CONTROLLER_UPDATE : RR_ZW_APPLICATION_CONTROLLER_UPDATE(RR.Request, frame)
            Case FUNC.ZW_REQUEST_NETWORK_UPDATE : RR_ZW_REQUEST_NETWORK_UPDATE(RR.Request, frame)
            Case FUNC.ZW_ASSIGN_RETURN_ROUTE : RR_ZW_ASSIGN_RETURN_ROUTE(RR.Request, frame)
            Case FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE : RR_ZW_ASSIGN_SUC_RETURN_ROUTE(RR.Request, frame)
            Case FUNC.ZW_DELETE_RETURN_ROUTE : RR_ZW_DELETE_RETURN_ROUTE(RR.Request, frame)
            Case FUNC.ZW_DELETE_SUC_RETURN_ROUTE : RR_ZW_DELETE_SUC_RETURN_ROUTE(RR.Request, frame)
            Case FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE : RR_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(RR.Request, frame)
            Case FUNC.ZW_GET_SUC_NODE_ID : RR_ZW_GET_SUC_NODE_ID(RR.Request, frame)
            Case FUNC.ZW_SET_SUC_NODEID : RR_ZW_SET_SUC_NODEID(RR.Request, frame)
            Case FUNC.ZW_SendSUCID : RR_ZW_SendSUCID(RR.Request, frame)
            Case FUNC.ZW_APPLICATION_COMMAND_HANDLER : RR_APPLICATION_COMMAND_HANDLER(RR.Request, frame)
            Case FUNC.ZW_APPLICATION_COMMAND_HANDLER_BRIDGE
                ' The result keeps bytes 0–3, moves bytes 5 onward down by one, and leaves the
                ' last position zero, so the frame length does not change. For example, a 10-byte
                ' frame comes out with old bytes 5–9 in positions 4–8 and a zero in position 9.
                ' After that it goes to the normal command handler.
                Try ' Weird way to copy bytes.
                    Dim Frame_Temp(frame.Length - 1) As Byte
                    Array.Copy(frame, 0, Frame_Temp, 0, 4)
                    Array.Copy(frame, 5, Frame_Temp, 4, frame.Length - 5)
                    ReDim frame(frame.Length - 1)
                    ' frame was re-dimensioned to the same length and zero-filled, and the copy
                    ' fills every position but the last.
                    Array.Copy(Frame_Temp, frame, frame.Length - 1)
                Catch ex As Exception
                End Try
                RR_APPLICATION_COMMAND_HANDLER(RR.Request, frame)
            ' All send-data variants share one handler, and the SDMetaMulti value tells it which
            ' frame layout was received.
            Case FUNC.ZW_SEND_DATA : RR_ZW_SEND_DATA(RR.Request, frame, SDMetaMulti.SendData)
            Case FUNC.ZW_SEND_DATA_BRIDGE : RR_ZW_SEND_DATA(RR.Request, frame, SDMetaMulti.SendData_Bridge)
            Case FUNC.ZW_SendDataMeta : RR_ZW_SEND_DATA(RR.Request, frame, SDMetaMulti.SendData_Meta)
            Case FUNC.ZW_SEND_DATA_MULTI : RR_ZW_SEND_DATA(RR.Request, frame, SDMetaMulti.SendData_Multi)
            Case FUNC.ZW_SEND_DATA_MULTI_BRIDGE : RR_ZW_SEND_DATA(RR.Request, frame, SDMetaMulti.SendData_Multi_Bridge)
            Case FUNC.ZW_SEND_TEST_FRAME : RR_ZW_SEND_TEST_FRAME(RR.Request, frame)
            Case FUNC.ZW_SEND_NODE_INFORMATION : RR_ZW_SEND_NODE_INFORMATION(RR.Request, frame)
            Case FUNC.ZW_SET_LEARN_MODE : RR_ZW_SET_LEARN_MODE(RR.Request, frame)
            Case FUNC.ZW_SET_DEFAULT : RR_ZW_SET_DEFAULT(RR.Request, frame)
            Case FUNC.ZW_CONTROLLER_CHANGE : RR_ZW_CONTROLLER_CHANGE(RR.Request, frame)
            Case Else : LogDebug("ProcessFrame_STATUS ---UNKNOWN--- Type: " & frame(2).ToString & ", Frame=" & Debug_Frame(frame), Nothing, "")
        End Select
    End Sub

#End Region


    ''' <summary>
    ''' Returns the XOR of a byte range seeded with 0xFF. With start_offset 0 the range is indices 0
    ''' to count−1. With any other start it is start_offset to count inclusive. For example, start 0
    ''' and count 4 read bytes 0–3, while start 1 and count 4 read bytes 1–4.
    ''' </summary>
    Private Function ComputeCheckSum(ByVal buf() As Byte, ByVal start_offset As Integer, ByVal count As Integer) As Byte
        Dim x As Integer = count
        Dim cs As Byte = &HFF
        ' The decrement applies only to a zero start, which makes the upper bound depend on
        ' whether the range begins at index 0.
        If start_offset = 0 Then count -= 1
        ' An index past the buffer ends the loop silently, and the XOR of the bytes read so far is
        ' returned.
        Try
            For x = start_offset To count
                cs = cs Xor buf(x)
            Next
        Catch ex As Exception

        End Try
        ComputeCheckSum = cs
    End Function

    ''' <summary>
    ''' Builds and queues a three-byte SERIAL_API_GET_INIT_DATA request with priority, and returns
    ''' the key the caller waits on.
    ''' </summary>
    Private Function FUNC_ID_SERIAL_API_GET_INIT_DATA() As ZW_Response_Frame_Keys
        Dim sFrame(2) As Byte  ' 0, Length, 2, Type
        Dim curfunc As Response_Frame_Object = Nothing
        Dim FuncKeys As ZW_Response_Frame_Keys

        '#REF: Serial_API_Host_Appl._Prg._Guide.pdf Page 33ff

        'Response:  [0]=Length (24,47,67),   [1]=Type, [2]=Function ID, [3]=Version [4]=Capabilities
        '                                    [5]=Length, [6-29/36/38]=Bitfield
        '                                    {seems the log is cut-off - full frame usually seems to have additional bytes after bit field}
        CTRL_SerialAPIVersion = 0

        Try

            ' The length byte holds the array length, here 3, written before the checksum is
            ' added.
            sFrame(0) = sFrame.Length
            sFrame(1) = 0
            sFrame(2) = FUNC.SERIAL_API_GET_INIT_DATA

            curfunc = New Response_Frame_Object
            curfunc.FuncID = FUNC.SERIAL_API_GET_INIT_DATA
            curfunc.SendID = 0 'NOT used on requests...
            FuncKeys.FuncID = curfunc.FuncID
            ' Requests are keyed with SendID 0, which is the same key the reply handlers look up.
            FuncKeys.SendID = 0
            curfunc.Outgoing = sFrame
            curfunc.OutgoingLen = sFrame.Length
            ' The True argument queues the request with priority.
            ZWaveAPIEnqueue(curfunc, True)

            Return FuncKeys

        Catch ex As Exception
            ' The entry is marked aborted so anything already polling it stops waiting. If it was
            ' never created, the default key falls through and is returned.
            If Not curfunc Is Nothing Then
                curfunc.Error_Abort = True
                Return FuncKeys
            End If
        End Try

    End Function

    ''' <summary>
    ''' Blocks until the pending entry for (FuncID, SendID) has finished or timed out. Any exception
    ''' just returns.
    ''' </summary>
    Private Sub WaitForPrevious(ByVal FuncID As FUNC, ByVal SendID As Byte)
        'Wait for result of prior command
        Try
            Dim resp As Response_Frame_Object = Nothing
            resp = Response(ResponseKey(FuncID, SendID))
            ' There is no need to wait when no entry exists, the entry has not started, or it
            ' already ended with Complete or Error_Abort.
            If resp Is Nothing Then Exit Sub
            If resp.Started = False Then Exit Sub
            If resp.Complete Or resp.Error_Abort Then Exit Sub
            Dim st As DateTime = DateTime.Now
            ' The entry is re-read from the table every 10 ms, because the handlers may replace or
            ' clear it while this loop runs.
            Do
                resp = Response(ResponseKey(FuncID, SendID))
                If resp Is Nothing Then Exit Sub
                If resp.Started = False Then Exit Sub
                If resp.Complete Or resp.Error_Abort Then Exit Sub
                DoWait(10)
                Dim tspn As TimeSpan = resp.Runtime
                ' The wait ends once the entry's own Runtime passes its FuncTimeout. Nothing tells
                ' the caller whether it finished or timed out.
                If tspn.TotalMilliseconds > resp.FuncTimeout Then Exit Sub
            Loop
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks a node for its node information. It waits on the send, then waits on the
    ''' ZW_APPLICATION_CONTROLLER_UPDATE frame that follows, and returns True once the send
    ''' completes.
    ''' </summary>
    Friend Function Public_FUNC_ID_ZW_REQUEST_NODE_INFO(ByVal nodeid As Integer, Optional ByVal Silent As Boolean = False, Optional ByVal Priority As Boolean = False) As Boolean
        'Used to determine the Supported command classes of a node
        Dim curfunc As Response_Frame_Object = Nothing
        Dim resp As Response_Frame_Object = Nothing
        ' The order of steps matters. First the previous request of this kind is allowed to
        ' finish, then both keys are cleared, so stale flags from an earlier call can't satisfy
        ' the new waits.
        WaitForPrevious(FUNC.ZW_REQUEST_NODE_INFO, 0)
        Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)) = Nothing
        Response(ResponseKey(FUNC.ZW_APPLICATION_CONTROLLER_UPDATE, 0)) = Nothing
        '
        'Response Object
        resp = New Response_Frame_Object
        ' The update entry is registered before the request is queued, so its handler has
        ' somewhere to record the node's reply.
        resp.FuncID = FUNC.ZW_APPLICATION_CONTROLLER_UPDATE
        Dim sFrame3 As ZW_Response_Frame_Keys = ResponseKey(resp.FuncID, resp.SendID)
        Response(sFrame3) = resp
        '
        'Set up function for send for return data if required
        Dim NewSendKey As ZW_Response_Frame_Keys = FUNC_ID_ZW_RequestNodeInfo(nodeid, Silent, Priority)
        ' A key whose FuncID is not a FUNC member counts as a failed send, and the call returns
        ' False without waiting.
        If Not [Enum].IsDefined(GetType(FUNC), NewSendKey.FuncID) Then Return False
        '
        'Wait for result
        Dim blnSuccess As Boolean = False
        ' If the send never completes, the update wait is skipped and False is returned.
        blnSuccess = WaitForFinish(NewSendKey, "Public_FUNC_ID_ZW_REQUEST_NODE_INFO", Silent, False)
        If blnSuccess = False Then Return False
        '
        curfunc = Response(NewSendKey)
        ' A missing entry falls through to the function's default result, False.
        If Not curfunc Is Nothing Then
            If curfunc.Complete = True Then
                ' This wait lets the node's information arrive before returning. Its result is not
                ' used, so True comes back even if no update arrives.
                blnSuccess = WaitForFinish(sFrame3, "Public_FUNC_ID_ZW_APPLICATION_CONTROLLER_UPDATE", Silent, False)
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds and queues a four-byte ZW_REQUEST_NODE_INFO frame for one node, and returns the
    ''' (function, 0) key to wait on.
    ''' </summary>
    Private Function FUNC_ID_ZW_RequestNodeInfo(ByVal nodeid As Integer, Optional ByVal Silent As Boolean = False, Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        'Used to determine the Supported command classes of a node
        Dim sFrame(3) As Byte ' 0=Length, 1=Type, 2=Function ID, 3=Node
        Dim curfunc As Response_Frame_Object = Nothing
        Dim FuncKeys As ZW_Response_Frame_Keys
        'Reported from a certain node

        '#REF: Serial_API_Host_Appl._Prg._Guide.pdf Page 80

        If Silent = False Then
            LogInfo(gFriendlyName & ": Contacting node " & nodeid.ToString & " to get supported features", Nothing, "")
        End If
        ' CByte throws for node IDs outside 0–255. That sends control to the catch with curfunc
        ' still Nothing, so the default key falls through.
        Try


            ' The length byte is the array length, 4.
            sFrame(0) = sFrame.Length
            sFrame(1) = 0
            sFrame(2) = FUNC.ZW_REQUEST_NODE_INFO
            sFrame(3) = CByte(nodeid)

            curfunc = New Response_Frame_Object
            curfunc.FuncID = FUNC.ZW_REQUEST_NODE_INFO
            FuncKeys.FuncID = curfunc.FuncID
            FuncKeys.SendID = 0 'NOT used on requests...
            curfunc.Outgoing = sFrame
            curfunc.OutgoingLen = sFrame.Length
            ' Recording the target node on the entry lets code that reads the entry tell which
            ' node the request was for.
            curfunc.Node_Affected = CByte(nodeid)

            ' The caller's Priority flag decides where the request is queued.
            ZWaveAPIEnqueue(curfunc, Priority)

            Return FuncKeys

        Catch ex As Exception
            ' Once the entry exists, a failure marks it aborted, so waiters on this key stop
            ' instead of running out their timeout.
            If Not curfunc Is Nothing Then
                curfunc.Error_Abort = True
                Return FuncKeys
            End If
        End Try

    End Function

End Class
End Namespace
