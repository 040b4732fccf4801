' Sends one prepared Z-Wave command frame to a group of nodes, and turns manufacturer-specific
' notification (alarm) reports into device values. The Send_To_Collection overloads and
' Send_To_NodeList_Real split targets into plain nodes and instance-addressed nodes. Plain nodes
' get one multicast when there are two or more of them, then a singlecast to each node through
' Send_To_NodeList_Sub. Instance-addressed nodes are sent to one by one through MASTER_Send_Data.
' The notification decoder picks a branch by the root node's Manufacturer_ID, writes the decoded
' value to the child device, and forwards lock or unlock results to
' Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK. All of them read shared state through
' MyNetwork(), Globals.DM and Globals.gDebugLog.
Imports System.Linq
Imports System.Threading
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HomeSeerAPI
Imports Scheduler
Imports System.Collections.Generic
Imports System.Threading.Thread
Imports System.IO                                               ' Text file IO
Imports System.Text                                             ' Text file IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave
Imports Microsoft.VisualBasic

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' Returns 0 when there is nothing to send, and -1 when the scene send fails or an exception is
    ''' caught; otherwise it returns 0 or -1 as the rule after the singlecast loop decides. NoQueue
    ''' is not read in this body.
    ''' </summary>
    Friend Function Send_To_Collection(ByRef objCol As List(Of ZW_ConstantsEnums.ScenePair), ByVal Frame As Byte(), ByVal NoQueue As Boolean) As Integer 'returning the number of successful transmissions
        Dim SP As ZW_ConstantsEnums.ScenePair
        Dim Result As Boolean
        SP = New ZW_ConstantsEnums.ScenePair
        Dim objColRegular = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim objColScene = New List(Of ZW_ConstantsEnums.ScenePair)
        Dim NodeArray As New List(Of Byte)
        Dim Node As Byte
        Dim SuccessCount As Integer = 0
        Dim Result2 As Integer
        Dim API As ZWaveAPI
        Dim this_frame_is_secure As ZW_ConstantsEnums.ZWSecureTrans
        Dim bFollowUpRequired As Boolean
        Dim Do_Update As Boolean
        Dim NodeSuccess As Integer
        Dim retData() As Byte
        Dim hs As ControllerFunction

        Try
            ' A null or empty collection returns 0 before anything is logged or sent.
            If objCol Is Nothing Then
                Return 0
            End If
            If objCol.Count < 1 Then
                Return 0
            End If
            API = Nothing
            this_frame_is_secure = ZW_ConstantsEnums.ZWSecureTrans.Undefined
            If Globals.gDebugLog Then Util.LogDebug("Send_To_Collection (objCol)=" & objCol.Count.ToString, Nothing, "")

            'Build Node List(s).
            Do_Update = False
            ' Splits the pairs into two lists. Instance-addressed pairs go to objColScene. Every
            ' other pair goes to objColRegular, and its node goes to NodeArray, so NodeArray and
            ' objColRegular stay the same length and in the same order.
            For i = 0 To objCol.Count - 1
                SP = objCol(i)
                ' An entry with a non-null zd is classified by zd's CommandClass_Instance;
                ' SP.Instance is only consulted when zd is null. A non-null zd with instance 0
                ' therefore lands in the regular list even if SP.Instance is set.
                If SP.zd IsNot Nothing Then   'how do we fall into this case?
                    If SP.zd.ZWData.CommandClass_Instance > 0 Then
                        objColScene.Add(SP)
                        Continue For
                    End If
                ElseIf SP.Instance > 0 Then
                    objColScene.Add(SP)
                    Continue For
                End If
                ' Do_Update becomes True if any single regular pair asks for it, and that one flag
                ' then governs the multicast call and the final return rule for the whole group.
                If SP.Do_Update Then
                    Do_Update = True
                End If
                NodeArray.Add(SP.Node)
                objColRegular.Add(SP)
            Next
            If Globals.gDebugLog Then Util.LogDebug("Send_To_Collection (NodesSP)=" & objColScene.Count.ToString & ", Regular Nodes=" & objColRegular.Count.ToString & ", = " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")

            '---------------------------Send command to nodes that support MULTICAST----------------------------
            If NodeArray.Count > 1 Then
                Util.LogDebug("Sending MULTICAST frame to nodes " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                ' The multicast path only runs with two or more regular nodes; with exactly one
                ' node the loop below alone delivers the frame.
                Result = SEND_DATA_MULTI_by_Interface(NodeArray.ToArray, Frame, Frame.Length, Do_Update, bFollowUpRequired)

                Dim bLogErrors As Boolean = True
                ' Failure logging defaults to on and is only turned off through the network's
                ' gLogZWPollErrors flag when a network object exists.
                If MyNetwork() IsNot Nothing Then bLogErrors = MyNetwork().gLogZWPollErrors
                If Result = False Then
                    If bLogErrors Then
                        Util.LogWarning("Failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                        Util.LogDebug("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                    End If
                End If

                If Do_Update = False Then
                    If Result = True Then
                        Send_To_Collection = 0
                    Else
                        Send_To_Collection = -1
                    End If
                End If
            Else
                If Globals.gDebugLog Then Util.LogDebug("Sending SINGLECAST frame to node " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                ' sendframe send below will log singlecast frames
            End If
            '---------------------------Send command to nodes that do not support MULTICAST----------------------------
            'OK, so the multicast command did not work...or isn't supported... Time to send a singlecast, one by one, to one or more nodes
            Dim bSendDataSuccess As Boolean = False
            If objColRegular IsNot Nothing Then
                If objColRegular.Count > 0 Then
                    ' Each regular node also gets a singlecast after any multicast, so a node
                    ' reached by multicast is sent the frame a second time. Result from the
                    ' multicast and the shared NodeSuccess and bSendDataSuccess values are handed
                    ' to Send_To_NodeList_Sub by reference.
                    For z = 0 To objColRegular.Count - 1
                        SP = objColRegular(z)
                        Node = SP.Node
                        Send_To_NodeList_Sub(Frame, Result, NodeSuccess, SP, bSendDataSuccess)  ' Result is result from Multicast, but we also send NoFollowUp, so we don't need to Verify (true) below
                    Next
                End If
            End If
            ' Return rule: 0 when NodeSuccess is still 0 after the loop, or when Do_Update is set
            ' and no singlecast reported success; in every other case -1.
            If NodeSuccess = 0 Then
                Send_To_Collection = 0
            Else
                If Do_Update And Not bSendDataSuccess Then
                    Send_To_Collection = 0
                Else
                    Send_To_Collection = -1
                End If
            End If

            '---------------------------Send command to SceneActivation nodes----------------------------
            retData = Nothing
            ' Scene entries are always sent singly with the instance number, after the regular
            ' nodes, and can change the return value to -1 on failure.
            If objColScene.Count > 0 Then
                For Each SP In objColScene
                    Dim SceneInstance As Integer
                    If SP.zd IsNot Nothing Then
                        ' The interface comes from the pair's zd when it has one; otherwise it is
                        ' looked up by node ID and the current network's HomeID, and SP.Instance
                        ' supplies the instance.
                        API = SP.zd.API()
                        SceneInstance = SP.zd.ZWData.CommandClass_Instance
                    Else
                        API = Globals.DM.GetNodeIF(SP.Node, MyNetwork().HomeID)
                        SceneInstance = SP.Instance
                    End If
                    Result = False
                    If API IsNot Nothing Then
                        ' A missing interface leaves Result False, so the entry is handled as a
                        ' failed send below. The call sends with undefined security and CRC
                        ' settings and the route/ack transmit option.
                        Result = API.MASTER_Send_Data(SP.Node, SceneInstance, Frame, False,
                                                  CType(Nothing, CommandClasses.Types), Nothing, retData, False,
                                                  ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                    End If
                    If Result Then
                        If SP.zd IsNot Nothing Then
                            ' When the poll-change value for this device is positive, PollCounter
                            ' is set to it, and the device then receives SetValueIfSuccess as its
                            ' new value.
                            If Class_NoObfuscation.PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate) > 0 Then
                                SP.zd.ZWData.PollCounter = Class_NoObfuscation.PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate)
                            End If
                            Util.UpdateValueMarkChange(SP.zd, SP.SetValueIfSuccess)  '    setvalue is set by level change, in Util.ScenePair class
                        End If
                    Else
                        ' Any failed scene entry forces -1, even if the regular sends succeeded;
                        ' the device is marked with an invalid value only when the entry has a zd.
                        Send_To_Collection = -1
                        If SP.zd IsNot Nothing Then
                            If Globals.gDebugLog Then Util.LogDebugExec("Device being set to INVALID due to failure in Send_To_Collection: " & Util.DeviceName(SP.zd), Nothing, "")
                            Util.SetDeviceInvalidValue(SP.zd.dvRef)
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            ' Any exception in the sends or the bookkeeping is logged and reported as -1, the same
            ' code used for a failed send.
            Util.LogError("Exception on Send_To_Collection(): " & ex.Message, Nothing, "")
            Return -1

        End Try
    End Function
    ''' <summary>
    ''' Same flow as the overload above, for ZWExecSet entries, with two differences. S2FollowUp is
    ''' passed through to the multicast and singlecast helpers. On success the return value counts
    ''' nodes instead of being 0.
    ''' </summary>
    Friend Function Send_To_Collection(ByRef objCol As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal Frame As Byte(), ByVal NoQueue As Boolean, Optional ByVal S2FollowUp As Boolean = False) As Integer 'returning the number of successful transmissions
        Dim SP As ZW_ConstantsEnums.ZWExecSet
        Dim Result As Boolean
        SP = New ZW_ConstantsEnums.ZWExecSet
        Dim objColRegular = New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim objColScene = New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim NodeArray As New List(Of Byte)
        Dim Node As Byte
        Dim SuccessCount As Integer = 0
        Dim Result2 As Integer
        Dim API As ZWaveAPI
        Dim this_frame_is_secure As ZW_ConstantsEnums.ZWSecureTrans
        Dim bFollowUpRequired As Boolean
        Dim Do_Update As Boolean
        Dim NodeSuccess As Integer
        Dim retData() As Byte
        Dim hs As ControllerFunction

        Try
            If objCol Is Nothing Then
                Return 0
            End If
            If objCol.Count < 1 Then
                Return 0
            End If
            API = Nothing
            this_frame_is_secure = ZW_ConstantsEnums.ZWSecureTrans.Undefined
            If Globals.gDebugLog Then Util.LogDebug("Send_To_Collection (objCol)=" & objCol.Count.ToString, Nothing, "")

            'Build Node List(s).
            Do_Update = False
            For i = 0 To objCol.Count - 1
                SP = objCol(i)
                ' Only entries with a non-null zd and a positive instance go to objColScene, so
                ' every entry in that list has a zd, which the scene loop below relies on.
                If SP.zd IsNot Nothing Then   'how do we fall into this case?
                    If SP.zd.ZWData.CommandClass_Instance > 0 Then
                        objColScene.Add(SP)
                        Continue For
                    End If
                End If
                If SP.Do_Update Then
                    Do_Update = True
                End If
                NodeArray.Add(SP.Node)
                objColRegular.Add(SP)
            Next
            If Globals.gDebugLog Then Util.LogDebug("Send_To_Collection (NodesSP)=" & objColScene.Count.ToString & ", Regular Nodes=" & objColRegular.Count.ToString & ", = " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")

            '---------------------------Send command to nodes that support MULTICAST----------------------------
            If NodeArray.Count > 1 Then
                Util.LogDebug("Sending MULTICAST frame to nodes " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                ' S2FollowUp is passed where the other overload passes its own uninitialised
                ' bFollowUpRequired.
                Result = SEND_DATA_MULTI_by_Interface(NodeArray.ToArray, Frame, Frame.Length, Do_Update, S2FollowUp)

                Dim bLogErrors As Boolean = True
                If MyNetwork() IsNot Nothing Then bLogErrors = MyNetwork().gLogZWPollErrors
                If Result = False Then
                    If bLogErrors Then
                        Util.LogWarning("Failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                        Util.LogDebug("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                    End If
                End If

                If Do_Update = False Then
                    If Result = True Then
                        Send_To_Collection = 0
                    Else
                        Send_To_Collection = -1
                    End If
                End If
            Else
                If Globals.gDebugLog Then Util.LogDebug("Sending SINGLECAST frame to node " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                ' sendframe send below will log singlecast frames
            End If
            '---------------------------Send command to nodes that do not support MULTICAST----------------------------
            'OK, so the multicast command did not work...or isn't supported... Time to send a singlecast, one by one, to one or more nodes
            Dim bSendDataSuccess As Boolean = False
            If objColRegular IsNot Nothing Then
                If objColRegular.Count > 0 Then
                    For z = 0 To objColRegular.Count - 1
                        SP = objColRegular(z)
                        Node = SP.Node
                        Send_To_NodeList_Sub(Node, Frame, Result, NodeSuccess, SP, bSendDataSuccess, S2FollowUp)  ' Result is result from Multicast, but we also send NoFollowUp, so we don't need to Verify (true) below
                    Next
                End If
            End If
            If NodeSuccess = 0 Then
                ' On success the return value starts at the number of regular entries; for
                ' example, 3 regular nodes give 3 here before scene sends are added.
                Send_To_Collection = objColRegular.Count
            Else
                If Do_Update And Not bSendDataSuccess Then
                    Send_To_Collection = objColRegular.Count
                Else
                    Send_To_Collection = -1
                End If
            End If

            '---------------------------Send command to SceneActivation nodes----------------------------
            retData = Nothing
            If objColScene.Count > 0 Then
                For Each SP In objColScene
                    ' zd is dereferenced without a null check, which holds because the partition
                    ' loop only adds entries with a zd to this list.
                    API = SP.zd.API()
                    Result = API.MASTER_Send_Data(SP.Node, SP.zd.ZWData.CommandClass_Instance, Frame, False,
                                                  CType(Nothing, CommandClasses.Types), Nothing, retData, False,
                                                  ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                    If Result Then
                        ' Counting continues only while no failure has been recorded. With 3
                        ' regular nodes and 2 scene entries that both succeed, the result is 3 + 1
                        ' + 1 = 5. Once any entry sets -1, later successes leave it at -1.
                        If Send_To_Collection >= 0 Then Send_To_Collection += 1
                        If Class_NoObfuscation.PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate) > 0 Then
                            SP.zd.ZWData.PollCounter = Class_NoObfuscation.PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate)
                        End If
                        Util.UpdateValueMarkChange(SP.zd, SP.SetValueSuccess)  '    setvalue is set by level change, in Util.ScenePair class
                    Else
                        ' A failed scene send sets -1 and marks that device invalid; the loop
                        ' still goes on to the remaining scene entries.
                        Send_To_Collection = -1
                        If Globals.gDebugLog Then Util.LogDebugExec("Device being set to INVALID due to failure in Send_To_Collection-2: " & Util.DeviceName(SP.zd), Nothing, "")
                        Util.SetDeviceInvalidValue(SP.zd.dvRef)
                    End If
                Next

            End If
        Catch ex As Exception
            Util.LogError("Exception on Send_To_Collection(): " & ex.Message, Nothing, "")
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Send a SendData frame to a node or nodes (use the NodeList)
    ''' </summary>
    ''' <param name="NodeList">array of nodes to send this frame to (can be one, or more than one)</param>
    ''' <param name="Frame">the frame to be sent to the node(s)</param>
    ''' <param name="UpdateOnError">if NoFollowUp or UpdateOnError is false, any failure here will return -1</param>
    ''' <returns>number of successful transmissions, but will return >=0 if UpdateOnError is false and it fails, -1 if UpdateOnError is true and it fails</returns>
    Friend Function Send_To_NodeList_Real(ByVal NodeList() As Byte, ByVal Frame() As Byte, Optional ByVal UpdateOnError As Boolean = False) As Integer
        Dim fSuccess As Boolean
        Dim bFollowUpRequired As Boolean
        Dim SuccessCount As Integer
        Dim node_id As Byte
        Dim intZWA As ZWaveAPI = Nothing
        Dim objColRegular As ZW_ConstantsEnums.ZWExecSet = Nothing
        Dim this_frame_is_secure As ZW_ConstantsEnums.ZWSecureTrans = Nothing
        Dim SingleNodeArray As New List(Of Byte)
        Dim NodeArray As New List(Of Byte)
        Dim NoUpdate As Boolean

        '----------------------------Validity checking on input parameters-----------------------------
        If NodeList Is Nothing Then Return 0
        If NodeList.Length < 1 Then Return 0

        '----------------------------Determine if message is secure---------------------------------
        For i = 0 To NodeList.Count - 1
            ' Every node goes into SingleNodeArray, so all of them get a singlecast later. Only
            ' nodes that have an interface and whose frame would not go out secure are also added
            ' to the multicast list.
            SingleNodeArray.Add(NodeList(i))
            intZWA = Nothing
            intZWA = Globals.DM.GetNodeIF(NodeList(i), MyNetwork().HomeID)
            If intZWA IsNot Nothing Then

                this_frame_is_secure = ZW_ConstantsEnums.ZWSecureTrans.Undefined
                ' Frame(1) and Frame(0) are read here, so the frame must hold at least two bytes.
                ' The call fills this_frame_is_secure by reference, and it is reset to Undefined
                ' before each node.
                intZWA.MASTER_Send_Data_Set_Security(NodeList(i), Frame(1), Frame(0), this_frame_is_secure)
                If this_frame_is_secure <> ZW_ConstantsEnums.ZWSecureTrans.Secure Then
                    'add node to multicast command list...only if it is a non-secure command
                    NodeArray.Add(NodeList(i))
                End If
            End If
        Next i

        '---------------------------Send command to nodes that support MULTICAST----------------------------
        If NodeArray.Count > 1 Then
            Util.LogDebug("Sending MULTICAST frame to nodes " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
            ' Multicast runs only when at least two nodes qualify as non-secure. UpdateOnError is
            ' passed unchanged as the update flag.
            fSuccess = SEND_DATA_MULTI_by_Interface(NodeArray.ToArray, Frame, Frame.Length, IIf(UpdateOnError, True, False), bFollowUpRequired)

            Dim bLogErrors As Boolean = True
            If MyNetwork() IsNot Nothing Then bLogErrors = MyNetwork().gLogZWPollErrors
            If fSuccess = False Then
                If bLogErrors Then
                    Util.LogWarning("Failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                    Util.LogDebug("Warning, failed sending Z-Wave Multicast command to one or more node(s): " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
                End If
            End If

            'fires if we aren't going to update on error
            If UpdateOnError = False Then
                'also exits if everything worked (the multicast and all follow-ups)
                If fSuccess = True Then
                    ' With UpdateOnError False the function ends right after the multicast, 0 on
                    ' success and -1 on failure, and no singlecasts are sent. With fewer than two
                    ' multicast nodes this block is skipped and the singlecasts below always run.
                    Return 0
                    'exits if follow-ups failed
                Else
                    Return -1
                End If
            End If
        Else
            Util.LogDebug("Sending SINGLECAST frame to node " & ZWaveAPI.Debug_Frame(NodeArray.ToArray), Nothing, "")
        End If
        '---------------------------Send command to nodes that do not support MULTICAST----------------------------
        'OK, so the multicast command did not work...or isn't supported... Time to send a singlecast, one by one, to one or more nodes

        NoUpdate = False

        ' objColRegular is Nothing here, so the helper gets no entry object. fSuccess,
        ' SuccessCount and NoUpdate are shared across iterations and are updated by the helper.
        If SingleNodeArray.Count > 0 Then
            For i = 0 To SingleNodeArray.Count - 1
                node_id = SingleNodeArray(i)

                Send_To_NodeList_Sub(SingleNodeArray(i), Frame, fSuccess, SuccessCount, objColRegular, NoUpdate, bFollowUpRequired)

                'each successful singlecast increments the good node counter
                'Normally, with Do_Update=True, NodeGood counts when fSuccess is set in _ReceiveFrameInternal. But that isn't being called lower in the stack with NoFollowUp=1
            Next i
        End If

        ' Despite the summary text, the shown paths only ever return 0 or -1.
        If SuccessCount = 0 Then
            'if we didn't successfully send a frame...ever then return a zero to the caller so that the frame gets resent
            Return 0
        End If


        ' Returns 0 only when UpdateOnError was requested and no singlecast set NoUpdate;
        ' otherwise -1, including every case where UpdateOnError is False and the multicast was
        ' skipped.
        If UpdateOnError And Not NoUpdate Then
            Return 0  'something worked, fSuccess doesn't matter
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' Writes a lock state to the DOOR_LOCK device of the given node and instance. LockValue 0
    ''' means "Unlocked", and any other value, such as the 255 passed by the notification decoder,
    ''' means "Locked".
    ''' </summary>
    Public Sub Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(ByVal Node_ID As Byte, ByVal Instance As Integer, ByVal LockValue As Double)
        Dim dv As clsZWaveDevice = Nothing
        Try
            ' A lookup that throws is treated the same as a device that is not found, so it ends
            ' in the error log below.
            dv = Find_Associated_Device_by_ccType(Node_ID, CommandClasses.Types.DOOR_LOCK, Instance)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv IsNot Nothing Then
            ' Devices matched by IsAugustLockWithDoorSense are left unchanged here, because their
            ' door state is taken from a separate sensor.
            If IsAugustLockWithDoorSense(dv) Then
                'issue#309, we now use Aeotec's DoorSense sensor NOT the August Lock's reporting
                '  Note that August's reporting isn't very reliable otherwise, missing missed closes
                Exit Sub
            End If
            CheckPairs(dv)
            ' Each branch also calls ResetPoll after the update, so a decoded lock state restarts
            ' that device's polling the same way a direct report would.
            Select Case LockValue  '############################## VALUES OF DoorLock(nodeValue)
                Case 0
                    Util.UpdateValueMarkChange(dv, LockValue, "Unlocked")
                    ResetPoll(dv)
                Case Else                              '############################## VALUE OF DoorLock(nodeValue)
                    Util.UpdateValueMarkChange(dv, LockValue, "Locked")
                    ResetPoll(dv)
            End Select
        Else
            Util.LogError("Node " & Node_ID.ToString & " sent a NOTIFICATION resulting in a DOOR LOCK action to Lock or Unlock a door device, but the door lock device was not found.", Nothing, "")
        End If
    End Sub

    ''' <summary>
    ''' Decodes a notification (alarm) type and level into a value on dvChild. The branch is chosen
    ''' by the Manufacturer_ID of dvParent, or of dvChild when there is no parent. It returns False
    ''' only for alarm type &amp;HF0 in the ID 265/297 branch, or on the CHECKERROR path. Caught
    ''' exceptions still fall through to Return True.
    ''' </summary>
    Private Function Set_New_Level_Real_CC_NOTIFICATION_V1(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice, ByVal AlarmType As Byte, ByVal AlarmLevel As Byte) As Boolean

        Dim notificationValue As Double
        Dim bIsAFWNotStandardSwitch As Boolean = False
        Dim bIsLockKey As Boolean = False


        Dim bIsAFW As Boolean = False
        Dim bUnknown As Boolean = False
        Dim schlageModelString As String = ""

        Try
            If dvParent IsNot Nothing Then
                ' Manufacturer ID 59 takes the first branch whether or not the device has the
                ' DOOR_LOCK class; the other two branches also require that class.
                If dvParent.ZWRoot.Manufacturer_ID = 59 Then
                    bIsAFW = True  'schlage lock
                End If
            Else
                If dvChild.ZWRoot.Manufacturer_ID = 59 Then
                    bIsAFW = True  'schlage lock
                End If
            End If
            If bIsAFW = True Then

                schlageModelString = Schlage_Decode(dvParent, ZW_ConstantsEnums.Schlage_Decode_Enum.Product)  '19=ZW713, 20=ZW500, (20, 21, 25 = BE468, FE599, BE469)
                If schlageModelString Is Nothing Then schlageModelString = ""
                ' Only the product strings CKPL, CKPD and CAPD, compared trimmed and upper-case,
                ' produce an update. Any other product in this branch still ends at FINISHED and
                ' returns True without changing the device.
                If schlageModelString.Trim.ToUpper = "CKPL" Or schlageModelString.Trim.ToUpper = "CKPD" Or schlageModelString.Trim.ToUpper = "CAPD" Then   'is this lockkey?
                    ' notificationValue starts at 0. For example, type 144 with level 255 gives
                    ' 144, while type 144 with level 10 leaves 0 and the device is set to 0. An
                    ' unlisted type gives -1, which is still written to the device.
                    Select Case AlarmType
                        Case 16
                            notificationValue = AlarmLevel
                        Case 144 'x90
                            If AlarmLevel = 255 Then notificationValue = 144
                        Case 48 ' x30
                            If AlarmLevel = 255 Then notificationValue = 48

                        Case 96 'x60
                            If AlarmLevel = 255 Then notificationValue = 96
                        Case 112 'x70
                            If AlarmLevel = 255 Then notificationValue = 112
                        Case Else
                            notificationValue = -1
                    End Select

                    ' For type 16 with a level of 1 to 19, the device is first set to 20 and then
                    ' to the level itself. For example, level 7 writes 20 and then 7, both with
                    ' the text "7".
                    If (notificationValue > 0 And notificationValue < 20) Then
                        Util.UpdateValueMarkChange(dvChild, 20, notificationValue.ToString)
                    End If

                    Util.UpdateValueMarkChange(dvChild, notificationValue, notificationValue.ToString)
                    ResetPoll(dvChild)
                End If
                If bIsAFWNotStandardSwitch Then GoTo CHECKERROR
                GoTo FINISHED
            End If

            bIsAFW = False
            If dvParent IsNot Nothing Then
                If dvParent.ZWRoot.Manufacturer_ID = 144 And dvParent.ZWRoot.CheckClass(CommandClasses.Types.DOOR_LOCK) Then
                    bIsAFW = True  'yale lock
                End If
            Else
                If dvChild.ZWRoot.Manufacturer_ID = 144 And dvChild.ZWRoot.CheckClass(CommandClasses.Types.DOOR_LOCK) Then
                    bIsAFW = True  'yale lock
                End If
            End If

            If bIsAFW = True Then
                ' VB Select Case has no fall-through, so the empty cases keep the raw alarm type
                ' as the value; for example, type 18 stays 18. Only 19, 112, 32/33 and 162 add an
                ' offset to the level: type 19 with level 3 gives 503, and type 112 with level 4
                ' gives 604.
                notificationValue = AlarmType
                Select Case AlarmType
                    Case 17
                    Case 18
                    Case 19
                        notificationValue = AlarmLevel + 500
                    Case 21
                    Case 22
                    Case 23
                    Case 24
                    Case 25
                    Case 26
                    Case 27
                    Case 112
                        notificationValue = AlarmLevel + 600
                    Case 32, 33
                        notificationValue = AlarmLevel + 700
                    Case 161
                    Case 162
                        notificationValue = AlarmLevel + 800
                    Case 167
                    Case 168
                    Case 169
                    Case Else
                        'need more info for yale's other than TIS-8xxx
                        bUnknown = True
                        ' An unlisted alarm type skips the offset mapping and jumps to the generic
                        ' decoding at CHECKERRORS.
                        GoTo CHECKERRORS
                End Select
                ' The bounds are exclusive, so 501 to 530 (type 19 with levels 1 to 30) first set
                ' the device to 1 before writing the decoded value.
                If (notificationValue > 500 And notificationValue < 531) Then
                    Util.UpdateValueMarkChange(dvChild, 1, notificationValue.ToString)
                End If

                Util.UpdateValueMarkChange(dvChild, notificationValue, notificationValue.ToString)
                ResetPoll(dvChild)

                bIsLockKey = False
                ' The lock-key set is 501 to 530 plus the raw types 18, 21, 22, 24, 25 and 27.
                ' Within it, 501 to 530, 22 and 25 report unlocking (0), and 18, 21, 24 and 27
                ' report locking (255), both sent to the DOOR_LOCK device of the parent, or of the
                ' child when there is no parent.
                If (notificationValue >= 501 AndAlso notificationValue <= 530) OrElse notificationValue = 25 OrElse notificationValue = 22 OrElse notificationValue = 27 OrElse notificationValue = 18 OrElse notificationValue = 24 OrElse notificationValue = 21 Then bIsLockKey = True
                If bIsLockKey Then
                    'fix for yale locks with lockkey...update door lock with lockKey result as well
                    If (notificationValue >= 501 AndAlso notificationValue <= 530) OrElse notificationValue = 22 OrElse notificationValue = 25 Then     ' open
                        Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent IsNot Nothing, dvParent, dvChild).Node_ID, SLD.Instance, 0)
                    ElseIf notificationValue = 18 OrElse notificationValue = 21 OrElse notificationValue = 24 OrElse notificationValue = 27 Then     ' close
                        Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent IsNot Nothing, dvParent, dvChild).Node_ID, SLD.Instance, 255)
                    End If
                End If

                If bIsAFWNotStandardSwitch Then GoTo CHECKERROR
                GoTo FINISHED
            End If

            bIsAFW = False
            If dvParent IsNot Nothing Then
                If dvParent.ZWRoot.Manufacturer_ID = 265 And dvParent.ZWRoot.CheckClass(CommandClasses.Types.DOOR_LOCK) Then
                    bIsAFW = True  'kwikset/ultraloq/baldwin lock
                ElseIf dvParent.ZWRoot.Manufacturer_ID = 297 And dvParent.ZWRoot.CheckClass(CommandClasses.Types.DOOR_LOCK) Then
                    bIsAFW = True  'baldwin lock
                End If
            Else
                If dvChild.ZWRoot.Manufacturer_ID = 265 And dvChild.ZWRoot.CheckClass(CommandClasses.Types.DOOR_LOCK) Then
                    bIsAFW = True  'kwikset/ultraloq/baldwin lock
                ElseIf dvChild.ZWRoot.Manufacturer_ID = 297 And dvChild.ZWRoot.CheckClass(CommandClasses.Types.DOOR_LOCK) Then
                    bIsAFW = True  'baldwin lock
                End If
            End If
            If bIsAFW = True Then
                Try
                    ' The default value packs type and level into one number: type &H20 with level
                    ' 2 gives 32 * 256 + 2 = 8194. Only unlisted types keep it, because every
                    ' listed case overwrites it.
                    notificationValue = (CInt(AlarmType) << 8) + CInt(AlarmLevel)
                Catch ex As Exception
                    notificationValue = 0
                End Try

                ' Type &HF0 returns False at once with no update. In this branch an unlisted type
                ' sets bUnknown but still writes the packed value and ends at FINISHED, so the
                ' generic decoding is not used.
                Select Case AlarmType
                    Case &HF0
                        Return False
                    ' Level-based codes: &H13 with level 5 gives 1006, &H70 with level 5 gives
                    ' 2006, &H21 with level 5 gives 3006, and &H71 with level 5 gives 4006.
                    Case &H70 : notificationValue = 2001 + AlarmLevel
                    Case &H71 : notificationValue = 4001 + AlarmLevel
                    Case &H21 : notificationValue = 3001 + AlarmLevel
                    Case &H15 : notificationValue = 111
                    Case &H16 : notificationValue = 110
                    Case &H18 : notificationValue = 121
                    Case &H19 : notificationValue = 120
                    Case &H1B : notificationValue = 131
                    Case &H13 : notificationValue = 1001 + AlarmLevel
                    Case &H9 : notificationValue = 140
                    Case &H82 : notificationValue = 150
                    Case &HA9 : notificationValue = 180
                    Case &HA8 : notificationValue = 170
                    Case &HA7 : notificationValue = 160
                    Case &HA1 : notificationValue = 190
                    Case Else : bUnknown = True
                End Select
                ' Values from 1000 to 1999, which come from type &H13, first set the device to 1
                ' before the decoded value is written.
                If (notificationValue > 999 And notificationValue < 2000) Then
                    Util.UpdateValueMarkChange(dvChild, 1, notificationValue.ToString)
                End If

                Util.UpdateValueMarkChange(dvChild, notificationValue, notificationValue.ToString)
                ResetPoll(dvChild)

                bIsLockKey = False
                ' The lock-key set here is 1000 to 1249 and the fixed codes 110, 111, 120, 121,
                ' 131 and 140. 1000 to 1249, 110, 120 and 140 unlock, and 111, 121 and 131 lock.
                ' For example, type &H13 with level 5 gives 1006 and sends 0 to the door lock.
                If (notificationValue >= 1000 AndAlso notificationValue <= 1249) OrElse notificationValue = 111 OrElse notificationValue = 110 OrElse notificationValue = 121 OrElse notificationValue = 120 OrElse notificationValue = 131 OrElse notificationValue = 140 Then bIsLockKey = True
                If bIsLockKey Then
                    If (notificationValue >= 1000 AndAlso notificationValue <= 1249) OrElse notificationValue = 110 OrElse notificationValue = 120 OrElse notificationValue = 140 Then     ' open
                        Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent IsNot Nothing, dvParent, dvChild).Node_ID, SLD.Instance, 0)
                    ElseIf notificationValue = 111 OrElse notificationValue = 121 OrElse notificationValue = 131 Then     ' close
                        Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(If(dvParent IsNot Nothing, dvParent, dvChild).Node_ID, SLD.Instance, 255)
                    End If
                End If

                If bIsAFWNotStandardSwitch Then GoTo CHECKERROR
                GoTo FINISHED
            End If

            ' Reached when no manufacturer branch matched, and also by the jump from an unlisted
            ' type in the ID 144 branch.
            bUnknown = True

