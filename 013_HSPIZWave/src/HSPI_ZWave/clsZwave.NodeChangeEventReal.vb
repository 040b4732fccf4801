' Handles one decoded Z-Wave frame from a node and turns it into device updates, replies, scene
' triggers or log entries. NodeChangeEvent_Real first drops frames from unusable nodes and from
' several device types whose known report floods or stray frames should be ignored. It then
' resolves the target device, using the root device for HAIL and scene controller configuration
' frames and Find_Device_From_Frame_Received otherwise. When no device matches, it only logs or
' checks scene triggers and returns. When a device is found, Basic frames may be remapped to
' another command class, and a Select on the class routes the frame to Set_New_Level_Enqueue, the
' level-change and set-level helpers, a status request, a Basic report reply or the
' scene-activation logic, which can also build one-shot delayed HomeSeer events.
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Namespace HSPI_ZWave
Partial Friend Class clsZwave


#Region "Node Change Events"

    ' Changes to Nodes (state changes or new values)
    Private Sub NodeChangeEvent_Real(NodeID As Byte, Command_Class As Zensys.ZWave.CommandClasses.Types, InterfaceNode As Byte, Instance As Byte, PayLoad() As Byte, ByRef ReceiveFlags As ReceiveFlags)
        ' Holds the scene byte for the no-device scene path; it is declared outside that Try so
        ' the Catch can still print it in its error message.
        Dim lastSceneNumber As Byte

        ' The banner line and its matching EXIT and banner lines at the end only bracket frames
        ' that reach the end of the method; the many Exit Sub paths below leave without writing
        ' the closing lines.
        If gDebugLog Then LogDebugNC("Z-Wave --------------------------------------------------------------------------------------------------------------------------------------------------------------")
        If gDebugLog Then LogDebugNC("Z-Wave Node Change from interface node " & InterfaceNode.ToString & ", Source Node: " & NodeID.ToString _
                  & " command_class: " & Command_Class.ToString)

        ' Both overrides start Undefined and are raised only from the receive flags, so the Basic
        ' report replies sent further down use the same CRC16 and security encapsulation the
        ' incoming frame arrived with.
        Dim Override_CRC16Secure As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim Override_SecureTrans As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' ReceiveFlags may be Nothing, in which case both overrides stay Undefined.
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16() Then
                Override_CRC16Secure = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            End If

            If ReceiveFlags.IsSecurity() Then
                Override_SecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If
        End If
            ' Everything from here on runs inside one handler, so a failure anywhere in the
            ' routing logs a single error instead of propagating to the caller.
            Try
                Dim zd As clsZWaveDevice = Nothing

                ' Node 0 is rejected outright; only node IDs of 1 and above are looked up.
                If NodeID < 1 Then Exit Sub
                ' With no devices in the device manager there is nothing a frame could update.
                If DM.Device_Count < 1 Then Exit Sub

                Dim rootDevice As clsZWaveDevice = Nothing
                Try
                    ' A lookup failure is treated the same as an unknown node: rootDevice becomes
                    ' Nothing and the frame is dropped on the next check.
                    rootDevice = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                Catch ex As Exception
                    rootDevice = Nothing
                End Try

                ' Frames are processed only for nodes that have a root device with Z-Wave data; a
                ' node without it is never reached by any of the handling below.
                If rootDevice Is Nothing Then Exit Sub
                If rootDevice.ZWData Is Nothing Then Exit Sub

            'Shortcircuit Aeon Multi-Outlet receiving Basic/Report command on Instance 0 (unsupported) - this is handled when Instance 1 is received but can be massive on the network.
            If Payload(0) = &H32 AndAlso Payload(1) = 2 AndAlso rootDevice.ZWRoot.CheckClass(Types.COMMAND_CLASS_BASIC) Then
                ' This drop applies only to instance 0, which is what the frame check above looks
                ' for: for example a frame starting &H32, 2 from a matching root device on
                ' instance 0 exits here, while the same frame on instance 1 continues to normal
                ' lookup.
                If Instance < 1 Then
                    If IsAEONEnergyPowerStrip(rootDevice) Then
                        Exit Sub
                    End If
                End If
            End If

            ' A HAIL is about the node as a whole, so it is bound to the root device rather than
            ' to an endpoint found from the frame.
            If Command_Class = Types.COMMAND_CLASS_HAIL Then
                zd = Find_Root_Device_Using_ZWave_NodeID(NodeID)
            ElseIf Command_Class = Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF Then
                ' Scene controller configuration frames are also bound to the root device, but
                ' only so the controller check below can drop them.
                zd = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                If zd IsNot Nothing Then
                    If IsCooperSceneController(zd) Then
                        'Initial input triggers the Scene Contoller Configuration class even though this class is not supported
                        'Responding to this causes the remote to holdup the endpoints when SOFI8P has pressing priority mode set.
                        Exit Sub
                    End If
                End If
            Else
                ' For a binary switch frame on instance 0 from a device matching
                ' IsZOOZZen16OrZen17 the frame is dropped; the check uses And, so both sides are
                ' always evaluated.
                If Command_Class = Types.COMMAND_CLASS_SWITCH_BINARY Then
                    Try
                        ' Any exception from the device check is swallowed, so an error there lets
                        ' the frame continue to normal device lookup instead of aborting it.
                        If IsZOOZZen16OrZen17(rootDevice) And Instance = 0 Then
                            Exit Sub
                        End If
                    Catch
                    End Try
                End If

                ' gDeviceDebug is a separate switch from gDebugLog and controls only these frame
                ' dumps.
                If gDeviceDebug Then
                    LogInfo("Payload1: " & ZWaveAPI.Debug_Frame(Payload))
                End If

                ' For all other classes the device is resolved from node, instance and payload
                ' together, so the same node can map to different endpoint devices for different
                ' frames.
                zd = Find_Device_From_Frame_Received(NodeID, Instance, Payload)

                If gDeviceDebug Then
                    If zd Is Nothing Then
                        LogInfo("Payload1 zd is nothing")
                    Else
                        LogInfo("Payload1 zd is not nothing")
                    End If
                End If

            End If


            ' From here until the Exit Sub below, no device is updated; the block only filters
            ' known noise, logs, or fires HomeSeer scene triggers.
            If zd Is Nothing Then
                '////////////////////////////////////////////////////////////////////////////////
                ' Now some fun stuff follows, checks to do...
                ' No valid Z-Wave device was found for the Node/Instance.  Check for important fun reasons to ignore.
                '////////////////////////////////////////////////////////////////////////////////


                rootDevice = Nothing
                ' The root device is looked up again with the same exception-to-Nothing rule used
                ' at the start.
                Try
                    rootDevice = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                Catch ex As Exception
                    rootDevice = Nothing
                End Try


                If rootDevice IsNot Nothing AndAlso rootDevice.ZWData IsNot Nothing Then
                    ' Following is special handling for asynchronous Reports outside of init.
                    ' Should have been caught above, but adding additional checks for some items that may have been missed.
                    If Payload(0) = &H32 AndAlso Payload(1) = 2 Then
                        ' A report on instance 0 from a root device with manufacturer ID 134 is
                        ' dropped silently.
                        If Instance < 1 AndAlso rootDevice.ZWData IsNot Nothing AndAlso rootDevice.ZWRoot.Manufacturer_ID = 134 Then
                            Exit Sub
                        End If

                        ' Only for this device type is the frame inspected bit by bit: for example
                        ' Payload(2) = &H21 gives 33 And 31 = 1, and Payload(3) = &H09 gives 9 And
                        ' 24 = 8, so that frame is dropped; the length test guarantees both bytes
                        ' exist.
                        If IsAEONMicroEnergySwitch(rootDevice) Then
                            If Payload.Length > 3 Then
                                If (Payload(2) And 31) = 1 Then
                                    If (Payload(3) And 24) = 8 Then
                                        '' This specific type of flooding could prevent Init and should be ignored regardless of Init
                                        Exit Sub
                                    End If
                                End If
                            End If
                        ElseIf IsAEONHomeEnergyMeterG2orG5(rootDevice) Then
                            ' AEONFlawNote makes the warning block run at most once while the flag
                            ' stays set, but the frame is dropped below on every arrival, warned
                            ' or not.
                            If Not AEONFlawNote Then
                                If rootDevice.HSDV IsNot Nothing Then
                                    ' The warning is skipped when the device already has six or
                                    ' more associated HomeSeer devices; the flag is still set, so
                                    ' it will not be reconsidered later.
                                    If rootDevice.HSDV.AssociatedDevices_Count(hs) < 6 Then ' This code is to prevent this message when HEM 3 is emulating an HEM 2
                                        LogWarning(" ============================================================================================")
                                        LogWarning(" ============================================================================================")
                                        LogWarning("  The Home Energy Meter G2 device (" & DeviceName(rootDevice) & ") has a firmware bug. ")
                                        LogWarning("  ")
                                        LogWarning(" This device attempted to send a METER REPORT, but the frame is too short to be processed.")
                                        LogWarning(" HomeSeer is unable to receive most of the meter reports from this device.")
                                        LogWarning(" Please contact Aeon Labs/Aeotec for a resolution to this problem.")
                                        LogWarning(" ============================================================================================")
                                        LogWarning(" ============================================================================================")
                                    End If
                                End If
                                ' Setting the flag even when no warning was printed means later
                                ' frames never log this warning either.
                                AEONFlawNote = True
                            End If
                            ' Every report reaching this branch is discarded after the check,
                            ' whether or not the warning was written.
                            Exit Sub
                        End If
                    ElseIf Payload(0) = &H43 AndAlso Payload(1) = 3 Then        ' thermostat setpoint reports can be unpredictable. Leave them out.
                        If Payload.Length < 5 AndAlso rootDevice.ZWRoot.Manufacturer_ID = 8 Then   'Danfoss (=8) sometimes truncates the setpoint payload
                            Exit Sub
                        End If
                    ElseIf rootDevice.ZWData IsNot Nothing AndAlso rootDevice.ZWRoot.CheckClass_Controlled(Command_Class) _
                        AndAlso Command_Class <> Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO Then

                        '' This code will shortcircuit things, but could also be dangerous.  We will let the system devices be created.
                    End If
                End If

                '#########################################################################################################
                ' At this point, no valid device was found for the Node Change.
                ' Do some checks to determine if there is an issue.
                '########################################################################################################
                If Not CreatingDevices Then
                    ' No log is written while devices are being created; afterwards, setpoint
                    ' frames with command 3 are excluded from the unmatched-frame log.
                    If Command_Class = Types.COMMAND_CLASS_THERMOSTAT_SETPOINT AndAlso Payload(1) = 3 Then
                        'We have observed that some Setpoint reports do not indicate the correct setpoint.  So far, they are the kind with two reports in the payload,
                        'and the second change is made at the time of the report, so the initial, incorrect change causes an error. Leave these out of the log
                    Else

                        'We have observed several cases where receiving a Scene Activation on a screened device causes the device to list in the Log,
                        'at the time of the statup, a failure to send scene to that device
                        If Not gProgStartDone Then
                            ' gProgStartTime equal to Nothing means the default Date, so the first
                            ' unmatched frame stamps the time if nothing else has.
                            If gProgStartTime = Nothing Then gProgStartTime = DateTime.Now
                            ' The startup window closes once more than 4.9999 minutes have passed
                            ' since that stamp: stamped at time t, a frame at t plus 5 minutes
                            ' gives 5.0 and sets gProgStartDone, after which this check is never
                            ' repeated.
                            If DateTime.Now.Subtract(gProgStartTime).TotalMinutes > 4.9999 Then gProgStartDone = True
                        End If

                        If gProgStartDone Then
