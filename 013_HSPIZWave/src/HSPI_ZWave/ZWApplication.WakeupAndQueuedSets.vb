' Builds Z-Wave set commands for devices, either sending them through the interface or holding
' them as raw frames on the root device's wake-up queue (WakeUp_CQ). The association helpers work
' on the parent (root) device: they pick the interface's controller node as the destination and
' choose an endpoint, then pass the work to the association set and remove routines. Each _Wakeup
' function follows the same steps: check the device, build the frame, create the queue if it is
' missing, add a GENERIC_SEND_BYTES item and log a readable value. The indicator function posts to
' the API command queue and polls for completion. The notification function groups devices by
' notification type before sending.
Imports Newtonsoft.Json
Imports System.IO.Ports
Imports System.Timers
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports System.Data.SQLite

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
Partial Class ZWApplication

    ''' <summary>
    ''' Returns a status string from ASSOCIATION_ASSOCIATION_SET, or a failure message when the
    ''' source device, its node ID, its parent or the interface node is unusable, or when the device
    ''' supports neither association class.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(ByRef zd As clsZWaveDevice, ByVal group As Byte, Optional ByVal Priority As Boolean = False, Optional ByVal DestEndPoint As Byte = 0) As String
        ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer = ""
        Dim res As String = ""

        Dim ANE As New AssNodeEnd

        If zd Is Nothing Then
            Return "Association Failed - invalid source device."
        End If

        If zd.ZWData Is Nothing Then
            Return "Association Failed - invalid source device."
        End If

        If InvalidNode(zd.Node_ID) Then
            Return "Association Failed - invalid Node ID in " & DeviceName(zd.dvRef)
        End If

        ' Associations are set on the physical node, so an endpoint child is replaced by its
        ' parent before any checks or sends.
        Dim zdParent As clsZWaveDevice = Nothing

        If zd.PARENT Then
            zdParent = zd
        Else
            zdParent = zd.GetParent()
        End If

        If zdParent Is Nothing Then
            Return "Association Failed - could not find parent for " & DeviceName(zd)
        End If

        ' Support for either class is enough; the call fails only when both multi-channel
        ' association and plain association are missing.
        If zdParent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) = False Then
            If zdParent.ZWRoot.CheckClass(Types.COMMAND_CLASS_ASSOCIATION_V1) = False Then
                'device doesn't support associations
                Return "Association Failed - " & DeviceName(zd.dvRef) & " does not support Associations."
            End If
        End If

        ' The association destination is the controller node of the interface that owns the
        ' parent, not the source device's node.
        ANE.Node = zdParent.API.CTRL_Node

        If InvalidNode(ANE.Node) Then Return "Association failed, bad interface node ID."

        ' An explicit DestEndPoint takes priority, otherwise the device's command class instance
        ' is used. For example, DestEndPoint 0 with instance 2 gives endpoint 2. When both are 0,
        ' no endpoint is assigned and the log omits the EP part.
        If DestEndPoint > 0 Then
            ANE.Endpoint = DestEndPoint
        Else
            If zd.ZWData IsNot Nothing Then
                If zd.ZWData.CommandClass_Instance > 0 Then
                    ANE.Endpoint = CByte(zd.ZWData.CommandClass_Instance)
                End If
            End If
        End If

        LogDebug("Association Add to HomeSeer: Associating node " & zd.Node_ID.ToString & ", with HomeSeer interface at node " & ANE.Node.ToString & IIf(ANE.Endpoint > 0, ", EP: " & ANE.Endpoint.ToString, ""))

        Try
            res = ASSOCIATION_ASSOCIATION_SET(zdParent, ANE, group, Priority)
            Return res
        Catch ex As ThreadAbortException
            Return res
        Catch ex As Exception
            Return "Association failed. " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Removes the interface node from the parent's association group. Missing devices and parents
    ''' return "ERROR", and a bad interface node returns a longer message. The remove form is chosen
    ''' by whether multi-channel association is supported.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_SET_Remove_HomeSeer(ByVal zd As clsZWaveDevice, ByVal group As Integer, Optional ByVal EndPoint As Byte = 0) As String
        If zd Is Nothing Then Return "ERROR"
        If InvalidNode(zd.Node_ID) Then Return "ERROR"

        Dim zdParent As clsZWaveDevice = Nothing

        If zd.PARENT Then
            zdParent = zd
        Else

            zdParent = zd.GetParent()

        End If

        If zdParent Is Nothing Then Return "ERROR"

        Dim ifnode As Byte = zdParent.API.CTRL_Node
        If InvalidNode(ifnode) Then Return "Association_Remove failed, invalid interface Node ID"

        ' EndPoint is a Byte, so below 1 means 0; in that case the device's command class instance
        ' is used when it is above 0.
        If EndPoint < 1 Then
            If zd.ZWData IsNot Nothing AndAlso zd.ZWData.CommandClass_Instance > 0 Then
                EndPoint = CByte(zd.ZWData.CommandClass_Instance)
            End If
        End If

        Dim res As String = ""

        ' The multi-channel form carries node and endpoint pairs. The plain association form
        ' carries only node IDs, so the endpoint worked out above is not sent on that path.
        If zdParent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
            Dim ANE(0) As AssNodeEnd

            ANE(0).Node = ifnode
            ANE(0).Endpoint = EndPoint

            MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(zdParent, CByte(group), ANE, res)

        Else

            Dim ane2(0) As Byte

            ane2(0) = ifnode

            ASSOCIATION_ASSOCIATION_REMOVE(zdParent, CByte(group), ane2, res)

        End If

        ' res starts empty and is returned after whichever remove routine ran.
        Return res

    End Function

    ''' <summary>
    ''' Queues a Basic Set frame for the device and returns True once it is enqueued and logged. It
    ''' returns False for a missing device, missing ZWData or an invalid node, and also when an
    ''' exception occurs inside the Try.
    ''' </summary>
    Friend Shared Function BASIC_BASIC_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_BasicSetFrame(SetValue)

        ' The queue is created on first use and hangs off the root device, so every wake-up item
        ' for that device and its children ends up in one queue.
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim svstr As String = ""
            ' This only shapes the log text, since the frame is already built. Values 1 to 98
            ' print as-is, 99 prints as full on and 255 as on; 100 to 254 print as plain numbers.
            Select Case SetValue
                Case 0
                    svstr = "0 (Off)"
                Case 1 To 98
                    svstr = SetValue.ToString
                Case 99
                    svstr = "99 (On Full)"
                Case 255
                    svstr = "255 (On)"
                Case Else
                    svstr = SetValue.ToString
            End Select
            LogInfo(zd.API.gFriendlyName & ": Basic Set Value " & svstr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Queues the frame from Zw_BasicWindowCoveringStartLevelChangeFrame built from SetValue, using
    ''' the same validation, queue creation and return rules as the Basic Set version.
    ''' </summary>
    Friend Shared Function BASICWINDOW_BASICWINDOW_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_BasicWindowCoveringStartLevelChangeFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately

            LogInfo(zd.API.gFriendlyName & ": Basic Set Value " & SetValue.ToString & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Queues a door lock operation frame. The log names 0 as unlocked and 255 as locked, and shows
    ''' any other value as a number.
    ''' </summary>
    Friend Shared Function DOOR_LOCK_DOOR_LOCK_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_DoorLockOperationSetFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim svstr As String = ""
            Select Case SetValue
                Case 0
                    svstr = "0 (Unlocked)"
                Case 255
                    svstr = "255 (Locked)"
                Case Else
                    svstr = SetValue.ToString
            End Select

            LogInfo(zd.API.gFriendlyName & ": Value " & svstr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' With DoNotQueueCommand the indicator is set directly. Otherwise a SET_INDICATOR entry goes
    ''' onto the API command queue and this thread waits for it, so the caller blocks for up to two
    ''' minutes.
    ''' </summary>
    Friend Function INDICATOR_INDICATOR_SET_Queued(ByVal nodeid As Integer, ByVal value As Byte, Optional ByVal DoNotQueueCommand As Boolean = False) As Boolean
        LogDebug("Set_Indicator_Real, nodeid: " & nodeid.ToString & " DoNotQ=" & DoNotQueueCommand.ToString)

        If DoNotQueueCommand = True Then
            Return INDICATOR_INDICATOR_SET(nodeid, value)
        End If

        Dim zwcmd_entry As New zwque_entry
        Dim data_bytes(0) As Byte
        Dim sw As New Stopwatch
        Dim res As Boolean

        Try
            zwcmd_entry.command_type = ZW_ConstantsEnums.command_type_values.SET_INDICATOR
            data_bytes(0) = value
            ' CByte fails for a nodeid outside 0 to 255; the general handler below logs that and
            ' returns False.
            zwcmd_entry.NodeID = CByte(nodeid)
            zwcmd_entry.data_bytes = data_bytes
            zwcmd_entry.wait = False
            zwcmd_entry.zd = Nothing
            zwcmd_entry.Func_ID = 0
            mvarAPI.zwCmdQ.Enqueue(zwcmd_entry)
            ' The event is signaled only after the entry is enqueued, so whatever waits on ARE
            ' finds the entry when it wakes.
            mvarAPI.ARE.Set()

            sw.Start()
            ' completed is checked every 50 ms until 120000 ms have passed. A timeout raises
            ' nothing; response_boolean is returned as it stands, whether or not the entry
            ' completed.
            Do
                If zwcmd_entry.completed Then Exit Do
                DoWait(50)
            Loop While sw.ElapsedMilliseconds < 120000
            res = zwcmd_entry.response_boolean

            Return res
        Catch ex As ThreadAbortException
            Return False
        Catch ex As Exception
            LogError("Z-Wave Set_Indicator_Real failed, " & ex.Message)
            Return False
        End Try
    End Function

    Friend Shared Function LOCK_LOCK_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_LockSetFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim svstr As String = ""
            Select Case SetValue
                Case 0
                    svstr = "0 (Unlocked)"
                Case 255
                    svstr = "255 (Locked)"
                Case Else
                    svstr = SetValue.ToString
            End Select

            LogInfo(zd.API.gFriendlyName & ": Lock Value " & svstr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns -1 for a null or empty list and 0 otherwise, unless a group send reports a negative
    ''' result, in which case it returns -1. Items with no device or no ZWData are dropped before
    ''' grouping.
    ''' </summary>
    Friend Function NOTIFICATION_NOTIFICATION_SET(ByVal AlarmStatus As Byte, ByRef NodeList As List(Of ZWExecSet), Optional noqueue As Boolean = False) As Integer
        Dim cc As Byte
        Dim data(3) As Byte
        Dim result, pass_res As Integer

        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return -1

        result = 0

        Dim nlist As List(Of ZWExecSet) = Nothing
        Dim nlist2 As List(Of ZWExecSet) = Nothing
        Dim work_list As New List(Of ZWExecSet)

        For Each item In NodeList
            If item.zd Is Nothing Then Continue For
            If item.zd.ZWData Is Nothing Then Continue For
            work_list.Add(item)
        Next

        ' Each pass takes the notification type of the first remaining item and moves every item
        ' of that type into nlist, leaving the rest in work_list. For types A, B, A, pass one
        ' sends to both A items and pass two to the B item. If no valid items remain, work_list(0)
        ' throws, the loop exits and 0 is returned.
        Do
            Try
                cc = work_list(0).zd.ZWData.ccs_Type
            Catch
                Exit Do
            End Try

            If nlist Is Nothing Then
                nlist = New List(Of ZWExecSet)
            Else
                nlist.Clear()
            End If

            If nlist2 Is Nothing Then
                nlist2 = New List(Of ZWExecSet)
            Else
                nlist2.Clear()
            End If

            ' work_list is copied into nlist2 so it can be cleared and refilled with the
            ' non-matching items while nlist2 is read.
            For Each item In work_list
                nlist2.Add(item)
            Next

            work_list.Clear()

            For Each item In nlist2
                If item.zd.ZWData.ccs_Type = cc Then
                    nlist.Add(item)
                Else
                    work_list.Add(item)
                End If
            Next

            If nlist IsNot Nothing Then

                If nlist.Count > 0 Then

                    ' The frame is the notification command class, command 6, the group's
                    ' notification type, then AlarmStatus.
                    data(0) = Convert.ToByte(Types.COMMAND_CLASS_NOTIFICATION)
                    data(1) = 6
                    data(2) = cc
                    data(3) = AlarmStatus

                    pass_res = mvarAPI.gZWave.Send_To_Collection(nlist, data, noqueue, False)

                    ' A failing group marks the result -1, but the remaining groups are still
                    ' sent.
                    If pass_res < 0 Then
                        result = -1
                    End If

                End If

            End If

        Loop Until work_list Is Nothing OrElse work_list.Count = 0

        Return result
    End Function

    ''' <summary>
    ''' Unlike the other wake-up setters, this one also requires the root device to report the Wake
    ''' Up class. The frame is built here from the device's notification type rather than by
    ''' FrameGenerator.
    ''' </summary>
    Friend Shared Function NOTIFICATION_NOTIFICATION_SET_Wakeup(ByVal AlarmStatus As Byte, ByRef zd As clsZWaveDevice) As Boolean
        Dim data(3) As Byte

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.CheckClass(Types.COMMAND_CLASS_WAKE_UP) = False Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        data(0) = Convert.ToByte(Types.COMMAND_CLASS_NOTIFICATION)
        data(1) = 6
        data(2) = zd.ZWData.ccs_Type
        data(3) = AlarmStatus

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = data

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            ' The log shows the enum name with underscores turned into spaces; a type not defined
            ' in the enum is shown as "(Unknown=n)".
            Dim typestr As String = CType(data(2), ZW_NOTIFICATION_TYPE).ToString.Replace("_", " ")
            If Not System.Enum.IsDefined(GetType(ZW_NOTIFICATION_TYPE), data(2)) Then
                typestr = "(Unknown=" & data(2).ToString & ")"
            End If

            LogInfo(zd.API.gFriendlyName & ": Notification Type " & typestr & ", Status " & AlarmStatus.ToString & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Only 0 (off) and 255 (on) are accepted; any other value returns False before anything is
    ''' queued.
    ''' </summary>
    Friend Shared Function SWITCH_BINARY_SWITCH_BINARY_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        If SetValue <> 0 And SetValue <> 255 Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_SwitchBinarySetFrame(SetValue)

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim svstr As String = ""
            Select Case SetValue
                Case 0
                    svstr = "0 (Off)"
                Case 255
                    svstr = "255 (On)"
                Case Else
                    svstr = SetValue.ToString
            End Select

            LogInfo(zd.API.gFriendlyName & ": Switch Binary Value " & svstr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds the multilevel set frame by hand. A fourth duration byte, taken from DimmingDuration,
    ''' is added only when a version above 1 is known for the device.
    ''' </summary>
    Friend Shared Function SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SET_Wakeup(ByVal SetValue As Byte, ByRef zd As clsZWaveDevice) As Boolean
        Dim data() As Byte

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim supports_duration As Boolean = False

        ' Any error while checking the version is ignored and leaves supports_duration False,
        ' which gives the three-byte frame.
        Try
            ' Version comes from the device data first, then from the network's record. For
            ' example, device version 1 with a network record of 2 still yields the four-byte
            ' frame {class, 1, value, duration}.
            If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL_V3 Then
                If zd.ZWData.CommandClass_Version > 1 Then
                    supports_duration = True
                Else
                    If zd.API.MyNetwork.CCVersion(zd.Node_ID, Types.COMMAND_CLASS_SWITCH_MULTILEVEL_V3) > 1 Then
                        supports_duration = True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        If supports_duration Then
            ReDim data(3)
        Else
            ReDim data(2)
        End If

        data(0) = Types.COMMAND_CLASS_SWITCH_MULTILEVEL_V3 'command_class
        data(1) = 1 'command
        data(2) = SetValue 'value
        If supports_duration Then data(3) = zd.ZWData.DimmingDuration

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = data

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim svstr As String = ""
            Select Case SetValue
                Case 0
                    svstr = "0 (Off)"
                Case 1 To 98
                    ' Values 1 to 98 log as, for example, "50(Dim 50%)"; 255 logs as on at last
                    ' level.
                    svstr = SetValue.ToString & "(Dim " & SetValue.ToString & "%)"
                Case 99
                    svstr = "99 (On Full)"
                Case 255
                    svstr = "255 (On Last Level)"
                Case Else
                    svstr = SetValue.ToString
            End Select
            LogInfo(zd.API.gFriendlyName & ": Switch Multilevel Value " & svstr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Queues a thermostat fan mode frame built from the enum's byte value. The log drops the first
    ''' three characters of the member name and turns underscores into spaces.
    ''' </summary>
    Friend Shared Function THERMOSTAT_FAN_MODE_THERMOSTAT_FAN_MODE_SET_Wakeup(ByVal Mode As ZW_Thermostat_Fan_Mode_Type, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_ThermostatFanModeSetFrame(Convert.ToByte(Mode))

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim modestr As String = Mode.ToString.Substring(3).Replace("_", " ")
            LogInfo(zd.API.gFriendlyName & ": Thermostat Fan Mode " & modestr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Queues a thermostat mode frame from the enum's byte value, with the same validation, queue
    ''' creation and log-name trimming as the fan mode version.
    ''' </summary>
    Friend Shared Function THERMOSTAT_MODE_THERMOSTAT_MODE_SET_Wakeup(ByVal Mode As ZW_Thermostat_Mode_Type, ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim send_bytes() As Byte = FrameGenerator.Zw_ThermostatModeSetFrame(Convert.ToByte(Mode))

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim WU_QI As New clsWakeUp_Queue_Item

        WU_QI.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

        WU_QI.send_bytes = send_bytes

        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(WU_QI) 'enqueue command to send immediately
            Dim modestr As String = Mode.ToString.Substring(3).Replace("_", " ")
            LogInfo(zd.API.gFriendlyName & ": Thermostat Mode " & modestr & " has been added to the Wake-Up queue for " & DeviceName(zd))
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

End Class
End Namespace
