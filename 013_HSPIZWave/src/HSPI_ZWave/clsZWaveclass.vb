' Turns incoming Z-Wave report frames for entry control, irrigation, barrier operator, battery,
' central scene, climate control schedule, door lock and lock command classes into HomeSeer device
' values and status labels. Most handlers follow one path. They check that the frame is long
' enough and that its second byte matches a per-handler constant, decode the payload starting at
' byte 2, write the result with Util.UpdateValueMarkChange, and then call ResetPoll. Bad frames
' set the device's invalid-value flag once rather than writing a value. Per-node state is kept
' across calls in CentralSceneSequence, CentralSceneButtonTime and ZWApplication.LastValveSet, all
' indexed by Node_ID. Except in the entry control handler, exceptions are logged and
' ThreadAbortException is swallowed silently.
Option Strict Off
Option Explicit On

Imports System
Imports System.Threading
Imports Scheduler
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HomeSeerAPI
Imports System.Linq
Imports System.Web.Script.Serialization
Imports HSPI_ZWave.Globals
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave
Imports ZWave_Company


Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Private Members"

#End Region

#Region "Set New Level Real"


    ''' <summary>
    ''' Shared, so it touches no instance state; any exception it raises is swallowed without
    ''' logging.
    ''' </summary>
    Friend Shared Sub Set_New_Level_Real_CC_ENTRYCONTROL(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False

        Try

            ' Only frames whose second byte is 1 are decoded; anything else leaves the device
            ' untouched and does not mark it invalid.
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = &H1 Then
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            If bErr Then Exit Sub

            Dim seq_no As Byte = SLD.Frame(3) And 3
            ' Byte 4 is cast straight to the event enum, and its numeric value becomes the device
            ' value with an empty label.
            Dim data_type As ZW_ConstantsEnums.ZW_ENTRYCONTROL_EVENTS = SLD.Frame(4)
            Dim data_len As Byte = SLD.Frame(5)

            System.Console.WriteLine("Event: " & data_type.ToString & " Data_Len: " & data_len.ToString)

            Util.UpdateValueMarkChange(dvChild, data_type, "", "", "", False)

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Shared handler; valve_num is ByRef so the caller receives the reporting valve's node byte
    ''' even when no device value changes.
    ''' </summary>
    Friend Shared Sub Set_New_Level_Real_CC_IRRIGATION(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice, ByRef valve_num As Byte)

        Dim bErr As Boolean = False

        Try

            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = &H4 Then
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            If bErr Then Exit Sub

            ' The low three bits of byte 4 give the size of a variable-length field, so every
            ' later offset shifts with it. For example, value_id 2 puts reserved1 at Frame(7);
            ' with reserved1 = 0, the open cycles are at Frame(8), cycles-to-service at Frame(9)
            ' and the valve node at Frame(11).
            Dim value_id As Byte = SLD.Frame(4) And 7
            Dim reserved1 As Byte = SLD.Frame(5 + value_id)
            Dim mastervalveopencycles As Byte = SLD.Frame(6 + value_id + reserved1)
            Dim mastervalvecyclestoservice As Byte = SLD.Frame(6 + value_id + reserved1 + 1)
            Dim reserverd2 As Byte = SLD.Frame(6 + value_id + reserved1 + 2) And 1
            Dim valvenodeid As Byte = SLD.Frame(6 + value_id + reserved1 + 3)

            ' Any nonzero low nibble of the cycles-to-service byte is logged as a warning, but
            ' decoding continues.
            If (mastervalvecyclestoservice And &HF) Then
                ' error present
                Util.LogWarning("Irrigation valve " & valvenodeid.ToString & " is reporting an error", Nothing, "")
            End If
            ' Records the last reported valve per node so other code can read it later.
            ZWApplication.LastValveSet(dvChild.Node_ID) = valvenodeid
            valve_num = valvenodeid
            ' A nonzero valve is encoded as 1280 plus the valve number, so valve 3 gives 1283. A
            ' valve of 0 writes 0.
            If valvenodeid > 0 Then

                ' The valve value is written only when the device currently reads 0, so a valve
                ' already shown as running is not overwritten by another valve's report.
                If hs.DeviceValue(dvChild.dvRef) = 0 Then
                    Util.UpdateValueMarkChange(dvChild, 1280 + valvenodeid, "", "", "", False)
                End If
            Else
                Util.UpdateValueMarkChange(dvChild, 0, "", "", "", False)
            End If

            ResetPoll(dvChild)

            Util.LogDebugSNL("Set_New_Level FINISHING(IRRIGATION) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (IRRIGATION) Exception: " & ex.Message, Nothing, "")
            Util.LogDebugSNL("Set_New_Level (IRRIGATION) Exception: " & ex.Message, Nothing, "")
        End Try


    End Sub


    ''' <summary>
    ''' The device value is the raw state byte from Frame(2); only the label comes from the
    ''' application handler.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_BARRIER_OPERATOR(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False

        Try

            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = &H3 Then
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            If bErr Then Exit Sub

            Dim barrierlabel = ""
            ' Handle_BARRIER_OPERATOR_REPORT fills barrierlabel through its ByRef argument; the
            ' returned state is not used here.
            Dim state As BARRIER_OPERATOR_STATE = dvChild.API(Nothing).App.Handle_BARRIER_OPERATOR_REPORT(SLD.Frame(2), barrierlabel)

            Util.UpdateValueMarkChange(dvChild, SLD.Frame(2), barrierlabel, "", "", False)
            ResetPoll(dvChild)

            Util.LogDebugSNL("Set_New_Level FINISHING(BARRIER) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (BARRIER) Exception: " & ex.Message, Nothing, "")
            Util.LogDebugSNL("Set_New_Level (BARRIER) Exception: " & ex.Message, Nothing, "")
        End Try


    End Sub

    ''' <summary>
    ''' Accepts battery reports whose second byte is 3 and whose level byte is 0–100 or 255.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_BATTERY(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False
        Dim batval As Byte

        Try

            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = &H3 Then
                    batval = SLD.Frame(2)
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            ' With bErr already set, batval is still 0, so this test only matters for good frames.
            ' 255 is kept as a value, while 101 through 254 are treated as invalid.
            If (batval > 100) And (batval <> 255) Then
                bErr = True
            End If

            ' The invalid flag is checked first, so a run of bad reports logs "INVALID VALUE" only
            ' once until a good value clears it.
            If bErr Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else

                Util.UpdateValueMarkChange(dvChild, batval, batval.ToString, "", "", False)
                ResetPoll(dvChild)

            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (BATTERY) Exception: " & ex.Message, Nothing, "")
            Util.LogDebugSNL("Set_New_Level (BATTERY) Exception: " & ex.Message, Nothing, "")
        End Try


    End Sub

    ''' <summary>
    ''' The device value is scene * 1000 + key attribute. Repeated sequence numbers are dropped, and
    ''' held-key reports are throttled using a per-node timestamp.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_CENTRAL_SCENE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False
        Dim caseval As Byte
        Dim command As ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1
        Dim scene As Byte
        Dim sceneval As Integer
        Dim lastreport As Integer

        Try

            ' Length must exceed 4 because the scene number is read from Frame(4).
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 4 Then
                If SLD.Frame(1) = &H3 Then
                    caseval = SLD.Frame(2)
                    command = SLD.Frame(3) And 7
                    scene = SLD.Frame(4)
                    ' Only the low three bits of Frame(3) count as the key attribute. For example,
                    ' Frame(4)=2 with Frame(3)=&H83 gives key 3 and sceneval 2003.
                    sceneval = scene * 1000 + command
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            ' Sequence number checks
            If (Me.CentralSceneSequence(dvChild.Node_ID) = caseval And Now.Subtract(Me.CentralSceneButtonTime(dvChild.Node_ID)).TotalMilliseconds < 2000) Then
                ' A repeat of the stored sequence number is rejected only within 2000 ms of
                ' CentralSceneButtonTime. When that time has been cleared to Nothing, the elapsed
                ' time is huge and a repeated number is accepted.
                If gDebugLog Then Util.LogDebug("Central Scene Received from " & Util.DeviceName(dvChild) & ", Scene=" & scene.ToString & ", Key=" & command.ToString & ", but the sequence number " & caseval.ToString & " has been used before - rejecting.", Nothing, "")
                Exit Sub
            End If

            ' Stored before the held-down logic runs, so even reports later suppressed as double
            ' reports still advance the sequence.
            Me.CentralSceneSequence(dvChild.Node_ID) = caseval

            'Get last report value
            Try
                ' The current device value is compared with the new sceneval to spot a held key
                ' that has already been reported.
                lastreport = CInt(dvChild.devValue)
            Catch ex As Exception
                lastreport = 0
            End Try

            If command = ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1.Key_Held_Down Then
                ' The first held report starts the timer. A later one after 400 ms or more, with
                ' the same value already shown, becomes scene*1000+1 and clears the timer. For
                ' example, scene 2 would then be written as 2001.
                If Me.CentralSceneButtonTime(dvChild.Node_ID) = Nothing Then
                    'First Button Press of the Held Down
                    Me.CentralSceneButtonTime(dvChild.Node_ID) = Now
                ElseIf Now.Subtract(Me.CentralSceneButtonTime(dvChild.Node_ID)).TotalMilliseconds > 399 Then
                    'Report every 400 ms
                    If lastreport = sceneval Then
                        'If the last command stored was a held down that was already double reported
                        sceneval = scene * 1000 + 1
                        'We have reported it, reset it
                        Me.CentralSceneButtonTime(dvChild.Node_ID) = Nothing
                    Else
                        'Report it
                        Me.CentralSceneButtonTime(dvChild.Node_ID) = Now
                    End If
                Else
                    'Has this command been reporting, if not update time so that it only report every second
                    If lastreport = sceneval Then
                        'Double Report
                        Me.CentralSceneButtonTime(dvChild.Node_ID) = Now
                        ' A held report arriving within 400 ms that matches the current value only
                        ' refreshes the timer and is not written again.
                        Exit Sub
                    Else
                        'Only reporting every second, not 400 ms
                        Me.CentralSceneButtonTime(dvChild.Node_ID) = Now
                    End If
                End If
            Else
                'We have a new real button, so clear the previous hold down timer
                Me.CentralSceneButtonTime(dvChild.Node_ID) = Nothing
            End If

            ' The invalid check comes after the sequence and timer bookkeeping, so a short frame
            ' still updates that per-node state, using the default zero bytes.
            If bErr Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else

                ' Writes the combined scene/key number as both the value and the label text.
                Util.UpdateValueMarkChange(dvChild, sceneval, sceneval.ToString, "", "", False)
                ResetPoll(dvChild)

                'Handle Double Reporting
                If command <> ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1.Key_Held_Down Then
                    ' For non-held keys on devices recognized by IsHomeSeerDimmer or
                    ' IsHomeSeerSwitch, the associated load device is updated as well.
                    If IsHomeSeerDimmer(dvChild) Or IsHomeSeerSwitch(dvChild) Then
                        Dim AssDevice As clsZWaveDevice = Nothing
                        If IsHomeSeerDimmer(dvChild) Then
                            AssDevice = Find_Associated_Device_by_ccType(dvChild.Node_ID, CommandClass.COMMAND_CLASS_SWITCH_MULTILEVEL, 0)
                            If AssDevice IsNot Nothing Then
                                Dim NewCmd As New zwque_entry
                                NewCmd.zd = AssDevice
                                NewCmd.NodeID = AssDevice.Node_ID
                                NewCmd.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL
                                ' Nodes whose root supports multi-channel v2 get a 3-second delay
                                ' before the level query executes.
                                If AssDevice.ZWRoot.CheckClass(CommandClass.COMMAND_CLASS_MULTI_CHANNEL_V2) Then
                                    NewCmd.ExecuteAfter = DateTime.Now.AddSeconds(3)
                                End If
                                Try
                                    If AssDevice.API(Nothing).MyNetwork.gLogZWPollErrors Then
                                        If Util.OKToLog(dvChild) Then
                                            Util.LogInfo(Util.DeviceName(dvChild) & " signal received, requesting status.", Nothing, "")
                                        End If
                                    End If

                                    Util.LogDebug(Util.DeviceName(dvChild) & " NIF Received, issuing GET_NODE_LEVEL", Nothing, "")

                                Catch ex As Exception
                                End Try
                                Try
                                    ' After queueing the GET_NODE_LEVEL entry, the ARE event is
                                    ' signalled; any failure here is ignored.
                                    AssDevice.API(Nothing).zwCmdQ.Enqueue(NewCmd)
                                    AssDevice.API(Nothing).ARE.Set()
                                Catch ex As Exception
                                End Try
                            End If
                        Else
                            AssDevice = Find_Associated_Device_by_ccType(dvChild.Node_ID, CommandClass.COMMAND_CLASS_SWITCH_BINARY, 0)
                            ' Only sceneval 1000 (scene 1, key 0) and 2000 (scene 2, key 0) drive
                            ' the binary switch, to 255 and 0; every other scene/key leaves it
                            ' unchanged.
                            Select Case sceneval
                                Case 1000
                                    'Press
                                    Util.UpdateValueMarkChange(AssDevice, 255, 255.ToString, "", "", False)
                                Case 2000
                                    'Release
                                    Util.UpdateValueMarkChange(AssDevice, 0, 0.ToString, "", "", False)
                            End Select
                        End If
                    End If
                End If
            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(B-CENTRAL_SCENE) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (CENTRAL_SCENE) Exception: " & ex.Message, Nothing, "")
            Util.LogDebugSNL("Set_New_Level (CENTRAL_SCENE) Exception: " & ex.Message, Nothing, "")
        End Try


    End Sub

    ''' <summary>
    ''' Needs at least 4 bytes and leaves all field parsing to
    ''' Handle_Climate_Control_Override_Report; a report it marks as not valid is treated like a
    ''' short frame.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_CLIMATE_CONTROL_SCHEDULE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False
        Dim state As Double
        Dim t_setback As ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT

        Try

            bErr = False

            If SLD.Frame Is Nothing Then
                bErr = True
            Else
                If SLD.Frame.Length < 4 Then
                    'invalid return
                    bErr = True
                End If
            End If

            If Not bErr Then

                t_setback = New ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT

                t_setback = dvChild.API(Nothing).App.Handle_Climate_Control_Override_Report(SLD.Frame)

                If t_setback.ValidReport Then

                    Select Case t_setback.SBType
                        'State type    HS Type
                        'Unused        0
                        'Reserved      1-99
                        'Temp Setback  100-199
                        'Perm Setback  200-299

                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.No_Setback
                            state = 0.0
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                            state = 3.0
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                            ' The setback value is divided by 10 and offset by type. For example,
                            ' SetbackValue 25 gives 102.5 for a temporary setback and 202.5 for a
                            ' permanent one.
                            state = 100 + (t_setback.SetbackValue / 10)
                        Case ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                            state = 200 + (t_setback.SetbackValue / 10)
                        Case Else
                            state = 3.0
                    End Select

                    ' The label combines the handler's Setback text with the numeric type in
                    ' parentheses.
                    Util.UpdateValueMarkChange(dvChild, state, t_setback.Setback & " (" & Convert.ToInt16(CByte(t_setback.SBType)).ToString & ")", "", "", False)
                    ResetPoll(dvChild)

                Else
                    bErr = True
                End If

            End If

            If bErr Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(C) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (CLIMATE CONTROL SCHEDULE) Exception: " & ex.Message, Nothing, "")
            Util.LogDebugSNL("Set_New_Level (CLIMATE CONTROL SCHEDULE) Exception: " & ex.Message, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Accepts frames whose second byte is 1 or 3 and maps the mode byte in Frame(2) to a value and
    ''' label. Devices recognized by IsAugustLockWithDoorSense get extra values that encode the door
    ''' position.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_DOOR_LOCK(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False
        Dim l_doorstate As Byte
        Dim label As String

        Try

            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = &H1 Or SLD.Frame(1) = &H3 Then
                    l_doorstate = SLD.Frame(2)
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            If bErr Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else

                label = ""
                Select Case l_doorstate
                    Case 255
                        If IsAugustLockWithDoorSense(dvParent) Then
                            'if door sense is set
                            If CBool(SLD.Frame(4) And 1) Then
                                label = "Locked Door Closed"
                                l_doorstate = 65
                            Else
                                label = "Locked Door Open"
                                l_doorstate = 129
                            End If
                        Else
                            label = "Locked"
                        End If
                    Case 254
                        label = "UNKNOWN"

                    Case 0
                        If IsAugustLockWithDoorSense(dvParent) Then
                            'if door sense is set
                            If CBool(SLD.Frame(4) And 1) Then
                                label = "Unlocked Door Closed"
                                l_doorstate = 64
                            Else
                                label = "Unlocked Door Open"
                                l_doorstate = 128
                            End If
                        Else
                            label = "Unlocked"
                        End If

                    Case 1
                        label = "Unlocked with Timeout"
                    Case 16
                        label = "Unlocked inside Door Handle"
                    Case 17
                        label = "Unlocked inside Door Handle with Timeout"
                    Case 32
                        label = "Unlocked outside Door Handle"
                    Case 33
                        label = "Unlocked outside Door Handle with Timeout"
                    Case Else
                        ' If the device is already flagged invalid, Exit Sub is skipped. The
                        ' unlisted mode then falls to the next Select, which ignores it, so
                        ' nothing is written.
                        If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                            If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                            Util.SetDeviceInvalidValue(dvChild.dvRef)
                            Exit Sub
                        End If
                End Select

                ' Only the known mode codes and the four door-sense codes are stored.
                Select Case l_doorstate
                    Case 0, 1, 16, 17, 32, 33, 64, 65, 128, 129, 254, 255
                        Util.UpdateValueMarkChange(dvChild, l_doorstate, label, "", "", False)
                        ResetPoll(dvChild)
                End Select

            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(DOOR LOCK) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (DOOR LOCK) Exception: " & ex.Message, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Accepts frames whose second byte is 1 or 3, with a state byte of exactly 1 (Locked) or 0
    ''' (Unlocked).
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_LOCK(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bErr As Boolean = False
        Dim l_lock As Byte

        Try

            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                If SLD.Frame(1) = &H1 Or SLD.Frame(1) = &H3 Then
                    l_lock = SLD.Frame(2)
                Else
                    bErr = True
                End If
            Else
                bErr = True
            End If

            ' The Not bErr guard is needed because l_lock stays 0 on a bad frame and would
            ' otherwise be written as "Unlocked".
            If l_lock = 1 And Not bErr Then
                Util.UpdateValueMarkChange(dvChild, 1, "Locked", "", "", False)
                ResetPoll(dvChild)
            ElseIf l_lock = 0 And Not bErr Then
                Util.UpdateValueMarkChange(dvChild, 0, "Unlocked", "", "", False)
                ResetPoll(dvChild)
            Else
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(J) " & SLD.ccType.ToString, Nothing, "")

        Catch ex As ThreadAbortException
        Catch ex As Exception
            Util.LogError("Set_New_Level (LOCK) Exception: " & ex.Message, Nothing, "")
            Util.LogDebugSNL("Set_New_Level (LOCK) Exception: " & ex.Message, Nothing, "")
        End Try

    End Sub

#End Region


End Class
End Namespace