#Region "Scenes"
                            ' COMMAND_CLASS_SCENE gets a different log entry, since it adds no values but can be used by a user to create HS events.
                            If Command_Class = Types.COMMAND_CLASS_SCENE Then
                                ' Scene frames are still offered to HomeSeer scene triggers even
                                ' though no device matched, using the third payload byte as the
                                ' scene number.
                                Try
                                    lastSceneNumber = Payload(2)
                                    ' CheckSceneTrigger returns True when at least one HomeSeer
                                    ' event used this network and scene; only then is the info
                                    ' line logged.
                                    If HSPI.CheckSceneTrigger(MyNetwork.HomeID, lastSceneNumber) Then
                                        LogInfo("Z-Wave scene " & lastSceneNumber.ToString & " on Network " & MyNetwork.HomeID & " triggered HomeSeer event(s).")
                                    End If

                                Catch ex As Exception
                                    LogError("Exception in NodeChangeEvent calling CheckSceneTrigger for Scene ID " & lastSceneNumber.ToString & " on Network " & MyNetwork.HomeID & ": " & ex.Message)
                                End Try
                            Else
#End Region
                                ' These Classes were not found for nodes and are already available and logged by other nodes. Suppressing the log message here.
                                If IsZOOZZen16OrZen17(rootDevice) Then Exit Sub
                                ' This error is written only with debug logging on, so unmatched
                                ' frames are silent in normal operation.
                                If gDebugLog Then LogError("Node Change Event for Node " & NodeID.ToString & " on Network " & MyNetwork.HomeID _
                                                                            & ", CC=" & Command_Class.ToString & " but no valid devices were found. (" _
                                                                            & ZWaveAPI.Debug_Frame(Payload) & ")")
                            End If
                        End If
                    End If
                End If

                ' No device matched, so processing of this frame ends here regardless of which
                ' checks above ran.
                Exit Sub
            End If

            If gDebugLog Then LogDebugNC("Z-Wave Node Change PARENT=" & zd.PARENT.ToString & ", CHILD=" & Util.IIf(zd Is Nothing, "(Nothing)", DeviceName(zd.dvRef)))
            ' CheckPairs runs for every matched device before any class-specific handling.
            CheckPairs(zd)

            ' If we get an endpoint report for a supported channel in frame 3 and above, change it to 3.
            ' If the device does not support endpoint, it wouldn't have told us.
            ' This is to allow the user to request a channel that isn't supported under an alias.
            If Payload(0) = &H20 AndAlso Payload(1) = 1 Then
                ' The rewrite changes command byte 1 to 3 in the array itself, so later code sees
                ' a command 3 frame; because arrays are reference types, the caller's copy of the
                ' payload is altered too.
                Payload(1) = 3
            End If

            ' =====================================================================================================================================================
