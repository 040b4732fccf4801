' Handles queued Z-Wave wake-up work and the first stage of incoming Security command-class
' frames, and stores or parses network keys. WakeUpNotification_Queued records a device and the
' time in gZWave.zwWakeUpQ and signals the processor. WakeUpNotification_Proc then runs one queued
' item against that device, choosing the action by item type, and logs the result.
' ProcessIncomingSecure checks and splits a raw application frame, drops anything that is not the
' SECURITY class, and hands each security command to its own handler or answers nonce requests.
' SaveKey, SaveKeys2 and ExtractSavedNetworkKey share a 16-byte hex text form joined by dashes.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Timers
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

#Region "Variables & Properties"

#End Region

#Region "Non Async Security Receive processing"

    ''' <summary>
    ''' Runs one wake-up queue item for zd and returns whether it succeeded. OK starts False, so any
    ''' branch that never sets it counts as a failure. why carries the error text used in the
    ''' closing log block, and Warning silences that block.
    ''' </summary>
    Private Function WakeUpNotification_Proc(ByRef ci As clsWakeUp_Queue_Item, ByRef zd As clsZWaveDevice, ByRef gLogZWPollErrors As Boolean) As Boolean
        ' Missing inputs, an invalid node, or an item type outside the enum all return True, so
        ' they are reported as success rather than failure.
        If ci Is Nothing Then Return True
        If zd Is Nothing Then Return True
        If zd.ZWData Is Nothing Then Return True
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return True

        Try
            Dim OK As Boolean = False
            Dim why As String = ""
            Dim Warning As Boolean = False

            If Not [Enum].IsDefined(GetType(enumWakeUp_Queue_Item_Types), (ci.item_type)) Then
                Return True
            End If

            why = ""
            OK = False
            If gDeviceDebug Then
                Try
                    LogInfo("Wake-Up Util Proc for (" & DeviceName(zd) & ") handling: " & Wakeup_Command_Name(ci.item_type), Nothing, "")
                Catch ex As Exception

                End Try
            End If

            ' Each case sets OK and why. Only the ADD_RETURN_ROUTE case also sets Warning.
            Select Case ci.item_type
                Case enumWakeUp_Queue_Item_Types.POLL_NODE
                    ' While polling is suspended the poll is skipped but still reported as done.
                    If gZWave IsNot Nothing Then
                        If gZWave.PollingSuspended Then Return True
                    End If
                    Try

                        ' The device to poll comes from ci.poll_ref, not from zd, so a poll item
                        ' can target another device than the one that woke. If the lookup gives
                        ' Nothing, OK stays False.
                        Dim vZD2 = DM.Device_Get(ci.poll_ref)

                        If vZD2 IsNot Nothing Then
                            ' For a child device the result of GetAllLevels_Process decides OK. On
                            ' the other branch GetAllLevels is called and OK is set True without
                            ' checking any result.
                            If vZD2.CHILD Then
                                'dont wait, only for nodes, not broad/mult/endpoints
                                If vZD2.API(Nothing).App.GetAllLevels_Process(vZD2, eWaitOrNot.DoNotWait, True) = False Then
                                    OK = False
                                Else
                                    OK = True
                                    why = ""
                                End If
                            Else
                                vZD2.API(Nothing).App.GetAllLevels(vZD2, eWaitOrNot.DoNotWait, True, True, Nothing)
                                OK = True
                                why = ""
                            End If
                        End If
                    Catch ex As Exception
                        If gLogZWPollErrors Then LogWarning("Exception in Wake-Up Notification (POLL_NODE) for " & DeviceName(ci.poll_ref) & ":=" & ex.Message, Nothing, "")
                        why = "Exception in Wake-Up Notification (POLL_NODE) for " & DeviceName(ci.poll_ref) & ":=" & ex.Message

                    End Try
                Case enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE
                    Dim ARR As ZW_ConstantsEnums.ARR_Returns
                    Dim dev_already_had_arr As Boolean = False
                    Dim ARR_If_Applicable As Boolean = True
                    Try
                        ' A root whose BasicType is 3, or one whose BasicType cannot be read, gets
                        ' no return route, and the item is treated as not applicable.
                        If zd.API(Nothing).LocalRoot(zd.Node_ID).BasicType = 3 Then ARR_If_Applicable = False
                    Catch
                        ARR_If_Applicable = False
                    End Try
                    If ARR_If_Applicable Then
                        ' Only ARR_Returns.Successful counts as success. Any other return value is
                        ' logged and its enum name becomes why.
                        ARR = DS_Set_Reset_Return_Route(zd, True)
                        OK = True
                        If ARR = ARR_Returns.Successful Then
                            dev_already_had_arr = True
                            LogInfo("Return routes were added for " & DeviceName(zd) & " after receiving a Wake-Up Notification.", Nothing, "")
                        Else
                            LogWarning("Device " & DeviceName(zd) & " woke up and 'add return route' was attempted but was not successful.", Nothing, "")
                            why = ARR.ToString
                            OK = False
                        End If
                    Else
                        ' This path sets Warning so the closing block writes no log for a device
                        ' that does not apply.
                        ARR = ARR_Returns.ARR_Not_Applicable
                        OK = True
                        Warning = True
                    End If
                Case enumWakeUp_Queue_Item_Types.FULL_SYNC
                    Try
                        ' Sync is started on zd.GetParent, so an item queued against a child syncs
                        ' the whole parent device.
                        gZWave.Devices_00_Start(True, Nothing, SyncType.Full, zd.GetParent, 0) 'zd.GetParent since most will be called with a child
                        why = ""
                        OK = True
                    Catch ex As Exception
                        why = "Exception doing full sync on " & DeviceName(zd) & ": " & ex.Message
                        OK = False
                    End Try
                Case enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    ' The configuration set returns an error text. An empty or null result means
                    ' success.
                    why = App.CONFIGURATION_CONFIGURATION_SET(zd, ci.config_number, ci.config_value, ci.config_size)
                    If Not String.IsNullOrEmpty(why) Then
                        OK = False
                    Else
                        OK = True
                        LogInfo("Successfully set configuration command for node " & zd.Node_ID.ToString & " ,config parameter: " & ci.config_number.ToString & " value: " & ci.config_value.ToString, Nothing, "") 'set to string incase unknown value
                    End If
                Case enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    Dim SO As Byte() = Nothing
                    ' If there are no bytes to send, an error is logged but OK is still True, so
                    ' an empty item is not treated as a failure.
                    If ci.send_bytes IsNot Nothing AndAlso ci.send_bytes.Count > 0 Then
                        Try
                            ' The return value alone decides OK. The reply buffer SO is not
                            ' inspected afterwards.
                            If Not MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, ci.send_bytes, False, Nothing, Nothing, SO, False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, False) Then
                                OK = False
                                If gLogZWPollErrors Then LogWarning(gFriendlyName & ": Data to be sent to node " & zd.Node_ID.ToString() & " in the Wake-Up queue failed to be sent.", Nothing, "")
                            Else
                                OK = True
                            End If
                        Catch ex As Exception
                            If gLogZWPollErrors Then LogWarning(gFriendlyName & ": Data to be sent to node " & zd.Node_ID.ToString() & " in the Wake-Up queue failed to be sent, Exception=" & ex.Message, Nothing, "")
                            OK = False
                        End Try
                    Else
                        If gLogZWPollErrors Then LogError(gFriendlyName & ": Data to be sent to node " & zd.Node_ID.ToString() & " in the Wake-Up queue were invalid and were not sent.", Nothing, "")
                        OK = True
                    End If
                Case enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    ' Each result of the interval set is mapped to OK and why.
                    ' Queued_Result_Unknown counts as failure but leaves why empty, so only the
                    ' generic failed-to-send warning is logged.
                    Select Case App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, ci.config_value, zd.ZWData.CommandClass_Instance)
                        Case eWakeUp_Interval_Set_Result.Bad_Data
                            why = "Bad Data for Wake-Up Command"
                            OK = False
                        Case eWakeUp_Interval_Set_Result.Failure
                            why = "Failed to send to node"
                            OK = False
                        Case eWakeUp_Interval_Set_Result.Queued_Result_Unknown
                            why = ""
                            OK = False
                        Case eWakeUp_Interval_Set_Result.Success
                            why = ""
                            OK = True
                            LogInfo("Successfully set wake up interval for node " & zd.Node_ID.ToString & " to " & ci.config_value.ToString, Nothing, "")
                    End Select
                Case enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
                    ' Source node, destination node and group must all be above zero. Otherwise
                    ' the item is skipped with OK True.
                    If ci.assoc_source > 0 And ci.assoc_dest.Node > 0 And ci.assoc_group > 0 Then
                        Dim API As ZWaveAPI = Nothing
                        ' The association is added through the interface that owns the source node
                        ' on this network, which need not be this instance.
                        API = DM.GetNodeIF(ci.assoc_source, MyNetwork.HomeID)
                        why = API.App.DS_Set_Association_Add_SingleNode(ci.assoc_source, ci.assoc_dest, ci.assoc_group, True)
                        ' Only a result starting with "ERROR" counts as failure. Any other
                        ' non-empty text leaves OK True with why set, which ends in the
                        ' "encountered an error" warning further down.
                        If why.StartsWith("ERROR") Then
                            OK = False
                        Else
                            LogInfo("Successfully set association from node " & ci.assoc_source.ToString & " to node " & ci.assoc_dest.ToString & " for group " & ci.assoc_group.ToString, Nothing, "")
                            OK = True
                        End If
                    Else
                        why = ""
                        OK = True
                    End If
                Case enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                    If ci.assoc_group > 0 Then
                        why = App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, ci.assoc_group, True, 0)
                        ' The known success text is cleared so that only other messages remain in
                        ' why as errors.
                        If why.Trim.ToLower.Contains("association set successfully") Then why = ""
                        If Not String.IsNullOrEmpty(why) Then
                            OK = False
                        Else
                            OK = True
                        End If
                    Else
                        why = ""
                        OK = True
                    End If
                Case enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP
                    'battery thermos need to stay awake a little longer to report set temp.
                    If ci.config_value = 1 Then
                        Dim NewScaleByte As Byte = 0
                        ' Scale byte 1 is used when the global Fahrenheit setting is on, and 0
                        ' otherwise.
                        If gGlobalTempScaleF Then NewScaleByte = 1
                        If Not App.THERMOSTAT_THERMOSTAT_SETPOINT_SET(ci.Setpoint_Temp, NewScaleByte, zd, True, True) Then
                            OK = False
                        Else
                            OK = True
                        End If
                        Dim gNode As Byte = 0
                        gNode = zd.Node_ID
                        ' After a successful set, a setpoint get is sent without waiting, so the
                        ' device reports the new value back while it is still awake.
                        If (Not InvalidNode(gNode)) And OK Then
                            App.THERMOSTAT_THERMOSTAT_SETPOINT_GET(gNode, ZWApplication.THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type), eWaitOrNot.DoNotWait, zd.ZWData.CommandClass_Instance, True)
                        End If
                    End If
                Case enumWakeUp_Queue_Item_Types.SETBACK_SET
                    If App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_SET(zd, ci.setback_override_type, ci.setback_override_state, True) Then
                        ' The state is logged divided by ten. For example, a state of 25 is logged
                        ' as "2.5", and a state of 0 is logged as "(None)".
                        If OKToLog(zd) Then LogInfo(ci.setback_override_type.ToString.Replace("_", " ") & " Setback, State=" & IIf(ci.setback_override_state <> 0, (ci.setback_override_state / 10).ToString, "(None)").ToString & " Sent to " & DeviceName(zd), Nothing, "")
                        why = ""
                        OK = True
                    Else
                        why = "Failed to set setback on " & DeviceName(zd)
                        OK = False
                    End If
            End Select
            ' The closing logging runs only when gLogZWPollErrors is set and Warning is not. It
            ' uses three outcomes: OK with text in why, plain success, or failure.
            If OK Then
                If why <> "" Then
                    If gLogZWPollErrors And Not Warning Then
                        If ci.item_type = enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP Then
                            LogWarning(gFriendlyName & ": Thermostat (Node " & zd.Node_ID.ToString() & ") woke up, but queued setpoint command encountered an error when sent.", Nothing, "")
                        Else
                            LogWarning(gFriendlyName & ": Device (Node " & zd.Node_ID.ToString() & ") woke up, but queued command encountered an error when sent. Type=" & ci.item_type.ToString & ", Result=" & why, Nothing, "")
                        End If
                    End If
                Else
                    If gLogZWPollErrors And Not Warning Then
                        If OKToLog(zd) Then
                            ' A poll names the device from ci.poll_ref, because that can differ
                            ' from the device that woke.
                            If ci.item_type = enumWakeUp_Queue_Item_Types.POLL_NODE Then
                                LogInfo(gFriendlyName & ": Device (Node " & zd.Node_ID.ToString() & ") woke up and " & Wakeup_Command_Name(ci.item_type) & " for " & DeviceName(ci.poll_ref) & " was successfully sent.", Nothing, "")
                            Else
                                LogInfo(gFriendlyName & ": Device (Node " & zd.Node_ID.ToString() & ") woke up and " & Wakeup_Command_Name(ci.item_type) & " command was successfully sent.", Nothing, "")
                            End If
                        End If
                    End If
                End If
            Else
                If gLogZWPollErrors And Not Warning Then
                    If ci.item_type = enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP Then
                        LogWarning(gFriendlyName & ": Thermostat (Node " & zd.Node_ID.ToString() & ") woke up, but the queued setpoint command failed to be sent.", Nothing, "")
                    Else
                        LogWarning(gFriendlyName & ": Device (Node " & zd.Node_ID.ToString() & ") woke up, but queued command failed to be sent. Command=" & Wakeup_Command_Name(ci.item_type), Nothing, "")
                    End If
                End If
            End If
            Return OK
        Catch ex As System.Threading.ThreadAbortException '"Thread was being aborted."
            Return False
        Catch ex As Exception
            LogError(gFriendlyName & ": zwave1_WakeUpNotification_Proc error: " & ex.Message & ", " & ex.Source, Nothing, "")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Stamps the device with the current time, adds it to the shared wake-up queue, and then
    ''' signals the processor. The signal comes after Enqueue, so the processor always finds the
    ''' item.
    ''' </summary>
    Friend Sub WakeUpNotification_Queued(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        Dim WW As New WakeUp_Object()
        WW.zd = zd
        WW.DateTime = Date.Now
        gZWave.zwWakeUpQ.Enqueue(WW)
        gZWave.WakeUpProcessingNotify()
    End Sub
    ''' <summary>
    ''' Resolves the root device for NodeID before queuing. If the lookup throws, this is treated
    ''' the same as no device found, and a warning is logged.
    ''' </summary>
    Friend Sub WakeUpNotification_Queued(ByVal NodeID As Byte)
        If InvalidNode(NodeID) Then Exit Sub

        Dim zd As clsZWaveDevice = Nothing
        Try
            zd = gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            zd = Nothing
        End Try

        If zd Is Nothing Then
            LogWarning("A Wake-Up signal was received for node " & NodeID.ToString & ", but there is no device found in the system with that Node ID.", Nothing, "")
            Exit Sub
        End If

        Dim WW As New WakeUp_Object
        WW.zd = zd
        WW.DateTime = Date.Now
        gZWave.zwWakeUpQ.Enqueue(WW)
        gZWave.WakeUpProcessingNotify()
    End Sub

    ''' <summary>
    ''' Writes networkKey to the INI file as 16 hex bytes joined by "-". It reads indexes 0 to 15,
    ''' so networkKey must hold at least 16 bytes.
    ''' </summary>
    Private Sub SaveKey()
        Dim sKey As String = ""
        For i As Integer = 0 To 15
            If i <> 15 Then
                ' "X" gives no zero padding. For example, byte 0x0A is written as "A" and 0xFF as
                ' "FF". ExtractSavedNetworkKey reads each part back as base 16, so this is still
                ' read correctly.
                sKey += networkKey(i).ToString("X") & "-"
            Else
                sKey += networkKey(i).ToString("X")
            End If
        Next
        SaveINISetting("Z-Wave", "Key", sKey, "")
        LogInfo("Z-Wave network key has been updated and saved.", Nothing, "")
    End Sub

    ''' <summary>
    ''' Same text form as SaveKey, but the string is encrypted before it is stored, and the INI key
    ''' name ends with the scheme text, such as "KeyS2" &amp; scheme.
    ''' </summary>
    Private Sub SaveKeys2(ByVal Key As Byte(), ByVal scheme As String)
        Dim sKey As String = ""
        For i As Integer = 0 To 15
            If i <> 15 Then
                sKey += Key(i).ToString("X") & "-"
            Else
                sKey += Key(i).ToString("X")
            End If
        Next
        ' The stored value is the encrypted text, so it must be decrypted before
        ' ExtractSavedNetworkKey can parse it.
        sKey = CryptoAPI.EncryptData(sKey, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
        SaveINISetting("Z-Wave", "KeyS2" & scheme, sKey, "")
        LogInfo("Z-Wave network key has been updated and saved.", Nothing, "")
    End Sub

    ''' <summary>
    ''' Parses a key string into 16 bytes. It returns Nothing for empty input, and it throws when
    ''' the part count is not 16 or when a part is not valid hex.
    ''' </summary>
    Private Function ExtractSavedNetworkKey(ByVal sInput As String) As Byte()
        If String.IsNullOrEmpty(sInput) Then Return Nothing
        Dim sep As Char = "-"
        ' The first separator found in this order wins, and "-" is the default. For example,
        ' "1A,2B,..." is split on ",", and a string with none of these characters becomes a single
        ' part and throws.
        If sInput.Contains(",") Then
            sep = ","
        ElseIf sInput.Contains(":") Then
            sep = ":"
        ElseIf sInput.Contains("/") Then
            sep = "/"
        ElseIf sInput.Contains(";") Then
            sep = ";"
        ElseIf sInput.Contains("_") Then
            sep = "_"
        ElseIf sInput.Trim.Contains(" ") Then
            sep = " "
        End If
        Dim parts() As String = sInput.Trim.Split(sep)
        If parts.Length <> 16 Then
            Throw New Exception("An attempt was made to load a network key string that appears invalid: " & sInput)
        End If
        Dim resBytes(15) As Byte
        Try
            For i As Integer = 0 To 16 - 1
                ' Each part is read as base-16 text, so parts of one or two digits both work. For
                ' example, "A" becomes 10 and "FF" becomes 255.
                resBytes(i) = Convert.ToByte(parts(i).Trim, 16)
            Next
        Catch ex As Exception
            Throw New Exception("Loading network key string exception: " & ex.Message)
        End Try
        Return resBytes
    End Function

    ''' <summary>
    ''' Clears the pending temporary key exchange node and disables the timer, so each exchange
    ''' timeout fires once.
    ''' </summary>
    Private Sub temporaryExchangeKey_Timer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        temporaryExchangeNodeId = 0
        temporaryExchangeKey_Timer.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns a rising incident number, used only to pair the start and finish debug lines of
    ''' ProcessIncomingSecure. When the counter reaches Int32.MaxValue - 2, that value is still
    ''' returned and the counter resets to 1, so the next call returns 2.
    ''' </summary>
    Private Function PIS_Instance_Get() As Int32
        PIS_Instance += 1
        Dim res As Int32 = PIS_Instance
        If PIS_Instance = Int32.MaxValue - 2 Then PIS_Instance = 1
        Return res
    End Function

    ''' <summary>
    ''' Frame layout: byte 0 is the receive status, byte 1 is the node the frame came from, byte 2
    ''' is the payload length, and the payload follows. Payload byte 0 is the command class and
    ''' payload byte 1 is the security command. IsSecure tells the handlers whether the frame
    ''' arrived already decrypted.
    ''' </summary>
    Private Sub ProcessIncomingSecure(ByVal AppFrame As Byte(), Optional ByVal IsSecure As Boolean = False)
        If AppFrame Is Nothing Then Exit Sub
        Dim InstE As Int32 = PIS_Instance_Get()
        If gDebugLog Then LogDebugSecure("ProcessIncomingSecure (Incident " & InstE.ToString & ") called with: " & Debug_Frame(AppFrame))
        ' Frames shorter than 3 bytes are dropped before any header byte is read.
        If AppFrame.Length < 3 Then
            If gDebugLog Then LogDebugSecure("ERROR: SecurityAPI/ProcessIncoming received a short frame.")
            Exit Sub
        End If

        Dim RecStat As Byte = AppFrame(0)
        Dim TargetNode As Byte = AppFrame(1)
        Dim AFL As Byte = AppFrame(2)
        Dim ASec As Byte = Nothing
        Dim AData() As Byte = Nothing
        Dim ACC As Zensys.ZWave.CommandClasses.Types = Nothing
        Dim NACC_ordC As Boolean = False

        If gDebugLog Then
            LogDebug("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Source Node " & TargetNode.ToString & " using interface: " & IIf(String.IsNullOrEmpty(gFriendlyName), "Node " & Me.CTRL_Node.ToString, gFriendlyName).ToString)
        End If

        ' The length byte may not claim more than the bytes that are present. For example, a
        ' 5-byte frame allows AFL of 2 at most, so AFL = 3 is rejected.
        If AFL > AppFrame.Length - 3 Then
            If gDebugLog Then LogDebugSecure("ERROR: SecurityAPI/ProcessIncoming received a frame whose length byte exceeds the frame size.")
            Exit Sub
        End If

        ' With AFL = 0, AData stays Nothing and ACC stays at its default of 0. That fails the
        ' SECURITY test below, so the handlers below are only reached with a non-empty payload.
        If AFL > 0 Then
            ReDim AData(AFL - 1)
            For i As Integer = 0 To AFL - 1
                AData(i) = AppFrame(3 + i)
            Next
            Try
                ' If the class byte cannot be converted, the class is logged as UNKNOWN. ACC still
                ' holds its default, so the frame exits at the SECURITY test.
                ACC = CType(System.Convert.ToInt32(AData(0)), Zensys.ZWave.CommandClasses.Types)
            Catch
                NACC_ordC = True
            End Try
            ' ASec is the security command. It stays 0 when the payload has only the class byte.
            If AData.Length > 1 Then ASec = AData(1)
        End If

        Dim ReceiveType As String = "Unknown frametype"
        Dim tasClass As ZW_ConstantsEnums.ReceiveStatus = CType(System.Convert.ToInt32(RecStat), ZW_ConstantsEnums.ReceiveStatus)
        ' Only the masked bits choose the frame type name. Any other value keeps "Unknown
        ' frametype".
        Select Case tasClass And ZW_ConstantsEnums.ReceiveStatus.Mask
            Case ZW_ConstantsEnums.ReceiveStatus.Single
                ReceiveType = "singlecast"
            Case ZW_ConstantsEnums.ReceiveStatus.Broad
                ReceiveType = "broadcast"
            Case ZW_ConstantsEnums.ReceiveStatus.Multi
                ReceiveType = "multicast"
        End Select
        Dim gUnknownAdvSec As String = ""
        ' The command byte is given an enum name only for the debug log, with underscores turned
        ' into spaces.
        Dim gUnknownADVSECEnum As ZW_ConstantsEnums.ZW_SECURITY = ASec
        gUnknownAdvSec = gUnknownADVSECEnum.ToString.Replace("_", " ")

        If NACC_ordC Then
            If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Class=UNKNOWN")
        Else
            If AData IsNot Nothing AndAlso AData.Length > 1 Then
                If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Class=" & ACC.ToString & ", Cmd=" & gUnknownAdvSec & ", Data Len=" & AData.Length.ToString)
            Else
                If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Class=" & ACC.ToString & ", Cmd=(NO DATA)")
            End If
        End If

        ' All non-security classes stop here. Each case below is reached only for SECURITY frames.
        If ACC <> Zensys.ZWave.CommandClasses.Types.SECURITY Then ' Not SECURITY
            If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: EXITING - Command Class is not SECURITY")
            Exit Sub
        End If

        Try
            Dim SCmd As ZW_ConstantsEnums.ZW_SECURITY = ASec
            Select Case SCmd
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_GET
                    ProcessIncomingSecure_SECURITY_SCHEME_GET(AData, TargetNode)
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_REPORT
                    ProcessIncomingSecure_SECURITY_SCHEME_REPORT(AData, TargetNode)
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_INHERIT
                    ProcessIncomingSecure_SECURITY_SCHEME_INHERIT(AData, TargetNode, IsSecure)
                Case ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_VERIFY
                    ' A key verify counts only when the frame arrived secured. A plain one is
                    ' ignored without logging.
                    If IsSecure Then
                        NetworkKeyVerifyReceived = True
                        If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")Received Valid Network Key Verify command from Node Id: " & TargetNode.ToString)
                    End If
                Case ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_SET
                    ' A key set is ignored unless m_AddedSecurely is set.
                    If Not m_AddedSecurely Then Exit Sub
                    ProcessIncomingSecure_SECURITY_NETWORK_KEY_SET(AData, TargetNode, IsSecure)
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_GET
                    ProcessIncomingSecure_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(AData, TargetNode, IsSecure)
                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT
                    ProcessIncomingSecure_Handle_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(AData, TargetNode, IsSecure)
                Case ZW_ConstantsEnums.ZW_SECURITY.NONCE_REPORT
                    ' The nonce follows the two header bytes, so at least 10 bytes are needed, 2 +
                    ' 8. The 8 bytes from index 2 are stored for this node.
                    If AData.Length < 10 Then
                        If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Received External Nonce which was TOO SHORT")
                    Else
                        Dim ExtNonce(7) As Byte
                        Array.Copy(AData, 2, ExtNonce, 0, 8)
                        Nonces.SaveTheirNonce(TargetNode, ExtNonce)
                    End If
                Case ZW_ConstantsEnums.ZW_SECURITY.NONCE_GET
                    ' While another nonce exchange with this node is running, the code checks
                    ' every 250 ms for up to about 10 seconds. If the exchange is still running,
                    ' no nonce is sent at all.
                    If Nonces.NodeNonceActivity(TargetNode) Then
                        Dim CheckTimer As New Stopwatch : CheckTimer.Start()
                        Do
                            Util.DoWait(250)
                            If Not Nonces.NodeNonceActivity(TargetNode) Then Exit Do
                        Loop Until CheckTimer.ElapsedMilliseconds > 10000
                        If Nonces.NodeNonceActivity(TargetNode) Then
                            If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Cannot respond to NONCE_GET for node " & TargetNode.ToString & " because there is current Nonce activity.")
                            Exit Sub
                        End If
                    End If
                    ' A fresh nonce is created for the node and sent back in a nonce report.
                    Dim newNonce() As Byte = Nonces.CreateOurNonce(TargetNode)
                    ZW_SecuritySendNonceReport(TargetNode, newNonce)
                Case ZW_ConstantsEnums.ZW_SECURITY.MESSAGE_ENCAPSULATION_NONCE_GET
                    ' The encapsulated message is processed first. Only then does the same
                    ' wait-and-reply rule as NONCE_GET run, so the sender gets a new nonce for its
                    ' next message.
                    ProcessIncomingSecure_SECURITY_SECURITY_Message_Encapsulation(AFL, TargetNode, SCmd, RecStat, AData)
                    If Nonces.NodeNonceActivity(TargetNode) Then
                        Dim CheckTimer2 As New Stopwatch : CheckTimer2.Start()
                        Do
                            Util.DoWait(250)
                            If Not Nonces.NodeNonceActivity(TargetNode) Then Exit Do
                        Loop Until CheckTimer2.ElapsedMilliseconds > 10000
                        If Nonces.NodeNonceActivity(TargetNode) Then
                            If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure: Cannot respond to MESSAGE_ENCAPSULATION_NONCE_GET for node " & TargetNode.ToString & " because there is current Nonce activity.")
                            Exit Sub
                        End If
                    End If
                    Dim newNonce() As Byte = Nonces.CreateOurNonce(TargetNode)
                    ZW_SecuritySendNonceReport(TargetNode, newNonce)
                Case ZW_ConstantsEnums.ZW_SECURITY.MESSAGE_ENCAPSULATION
                    ' Plain encapsulation is only processed, and no nonce is sent back.
                    ProcessIncomingSecure_SECURITY_SECURITY_Message_Encapsulation(AFL, TargetNode, SCmd, RecStat, AData)
                    '--encapsulated here-----'
            End Select
        Catch ex As Exception
            ' Exceptions from any handler are logged here, so one bad frame does not stop the
            ' finishing debug line.
            If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")----ProcessIncomingSecure, EXCEPTION: (" & Erl().ToString & "): " & ex.Message)
            LogError("Exception processing incoming secure message from node " & TargetNode.ToString & " : " & ex.Message)
        End Try
        If gDebugLog Then LogDebugSecure("(N" & TargetNode.ToString & ")ProcessIncomingSecure (Incident " & InstE.ToString & ") FINISHED")
    End Sub

#End Region

End Class
End Namespace
