#Region "Imports"
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports Win = System.Windows.Forms
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices

#End Region

Namespace HSPI_ZWave

Partial Friend Class clsZwave

    Private Sub Send_To_NodeList_Sub(
                                ByRef iNode As Byte,
                                ByRef Frame() As Byte,
                                ByRef bRes As Boolean,
                                ByRef iRes As Integer,
                                ByRef ZW As ZWExecSet,
                                ByRef bResException As Boolean,
                                ByVal S2FollowUp As Boolean
                                    )
        Dim Security2_Level As ZWSecureTrans = ZWSecureTrans.Undefined
        ' An invalid node returns before bRes is assigned, so bRes keeps the value the caller
        ' passed in.
        If Not ZWave_Utils.ValidNode(iNode) Then return
        If gDebugLog Then Util.LogDebug("Sending frame to node " & iNode.ToString & ", frame=" & ZWaveAPI.Debug_Frame(Frame))

        Dim zw1 As ZWaveAPI = Nothing     ' The zwave controller that is handling this node
        Dim OutMessage() As Byte = Nothing  ' Returned actual frame sent (crc, header, etc)

        ' Sending is assumed to succeed; each check below can only clear the flag.
        bRes = True

        zw1 = DM.GetNodeIF(iNode, MyNetwork.HomeId)
        If zw1 Is Nothing Then
            bRes = False
        End If

        'added only to handle security3 commands
        'If the zd is not NOTHING, then we can figure out if its NODE wants a secure message
        'since a device cannot change its command classes, the only SECURITY if I use "SECURITY" for all instances
        'is the only way to handle the SOURCE NODE ID (from the CONTROLLER), as all reports to the controller
        'are SINGLE CAST ONLY.  (SECURITY can do a multi-cast where all nodes in the group are 'trusted'.

        'If we use NON_SECURITY on the zd we have (node wth multiple instances) then
        'we will try to send multiple instances to a sleeper that is about to fall asleep (or just
        'did), which can cause a situation locking up the queue on that node and controller(s).
        Security2_Level = ZWSecureTrans.Undefined
        ' Frame(0) and Frame(1) are read here, so the frame must hold at least the command class
        ' and command bytes. This runs before the send, and the same Security2_Level variable is
        ' then handed to MASTER_Send_Data.
        If zw1 IsNot Nothing Then zw1.MASTER_Send_Data_Set_Security(iNode, Frame(1), Frame(0), Security2_Level)
        If bRes Then
            ' zw1 cannot be Nothing here because bRes was cleared when it was. A controller
            ' without a live gZWave interface counts as a failed send.
            If zw1.gZWave Is Nothing Then
                bRes = False
            End If
            ' Endpoint -1 sends without addressing an endpoint; S2FollowUp is passed through
            ' unchanged.
            If bRes Then bRes = zw1.MASTER_Send_Data(iNode, -1, Frame, Nothing, Nothing, Nothing, OutMessage, False, Security2_Level, ZWCRC16Trans.Undefined,
                                                     transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, S2FollowUp)
        End If

        If Not bRes Then

            If ZW.zd IsNot Nothing Then
                If ZW.Do_Update Then
                    Util.LogError("Failed sending Z-Wave command to device: " & Util.DeviceName(ZW.zd))
                Else
                    Util.LogDebug("Error, failed sending Z-Wave command to device: " & Util.DeviceName(ZW.zd))
                End If

                ' Only sends made with Do_Update mark the device invalid; other failures are just
                ' logged at debug level.
                If ZW.Do_Update Then
                    'drops thru 'do update' only
                    If gDebugLog Then Util.LogDebugExec("Device being set to INVALID due to failure in Send_To_Nodelist_Sub: " & Util.DeviceName(ZW.zd))
                    Util.SetDeviceInvalidValue(ZW.zd.dvRef)
                End If

            Else
                ' bResException is only ever set to True and never cleared here, so the caller
                ' must start it at False. It is raised only when the failure cannot be tied to a
                ' device.
                bResException = True
                If ZW.Do_Update Then
                    Util.LogError("Failed sending Z-Wave command to node: " & ZW.Node.ToString)
                Else
                    Util.LogDebug("Error, failed sending Z-Wave command to node: " & ZW.Node.ToString)
                End If
            End If
        Else ' If successfull

            If ZW.zd IsNot Nothing Then
                ' A positive current poll interval restarts the poll countdown after a successful
                ' send. A zero or negative interval leaves the counter alone.
                If Class_NoObfuscation.PollChanges_GetCurrent(ZW.zd.ZWData.PollChanges, ZW.zd.ZWData.PollRate) > 0 Then
                    ZW.zd.ZWData.PollCounter = Class_NoObfuscation.PollChanges_GetCurrent(ZW.zd.ZWData.PollChanges, ZW.zd.ZWData.PollRate)
                End If
                ' The value that the send was meant to set is written to the device only after the
                ' send succeeded.
                Util.UpdateValueMarkChange(ZW.zd, ZW.SetValueSuccess, ZW.SetValueSuccess.ToString)
            End If

        End If

    End Sub

    ''' <summary>
    ''' This does the same as the node overload, but it takes the node, endpoint, device and success
    ''' value from a ScenePair.
    ''' </summary>
    Private Sub Send_To_NodeList_Sub(
                                ByRef Frame() As Byte,
                                ByRef bRes As Boolean,
                                ByRef iRes As Integer,
                                ByRef SP As ScenePair,
                                ByRef bResException As Boolean
                                    )
        Dim Security2_Level As ZWSecureTrans = ZWSecureTrans.Undefined

        ' When SP.Node is not valid, the device's own node is used and written back into SP, which
        ' the caller sees because SP is ByRef. With neither valid, the method exits and leaves
        ' bRes as passed.
        If Not ZWave_Utils.ValidNode(SP.Node) Then
            If SP.zd IsNot Nothing Then
                If ZWave_Utils.ValidNode(SP.zd.Node_ID) Then
                    SP.Node = SP.zd.Node_ID
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        End If

        If gDebugLog Then Util.LogDebug("Sending frame to node " & SP.Node.ToString & ", frame=" & ZWaveAPI.Debug_Frame(Frame))

        Dim zw1 As ZWaveAPI = Nothing     ' The zwave controller that is handling this node
        Dim OutMsgFrame() As Byte = Nothing  ' Returned actual frame sent (crc, header, etc)

        bRes = True

        zw1 = DM.GetNodeIF(SP.Node, MyNetwork.HomeId)
        If zw1 Is Nothing Then
            bRes = False
        End If

        'added only to handle security3 commands
        'If the zd is not NOTHING, then we can figure out if its NODE wants a secure message
        'since a device cannot change its command classes, the only SECURITY if I use "SECURITY" for all instances
        'is the only way to handle the SOURCE NODE ID (from the CONTROLLER), as all reports to the controller
        'are SINGLE CAST ONLY.  (SECURITY can do a multi-cast where all nodes in the group are 'trusted'.

        'If we use NON_SECURITY on the zd we have (node wth multiple instances) then
        'we will try to send multiple instances to a sleeper that is about to fall asleep (or just
        'did), which can cause a situation locking up the queue on that node and controller(s).
        Security2_Level = ZWSecureTrans.Undefined
        If zw1 IsNot Nothing Then zw1.MASTER_Send_Data_Set_Security(SP.Node, Frame(1), Frame(0), Security2_Level)
        If bRes Then
            If zw1.gZWave Is Nothing Then
                bRes = False
            End If
            ' Scene sends address SP.Instance and never request an S2 follow-up.
            If bRes Then bRes = zw1.MASTER_Send_Data(SP.Node, SP.Instance, Frame, Nothing, Nothing, Nothing, OutMsgFrame, False, Security2_Level, ZWCRC16Trans.Undefined,
                                                     transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
        End If

        If Not bRes Then
            If SP.zd IsNot Nothing Then
                If SP.Do_Update Then
                    Util.LogError("Failed sending Z-Wave command to device: " & Util.DeviceName(SP.zd))
                Else
                    Util.LogDebug("Error, failed sending Z-Wave command to device: " & Util.DeviceName(SP.zd))
                End If

                If SP.Do_Update Then
                    'drops thru 'do update' only
                    If gDebugLog Then Util.LogDebugExec("Device being set to INVALID due to failure in Send_To_NodeList_Sub_2: " & Util.DeviceName(SP.zd))
                    Util.SetDeviceInvalidValue(SP.zd.dvRef)
                End If

            Else
                bResException = True
                If SP.Do_Update Then
                    Util.LogError("Failed sending Z-Wave command to node: " & SP.Node.ToString)
                Else
                    Util.LogDebug("Error, failed sending Z-Wave command to node: " & SP.Node.ToString)
                End If
            End If
        Else ' If successfull
            If SP.zd IsNot Nothing Then
                If Class_NoObfuscation.PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate) > 0 Then
                    SP.zd.ZWData.PollCounter = Class_NoObfuscation.PollChanges_GetCurrent(SP.zd.ZWData.PollChanges, SP.zd.ZWData.PollRate)
                End If
                Util.UpdateValueMarkChange(SP.zd, SP.SetValueIfSuccess, SP.SetValueIfSuccess.ToString)
            End If

        End If


    End Sub

    ' ReSharper disable once InconsistentNaming
    ' Fairly generic - We pass the zwave device in, we can then pick here
    ' what needs to happen and which evets to trigger
    ' we added support to put these "type ups" and "type downs" etc... back
    ' on the device (ex. door open/close) so that HSTouch (etc.) can work better
    Friend Sub Set_New_Level_Enqueue(ByRef dv As clsZWaveDevice, ByVal ccType As Types, ByVal Frame() As Byte, _
                           Optional ByVal Instance As Integer = -1)

        'V3.0.0.23 (again) re-architect the class
        Dim SLD As New SetLevelData()
        SLD.zd = dv
        SLD.Frame = Frame
        SLD.ccType = ccType
        SLD.Instance = Instance
        Set_New_Level_Real(SLD)

    End Sub

    Private Sub Set_New_Level_Real(SLD As SetLevelData)

        If gDebugLog Then Util.LogDebugSNL("                    Set_New_Level_Real:  STARTING")

        If SLD Is Nothing Then
            GoTo Set_New_Level_Real_Exit
        End If

        If SLD.zd Is Nothing Then
            GoTo Set_New_Level_Real_Exit
        End If

        Dim Value As Byte

        '2.0.22.0 By moving this, the debug output is much more understandable.
        Dim dvStr = Util.DeviceName(SLD.zd)
        If gDebugLog Or gDeviceDebug Then Util.LogDebugSNL("Set_New_Level_Real: Initial device is " & dvStr)

        ' CONTROLLER_REPLICATION, SCENE_CONTROLLER_CONF and BASIC skip the class validity check.
        ' Every other class must pass it, except SCENE_ACTIVATION for a Fibaro Dimmer 2.
        Select Case SLD.ccType
            Case Types.CONTROLLER_REPLICATION
            Case Types.SCENE_CONTROLLER_CONF
            Case Types.BASIC
            Case Else
                If (Not Valid_Device_Command_Class(SLD.ccType) And Not (SLD.ccType = Types.SCENE_ACTIVATION And IsFibaroDimmer2(SLD.zd))) Then
                    If gDebugLog Or gDeviceDebug Then Util.LogDebugSNL("Set_New_Level_Real was called for " & Util.DeviceName(SLD.zd) & " and its Command Class of " & SLD.ccType.ToString & " which cannot be processed here - exiting.")
                    GoTo Set_New_Level_Real_Exit
                End If
        End Select

        'there was almost no place I could put this, so I decided to put this hack here for the Honeywell TH110 HOMEMANAGEABLES
        'where they FIXED (?) the sensor for C and F in its second configure command class, but they
        'left the endpoint it sends to for temp to instance 2 when instance 2 REQUIRES A BASE ADDRESS (channel 0), to operate
        'correctly.
        'As of the time I am writing this, munging the event within IN-BOUND data is impossible.  We don't have the
        'constraint engine sufficient to do it yet.  This will have to do for now.
        'Adding the fix here allows later V3 merging with V2 updates to HSPI_ZWAVE - (one less change later, (and the difficulty with individually
        'managed classes is not having the same changes folder in clsZWave class, and being able to internally munge the data).

        If SLD.Frame IsNot Nothing Then
            ' This rewrites the endpoint from the sensor type, replacing whatever endpoint the
            ' caller passed. Type 1 goes to endpoint 1 and type 5 goes to endpoint 2. It runs
            ' before the routing decision below, so the rewritten endpoint decides which device is
            ' updated.
            If IsHomeManageablesTempHumidity(SLD.zd) AndAlso SLD.ccType = Types.SENSOR_MULTILEVEL AndAlso SLD.Frame.Length > 2 AndAlso SLD.Frame(1) = 5 Then
                If SLD.Frame(2) = 1 Or SLD.Frame(2) = 5 Then
                    If gDebugLog Then
                        Util.LogDebugSNL(
                            "In Set_New_Level_Real, SENSOR_MULTILEVEL for " & Util.DeviceName(SLD.zd) &
                            " received, it is type 1 or 5 so HomeSeer is fixing up the Instance number for this HomeManageables incorrectly engineered piece of hardware.")
                    End If

                    If SLD.Frame(2) = 1 Then
                        SLD.Instance = 1
                    End If
                    If SLD.Frame(2) = 5 Then
                        SLD.Instance = 2
                    End If

                    'drops thru to where we shoudl process this
                End If
            End If
        End If

        Dim st = "Set_New_Level_Real called for "

        ' Errors while building the debug text are swallowed so they cannot stop processing.
        Try
            If gDebugLog Or gDeviceDebug Then

                st &= Util.DeviceName(SLD.zd)

                st &= ", Type=" & SLD.ccType.ToString
                st &= ", EndPoint=" & SLD.Instance.ToString

                Util.LogDebugSNL(st)
            End If

        Catch e2 As Exception

        End Try

        Dim dvParent As clsZWaveDevice = Nothing

        ' If the parent lookup fails, dvParent stays Nothing and the node is then taken from the
        ' device itself.
        If SLD.zd.CHILD Then
            Try

                dvParent = SLD.zd.GetParent

            Catch e As Exception
                dvParent = Nothing              ' We will do error checking below
            End Try

        End If

        ' APPLICATION_STATUS from a child of a Cooper scene controller is ignored.
        If dvParent IsNot Nothing Then
            If IsCooperSceneController(dvParent) Then
                If SLD.ccType = Types.APPLICATION_STATUS Then
                    If gDebugLog Then Util.LogDebugSNL("Received APPLICATION_STATUS for Cooper Controller - Exiting Set_New_Level_Real")
                    GoTo Set_New_Level_Real_Exit
                End If
            End If
        End If

        Dim Find_New_Device_by_ccType As Boolean = False

        ' This decides whether the report belongs to the device it arrived on. With an endpoint
        ' above 0, the device is kept only when both its command class and its endpoint match;
        ' otherwise another device of the same node is looked up by class, unless this device is
        ' itself CENTRAL_SCENE. For example, a SENSOR_MULTILEVEL report for endpoint 2 arriving on
        ' a SENSOR_BINARY device of endpoint 1 is moved to the node's SENSOR_MULTILEVEL endpoint 2
        ' device.
        If SLD.Instance > 0 Then
            If SLD.zd.ZWData.CommandClass = SLD.ccType And SLD.Instance = SLD.zd.ZWData.CommandClass_Instance Then
                'Don’t try to transfer instance #2 of a device to instance #1 of the same device, for instance.
                'Don’t try to transfer instance #3 anywhere except to instance #3 elsewhere.
            Else
                'Special case, always transfer to the version of the COMMAND CLASS we are sending for
                If SLD.zd.ZWData.CommandClass = Types.CENTRAL_SCENE Then
                Else
                    Find_New_Device_by_ccType = True
                End If
            End If

        Else
            ' With no endpoint, a matching command class is enough to keep the device, and a BASIC
            ' report never triggers a lookup.
            If SLD.zd.ZWData.CommandClass = SLD.ccType Then
                'Don’t try to transfer instance #2 of a device to instance #1 of the same device, for instance.
                'Don’t try to transfer instance #3 anywhere except to instance #3 elsewhere.
            Else
                If Not SLD.ccType = Types.BASIC Then
                    'Special case, always transfer to the version of the COMMAND CLASS we are sending for
                    Find_New_Device_by_ccType = True
                End If
            End If
        End If

        Dim Node As Byte

        ' The parent's node is preferred, since a child device shares its parent's node.
        If dvParent IsNot Nothing Then
            Node = dvParent.Node_ID
        Else
            If SLD.zd IsNot Nothing Then
                Node = SLD.zd.Node_ID
            End If
        End If

        If ZWave_Utils.InvalidNode(Node) Then
            ' This is logged even when debug logging is off, unlike the lookup failure below.
            st = "In Set Level for device " & Util.DeviceName(SLD.zd) & " which does not match command type " & Util.CleanZWCommandClass(SLD.ccType) & ", and its parent device could not be located - please try optimizing and rescanning the root device to resolve this problem."
            Util.LogDebugSNL(st)
            st = "------------------------- SET_NEW_LEVEL (EARLY EXIT) ----------------------------"
            Util.LogDebugSNL(st)
            GoTo Set_New_Level_Real_Exit
        End If

        Dim Device As clsZWaveDevice

        If Find_New_Device_by_ccType Then
            Try
                ' A lookup that throws is treated the same as a device that was not found.
                Device = Find_Associated_Device_by_ccType(Node, SLD.ccType, SLD.Instance)
            Catch ex As Exception
                Device = Nothing
            End Try

            If Device Is Nothing Then

                If gDebugLog Or gDeviceDebug Then
                    st = "In Set Level for device " & Util.DeviceName(SLD.zd) & " which does not match command type " & Util.CleanZWCommandClass(SLD.ccType) & ", and its actual device could not be located - please try optimizing and rescanning the root device to resolve this problem."
                    Util.LogDebugSNL(st)
                    st = "------------------------- SET_NEW_LEVEL (EARLY EXIT) ----------------------------"
                    Util.LogDebugSNL(st)
                End If
                GoTo Set_New_Level_Real_Exit
            End If
        Else
            Device = SLD.zd
        End If

        If gDebugLog Or gDeviceDebug Then Util.LogDebugSNL("Set_New_Level, Parent: " & Util.IIf(dvParent Is Nothing, "(Nothing)", Util.DeviceName(dvParent)) & ", Child:" & Util.IIf(Device Is Nothing, "(Nothing)", Util.DeviceName(Device.dvRef)))

        Try

            If SLD Is Nothing Then GoTo Set_New_Level_Real_CC_Unsupported
            If SLD.Frame Is Nothing Then GoTo Set_New_Level_Real_CC_Unsupported
            ' Every case below reads Frame(1), so frames shorter than two bytes go straight to the
            ' unsupported log.
            If SLD.Frame.Length < 2 Then GoTo Set_New_Level_Real_CC_Unsupported

            ' dvParent may be Nothing here.
            CheckPairs(Device)
            CheckPairs(dvParent)

            ' Each class accepts only the command bytes listed in Frame(1); any other command is
            ' logged as unsupported rather than applied.
            Select Case SLD.ccType

                Case Types.ENTRY_CONTROL
                    Set_New_Level_Real_CC_ENTRYCONTROL(SLD, Device, dvParent)

                Case Types.IRRIGATION
                    Set_New_Level_Real_CC_IRRIGATION(SLD, Device, dvParent, Value)

                Case Types.APPLICATION_STATUS
                    Set_New_Level_Real_CC_APPLICATION_STATUS(SLD, Device, dvParent)

                Case Types.BARRIER_OPERATOR
                    ' BARRIER_OPERATOR also requires the class byte in Frame(0) to be &H66.
                    If SLD.Frame(0) = &H66 And SLD.Frame(1) = 3 Then
                        Set_New_Level_Real_CC_BARRIER_OPERATOR(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.BATTERY
                    If SLD.Frame(1) = 3 Then
                        Set_New_Level_Real_CC_BATTERY(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.CENTRAL_SCENE
                    If SLD.Frame(1) = 3 Then
                        Set_New_Level_Real_CC_CENTRAL_SCENE(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.METER_PULSE
                    If SLD.Frame(1) = 5 Then
                        Set_New_Level_Real_CC_METER_PULSE(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.CLIMATE_CONTROL_SCHEDULE
                    Select Case SLD.Frame(1)
                        Case 3,5,8
                            Set_New_Level_Real_CC_CLIMATE_CONTROL_SCHEDULE(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.SCENE_CONTROLLER_CONF, Types.SCENE_ACTIVATION
                    Set_New_Level_Real_CC_SCENE(SLD, Device, dvParent)

                Case Types.SCREEN_MD
                    If SLD.Frame(1) = 3 Then
                        Set_New_Level_Real_CC_SCREEN_MD(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.NOTIFICATION
                    If SLD.Frame(1) = 5 Then
                        Set_New_Level_Real_CC_NOTIFICATION(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.SENSOR_ALARM
                    If SLD.Frame(1) = 2 Then
                        Set_New_Level_Real_CC_SENSOR_ALARM(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.SWITCH_BINARY, Types.SWITCH_TOGGLE_BINARY
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_SWITCH_BINARY(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.LOCK
                    If SLD.Frame(1) = 3 Or SLD.Frame(1) = 1 Then
                        Set_New_Level_Real_CC_LOCK(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.DOOR_LOCK
                    If SLD.Frame(1) = 3 Or SLD.Frame(1) = 1 Then
                        Set_New_Level_Real_CC_DOOR_LOCK(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.DOOR_LOCK_LOGGING
                    If SLD.Frame(1) = 4 Then
                        ' Unlike the other handlers, this one gets no parent device.
                        Set_New_Level_Real_CC_DOOR_LOCK_LOGGING(SLD, Device)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.METER
                    If SLD.Frame(1) = 2 Or SLD.Frame(1) = 5 Then
                        Set_New_Level_Real_CC_METER(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.SENSOR_BINARY
                    If SLD.Frame(1) = 3 Then
                        Set_New_Level_Real_CC_SENSOR_BINARY(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.SENSOR_MULTILEVEL
                    If SLD.Frame(1) = 5 Or SLD.Frame(1) = 3 Then
                        Set_New_Level_Real_CC_SENSOR_MULTILEVEL(SLD, Device, dvParent)
                    Else
                        GoTo Set_New_Level_Real_CC_Unsupported
                    End If

                Case Types.SWITCH_MULTILEVEL, Types.SWITCH_TOGGLE_MULTILEVEL
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_SWITCH_MULTILEVEL(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.THERMOSTAT_FAN_MODE
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_THERMOSTAT_FAN_MODE(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.THERMOSTAT_FAN_STATE
                    Select Case SLD.Frame(1)
                        Case 3
                            Set_New_Level_Real_CC_THERMOSTAT_FAN_STATE(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.THERMOSTAT_MODE
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_THERMOSTAT_MODE(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.THERMOSTAT_OPERATING_STATE
                    Select Case SLD.Frame(1)
                        Case 3, 6
                            Set_New_Level_Real_CC_THERMOSTAT_OPERATING_STATE(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.THERMOSTAT_SETBACK
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_THERMOSTAT_SETBACK(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.THERMOSTAT_SETPOINT
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_THERMOSTAT_SETPOINT(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                Case Types.BASIC
                    Select Case SLD.Frame(1)
                        Case 1, 3
                            Set_New_Level_Real_CC_BASIC(SLD, Device, dvParent)
                        Case Else
                            GoTo Set_New_Level_Real_CC_Unsupported
                    End Select

                ' CONTROLLER_REPLICATION passes the first check but has no handler, so it ends up
                ' here.
                Case Else
                    GoTo Set_New_Level_Real_CC_Unsupported

            End Select

        Catch ex As System.Threading.ThreadAbortException
            ' Do nothing, continue aborting the thread

        Catch ex As Exception
            Util.LogError("Set_New_Level(Real) error (2-) " & ex.Message)
        End Try

        ' Both the normal path and the exception path skip the unsupported log below; it is
        ' reached only by GoTo.
        GoTo Set_New_Level_Real_Exit

Set_New_Level_Real_CC_Unsupported:
        If gDebugLog Then
            Util.LogDebugSNL("Set_New_Level_Real: -------------------------------------------")
            Util.LogDebugSNL("Set_New_Level_Real: --- Unhandled signal from a node ----------")
            Util.LogDebugSNL("Set_New_Level_Real: -------------------------------------------")
            Util.LogDebugSNL("Set_New_Level_Real: dv = " & Util.IIf(SLD.zd IsNot Nothing, Util.DeviceName(SLD.zd), "(Nothing)"))
            Util.LogDebugSNL("Set_New_Level_Real: Instance = " & SLD.Instance.ToString)
            Util.LogDebugSNL("Set_New_Level_Real: Class = " & SLD.ccType.ToString)
            If SLD.Frame Is Nothing Then
                Util.LogDebugSNL("Set_New_Level_Real: Frame = (Nothing)")
            Else
                ' A one-byte frame is printed as a single hex byte instead of going through
                ' Debug_Frame.
                If SLD.Frame.Length > 1 Then
                    Util.LogDebugSNL("Set_New_Level_Real: Frame = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                Else
                    Util.LogDebugSNL("Set_New_Level_Real: Frame = " & Hex(SLD.Frame(0)))
                End If
            End If
            Util.LogDebugSNL("Set_New_Level FINISHING(Z) " & SLD.ccType.ToString)
            Util.LogDebugSNL("Set_New_Level_Real: -------------------------------------------")
        End If

Set_New_Level_Real_Exit:

        If gDebugLog Then Util.LogDebugSNL("                    Set_New_Level EXITING")

    End Sub

    ''' <summary>
    ''' This restarts the poll countdown at the full poll rate. A rate of 0 or less means no
    ''' polling, and the counter is left as it is.
    ''' </summary>
    Public Shared Sub ResetPoll(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Return
        If zd.ZWData Is Nothing Then Return
        Try
            If zd.ZWData.PollRate > 0 Then
                zd.ZWData.PollCounter = zd.ZWData.PollRate
            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub Set_New_Level_Real_CC_APPLICATION_STATUS(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim st As String = ""
        Dim bInvalid As Boolean = False
        Dim Value As Double

        Try

            If SLD.Frame(1) = 1 Then ' Report

                ' A report needs a command byte, a status byte and a wait-time byte; a shorter
                ' report leaves the device untouched.
                If SLD.Frame.Length < 4 Then Exit Sub

                ' Any other status byte leaves Value at 0 and the text empty, and that is still
                ' written to the device below.
                Select Case SLD.Frame(2)  'Status

                    Case 0 ' ApplicationBusy: Application is busy and the Cmd is dropped, Try again later 0
                        st = "Application Status: Application Busy, Try Again Later"
                        Value = 100

                    Case 1 '  ApplicationRejectedRequest: Application is busy, Try again in Wait Time (seconds) (WT) 1
                        ' Wait-time replies are stored as 200 plus the seconds, so a 30 second
                        ' wait gives 230. The possible range of 200 to 455 never overlaps the
                        ' fixed codes 100, 102 and 103.
                        Value = 200 + Convert.ToInt32(SLD.Frame(3))
                        st = "Application Status: Try Again in " & Convert.ToInt32(SLD.Frame(3)).ToString & " Seconds"

                    Case 2 ' ApplicationCommandQueued: Application has queued the Cmd for later execution 2
                        st = "Application Status: Request Queued, Executed Later"
                        Value = 102

                End Select

            ElseIf SLD.Frame(1) = 2 Then ' Reject
                st = "Application Status: Application Rejected the Request"
                Value = 103

            Else
                ' Any command other than report (1) or reject (2) marks the device invalid instead
                ' of writing a status.
                bInvalid = True
            End If

            If bInvalid Then
                If Util.OKToLog(dvChild) Then
                    Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                End If
                Util.SetDeviceInvalidValue(dvChild.dvRef)
                Exit Sub
            End If

            Util.UpdateValueMarkChange(dvChild, Value, " " & st)
            ' A status reply counts as a sign of life, so the device's poll countdown starts over.
            ResetPoll(dvChild)

        Catch ex As Threading.ThreadAbortException
            ' Do nothing, continue aborting the thread

        Catch ex As Exception
            st = "Set_New_Level (ApplicationStatus) Exception: " & ex.Message
            Util.LogError(st)
            Util.LogDebugSNL(st)
        End Try

    End Sub

End Class

End Namespace