#Region "Set New Level Stuff Follows"
            ' =====================================================================================================================================================
            If zd.ZWData.CCBasic AndAlso Command_Class = Types.COMMAND_CLASS_BASIC Then
                ' Handle a Basic report on the Basic Class channel.
                If (IsSceneController(zd) Or IsSceneControllerButton(zd)) AndAlso Payload.Length > 2 AndAlso Payload(2) = 0 Then
                    ' This provides support for devices that return 0 on Basic off, in error, on the BasicClass channel alignmnet.
                ElseIf Payload.Length = 3 Then

                Else
                    ' For a Basic frame on a device whose channel aligns to Basic, any payload
                    ' other than the two cases above is handled as the device's own command class,
                    ' so the Select below routes it, for example, as a multilevel switch frame
                    ' with the unchanged Basic payload.
                    Command_Class = zd.ZWData.CommandClass
                End If
            ElseIf Command_Class = Types.COMMAND_CLASS_BASIC Then
                ' A Basic frame on a device with association group info support and a non-zero
                ' instance is mapped to the class of the associated device with the same instance.
                If zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO) Then
                    If Instance > 0 Then
                        Dim associatedDevices() As clsZWaveDevice
                        associatedDevices = Nothing
                        Try
                            ' An exception while collecting associated devices is treated as
                            ' having none, leaving the class as Basic.
                            associatedDevices = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)
                        Catch ex As Exception
                            associatedDevices = Nothing
                        End Try

                        If associatedDevices IsNot Nothing Then
                            If associatedDevices.Count > 0 Then
                                ' Entries that are Nothing or have no Z-Wave data are skipped; the
                                ' first device whose instance matches wins, for example instance 2
                                ' matching a device whose class is binary switch makes the Select
                                ' handle the frame as a binary switch.
                                For Each associatedDevice As clsZWaveDevice In associatedDevices
                                    If associatedDevice Is Nothing Then
                                    ElseIf associatedDevice.ZWData Is Nothing Then
                                    Else
                                        If associatedDevice.ZWData.CommandClass_Instance = Instance Then
                                            Command_Class = associatedDevice.ZWData.CommandClass
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If

            ' Most cases enqueue the frame with the received instance; the exceptions are alarm,
            ' application status, sensor multilevel, scene actuator configuration, multilevel
            ' switch start and stop, HAIL, scene activation and Basic, which each differ as noted.
            Select Case Command_Class
                Case Types.COMMAND_CLASS_ENTRY_CONTROL
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: ENTRYCONTROL")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_IRRIGATION
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: IRRIGATION")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_BARRIER_OPERATOR
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: BARRIER OPERATOR")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_CENTRAL_SCENE
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: CENTRAL SCENE")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_THERMOSTAT_MODE, Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: " & Command_Class.ToString)
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_ALARM
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: ALARM")
                    ' Only alarm frames whose second byte is 5 are enqueued; every other alarm
                    ' command is ignored.
                    If Payload(1) = 5 Then
                        Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                    End If
                Case Types.COMMAND_CLASS_APPLICATION_STATUS
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: APPLICATION STATUS")
                    '' Devices can respond with a basic report on a class.. We should make sure to respond with a basic report when
                    ''  one is asked.
                    If zd IsNot Nothing AndAlso IsCooperSceneController(zd) Then
                        ' For a matching scene controller the frame is dropped after logging;
                        ' other devices enqueue it.
                        If gDebugLog Then LogDebugNC("Application Status for Cooper Controller - Exiting NodeChangeEvent")
                        Exit Sub
                    Else
                        ' Application status frames are enqueued under the device's own instance
                        ' rather than the one received with the frame.
                        Set_New_Level_Enqueue(zd, Command_Class, Payload, zd.ZWData.CommandClass_Instance)
                    End If
                Case Types.COMMAND_CLASS_METER_PULSE
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: METER PULSE")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: CLIMATE CONTROL SCHEDULE")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_SWITCH_BINARY
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SWITCH BINARY")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                ' Multilevel switch frames split on the command byte: 4 and 5 go to
                ' NodeChangeEvent_LevelChange, anything else is enqueued like the other classes.
                Case Types.COMMAND_CLASS_SWITCH_MULTILEVEL

                    ' A start level change needs at least four bytes because the start level is
                    ' read from Payload(3).
                    If Payload(1) = 4 Then
                        If Payload.Length < 4 Then
                            If gDebugLog Then LogDebugNC("Switch Multilevel START Level Change did not have enough data in the frame to process.")
                        Else
                            Try
                                ' Worked example of the bit tests below: Payload(2) = &H60 gives
                                ' 96 And 64 = 64 and 96 And 32 = 32, so both Up_Down and
                                ' Ignore_Start_Level are True.
                                If gDebugLog Then LogDebugNC("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_START_LEVEL_CHANGE of ApplicationCommandHandler")
                                ' (Byte3 and 64) (0x40) tests the Up/Down boolean
                                Dim Up_Down As Boolean = (Payload(2) And 64) <> 0
                                ' (Byte3 and 32) (0x20) tests the Ignore Start Level boolean
                                Dim Ignore_Start_Level As Boolean = (Payload(2) And 32) <> 0
                                ' Payload(3) is the desired start level
                                NodeChangeEvent_LevelChange(NodeID, True, Up_Down, Ignore_Start_Level, Payload(3), Payload(0), Instance, Payload)
                            Catch ex As Exception
                                LogError("In ApplicationCommandHandler MULTILEVEL_START_LEVEL_CHANGE: " & ex.Message)
                            End Try
                        End If

                    ElseIf Payload(1) = 5 Then
                        ' A stop frame carries no level, so the call passes False for start,
                        ' direction and ignore flags and 0 as the level.
                        Try
                            If gDebugLog Then LogDebugNC("NodeChangeEvent being called from MULTILEVEL:SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE of ApplicationCommandHandler")
                            NodeChangeEvent_LevelChange(NodeID, False, False, False, &H0, Payload(0), Instance, Payload)
                        Catch ex As Exception
                            LogError("In ApplicationCommandHandler MULTILEVEL_START_LEVEL_CHANGE: " & ex.Message)
                        End Try
                    Else
                        If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SWITCH MULTILEVEL")
                        Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                    End If

                Case Types.COMMAND_CLASS_DOOR_LOCK
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: DOOR LOCK")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_DOOR_LOCK_LOGGING
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: DOOR LOCK LOGGING")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_LOCK
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: LOCK")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_METER
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: METER")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_SENSOR_ALARM
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR ALARM")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_SENSOR_BINARY
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR BINARY")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)
                Case Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                    If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: SENSOR MULTILEVEL - CHECKING PAYLOAD")
                    ' Sensor multilevel frames use the device's stored instance, so a report is
                    ' applied to the endpoint found for it even if the frame's instance differs.
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, zd.ZWData.CommandClass_Instance)
                Case Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: SCENE ACTUATOR CONF")
                    ' Difficult to predict instance here.
                    Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, Payload, zd.ZWData.CommandClass_Instance)
                Case Types.COMMAND_CLASS_HAIL
                    ' Take this as a HAIL
                    ' If this is a Leviton Wall Controller, it will respond to the HAIL with Scene Command Class.  Ignore.
                    If gDebugLog Then LogDebugNC("Node change received HAIL from " & NodeID.ToString & ", " & DeviceName(zd.dvRef))
                    ' A HAIL triggers a status request only for a valid node that is not set to
                    ' ignore HAIL, and never for the two controller types checked below.
                    If ValidNode(NodeID) Then
                        If Not IgnoreHAIL(NodeID) Then
                            If IsCooperSceneController(zd) Or IsLevitonWallController(zd) Then
                                If gDebugLog Then LogDebugNC("HAIL Ignored from node " & NodeID.ToString & ", device is a controller (" & DeviceName(zd.dvRef) & ")")
                            Else
                                If gDebugLog Then LogDebugNC("Received HAIL from " & NodeID.ToString & ", requesting status.")
                                ' The HAIL is answered by asking the device for its current level
                                ' instead of enqueuing the frame.
                                zd.API.Request_Node_Level(zd, True, False)
                            End If
                        End If
                    End If
                Case Types.COMMAND_CLASS_BATTERY
                    If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL Z-Wave Node Change HANDLING COMMAND CLASS: BATTERY")
                    Set_New_Level_Enqueue(zd, Command_Class, Payload, Instance)

                Case Types.COMMAND_CLASS_SCENE
                    If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: SCENE ACTIVATION")

                    ' doSetLevel decides whether the scene is acted on at all; nothing in this
                    ' case runs when it stays False.
                    Dim doSetLevel As Boolean = False
                    ' The scene number is the third payload byte.
                    Dim sceneNumber As Byte = Payload(2)

                    ' Often Leviton polls do not match reports.  If the same Leviton Report is received, Ignore any scene report received
                    ' unless it is a repeat of the last scene report set.
                    If IsLevitonWallController(zd) Then
                        ' For the wall controller type a scene is acted on only when it repeats
                        ' LastSceneSet, which is updated further down when a scene is applied; for
                        ' example a scene 3 report is ignored unless the last scene set was 3.
                        If sceneNumber = LastSceneSet Then
                            doSetLevel = True
                        End If
                    Else
                        doSetLevel = True
                    End If


                    ' Scene triggers are checked first, then the device-type branches below decide
                    ' how device values change.
                    If doSetLevel Then
                        Try
                            If HSPI.CheckSceneTrigger(MyNetwork.HomeID, sceneNumber) Then
                                LogInfo("Z-Wave scene " & sceneNumber.ToString & " on Network " & MyNetwork.HomeID & " triggered HomeSeer event(s).")
                            End If
                        Catch ex As Exception
                            LogError("Exception in NodeChangeEvent calling CheckSceneTrigger for Scene ID " & sceneNumber.ToString & " on Network " & MyNetwork.HomeID & ": " & ex.Message)
                        End Try

                        ' Scene 0 is still offered to scene triggers above but is not logged as a
                        ' received activation.
                        If sceneNumber = 0 Then
                            'Coopercooper sends a Scene Activation message with value 0 when the device is registered with the Network
                        Else
                            LogInfo("Received a Scene Activation for Scene ID " & sceneNumber)
                        End If

                        ' For the panic button match any non-zero scene sets the value to 255; for
                        ' the key fob match the value becomes the scene number; both skip scene 0.
                        If IsAeonPanicButton(zd) Then
                            If sceneNumber > 0 Then UpdateValueMarkChange(zd, 255, "", "", "", False) ' 3 buttons on the Aeon panic button unlabeled
                        ElseIf IsAeonKeyFob(zd) Then
                            If sceneNumber > 0 Then UpdateValueMarkChange(zd, sceneNumber, "", "", "", False)  ' Aeon Minimote does not send off after on.
                        ElseIf IsAeonMinimote(zd) Then
                            ' For this match a non-zero scene records LastSceneSet and
                            ' LastSceneLevel and enqueues the frame under the device's own class
                            ' and instance.
                            If sceneNumber > 0 Then
                                LastsceneSet = sceneNumber
                                LastSceneLevel = 255
                                Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, Payload, zd.ZWData.CommandClass_Instance)
                            End If
                        ElseIf IsFibaroDimmer2(zd) Then
                            ' For the dimmer match the scene number becomes the device value
                            ' without the zero check, so scene 0 writes 0.
                            UpdateValueMarkChange(zd, sceneNumber, "", "", "", False)
                        Else
                            ' Every other device type is handled by scanning all HomeSeer devices
                            ' on the node for a configured scene number that matches.
                            Dim hsd() As clsZWaveDevice = Nothing
                            Try
                                ' A lookup exception means no devices to scan.
                                hsd = Find_Devices_Using_ZWave_NodeID(NodeID)
                            Catch ex As Exception
                                hsd = Nothing
                            End Try

                            If hsd IsNot Nothing Then
                                If hsd.Length > 0 Then
                                    ' The loop reuses zd as its variable, so after this point zd
                                    ' refers to the last device scanned rather than the one
                                    ' matched earlier.
                                    For Each zd In hsd
                                        If gDebugLog Then LogDebugNC("Checking device " & DeviceName(zd.dvRef) & " for matching Scene IDs to scene: " & sceneNumber.ToString)
                                        ' Devices on nodes that support scene actuator
                                        ' configuration are passed over; only the others use the
                                        ' stored scene number.
                                        If MyNetwork IsNot Nothing Then
                                            ' This feature is only allowed for devices that do not support Scene Activation/Actuator Configuration.  
                                            If MyNetwork.NodeSupportsClass(zd, Types.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then
                                                ' Skip Nodes that Support the Scene Actuator Command Class.  

                                            Else
                                                Dim Scene As clsZWScene = Nothing
                                                ' A device with no scene number, meaning a value
                                                ' below 1, takes no part in matching.
                                                Dim SceneNumberOnDevice As Byte = Get_Scene_Number_From_Device(zd)
                                                If SceneNumberOnDevice < 1 Then
                                                    Continue For
                                                End If
                                                ' On a match the device is treated as switched on:
                                                ' LastSceneSet and LastSceneLevel 255 are recorded
                                                ' and the frame is enqueued under the device's own
                                                ' class and instance.
                                                If SceneNumberOnDevice = sceneNumber Then
                                                    LastsceneSet = sceneNumber
                                                    LastSceneLevel = 255
                                                    Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, Payload, zd.ZWData.CommandClass_Instance)

                                                    ' For a manual scene each stored entry with a delay
                                                    ' is turned into a one-shot HomeSeer event; a
                                                    ' non-manual scene is only logged.
                                                    If zd.ZWData.Scene IsNot Nothing Then
                                                        If zd.ZWData.Scene.IsManual Then
                                                            If zd.ZWData.Scene.Count > 0 Then
                                                                For Each sd As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array
                                                                    If sd Is Nothing Then
                                                                        ' This should not happen.  
                                                                    Else
                                                                        ' Entries with a delay below 1 schedule nothing.
                                                                        If sd.Delay < 1 Then
                                                                            ' No delay means the device is manually operated and manually returned to the proper state.
                                                                        Else
                                                                            Dim SD_Target As clsZWaveDevice
                                                                            ' The first device found for the entry's node is the
                                                                            ' one whose control is added to the event; an entry
                                                                            ' whose node has no device is skipped.
                                                                            SD_Target = Find_First_Device_Using_ZWave_NodeID(sd.NodeID)
                                                                            If SD_Target Is Nothing Then
                                                                                Continue For
                                                                            End If

                                                                            Dim newEventRef As Integer = 0
                                                                            ' A new HomeSeer event is created for each delayed
                                                                            ' entry, named after the target device and placed in
                                                                            ' a fixed group.
                                                                            newEventRef = hs.NewEventGetRef(DeviceName(SD_Target) & " (Delayed Action)", "Delayed Z-Wave Device Actions", "")
                                                                            Dim interval As Integer
                                                                            Dim dNow As Date
                                                                            Dim dTarget As Date
                                                                            interval = sd.Delay
                                                                            ' DeleteAfterTrigger_Set is applied before the
                                                                            ' action is added, so the event is marked for
                                                                            ' removal after it fires.
                                                                            hs.DeleteAfterTrigger_Set(newEventRef)
                                                                            ' The target's controls are fetched once and
                                                                            ' searched below for the control that matches the
                                                                            ' stored level.
                                                                            Dim ColControls As HomeSeerAPI.CAPI.CAPIControl() = hs.CAPIGetControlEx(SD_Target.dvRef, False)
                                                                            ' Below variable is used in both the try section and the catch section.  Used to cross the dropping of the stack
                                                                            Dim foundControl As Boolean = False
                                                                            ' ctrl is declared outside the loop so the matched
                                                                            ' control is still available when the action is
                                                                            ' added after the loop.
                                                                            Dim ctrl As CAPI.CAPIControl = Nothing
                                                                            Dim useLevel As Double 'Used in both the Try and the Catch sections
                                                                            ' If reading the level fails, foundControl is set to
                                                                            ' True here purely as a skip flag, so the search and
                                                                            ' action block below does not run.
                                                                            Try
                                                                                useLevel = sd.Level
                                                                            Catch ex As Exception
                                                                                foundControl = True    'Ignore this action. 
                                                                            End Try

                                                                            If Not foundControl Then
                                                                                'find the status control with this value
                                                                                For Each ctrl In ColControls
                                                                                    If ctrl Is Nothing Then
                                                                                    Else
                                                                                        ' Matching is done on the level's text: 255 or 99
                                                                                        ' match a control labeled ON, 100 matches ON LAST
                                                                                        ' LEVEL, and 0 matches a control whose value is 0,
                                                                                        ' with labels compared trimmed and in upper case.
                                                                                        Select Case sd.Level.ToString
                                                                                            Case "255", "99"
                                                                                                If ctrl.Label.Trim.ToUpper = "ON" Then
                                                                                                    foundControl = True
                                                                                                    Exit For
                                                                                                End If
                                                                                            Case "100"
                                                                                                If ctrl.Label.Trim.ToUpper = "ON LAST LEVEL" Then
                                                                                                    foundControl = True
                                                                                                    Exit For
                                                                                                End If
                                                                                            Case "0"
                                                                                                If ctrl.ControlValue = 0 Then
                                                                                                    foundControl = True
                                                                                                    Exit For
                                                                                                End If
                                                                                            Case Else
                                                                                                ' Any other level matches a range control that
                                                                                                ' contains it, for example level 40 against a range
                                                                                                ' of 1 to 98, or else a control whose label contains
                                                                                                ' dim and whose value equals the level.
                                                                                                If ctrl.ControlType = Enums.CAPIControlType.ValuesRange Then
                                                                                                    If ctrl.Range Is Nothing Then
                                                                                                        Continue For
                                                                                                    Else
                                                                                                        If useLevel >= ctrl.Range.RangeStart And useLevel <= ctrl.Range.RangeEnd Then
                                                                                                            foundControl = True
                                                                                                            Exit For
                                                                                                        End If
                                                                                                    End If
                                                                                                Else
                                                                                                    ' Controls without a label cannot be matched by the
                                                                                                    ' dim rule and are skipped.
                                                                                                    If StringIsNullOrEmpty(ctrl.Label) Then Continue For
                                                                                                    If ctrl.Label.ToLower.Contains("dim") And CInt(ctrl.ControlValue) = sd.Level Then
                                                                                                        foundControl = True
                                                                                                        Exit For
                                                                                                    End If
                                                                                                End If
                                                                                        End Select
                                                                                    End If
                                                                                Next

                                                                                ' If no control matched, no action is added and
                                                                                ' nothing is scheduled, even though the event was
                                                                                ' already created.
                                                                                If foundControl Then
                                                                                    Dim tEvent As String = ""
                                                                                    'add the control to the new event
                                                                                    tEvent = hs.AddDeviceActionToEvent(newEventRef, ctrl)
                                                                                    ' AddDeviceActionToEvent returns error text; Nothing
                                                                                    ' or blank is treated as success.
                                                                                    If tEvent Is Nothing Then tEvent = ""

                                                                                    If Not String.IsNullOrEmpty(tEvent.Trim) Then
                                                                                        LogError("Error invoking HomeSeer device action for non-scene devices.  Returned error is " & tEvent)
                                                                                    Else
                                                                                        'need to see if this event was triggered with a delay
                                                                                        If interval > 0 Then
                                                                                            dNow = System.DateTime.Now
                                                                                            ' The event's time trigger is set to now plus the
                                                                                            ' entry's delay in seconds; a delay of 30 fires the
                                                                                            ' event about 30 seconds after the scene report.
                                                                                            dTarget = dNow.AddSeconds(interval)
                                                                                            hs.EventSetTimeTrigger(newEventRef, dTarget)
                                                                                        Else
                                                                                            'trigger the event now
                                                                                            hs.TriggerEventByRef(newEventRef)
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If

                                                                    End If 'Not SD is nothing
                                                                Next
                                                            End If
                                                        ElseIf Not zd.ZWData.Scene.IsManual Then
                                                            ' A non-manual scene needs no delayed actions; it is
                                                            ' only logged, and only when OKToLog allows it for
                                                            ' that device.
                                                            If OKToLog(zd) Then
                                                                LogInfo(DeviceName(zd) & " is running Z-Wave Saved Scene " & zd.ZWData.Scene.SceneName)
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' Outside of the SceneDSC situation.  This condition is when the device changes in 
                                                    ' reaction to a change that causes that change to duplicate in another control
                                                    ' This section provides that ability for Leviton 51R15 Wall Controllers.
                                                    If zd.devValue = 255 Then
                                                        ' When the scene does not match this device, a wall
                                                        ' controller that is currently on at 255 is turned
                                                        ' off through the scene-off handler.
                                                        If IsLevitonWallController(zd) Then
                                                            If gDebugLog Then LogDebugNC("Calling SET_NEW_LEVEL from NodeChangeEvent for SCENE ON")

                                                            ' The set-level data is built by hand and passed
                                                            ' straight to Set_New_Level_Real_CC_SCENE_OFF, so
                                                            ' this path runs immediately rather than through the
                                                            ' queue used elsewhere.
                                                            Dim SetLevelObject As New SetLevelData
                                                            SetLevelObject.zd = zd
                                                            SetLevelObject.ccType = zd.ZWData.CommandClass
                                                            SetLevelObject.Frame = Payload
                                                            SetLevelObject.Instance = zd.ZWData.CommandClass_Instance
                                                            Set_New_Level_Real_CC_SCENE_OFF(SetLevelObject, zd)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If

                Case Types.COMMAND_CLASS_BASIC
                    If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC")

                    ' For a parent device matching the manufacturer, product type, product ID and
                    ' subtype below, every Basic frame first triggers a full level refresh and
                    ' waits for it.
                    If zd.PARENT Then
                        If zd.ZWRoot.Manufacturer_ID = 30 Then
                            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then  ' Fibaro 2-in-1
                                If zd.ZWData.ccs_SubType = &H63 Then    ' The temperature sensor does not respond to BINARY SWITCH GETS
                                    zd.API.App.GetAllLevels(zd, ZW_ConstantsEnums.eWaitOrNot.Wait, False, True, Nothing)
                                End If
                            End If
                        End If
                    End If

                    ' Command 2 is answered with a Basic report; other Basic commands fall to the
                    ' Set or Report check below.
                    If Payload(0) = Types.COMMAND_CLASS_BASIC And Payload(1) = 2 Then
                        Dim nif As ZWaveAPI = Nothing
                        ' receivedValue starts as an empty array and is only passed through to
                        ' MASTER_Send_Data.
                        Dim receivedValue(-1) As Byte
                        ' For the models matched here the reply reflects the HomeSeer device
                        ' value; every other model always answers on.
                        If (zd.ZWRoot.Manufacturer_ID = 26 And zd.ZWRoot.Manufacturer_Prod_Type = 21314) Or
                                (zd.ZWRoot.Manufacturer_ID = 122 And zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1) Or
                                (zd.ZWRoot.Manufacturer_ID = 122 And zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 2) Or
                                (zd.ZWRoot.Manufacturer_ID = 122 And zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 4) Then
                            If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - DEVICE REQUESTING LEVEL")
                            ' A value below 1, or a value HomeSeer marks invalid, answers 0; for
                            ' example a value of 50 answers &HFF and a value of 0 answers 0.
                            Dim TurnOnOrOff As Byte = If(zd.devValue < 1 Or Util.DeviceInvalidValue(zd.dvRef), 0, &HFF)

                            Dim frame As Byte() = FrameGenerator.Zw_BasicReportFrame(TurnOnOrOff)
                            ' The reply goes through the node interface the device manager holds
                            ' for this node and network; if none is found, no reply is sent.
                            nif = DM.GetNodeIF(NodeID, MyNetwork.HomeID)
                            ' The reply uses the security and CRC16 overrides worked out from the
                            ' receive flags at the top, so it matches the encapsulation of the
                            ' incoming frame.
                            If nif IsNot Nothing Then nif.MASTER_Send_Data(NodeID, -1, frame, False, Types.Undefined, Nothing, receivedValue, False, Override_SecureTrans, Override_CRC16Secure, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                        Else
                            If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - DEVICE REQUESTING LEVEL (RESPOND ON)")
                            ' The fixed three-byte reply is a Basic report with value &HFF, built
                            ' by hand with the same layout the generator produces above.
                            Dim frame As Byte() = New Byte(2) {}
                                frame(0) = Types.COMMAND_CLASS_BASIC
                                frame(1) = &H3
                                frame(2) = &HFF
                                ' A device asked for poll on a class or channel not supported by the device, and the device is returning a report to identify itself as on.
                                nif = DM.GetNodeIF(NodeID, MyNetwork.HomeID)
                                If nif IsNot Nothing Then nif.MASTER_Send_Data(NodeID, -1, frame, False, Types.Undefined, Nothing, receivedValue, False, Override_SecureTrans, Override_CRC16Secure, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                            End If
                        Else
                            ' Commands 1 and 3 are applied as a level through
                            ' NodeChangeEvent_SetLevel; any other Basic command is ignored.
                            If Payload(1) = 1 Or Payload(1) = 3 Then    'Payload(2) frame(2)  Target Value is current.
                                If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - BASIC SET or REPORT")
                                NodeChangeEvent_SetLevel(zd, NodeID, Payload)
                            End If
                        End If

                ' Any class without its own case, including one remapped from Basic above, is
                ' applied through NodeChangeEvent_SetLevel with the unchanged payload.
                Case Else

                If gDebugLog Then LogDebugNC("Z-Wave Node Change HANDLING COMMAND CLASS: BASIC - FALL THROUGH CALL")
                NodeChangeEvent_SetLevel(zd, NodeID, Payload)

            End Select

            '// =====================================================================================================================================================
#End Region
            '// =====================================================================================================================================================

        Catch e1 As ThreadAbortException
            ' A thread abort is not logged; the runtime raises it again at the end of this Catch,
            ' so the closing debug lines below are not written in that case.
            Exit Try
        Catch ex As Exception
            ' Other exceptions are written to the debug output and logged, and the method then
            ' ends normally.
            Debug.Print("Exception {0}", ex.ToString())
            LogError("Z-Wave Node Level Change experienced an error(): " & ex.Message)
        End Try
        ' These closing lines are reached only after normal completion of the Try or a handled
        ' exception, never after one of the early Exit Sub returns.
        If gDebugLog Then LogDebugNC("Z-Wave Node Change EXIT")

        If gDebugLog Then LogDebugNC("Z-Wave --------------------------------------------------------------------------------------------------------------------------------------------------------------")

    End Sub

#End Region

End Class
End Namespace