CHECKERRORS:
            'put this into the current poll level
            If bUnknown Then
                ' Type and level are read again from bytes 2 and 3 of SLD.Frame, replacing the
                ' values passed in, so that frame must hold at least four bytes.
                AlarmType = SLD.Frame(2)
                AlarmLevel = SLD.Frame(3)

                ' Manufacturer ID 134 with product type 2 is treated as an on/off device: any
                ' level above 0 becomes that level with "ON", and level 0 becomes 0 with "OFF".
                If dvChild.ZWRoot.Manufacturer_ID = 134 And dvChild.ZWRoot.Manufacturer_Prod_Type = 2 Then
                    If AlarmLevel > 0 Then
                        notificationValue = AlarmLevel
                        Util.UpdateValueMarkChange(dvChild, notificationValue, "ON")
                        ResetPoll(dvChild)
                    Else
                        Util.UpdateValueMarkChange(dvChild, 0, "OFF")
                        ResetPoll(dvChild)
                    End If
                Else
                    ' The generic value packs the level into the fractional part. For example,
                    ' type 6 with level 22 gives 6 + 22/1000 = 6.022, while level 0 writes plain 0
                    ' with an OFF text.
                    notificationValue = AlarmType + (AlarmLevel / 1000)
                    If AlarmLevel > 0 Then
                        Util.UpdateValueMarkChange(dvChild, notificationValue, "Notification ON for Type " & AlarmType.ToString & ", Level " & SLD.Frame(3).ToString)
                        ResetPoll(dvChild)
                    Else
                        Util.UpdateValueMarkChange(dvChild, 0, "Notification OFF for Type " & AlarmType.ToString)
                        ResetPoll(dvChild)
                    End If
                End If
            End If
            If bIsAFWNotStandardSwitch Then GoTo CHECKERROR
            GoTo FINISHED
' Marks the device invalid at most once, because the current invalid state is checked first; then
' it returns False.
CHECKERROR:
            If bIsAFWNotStandardSwitch Then
                If Util.DeviceInvalidValue(dvChild.dvRef) = False Then
                    If Util.OKToLog(dvChild.dvRef) Then Util.LogDevice(dvChild, "INVALID VALUE")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
                If Globals.gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString, Nothing, "")
                Return False
            End If
FINISHED:
            ' Every successful branch ends here and leads to Return True.
            If Globals.gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString, Nothing, "")

        Catch tex As Threading.ThreadAbortException
            'not a real error when exiting the plugin
        Catch ex As Exception
            Util.LogError("Set_New_Level (NOTIFICATION) Exception: " & ex.Message, Nothing, "")
        End Try
        ' Also reached after a caught exception, including a thread abort, so a failed decode is
        ' not reported to the caller as False.
        Return True

    End Function


End Class
End Namespace
