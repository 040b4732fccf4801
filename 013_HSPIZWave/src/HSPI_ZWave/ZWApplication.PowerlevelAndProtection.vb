' Builds Z-Wave Powerlevel and Protection command frames and sends them through the controller API
' held in mvarAPI. Each method checks its node IDs (and, where given, the device and its ZWData)
' first. It then packs a small byte array that starts with the command class and command bytes,
' and passes it to MASTER_Send_Data. Failure is reported as False, "ERROR" or a negative integer,
' depending on the method. The test-node report sender answers with the stored Test_Results, or
' with a made-up failed result when none exist. The multi-node protection setter can first send a
' broadcast or a per-interface multicast, and then always sends to each listed node one by one.
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports System.Text
Imports System.Runtime.CompilerServices

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Asks zd's node to run a powerlevel test toward TestNode, sending FrameCount test frames at
    ''' PowerLevel. No reply command is passed as expected, unlike PROTECTION_GET, so True only
    ''' means the frame was sent.
    ''' </summary>
    Friend Function POWERLEVEL_POWERLEVEL_TEST_NODE_SET(ByRef zd As clsZWaveDevice, ByVal TestNode As Byte, ByVal PowerLevel As ZW_ConstantsEnums.ZW_POWERLEVEL_Level, ByVal FrameCount As UInt16) As Boolean

        If zd Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(TestNode) Then Return False

        Dim outData(5) As Byte
        Dim responseData() As Byte = Nothing

        outData(0) = Types.POWERLEVEL
        outData(1) = ZW_ConstantsEnums.POWERLEVEL.TEST_NODE_SET
        outData(2) = TestNode
        outData(3) = PowerLevel
        ' FrameCount goes out big-endian, for example 300 (&H012C) gives byte 4 = &H01 and byte 5
        ' = &H2C.
        outData(4) = FrameCount >> 8
        outData(5) = FrameCount And &HFF

        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, outData, False, Types.POWERLEVEL, Nothing, responseData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then _
            Return False 'Couldn't send data

        Return True

    End Function
    ''' <summary>
    ''' Answers a test-node request from SendTo. When no test results are stored, a result with
    ''' status ZW_TEST_FAILED and a default Success value is sent, so the requester still gets a
    ''' report. ReceiveFlags is passed through so the reply can match the request's encapsulation.
    ''' </summary>
    Friend Sub POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT_Send(ByVal SendTo As Byte, ByRef ReceiveFlags As ReceiveFlags)

        If ZWave_Utils.InvalidNode(SendTo) Then Exit Sub
        If mvarAPI.Test_Results Is Nothing Then
            Dim NodeResult As New Class_NoObfuscation.clsSendTestNode
            NodeResult.NodeID = SendTo
            NodeResult.Status = ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED
            POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT(SendTo, NodeResult, ReceiveFlags)
        Else
            POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT(SendTo, mvarAPI.Test_Results, ReceiveFlags)
        End If

    End Sub
    ''' <summary>
    ''' Sends a TEST_NODE_REPORT built from Result. Security and CRC16 follow the incoming frame: a
    ''' secured or CRC16-wrapped request gets a reply sent the same way. With no flags, both stay
    ''' Undefined.
    ''' </summary>
    Friend Function POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT(ByVal ToNode As Byte, ByVal Result As Class_NoObfuscation.clsSendTestNode, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        If ZWave_Utils.InvalidNode(ToNode) Then Return False
        If Result Is Nothing Then Return False

        Dim CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim SEC As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then
                CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            End If
            If ReceiveFlags.IsSecurity Then
                SEC = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If
        End If

        Dim outData(5) As Byte
        outData(0) = Types.POWERLEVEL
        outData(1) = POWERLEVEL.TEST_NODE_REPORT
        outData(2) = Result.NodeID
        outData(3) = Result.Status
        ' The Success count is split big-endian, for example 513 gives byte 4 = 2 and byte 5 = 1.
        outData(4) = Convert.ToByte(Result.Success >> 8)
        outData(5) = Convert.ToByte(Result.Success And &HFF)

        Dim responseData() As Byte = Nothing

        If Not mvarAPI.MASTER_Send_Data(ToNode, -1, outData, False, Types.POWERLEVEL, Nothing, responseData, False, SEC, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then _
            Return False 'Couldn't send data

        Return True

    End Function
    ''' <summary>
    ''' Sends PROTECTION GET to the device's command-class instance and passes PROTECTION REPORT as
    ''' the expected reply. The result is True only when a reply arrives whose first two bytes are
    ''' the Protection class and the REPORT command.
    ''' </summary>
    Friend Function PROTECTION_PROTECTION_GET(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim outData(1) As Byte
        Dim responseData() As Byte = Nothing

        outData(0) = Types.Protection
        outData(1) = PROTECTION.GET

        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, outData, True, Types.Protection, New Byte() {PROTECTION.REPORT}, responseData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then Return False

        If responseData Is Nothing Then Return False
        If responseData(0) = Types.Protection And responseData(1) = PROTECTION.REPORT Then
            'ok
        Else
            Return False
        End If

        ' The protection state sits in the low four bits of byte 2. A longer report carries a
        ' second state in the low four bits of byte 3.
        Dim protection_state As Byte = ((responseData(2) And &HF))

        If responseData.Length > 3 Then
            Dim protection_state_p2 As Byte = ((responseData(3) And &HF))
        End If

        Return True

    End Function
    ''' <summary>
    ''' Sets protection on nodeid, optionally on a Channel endpoint. zd is used only for the device
    ''' name in the log. Modes 0–2 get a readable name in the log; any other value logs an empty
    ''' status but is still sent. Returns the reply bytes decoded with Encoding.Default, or "ERROR"
    ''' for a null device, an invalid node, a failed send, no reply or an exception.
    ''' </summary>
    Friend Function PROTECTION_PROTECTION_SET(ByRef zd As clsZWaveDevice, ByVal nodeid As Integer, ByVal Protection As Integer, Optional ByVal Channel As Integer = -1) As String

        If zd Is Nothing Then Return "ERROR"
        If ZWave_Utils.InvalidNode(nodeid) Then Return "ERROR"

        Dim outData() As Byte
        Dim responseData() As Byte = Nothing
        Dim ret_val As String = ""
        Dim Status As String = ""

        Select Case Protection

            Case 0
                Status = "Off"
            Case 1
                Status = "Child Protection"
            Case 2
                Status = "No Local Control"

        End Select

        LogInfo("Setting protection for device " & DeviceName(zd.dvRef) & " to " & Status)

        ' Convert.ToByte runs outside the Try. A mode outside 0–255 throws here and reaches the
        ' caller instead of returning "ERROR".
        outData = Zensys.ZWave.FrameGenerator.Zw_ProtectionSetFrame(Convert.ToByte(Protection))

        Try

            ' The command class and the expected reply are both passed as Nothing, so responseData
            ' holds whatever the API returns for this send.
            If Not mvarAPI.MASTER_Send_Data(CByte(nodeid), Channel, outData, False, Nothing, Nothing, responseData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then Return "ERROR"
            'Couldn't send data

            If responseData Is Nothing Then
                Return "ERROR"
            Else
                ret_val = Encoding.Default.GetString(responseData)
            End If

        Catch ex As Exception
            Return "ERROR"
        End Try

        Return ret_val

    End Function
    ''' <summary>
    ''' Sets the same protection mode on many nodes. Returns 1 for a null or empty list, -1 when an
    ''' interface is missing or any single send fails, and 0 otherwise.
    ''' </summary>
    Friend Function PROTECTION_PROTECTION_SET(ByVal NodeList() As Byte, ByVal Protection_Mode As Integer, Optional ByVal Broadcast As Boolean = False) As Integer

        If NodeList Is Nothing Then Return 1
        If NodeList.Length < 1 Then Return 1

        Dim outData() As Byte

        outData = Zensys.ZWave.FrameGenerator.Zw_ProtectionSetFrame(Convert.ToByte(Protection_Mode))

        Dim API As ZWaveAPI = Nothing
        Dim ResponseData() As Byte = Nothing
        Dim Success As Boolean = False
        Dim BroadcastFailed As Boolean = False
        ' MatchNodesToZWAPI groups the nodes by the interface that serves them. Each interface
        ' with at least one node sends one frame to node 255. Success keeps only the last send's
        ' result, while BroadcastFailed records whether any send failed; the log uses both.
        If Broadcast Then
            Dim apiList() As ZW_ConstantsEnums.ZWAPINodes = mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)
            If apiList IsNot Nothing Then
                If apiList.Length > 0 Then
                    Dim apiIdx As Integer
                    For apiIdx = 0 To apiList.Length - 1
                        If apiList(apiIdx).ZWAPI IsNot Nothing Then
                            If apiList(apiIdx).colNodes.Count > 0 Then
                                Success = apiList(apiIdx).ZWAPI.MASTER_Send_Data(255, -1, outData,
                                                                                 False, Nothing,
                                                                                 Nothing, ResponseData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                                If Not Success Then BroadcastFailed = True
                            End If
                        End If
                    Next
                End If
            End If
            LogDebug("Broadcast PROTECTION_SET sent to " & NodeList.Length.ToString & " nodes, transmission " & IIf(Success AndAlso Not BroadcastFailed, "was completed successfully.", "failed."))
        Else
            ' Multicast is used only for two or more nodes; a single node is reached only by the
            ' loop below. Each interface multicasts to its own group of nodes with auto-route.
            If NodeList.Length > 1 Then    'Normal Multicast
                Dim apiList() As ZW_ConstantsEnums.ZWAPINodes = mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)
                If apiList IsNot Nothing Then
                    If apiList.Length > 0 Then
                        Dim apiIdx As Integer
                        For apiIdx = 0 To apiList.Length - 1
                            If apiList(apiIdx).ZWAPI IsNot Nothing Then
                                If apiList(apiIdx).colNodes.Count > 0 Then
                                    apiList(apiIdx).ZWAPI.MASTER_Send_Multicast(CByte(apiList(apiIdx).colNodes.Count), apiList(apiIdx).colNodes.ToArray(), outData,
                                     ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, False)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If

        Dim FailedToSend As String = ""
        Dim Result As Integer = 0
        Dim singleNode As Byte

        ' This loop runs whether or not a broadcast or multicast was sent, so every node also gets
        ' an individual routed send. Only failures here decide the return value.
        For Each singleNode In NodeList

            API = Nothing

            Try
                API = mvarAPI.gZWave.GetInterfaceZWAPI(singleNode)
            Catch
                API = Nothing
            End Try

            ' A node with no working interface stops the whole call at once, and the nodes after
            ' it in the list are not sent to.
            If API Is Nothing Then
                LogDebug("HomeSeer cannot handle a Z-Wave command (SET PROTECTION) because the requested Z-Wave interface is not operational.")
                LogError("HomeSeer cannot handle a Z-Wave command (SET PROTECTION) because the requested Z-Wave interface is not operational.")
                Return -1
            End If

            If Not API.MASTER_Send_Data(singleNode, -1, outData, False, Nothing, Nothing, ResponseData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                ' Each failed node lowers Result by one and is added to the log list. For example,
                ' if nodes 5 and 9 fail, Result is -2 and FailedToSend is "5, 9".
                Result -= 1
                If FailedToSend.Trim = "" Then
                    FailedToSend = singleNode.ToString
                Else
                    FailedToSend &= ", " & singleNode.ToString
                End If
            End If

        Next

        If Result < 0 Then
            LogError("Failed sending Z-Wave command to some nodes of a multi-node ""Protection"" command.  Failed to send to: " & FailedToSend)
            ' Any number of failures gives the same -1.
            Return -1
        End If

        Return 0

    End Function

End Class
End Namespace
