' Executes a batch of Z-Wave device commands by resolving each ZWExecSet to its device, command
' class and node, then either sending it at once or deferring it to a sleeping node's wake-up
' handling. ExecNow_ZWave_Util works in three phases that share the locals ret, v and
' ControlValue_Value. A sorting pass fills a send-now list, a wake-up list and a list of commands
' that cannot run. An immediate pass picks one command-class branch and calls the matching App or
' gZWave sender, and a wake-up pass hands each deferred command to a per-class queuing routine.
' Successes are counted in ret, failures set it to -1, and the caller receives the count or 0.
Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports HomeSeerAPI
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI


    ''' <summary>
    ''' Returns the number of commands the senders accepted or queued, or 0 when the batch is null
    ''' or empty, nothing usable remains, or the final total is negative. No_Queue is passed to most
    ''' immediate senders. For door lock logging it instead selects Wait when True and DoNotWait
    ''' when False. The wake-up queuing routines never receive it. During the sorting pass a
    ''' command's zd, CC and Node may be filled in from the device record.
    ''' </summary>
    Private Function ExecNow_ZWave_Util(ByRef colZ As List(Of ZW_ConstantsEnums.ZWExecSet), No_Queue As Boolean) As Integer

        ' Running total for the whole batch: accepted commands add to it and a failed call sets it
        ' to -1. Most branches use ret = IIf(ActionRet = -1, -1, ret + ActionRet), so a sender
        ' returning 3 on a fresh total gives 3 and one returning -1 gives -1.
        Dim ret As Integer
        ' Command class that selects the branch in both sending phases. Every command that passes
        ' the class check overwrites it, so the whole batch is dispatched under the class of the
        ' last such command. It stays 0 when no command gets that far.
        Dim v As Types
        ' A null or empty batch returns 0 before any logging or device lookup.
        If colZ Is Nothing Then Return 0
        If colZ.Count < 1 Then Return 0

        Dim Exec_ZW As ZW_ConstantsEnums.ZWExecSet
        Dim ControlValue_Value As Double

        Dim ActionRet As Integer
        ' wAction collects commands to send now, dontDoAnything those rejected for a zero class or
        ' an invalid node, and actionQ those for non-listening nodes that support Wake_Up.
        Dim wAction As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim dontDoAnything As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim actionQ As New List(Of ZW_ConstantsEnums.ZWExecSet)

        If gDebugLog Then Util.LogDebug("[[[ In ExecNow PROCESSING " & colZ.Count.ToString & " commands, NoQueue=" & No_Queue.ToString & " ]]]")
        ' Like v, this ends up holding the ControlValue of the last command that passed the class
        ' check. Later branches use this single value for every command in the batch, except where
        ' they read CAPI directly (colour strings, the rejection report, log labels).
        ControlValue_Value = -1

        'We are going to do things in order of CommandClass by handling the levels for BASIC SWITCH for each switch separately.
        'We will need all of the others grouped by command type. We will do this in the processing below.
        'We will then process these commands by command class.
        For Each Exec_ZW In colZ
            Try
                ' A command without a device record is looked up by its CAPI.Ref. A lookup that
                ' throws is treated the same as one that returns Nothing.
                If Exec_ZW.zd Is Nothing Then
                    Try
                        Exec_ZW.zd = DM.Device_Get(Exec_ZW.CAPI.Ref)
                    Catch ex As Exception
                        Exec_ZW.zd = Nothing
                    End Try

                    ' A command whose device cannot be found is dropped without joining any list,
                    ' so it is neither sent nor reported as invalid below.
                    If Exec_ZW.zd Is Nothing Then
                        Util.LogDebugExec("Device eliminated because it is NOTHING")
                        Continue For
                    End If
                End If

                ' An explicit CC on the command wins; only a zero CC falls back to the class
                ' stored on the device's ZWData.
                If Exec_ZW.CC = 0 Then
                    Exec_ZW.CC = Exec_ZW.zd.ZWData.CommandClass
                End If
                ' A command still at class 0 after the fallback cannot be dispatched. It is set
                ' aside so its device can be flagged invalid after the loop, and it leaves v and
                ' ControlValue_Value untouched.
                If Exec_ZW.CC = 0 Then
                    If gDebugLog Then Util.LogDebugExec("Eliminated (Fail) because CC is 0 for " & Util.DeviceName(Exec_ZW.zd))
                    dontDoAnything.Add(Exec_ZW)
                    Continue For
                End If
                v = Exec_ZW.CC
                ControlValue_Value = Exec_ZW.CAPI.ControlValue
                ' SetValueSuccess starts as the raw control value. The colour branch replaces it
                ' with the parsed hex colour, and the notification branches with 1000 or 1255.
                Exec_ZW.SetValueSuccess = Exec_ZW.CAPI.ControlValue

                ' Same pattern as the class: the command's own node is kept when valid, otherwise
                ' the device's Node_ID is tried. v and ControlValue_Value were already updated
                ' above, so a command rejected here still decides the branch and value for the
                ' batch.
                If InvalidNode(Exec_ZW.Node) Then
                    Exec_ZW.Node = Exec_ZW.zd.Node_ID
                    If InvalidNode(Exec_ZW.Node) Then
                        If gDebugLog Then Util.LogDebugExec("Eliminated (Fail) because NodeID is invalid for " & Util.DeviceName(Exec_ZW.zd))
                        dontDoAnything.Add(Exec_ZW)
                        Continue For
                    End If
                End If

                ' Listening nodes always go to wAction. A non-listening node is deferred only when
                ' its root reports the Wake_Up class; a non-listening node without that class is
                ' still sent immediately.
                If Not IsListening(Exec_ZW.Node) Then
                    If Exec_ZW.zd.ZWRoot.CheckClass(Types.Wake_Up) Then

                        'Currently commands for all devices of the sleeping node are added to the wakeup queue even though some of them may be synched FLIRS devices while the others are not.
                        'The reason for doing this is because there is no effective mechanism for differentiating between synched FLIRS devices on the same node from FLIRS devices with a lower power consumption design.
                        actionQ.Add(Exec_ZW)
                        If gDebugLog Then Util.LogDebugExec("Command for " & Util.DeviceName(Exec_ZW.zd) & " added to WAKE-UP command list (sleeping node)")
                        Continue For
                    End If
                End If
                wAction.Add(Exec_ZW)

            Catch ex As Exception
                ' An exception while sorting one command is logged at three levels and the loop
                ' moves on. That command ends up in no list unless it was added before the throw.
                Util.LogDebugExec("Exception! (Part 1): " & ex.Message)
                Util.LogDebug("Exception in ExecNow_ZWave_Util doing pre-processing on collection: " & ex.Message)
                Util.LogError("Z-Wave Exception in pre-processing of Z-Wave commands to be executed: " & ex.Message)
            End Try
        Next Exec_ZW

        ' v is 0 only when no command passed the class check. Returning here also skips the
        ' invalid-device reporting and both sending phases, so commands collected for a zero class
        ' are not flagged in that case.
        If v = 0 Then
            'We should bail out. Nothing to do
            If gDebugLog Then Util.LogDebugExec("Eliminated because CC is NO_OP")
            Return 0
        End If
        If gDebugLog Then
            Try
                Util.LogDebug("[[[ In ExecNow handling " & wAction.Count.ToString & " NOW commands and " & actionQ.Count.ToString & " WAKE-UP commands using command class " _
                     & v.ToString & ", NoQueue=" & No_Queue.ToString & " ]]]")
            Catch ex As Exception

            End Try
        End If
        ' Each rejected command is logged as an error and its device is flagged through
        ' SetDeviceInvalidValue on dvRef. This happens before any sending and does not change ret.
        If dontDoAnything IsNot Nothing AndAlso dontDoAnything.Count > 0 Then
            For Each z In dontDoAnything
                If z.zd Is Nothing Then
                    If gDebugLog Then Util.LogDebugExec("Eliminated because ZW.zd is NOTHING")
                    Continue For
                End If
                Dim msg As String = "The command " & z.CAPI.Label & " (" & z.CAPI.ControlValue.ToString & ") on device " & Util.DeviceName(z.zd) & " could not be carried out due to an invalid command class or node ID on the device. (Invalid State Set True)"
                Util.LogError(msg)
                If gDebugLog Then Util.LogDebugExec(msg)
                Util.SetDeviceInvalidValue(z.zd.dvRef)
            Next
        End If

        Try

            ret = 0
            ' Exactly one branch runs for the whole wAction list. Branches that count successes
            ' compare the count with wAction.Count, so a device skipped for a null zd or a filter
            ' still makes the batch report -1. The wake-up list is handled further down with the
            ' same v and ControlValue_Value.
            Select Case v
                Case Types.Color_Control
                    Try
                        ' Devices with ccs_Type 1 and ccs_SubType 9 take a hex colour string and
                        ' receive three capability pairs. Devices with ccs_Type 1 and a lower
                        ' subtype take a single numeric level whose capability ID is the subtype
                        ' itself.
                        Dim ccp() As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR
                        Dim H_S As String = ""
                        Dim b() As Byte = New Byte(2) {}
                        Dim ColorCZW As New List(Of ZW_ConstantsEnums.ZWExecSet)
                        Dim cCount As Integer = 0
                        ' This first pass only counts type 1, subtype 9 commands with a non-empty
                        ' ControlString. The count decides whether the hex loop and the
                        ' single-level loop below need to run.
                        For Each Exec_ZW In wAction
                            If Exec_ZW.zd Is Nothing Then Continue For
                            If Exec_ZW.zd.ZWData Is Nothing Then Continue For
                            If Exec_ZW.CAPI.ControlString Is Nothing Then Continue For
                            If Exec_ZW.zd.ZWData.ccs_Type = 1 And Exec_ZW.zd.ZWData.ccs_SubType = 9 Then
                            Else
                                Continue For
                            End If
                            If Exec_ZW.CAPI.ControlString.Length > 0 Then
                                cCount += 1
                            End If
                        Next
                        ' Each hex command is sent on its own through a one-item ColorCZW list, so
                        ' one call covers one device. Commands with a positive ControlValue are
                        ' skipped here even when they carry a colour string.
                        If cCount > 0 Then
                            For Each Exec_ZW In wAction
                                If Exec_ZW.zd Is Nothing Then Continue For
                                If Exec_ZW.zd.ZWData.ccs_Type = 1 And Exec_ZW.zd.ZWData.ccs_SubType = 9 Then
                                Else
                                    Continue For
                                End If
                                If Exec_ZW.CAPI.ControlValue > 0 Then
                                    Continue For
                                End If
                                If Exec_ZW.CAPI.ControlString Is Nothing Then Continue For
                                ' Example: "#FF8000" becomes "FF8000". SetValueSuccess is &HFF8000
                                ' = 16744448, and the loop below sets b(2)=&H00, b(1)=&H80,
                                ' b(0)=&HFF. A malformed hex string throws and sets ret to -1.
                                H_S = Exec_ZW.CAPI.ControlString
                                If H_S.StartsWith("#") Then H_S = H_S.TrimStart("#")
                                Exec_ZW.SetValueSuccess = Convert.ToInt32(H_S, 16)
                                ' The string is consumed from the right, two digits at a time,
                                ' into b(2), b(1) and b(0). A short string leaves the leading
                                ' bytes unwritten: 'ABC' gives b(2)=&HBC and b(1)=&H0A, and
                                ' nothing is written to b(0).
                                For i = 2 To 0 Step -1
                                    If H_S.Length = 0 Then
                                        'nothing
                                    ElseIf H_S.Length = 1 Then
                                        b(i) = Convert.ToByte(H_S, 16)
                                        H_S = ""
                                    Else
                                        b(i) = Convert.ToByte(H_S.Substring(H_S.Length - 2), 16)
                                        H_S = H_S.Substring(0, H_S.Length - 2)
                                    End If
                                Next
                                ' Capability IDs 2, 3 and 4 are paired with b(0), b(1) and b(2).
                                ' For 'FF8000' that gives ID 2 = &HFF, ID 3 = &H80 and ID 4 =
                                ' &H00.
                                ReDim ccp(2)
                                For i As Byte = 0 To 2
                                    ccp(i).Capability_ID = CByte(i + 2)
                                    ccp(i).Capability_State = b(i)
                                Next
                                ColorCZW.Clear()
                                ColorCZW.Add(Exec_ZW)
                                ActionRet = App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET(ccp, ColorCZW, No_Queue)
                                ' Once ret is -1 it stays -1 for the rest of the colour branch,
                                ' because this IIf also tests ret; otherwise each call's count is
                                ' added.
                                ret = IIf(ActionRet = -1 OrElse ret = -1, -1, ret + ActionRet)
                            Next
                        End If
                        ' When every wAction command was a counted hex command nothing else is
                        ' left. Otherwise the single-level devices are handled, with ccp reset to
                        ' a single pair.
                        If cCount <> wAction.Count Then
                            ReDim ccp(0)
                            Dim actionList As New List(Of ZW_ConstantsEnums.ZWExecSet)
                            For Each Exec_ZW In wAction
                                If Exec_ZW.zd Is Nothing Then Continue For
                                If Exec_ZW.zd.ZWData Is Nothing Then Continue For
                                ' Only ccs_Type 1 devices with a subtype below 9 qualify, and only
                                ' when the command has a non-negative ControlValue and no colour
                                ' string. The level sent is the batch-wide ControlValue_Value, not
                                ' the command's own.
                                If Exec_ZW.zd.ZWData.ccs_Type = 1 And Exec_ZW.zd.ZWData.ccs_SubType < 9 Then
                                Else
                                    Continue For
                                End If
                                If Exec_ZW.CAPI.ControlValue >= 0 And String.IsNullOrEmpty(Exec_ZW.CAPI.ControlString) Then
                                    actionList.Add(Exec_ZW)
                                    Dim lControlValue As Double = ControlValue_Value
                                    ' A level of 256 or more does not fit a capability byte, so
                                    ' nothing is sent and ret becomes -1. Devices whose root
                                    ' Manufacturer_ID is 30 or 12 get their pairs from the
                                    ' dedicated conversion function instead of a single
                                    ' subtype/level pair.
                                    If lControlValue < 256 Then
                                        If Exec_ZW.zd.ZWRoot.Manufacturer_ID = 30 Or Exec_ZW.zd.ZWRoot.Manufacturer_ID = 12 Then
                                            'HSM200
                                            ccp = ConvertColorControlValueForHSM200(lControlValue)
                                        Else
                                            ccp(0).Capability_State = Convert.ToByte(lControlValue)
                                            ccp(0).Capability_ID = Convert.ToByte(Exec_ZW.zd.ZWData.ccs_SubType)
                                        End If
                                        ' Each single-level command is sent alone: actionList
                                        ' holds just that command and is cleared after the call.
                                        ActionRet = App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET(ccp, actionList, No_Queue)
                                        ret = IIf(ActionRet = -1 OrElse ret = -1, -1, ret + ActionRet)
                                        actionList.Clear()
                                    Else
                                        ret = -1
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' Any exception in parsing or sending ends the whole colour branch with
                        ' ret -1, for example Convert.ToInt32 on a string that is not hex.
                        ' Commands after the failing one are not sent.
                        ret = -1
                    End Try

                Case Types.Notification
                    Dim notificationCzw As New List(Of ZW_ConstantsEnums.ZWExecSet)
                    For Each Exec_ZW In wAction
                        If Exec_ZW.zd Is Nothing Then Continue For
                        ' Devices with ccs_Type 0 or less are left out of the list. The remaining
                        ' devices get one notification set: 0 when the batch value is 0, otherwise
                        ' 255, with SetValueSuccess 1000 or 1255 to match. The call is made even
                        ' if the list is empty.
                        If Exec_ZW.zd.ZWData.ccs_Type <= 0 Then Continue For
                        If ControlValue_Value = 0 Then Exec_ZW.SetValueSuccess = 1000 Else Exec_ZW.SetValueSuccess = 1255
                        notificationCzw.Add(Exec_ZW)
                    Next
                    ActionRet = App.NOTIFICATION_NOTIFICATION_SET(CType(IIf(ControlValue_Value = 0, 0, 255), Byte), notificationCzw, No_Queue)
                    If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("NOTIFICATION command on " & notificationCzw.Count.ToString & " devices failed.")
                    ret = IIf(ActionRet = -1, -1, ret + ActionRet)

                Case Types.Barrier_Operator

                    Dim cActa As Integer = 0

                    ' Values above 255 carry a signal request: the whole part minus 256 is the
                    ' index and the tenths digit chooses the state. For 258.1 the index is 2 and
                    ' the computed tenths equal 1, so 255 is sent. For 258.0 the index is 2 and 0
                    ' is sent, and any tenths result other than exactly 1 also means 0.
                    If ControlValue_Value > 255 Then
                        Dim ret_Na() As Byte = Nothing
                        Dim v_Byte As Byte = 0
                        Dim index_Byte As Byte = Convert.ToByte(Math.Truncate(ControlValue_Value - 256))
                        Dim column_Float As Single = Convert.ToSingle(ControlValue_Value - Math.Truncate(ControlValue_Value)) * 10
                        If column_Float = 1 Then
                            'open
                            v_Byte = 255
                        Else
                            'close (0)
                        End If

                        For Each Exec_ZW In wAction
                            If Exec_ZW.zd Is Nothing Then Continue For
                            If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET(Exec_ZW.zd, index_Byte, v_Byte) Then
                                cActa += 1
                            End If
                            ' A barrier get without waiting follows each signal set, whether or
                            ' not the set succeeded. Its result array is not examined.
                            App.BARRIER_OPERATOR_BARRIER_OPERATOR_GET(Exec_ZW.zd, ret_Na, ZW_ConstantsEnums.eWaitOrNot.DoNotWait)
                        Next
                        ' The success count must equal wAction.Count, so one failed device or one
                        ' null zd makes ret -1.
                        If cActa = wAction.Count Then
                            ret += cActa
                        Else
                            ret = -1
                        End If

                    Else
                        ' Values up to 255 are a plain open or close: 0 sends 0, and any other
                        ' value, including negatives and fractions, sends 255.
                        Dim v_Byte As Byte
                        If ControlValue_Value = 0 Then
                            'Close
                            v_Byte = 0
                        Else
                            v_Byte = 255
                        End If

                        For Each Exec_ZW In wAction
                            If Exec_ZW.zd Is Nothing Then Continue For
                            If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SET(Exec_ZW.zd, v_Byte) Then cActa += 1
                        Next
                        If cActa = wAction.Count Then
                            ret += cActa
                        Else
                            ret = -1
                        End If

                    End If

                Case Types.Basic
                    Dim ccs_ControlValue = ControlValue_Value
                    ' Levels 0 to 99 and exactly 255 are sent as given, and 100 is sent as 255 in
                    ' the case below. Anything else, such as 150 or 254, sends nothing and leaves
                    ' ret at 0.
                    Select Case ccs_ControlValue
                        Case 0 To 99, 255
                            'BASIC Report now handled in the BasicReportProcessing function (clsZWevent.vb).
                            'Query is sent to device when BASIC GET is sent out or when an unsolicited BASIC report is received.
                            ActionRet = gZWave.Set_Basic_Real(ControlValue_Value, wAction, No_Queue)
                            If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("BASIC command on " & wAction.Count.ToString & " devices failed.")
                            ret = IIf(ActionRet = -1, -1, ret + ActionRet)

                            If ControlValue_Value = 255 Then
                                'Fix Monoprice
                                'Some models of Monoprice ZWave Dimmers will not send a Hail after being set to 255 via the Basic Command Class.
                                'Querying them with basic get will give the result we want, which is a hail and for the level to be recorded properly in HS.
                                For Each z In wAction
                                    If z.zd Is Nothing Then Continue For
                                    If gDebugLog Then Util.LogDebugExec("BASIC command LEVEL 255 on " & Util.DeviceName(z.zd) & " is being set up to have its status polled in 2 seconds.")
                                    ' Each poll is a GET_NODE_LEVEL entry placed on the device
                                    ' API's zwCmdQ with ExecuteAfter two seconds ahead, followed
                                    ' by ARE.Set(). Errors from either are swallowed so one device
                                    ' cannot stop the loop, and the poll does not affect ret.
                                    Dim zwq As New zwque_entry
                                    zwq.zd = z.zd
                                    zwq.NodeID = z.zd.Node_ID
                                    zwq.command_type = command_type_values.GET_NODE_LEVEL
                                    zwq.ExecuteAfter = Date.Now.AddSeconds(2.0)
                                    Try
                                        z.zd.API.zwCmdQ.Enqueue(zwq)
                                        z.zd.API.ARE.Set()
                                    Catch ex As Exception

                                    End Try
                                Next
                            End If
                        Case 100
                            ' 100 is rewritten to 255 before sending. Unlike a direct 255, this
                            ' path does not schedule the follow-up level poll.
                            ControlValue_Value = 255
                            ActionRet = gZWave.Set_Basic_Real(ControlValue_Value, wAction, No_Queue)
                            If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("BASIC command (100) on " & wAction.Count.ToString & " devices failed.")
                            ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                        Case Else
                            '            Some Levels such as 253 and beyond do special things.
                            '            Multilevels use these levels for things like Pir sensors
                            '            and we don't want to send them for Basic commands
                    End Select

                Case Types.Window_Covering
                    Dim _v As Boolean
                    If ControlValue_Value = 1 Then
                        _v = True
                    Else
                        _v = False
                    End If
                    ' Only 0, 1 and 255 act. 0 and 1 start a level change with _v False or True,
                    ' 255 stops it, and any other value does nothing. No_Queue is not passed to
                    ' either call.
                    Select Case ControlValue_Value
                        Case 0, 1
                            ActionRet = App.BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_START_LEVEL_CHANGE(_v, wAction)
                            If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("BASIC WINDOW COVERING command on " & wAction.Count.ToString & " devices failed.")
                            ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                        Case 255
                            ActionRet = App.BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE(wAction)
                            If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("BASIC WINDOW COVERING command on " & wAction.Count.ToString & " devices failed.")
                            ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                    End Select

                Case Types.Lock
                    ' The value goes through CInt with no range check; CInt rounds half to even,
                    ' so 2.5 becomes 2.
                    ActionRet = App.LOCK_LOCK_SET(CInt(ControlValue_Value), wAction, No_Queue)
                    If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("LOCK command on " & wAction.Count.ToString & " devices failed.")
                    ret = IIf(ActionRet = -1, -1, ret + ActionRet)

                Case Types.Doorlock
                    ' The double value is passed as is, with no conversion or range check here.
                    ActionRet = App.DOOR_LOCK_DOOR_LOCK_OPERATION_SET(ControlValue_Value, wAction, No_Queue)
                    If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("DOOR LOCK command on " & wAction.Count.ToString & " devices failed.")
                    ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                Case Types.DoorLockLogging
                    ' This is a logging get, not a set, so the control value is ignored. No_Queue
                    ' picks the wait mode, passed as an Integer, together with the frame from
                    ' DOOR_LOCK_LOGGING_GET_Frame(0).
                    ActionRet = App.DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(wAction, CType(IIf(No_Queue, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Integer), ZWApplication.DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET_Frame(0))
                    If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("DOOR LOCK LOGGING command on " & wAction.Count.ToString & " devices failed.")
                    ret = IIf(ActionRet = -1, -1, ret + ActionRet)


                Case Types.Sensor_Alarm
                    ' Nothing is sent for this class and ret stays 0.
                    If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SENSOR_ALARM command - NO ACTION TO TAKE.")

                Case Types.Climate_Control_Schedule
                    Dim climControl As Integer = 0
                    For Each Exec_ZW In wAction
                        Try
                            If Exec_ZW.zd Is Nothing Then Continue For
                            If (Exec_ZW.zd.ZWRoot.Manufacturer_ID = 2 And Exec_ZW.zd.ZWRoot.Manufacturer_Prod_Type = 100) Then Continue For
                            'GE Switches cause crashes. Not a CCO Class.
                            If Exec_ZW.zd.ZWRoot.CheckClass(Types.Battery) AndAlso Exec_ZW.zd.ZWRoot.CheckClass(Types.Wake_Up) Then Continue For
                            ' Two kinds of device are skipped: Manufacturer_ID 2 with product type
                            ' 100, and devices reporting both Battery and Wake_Up. Every other
                            ' device gets an override set whose type is the batch value cast to
                            ' the override enum and whose setback is the device's stored
                            ' Climate_Control_Setback. An exception only skips that device.
                            If App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_SET(Exec_ZW.zd, CType(ControlValue_Value, ZW_ConstantsEnums.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type), Exec_ZW.zd.ZWData.Climate_Control_Setback, False) Then
                                climControl += 1
                            Else
                                If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("CLIMATE CONTROL SCHEDULE command on " & Util.DeviceName(Exec_ZW.zd) & " failed.")
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                    ' Skipped, failed and throwing devices all leave climControl short of
                    ' wAction.Count, which turns the result into -1.
                    If climControl <> wAction.Count Then
                        ret = -1
                    Else
                        ret += climControl
                    End If

                Case Types.SWITCH_BINARY
                    ' The value is normalised to the two binary states: below 1 becomes 0, above 0
                    ' and below 255 becomes 255, and 255 stays. So 0.4 gives 0 and 42 gives 255; a
                    ' value above 255 is left unchanged.
                    If ControlValue_Value < 1 Then ControlValue_Value = 0
                    If ControlValue_Value > 0 And ControlValue_Value < 255 Then ControlValue_Value = 255
                    If wAction.Count > 0 Then
                        ActionRet = gZWave.Set_SwitchBinary_Real(ControlValue_Value, wAction, No_Queue)
                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SWITCH BINARY command on " & wAction.Count.ToString & " devices failed.")
                        ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                    End If
                Case Types.Switch_Multilevel
                    ' Values under 256 are dim levels: 100 is sent as 99, anything above 99 as
                    ' 255, and lower levels as given. So 150 becomes 255 and 37 stays 37.
                    If ControlValue_Value < 256 Then
                        If ControlValue_Value = 100 Then ControlValue_Value = 99

                        If ControlValue_Value > 99 Then ControlValue_Value = 255

                        If wAction.Count > 0 Then
                            ActionRet = gZWave.Set_SwitchMultilevel_Real(ControlValue_Value, wAction, No_Queue)
                            If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SWITCH MULTILEVEL command on " & wAction.Count.ToString & " devices failed.")
                            ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                        End If

                        ' After a 255 set, each device gets the same delayed GET_NODE_LEVEL poll
                        ' as the Basic branch, and that poll does not change ret.
                        If ControlValue_Value = 255 Then

                            For Each z In wAction
                                If z.zd Is Nothing Then Continue For
                                If gDebugLog Then Util.LogDebugExec("SWITCH MULTILEVEL command LEVEL 255 on " & Util.DeviceName(z.zd) & " is being set up to have its status polled in 2 seconds.")
                                Dim zwq As New zwque_entry
                                zwq.zd = z.zd
                                zwq.NodeID = z.zd.Node_ID
                                zwq.command_type = command_type_values.GET_NODE_LEVEL
                                zwq.ExecuteAfter = Date.Now.AddSeconds(2.0)
                                Try
                                    z.zd.API.zwCmdQ.Enqueue(zwq)
                                    z.zd.API.ARE.Set()
                                Catch ex As Exception

                                End Try
                            Next
                        End If

                    Else
                        For Each z In wAction
                            If z.zd Is Nothing Then Continue For

                            Util.LogWarning(Util.DeviceName(z.zd) & " Set to " & z.CAPI.Label & " (" & ControlValue_Value.ToString & ")")
                            ' Values of 256 and up are start/stop codes handled per device: 1000
                            ' starts down, 1001 starts up and 1255 stops. On success ret gains 1
                            ' and the device value is stored as the code plus 1000, so 1001 stores
                            ' 2001. A failure sets ret to -1, and any other code only produces the
                            ' warning above.
                            Select Case ControlValue_Value
                                Case 1000
                                    If App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(z.zd, StartStopLevel.Start_Down, No_Queue) Then
                                        ret += 1
                                        hs.SetDeviceValueByRef(z.zd.dvRef, ControlValue_Value + 1000, True)
                                    Else
                                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SWITCH MULTILEVEL START DOWN command on " & Util.DeviceName(z.zd) & " failed.")
                                        ret = -1
                                    End If
                                Case 1001
                                    If App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(z.zd, StartStopLevel.Start_Up, No_Queue) Then
                                        ret += 1
                                        hs.SetDeviceValueByRef(z.zd.dvRef, ControlValue_Value + 1000, True)
                                    Else
                                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SWITCH MULTILEVEL START UP command on " & Util.DeviceName(z.zd) & " failed.")
                                        ret = -1
                                    End If
                                Case 1255
                                    If App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(z.zd, StartStopLevel.Stop_Now, No_Queue) Then
                                        ret += 1
                                        hs.SetDeviceValueByRef(z.zd.dvRef, ControlValue_Value + 1000, True)
                                        'Fix monoprice 
                                        'Monoprice Dimmers 15131-82 ver 2 and 15131 6 do not generate bright-dim report
                                        'Basic set works. So we can execute a get on all levels capability
                                        App.GetAllLevels_Process(z.zd, ZW_ConstantsEnums.eWaitOrNot.Wait, No_Queue)
                                    Else
                                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SWITCH MULTILEVEL STOP command on " & Util.DeviceName(z.zd) & " failed.")
                                        ret = -1
                                    End If
                            End Select
                        Next
                    End If

                Case Types.Multilevel_Thermostat_Fan_Mode
                    Dim I_Ret As Byte
                    Try
                        ' Convert.ToByte rounds and throws outside 0 to 255. The fallback keeps
                        ' the low byte of the rounded value, so 300 becomes 44 and -1 becomes 255.
                        I_Ret = Convert.ToByte(ControlValue_Value)
                    Catch ex As Exception
                        I_Ret = CByte(CLng(Math.Round(ControlValue_Value)) And &HFF&)
                    End Try
                    ' Only defined fan modes are sent; an undefined byte sends nothing and leaves
                    ' ret unchanged.
                    If [Enum].IsDefined(GetType(ZW_Thermostat_Fan_Mode_Type), I_Ret) Then
                        ActionRet = App.THERMOSTAT_THERMOSTAT_FAN_MODE_SET(I_Ret, wAction, No_Queue)
                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("THERMOSTAT FAN MODE command on " & wAction.Count.ToString & " devices failed.")
                        ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                    End If

                Case Types.Multilevel_Thermostat_Mode
                    Dim I_Ret As Byte
                    Try
                        I_Ret = Convert.ToByte(ControlValue_Value)
                    Catch ex As Exception
                        I_Ret = CByte(CLng(Math.Round(ControlValue_Value)) And &HFF&)
                    End Try
                    ' Same byte conversion as the fan mode branch, but checked against the defined
                    ' thermostat modes before sending.
                    If [Enum].IsDefined(GetType(ZW_Thermostat_Mode_Type), I_Ret) Then
                        ActionRet = App.THERMOSTAT_THERMOSTAT_MODE_SET(I_Ret, wAction, No_Queue)
                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("THERMOSTAT MODE command on " & wAction.Count.ToString & " devices failed.")
                        ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                    End If
                Case Types.Multilevel_Thermostat_Setback
                    Try
                        ' Convert.ToInt16 rounds and throws outside the Int16 range. The catch
                        ' sets ActionRet to -1 and leaves ret as it was.
                        Dim _Setback As Int16 = Convert.ToInt16(ControlValue_Value)
                        ActionRet = App.THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET(_Setback, wAction, No_Queue)
                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("THERMOSTAT SETBACK command on " & wAction.Count.ToString & " devices failed.")
                        ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                    Catch ex As Exception
                        ActionRet = -1
                    End Try
                Case Types.Thermostat_Setpoint_x43
                    For Each Exec_ZW In wAction
                        If Exec_ZW.zd Is Nothing Then Continue For
                        If ZWave_Utils.InvalidNode(Exec_ZW.zd.Node_ID) Then Continue For
                        ' The setpoint call returns a Boolean. CInt(True) is -1, so negating gives
                        ' 1 for success and 0 for failure, and a failed device adds nothing.
                        ' Devices with an invalid stored Node_ID are skipped. The scale byte is 1
                        ' when gGlobalTempScaleF is set, otherwise 0.
                        ActionRet = -CInt(App.THERMOSTAT_THERMOSTAT_SETPOINT_SET(ControlValue_Value, CByte(IIf(gGlobalTempScaleF, 1, 0)), Exec_ZW.zd, No_Queue, True))
                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("THERMOSTAT SETPOINT command on " & wAction.Count.ToString & " devices failed.")
                        ret = IIf(ActionRet = -1, -1, ret + ActionRet)
                    Next

                Case Types.Scene_Controller_Conf

                    Dim gg As Integer = 0
                    For Each Exec_ZW In wAction
                        If Exec_ZW.zd Is Nothing Then Continue For
                        ' Only devices accepted by IsSceneControllerButton are triggered; on or
                        ' off depends on whether the batch value is non-zero, and 5 and ret are
                        ' passed as further arguments. Non-button devices are not counted, so they
                        ' make gg differ from wAction.Count and the batch returns -1.
                        If clsZwave.IsSceneControllerButton(Exec_ZW.zd) Then
                            If gZWave.Execute_ZWave_Controller_Scene(Exec_ZW.zd, IIf(ControlValue_Value = 0, False, True), 5, ret, No_Queue) Then
                                gg += 1
                            Else
                                If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("SCENE command on " & Util.DeviceName(Exec_ZW.zd) & " failed.")
                            End If
                        End If
                    Next
                    If gg <> wAction.Count Then
                        ret = -1
                    Else
                        ret += gg
                    End If

                Case Types.Meter
                    Dim gg As Integer = 0

                    ' Only a value of 0 resets the meters of all wAction devices; any other value
                    ' does nothing and ret stays 0.
                    If ControlValue_Value = 0 Then

                        ActionRet = App.METER_METER_RESET(wAction, No_Queue)

                        If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("METER RESET command on " & wAction.Count.ToString & " devices failed.")
                        ret = IIf(ActionRet = -1, -1, ret + ActionRet)

                    End If
                Case Types.SOUND_SWITCH

                    For Each Exec_ZW In wAction
                        If Exec_ZW.zd Is Nothing Then Continue For
                        ' Values of 1000 and above play tone number value minus 1000 (1003 plays
                        ' tone 3) and record the value on the device when the call succeeds. Lower
                        ' values go to the configuration set with a second argument that is 255
                        ' only when the value is 255. Failures flag the device invalid, and
                        ' neither path changes ret.
                        If ControlValue_Value > 999 Then
                            If App.SOUNDSWITCH_TONE_PLAY_SET(CInt(ControlValue_Value - 1000), Exec_ZW.zd, True, False) Then
                                Util.UpdateValueMarkChange(Exec_ZW.zd, ControlValue_Value, "", "", "", False)
                            Else
                                Util.SetDeviceInvalidValue(Exec_ZW.zd.dvRef)
                            End If
                        Else
                            Dim v2 As Integer = 0
                            If ControlValue_Value = 255 Then v2 = 255
                            If App.SOUNDSWITCH_CONFIGURATION_SET(CInt(ControlValue_Value), v2, Exec_ZW.zd, True, False) Then
                            Else
                                Util.SetDeviceInvalidValue(Exec_ZW.zd.dvRef)
                            End If
                        End If
                    Next

                Case Types.Irrigation
                    Dim Duration As Integer
                    ' CInt rounds the batch value to one Duration used for every device. Each
                    ' successful run adds 1 to ret unless it is already -1 and records the value
                    ' on the device. A failed run flags the device invalid without changing ret.
                    Duration = CInt(ControlValue_Value)
                    For Each Exec_ZW In wAction
                        If Exec_ZW.zd Is Nothing Then Continue For
                        If App.IRRIGATION_VALVE_RUN(Duration, Exec_ZW.zd, True, False) Then
                            'Irrigation controller
                            ret = IIf(ret = -1, -1, ret + 1)
                            Util.UpdateValueMarkChange(Exec_ZW.zd, ControlValue_Value, "", "", "", False)
                        Else
                            Util.SetDeviceInvalidValue(Exec_ZW.zd.dvRef)
                        End If

                    Next

                Case Else

                    ' Any other class is sent as a Basic set. Values strictly between 99 and 255
                    ' are clamped to 99, so 150 sends 99, while 255 and values outside that range
                    ' pass unchanged.
                    If ControlValue_Value > 99 And ControlValue_Value < 255 Then ControlValue_Value = 99
                    ActionRet = gZWave.Set_Basic_Real(ControlValue_Value, wAction, No_Queue)

                    If gDebugLog AndAlso ActionRet < 0 Then Util.LogDebugExec("FALL THROUGH BASIC command on " & wAction.Count.ToString & " devices failed.")
                    ret = IIf(ActionRet = -1, -1, ret + ActionRet)

                    For Each Exec_ZW In wAction
                        If Exec_ZW.zd Is Nothing Then Continue For

                        ' After the Basic set, devices with root Manufacturer_ID &H40 that also
                        ' report Multi_Channel get an immediate GetAllLevels with Wait. It does
                        ' not affect ret.
                        If Exec_ZW.zd.ZWRoot.Manufacturer_ID = &H40& Then
                            'Monoprice Outlets don't hail after basic set.
                            If Exec_ZW.zd.ZWRoot.CheckClass(Types.Multi_Channel) Then
                                'We found an outlet, now we request their wattage.
                                App.GetAllLevels(Exec_ZW.zd, eWaitOrNot.Wait, False, False)

                            End If
                        End If
                    Next
            End Select

        Catch ex As Exception

            ' An exception escaping any branch is logged with the class name and sets ret to -1.
            ' The wake-up phase still runs afterwards.
            Util.LogDebug("Exception in ExecNow_ZWave_Util processing command=" & v.ToString & " : " & ex.Message)
            If gDebugLog Then Util.LogDebugExec("Exception (Part 2) for CC " & v.ToString() & " :=" & ex.Message)
            Util.LogError("Z-Wave Exception processing Z-Wave command type " & v.ToString & ". Error=" & ex.Message)
            ret = -1
        End Try

        Try
            ' Deferred commands are queued one device at a time: each success adds 1 to ret and
            ' each failure sets it to -1.
            If actionQ IsNot Nothing AndAlso actionQ.Count > 0 Then
                For Each Exec_ZW In actionQ
                    If Exec_ZW.zd Is Nothing Then Continue For

                    ' Scene controller, meter, door lock logging and sensor alarm commands are not
                    ' queued; nothing is sent and ret is unchanged. Only the sensor alarm case
                    ' writes a log line.
                    Select Case v
                        Case Types.Scene_Controller_Conf
                            'not currently queued for Wakeup
                        Case Types.Meter
                            'not currently queued for Wakeup
                        Case Types.DoorLockLogging
                        Case Types.Sensor_Alarm
                            If gDebugLog Then Util.LogDebugExec(v.ToString & " not queued for WAKE-UP.")
                        Case Types.Color_Control
                            Try
                                If Exec_ZW.zd Is Nothing Then Continue For
                                If Exec_ZW.zd.ZWData Is Nothing Then Continue For
                                If Not Exec_ZW.zd.ZWData.ccs_Type = 1 Then Continue For
                                ' Unlike the immediate branch, each deferred colour command is
                                ' handled alone. A subtype 9 device with any non-null
                                ' ControlString, even an empty one, is parsed from hex into a
                                ' freshly zeroed b. So 'ABC' queues ID 2 = 0, ID 3 = &H0A and ID 4
                                ' = &HBC.
                                If Exec_ZW.zd.ZWData.ccs_SubType = 9 AndAlso Exec_ZW.CAPI.ControlString IsNot Nothing Then
                                    Dim ccp() As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR
                                    Dim H_S As String = ""
                                    Dim b() As Byte = New Byte(2) {}
                                    H_S = Exec_ZW.CAPI.ControlString
                                    If H_S.StartsWith("#") Then H_S = H_S.TrimStart("#")
                                    For i = 2 To 0 Step -1
                                        If H_S.Length = 0 Then
                                            'nothing
                                        ElseIf H_S.Length = 1 Then
                                            b(i) = Convert.ToByte(H_S, 16)
                                            H_S = ""
                                        Else
                                            b(i) = Convert.ToByte(H_S.Substring(H_S.Length - 2), 16)
                                            H_S = H_S.Substring(0, H_S.Length - 2)
                                        End If
                                    Next
                                    ReDim ccp(2)
                                    For i As Byte = 0 To 2
                                        ccp(i).Capability_ID = CByte(i + 2)
                                        ccp(i).Capability_State = b(i)
                                    Next
                                    If App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET_WakeUp(ccp, Exec_ZW.zd) Then
                                        ret += 1
                                    Else
                                        ret = -1
                                    End If
                                Else
                                    ' Any other type 1 device, including subtype 9 without a
                                    ' colour string, is treated as a single level. Values under
                                    ' 256 become one pair keyed by the subtype, or the converted
                                    ' pairs for Manufacturer_ID 30 or 12; 256 or more counts as a
                                    ' failure. Convert.ToByte throws for negative levels, which
                                    ' the catch turns into -1.
                                    Dim ccp(0) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR
                                    Dim lControlValue As Double = ControlValue_Value
                                    If lControlValue < 256 Then
                                        If Exec_ZW.zd.ZWRoot.Manufacturer_ID = 30 Or Exec_ZW.zd.ZWRoot.Manufacturer_ID = 12 Then
                                            'HSM200
                                            ccp = ConvertColorControlValueForHSM200(lControlValue)
                                        Else
                                            ccp(0).Capability_State = Convert.ToByte(lControlValue)
                                            ccp(0).Capability_ID = Convert.ToByte(Exec_ZW.zd.ZWData.ccs_SubType)
                                        End If

                                        If App.COLOR_CONTROL_COLOR_CONTROL_STATE_SET_WakeUp(ccp, Exec_ZW.zd) Then
                                            ret += 1
                                        Else
                                            ret = -1
                                        End If
                                    Else
                                        ret = -1
                                    End If
                                End If

                            Catch ex As Exception
                                ret = -1
                            End Try
                        Case Types.Barrier_Operator
                            Dim cWakeUpa As Integer = 0

                            ' Same value decoding as the immediate barrier branch, applied to one
                            ' device: the index is the whole part minus 256, and open is chosen
                            ' only when the tenths result is 1. cWakeUpa can only reach 1, so one
                            ' queued success adds 1.
                            If ControlValue_Value > 255 Then
                                Dim ret_Na() As Byte = Nothing
                                Dim v_Byte As Byte = 0
                                Dim index_Byte As Byte = Convert.ToByte(Math.Truncate(ControlValue_Value - 256))
                                Dim column_Float As Single = Convert.ToSingle(ControlValue_Value - Math.Truncate(ControlValue_Value)) * 10
                                If column_Float = 1 Then
                                    'open
                                    v_Byte = 255
                                Else
                                    'close (0)
                                End If

                                If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET_Wakeup(Exec_ZW.zd, index_Byte, v_Byte) Then
                                    cWakeUpa += 1
                                End If
                                App.BARRIER_OPERATOR_BARRIER_OPERATOR_GET(Exec_ZW.zd, ret_Na, ZW_ConstantsEnums.eWaitOrNot.DoNotWait)
                                If cWakeUpa = 1 Then
                                    ret += cWakeUpa
                                Else
                                    ret = -1
                                End If

                            Else
                                Dim v_Byte As Byte
                                If ControlValue_Value = 0 Then
                                    'Close
                                    v_Byte = 0
                                Else
                                    v_Byte = 255
                                End If

                                If App.BARRIER_OPERATOR_BARRIER_OPERATOR_SET_WakeUp(Exec_ZW.zd, v_Byte) Then cWakeUpa += 1
                                If cWakeUpa = 1 Then
                                    ret += cWakeUpa
                                Else
                                    ret = -1
                                End If

                            End If

                        Case Types.Notification
                            ' For Notification class versions below 3, an off request is not
                            ' queued at all. It counts as a success and the device value is set to
                            ' 0 locally, with a label naming the device's ccs_Type.
                            If ControlValue_Value = 0 AndAlso Exec_ZW.zd.ZWData.CommandClass_Version < 3 Then
                                'Can't turn nofications off for version 1. There is no individual turn off.
                                ret += 1
                                'Emulate Hail response for Notifications.
                                Util.UpdateValueMarkChange(Exec_ZW.zd, 0, "Notification OFF for Type " & Exec_ZW.zd.ZWData.ccs_Type.ToString(), "", "", False)
                            Else

                                ' SetValueSuccess is only adjusted when ccs_Type is positive, but
                                ' the queued set is made for every device here: 0 for value 0 and
                                ' 255 otherwise.
                                If Exec_ZW.zd.ZWData.ccs_Type > 0 Then
                                    If ControlValue_Value = 0 Then Exec_ZW.SetValueSuccess = 1000 Else Exec_ZW.SetValueSuccess = 1255
                                End If
                                If ZWApplication.NOTIFICATION_NOTIFICATION_SET_Wakeup(CType(IIf(ControlValue_Value = 0, 0, 255), Byte), Exec_ZW.zd) Then
                                    ret += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("NOTIFICATION command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                    ret = -1
                                End If
                            End If

                        Case Types.Basic
                            ' Here 0 to 100 and 255 are accepted and 100 is queued as 99, whereas
                            ' the immediate Basic branch sends 100 as 255. Values such as 150
                            ' count as a failure. The rewrite to 99 stays in ControlValue_Value
                            ' for the remaining deferred commands.
                            Select Case ControlValue_Value
                                Case 0 To 100, 255
                                    If ControlValue_Value = 100 Then ControlValue_Value = 99
                                    If ZWApplication.BASIC_BASIC_SET_Wakeup(Convert.ToByte(ControlValue_Value), Exec_ZW.zd) Then
                                        ret += 1
                                    Else
                                        If gDebugLog Then Util.LogDebugExec("BASIC command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                        ret = -1
                                    End If
                                Case Else
                                    ret = -1
                            End Select

                        Case Types.Window_Covering
                            ' Window covering is queued as a single byte: 0 for value 0 and 64 for
                            ' any other value. So the direction value 1 and the stop code 255 both
                            ' queue 64.
                            If ZWApplication.BASICWINDOW_BASICWINDOW_SET_Wakeup(CByte(IIf(ControlValue_Value = 0, 0, 64)), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("BASIC WINDOW COVERING command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Types.Lock
                            ' Convert.ToByte rounds and throws outside 0 to 255. Such an exception
                            ' is caught by the outer handler, which ends the wake-up loop for all
                            ' remaining deferred commands.
                            If ZWApplication.LOCK_LOCK_SET_Wakeup(Convert.ToByte(ControlValue_Value), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("LOCK command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Types.Doorlock
                            ' Same byte conversion and exception path as the lock case above.
                            If ZWApplication.DOOR_LOCK_DOOR_LOCK_SET_Wakeup(Convert.ToByte(ControlValue_Value), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("DOOR LOCK command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Types.Climate_Control_Schedule
                            Try
                                If Exec_ZW.zd IsNot Nothing Then
                                    Dim Setback_Info As ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
                                    ' The batch value is converted to a setback report and stored
                                    ' as a SETBACK_SET item on the root's WakeUp_CQ, which is
                                    ' created on first use. No sender is called and the item
                                    ' always counts as a success. An exception in this case is
                                    ' swallowed without changing ret.
                                    Setback_Info = Exec_ZW.zd.API.App.Convert_Device_Value_to_Climate_Control_Schedule_Override_Report(ControlValue_Value)

                                    Dim wakeItem As New clsWakeUp_Queue_Item
                                    wakeItem.item_type = enumWakeUp_Queue_Item_Types.SETBACK_SET
                                    ' A negative setback keeps its low seven bits and gets bit 7
                                    ' set, which gives its low byte. For -5 (&HFFFB as Int16), And
                                    ' 127 gives 123 and Or 128 gives 251, that is &HFB.
                                    If Setback_Info.SetbackValue < 0 Then
                                        Dim signedValue As Int16 = Setback_Info.SetbackValue
                                        'The And with 127 drops the MSB so that we get a clean byte.
                                        Dim unsignedByte As Byte = Convert.ToByte(signedValue And 127)
                                        'We OR with 128 to store the negative sign in the MSB.
                                        unsignedByte = unsignedByte Or 128
                                        wakeItem.setback_override_state = unsignedByte
                                    Else
                                        wakeItem.setback_override_state = Convert.ToByte(Setback_Info.SetbackValue)
                                    End If
                                    wakeItem.setback_override_type = CType(Setback_Info.SBType, ZW_ConstantsEnums.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type)

                                    If Exec_ZW.zd.ZWRoot.WakeUp_CQ Is Nothing Then Exec_ZW.zd.ZWRoot.WakeUp_CQ = New Queue
                                    Exec_ZW.zd.ZWRoot.WakeUp_CQ.Enqueue(wakeItem)
                                    Util.LogDebug("Queuing setback command for " & Util.DeviceName(Exec_ZW.zd) & " since it is not awake.")
                                    ret += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("CLIMATE CONTROL SCHEDULE command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                    ret = -1
                                End If
                            Catch ex As Exception
                            End Try

                        Case Types.SWITCH_BINARY
                            ' Same binary normalisation as the immediate branch. A value above 255
                            ' reaches Convert.ToByte and throws into the outer handler.
                            If ControlValue_Value < 1 Then ControlValue_Value = 0
                            If ControlValue_Value > 0 And ControlValue_Value < 255 Then ControlValue_Value = 255
                            If ZWApplication.SWITCH_BINARY_SWITCH_BINARY_SET_Wakeup(Convert.ToByte(ControlValue_Value), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("SWITCH BINARY command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If
                        Case Types.Switch_Multilevel
                            ' 100 becomes 99 and 101 to 255 become 255. Start/stop codes (above
                            ' 255) are not queued and count as a failure.
                            If ControlValue_Value > 255 Then
                                If gDebugLog Then Util.LogDebugExec("SWITCH MULTILEVEL START/STOP command on " & Util.DeviceName(Exec_ZW.zd) & " cannot be QUEUED for Wake-Up.")
                                ret = -1
                                Continue For
                            End If
                            ' Only 100 is special-cased to 99, and values 101 to 255 become 255,
                            ' so 180 queues 255. As with Basic, the rewrite stays in
                            ' ControlValue_Value for later deferred commands.
                            If ControlValue_Value = 100 Then ControlValue_Value = 99
                            If ControlValue_Value > 99 Then ControlValue_Value = 255
                            If ZWApplication.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SET_Wakeup(Convert.ToByte(ControlValue_Value), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("SWITCH MULTILEVEL command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Types.Multilevel_Thermostat_Fan_Mode
                            Dim I_Ret As Byte
                            Try
                                I_Ret = Convert.ToByte(ControlValue_Value)
                            Catch ex As Exception
                                I_Ret = CByte(CLng(Math.Round(ControlValue_Value)) And &HFF&)
                            End Try
                            ' There is no IsDefined check on this path: whatever byte the
                            ' conversion yields is cast to the fan mode enum and queued.
                            If ZWApplication.THERMOSTAT_FAN_MODE_THERMOSTAT_FAN_MODE_SET_Wakeup(CType(I_Ret, ZW_Thermostat_Fan_Mode_Type), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("THERMOSTAT FAN MODE command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Types.Multilevel_Thermostat_Mode
                            Dim I_Ret As Byte
                            Try
                                I_Ret = Convert.ToByte(ControlValue_Value)
                            Catch ex As Exception
                                I_Ret = CByte(CLng(Math.Round(ControlValue_Value)) And &HFF&)
                            End Try
                            ' Like the fan mode case, the converted byte is cast to the thermostat
                            ' mode enum and queued without checking that the mode is defined.
                            If ZWApplication.THERMOSTAT_MODE_THERMOSTAT_MODE_SET_Wakeup(CType(I_Ret, ZW_Thermostat_Mode_Type), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("THERMOSTAT MODE command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Types.Multilevel_Thermostat_Setback
                            Try
                                ' Convert.ToInt16 rounds the value; one outside the Int16 range
                                ' throws and is counted as a failure by the local catch.
                                Dim _Setback As Int16 = Convert.ToInt16(ControlValue_Value)
                                If ZWApplication.THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET_Wakeup(_Setback, Exec_ZW.zd) Then
                                    ret += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("THERMOSTAT SETBACK command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                    ret = -1
                                End If
                            Catch ex As Exception
                                ret = -1
                            End Try

                        Case Types.Thermostat_Setpoint_x43
                            ' The setpoint is queued with the double value and the same scale byte
                            ' as the immediate branch: 1 when gGlobalTempScaleF is set, otherwise
                            ' 0.
                            If ZWApplication.THERMOSTAT_SETPOINT_THERMOSTAT_SETPOINT_SET_Wakeup(ControlValue_Value, CByte(IIf(gGlobalTempScaleF, 1, 0)), Exec_ZW.zd) Then
                                ret += 1
                            Else
                                If gDebugLog Then Util.LogDebugExec("THERMOSTAT SETPOINT command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If

                        Case Else
                            ' The fallback Basic set accepts values above 0 and below 256, and
                            ' values below 0 and above -129. Each is rounded and reduced to its
                            ' low byte, so -1 queues 255 and 12.6 queues 13. A value of exactly 0
                            ' is rejected as a bad value.
                            If (ControlValue_Value > 0 AndAlso ControlValue_Value < 256) Or (ControlValue_Value < 0 AndAlso ControlValue_Value > -129) Then
                                If ZWApplication.BASIC_BASIC_SET_Wakeup(CByte(CLng(Math.Round(ControlValue_Value)) And &HFF&), Exec_ZW.zd) Then
                                    ret += 1
                                Else
                                    If gDebugLog Then Util.LogDebugExec("FALL THROUGH BASIC command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                    ret = -1
                                End If
                            Else
                                If gDebugLog Then Util.LogDebugExec("FALL THROUGH BASIC (BAD VALUE) command on " & Util.DeviceName(Exec_ZW.zd) & " failed to be QUEUED for Wake-Up.")
                                ret = -1
                            End If
                    End Select
                Next
            End If


        Catch ex As Exception
            ' An exception here ends queuing for the remaining deferred commands. It is logged but
            ' does not change ret.
            If gDebugLog Then Util.LogDebugExec("Exception (Part 3): " & ex.Message)
            Util.LogDebug("Exception in ExecNow ZWU P3: " & ex.Message)
            Util.LogError("Exception processing command to be queued for a sleeping device: " & ex.Message)
        End Try

        ' A negative total is reported as 0, so callers see a count of accepted or queued
        ' commands, with 0 covering both no work and failure.
        If ret > -1 Then Return ret Else Return 0

    End Function


End Class
End Namespace
