' These partial-class methods turn an incoming Z-Wave report frame for a sensor or switch command
' class into a HomeSeer device value and status text. Each handler receives a SetLevelData holding
' the raw frame, the command class and the instance, plus ByRef child and parent devices. It
' checks the frame's length and header bytes, then decodes the level. On success it writes the
' device with UpdateValueMarkChange and calls ResetPoll; on failure it flags the device as holding
' an invalid value, logging only if the device was not already flagged. The alarm and multilevel
' sensor handlers can reroute a report to a sibling device on the same node and instance whose
' sensor type matches the frame, and because dvChild is ByRef the caller sees that substitution.
Imports Newtonsoft.Json

Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler
Imports System.Data.SQLite
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.UI
Namespace HSPI_ZWave
Partial Class clsZwave

#Region "Set_New_Level"

    ''' <summary>
    ''' Set a desired new level for a device (from control event).
    ''' </summary>
    ''' <param name="SLD">Set Level data</param>
    Private Sub Set_New_Level_Real_CC_SENSOR_ALARM(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        ' bLogError collects every validation failure so that the single invalid-value block near
        ' the end handles all of them; ValueNew and ValueOld are filled in by
        ' Handle_SensorAlarm_Report.
        Dim bLogError As Boolean = False
        Dim ValueNew As Int32
        Dim ValueOld As Int32

        Try
            bLogError = False

            ' At least four bytes are required because Frame(3) is read later as the alarm type; a
            ' null or short frame goes straight to the invalid-value path.
            If (SLD.Frame Is Nothing) OrElse (SLD.Frame.Length < 4) Then
                bLogError = True
            Else
                ' Validate the frame before we go any further.
                If (SLD.Frame(0) = &H9C) AndAlso (SLD.Frame(1) = &H2) Then
                    ' Reports should start with the right CC number, and they should be reports.
                Else
                    bLogError = True
                End If
            End If

            ' Validate that we can extract the data from the frame that we need.
            If bLogError = False Then
                Dim sAlarmType As String = ""
                '***********************************************************************
                '****Handle_MultiChannel_Encap for Other Devices must come before this*
                '***********************************************************************
                Dim alarmType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
                ' The frame is decoded into the alarm type and the new and old values; a False
                ' return sends the report to the invalid-value path.
                If ZWApplication.Handle_SensorAlarm_Report(SLD.Frame, alarmType, ValueNew, ValueOld) = True Then
                    sAlarmType = Me.Get_Alarm_Sensor_Type_String(alarmType)
                    ' Frame(3) names the alarm type the report is about; if it differs from the
                    ' type this child represents, the report is meant for another device on the
                    ' same node and instance.
                    If (SLD.Frame(3) <> dvChild.ZWData.ccs_Type) Then
                        ' Need to do a special search here on CC 0x9C.
                        Dim dvZ As clsZWaveDevice = Nothing
                        ' The node is taken from SLD.zd; an invalid node ends the method early
                        ' without flagging any device as invalid.
                        Dim gChildNode As Byte = SLD.zd.Node_ID
                        If ZWave_Utils.InvalidNode(gChildNode) Then
                            Util.LogError("Alarm Sensor Report for type " & sAlarmType & " received, but the corresponding device Node ID cannot be found. (1)")
                            If gDebugLog Then
                                Util.LogDebugSNL("Set_New_Level FINISHING(G-1) " & SLD.ccType.ToString)
                            End If
                            Exit Sub
                        End If

                        dvZ = Nothing
                        Try
                            ' Any exception from the lookup is treated the same as no match, so a
                            ' malformed type byte leads to the "(2)" error rather than to the
                            ' outer exception handler.
                            dvZ = Find_Associated_Device_by_ccType_Type(gChildNode, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM, SLD.Instance, SLD.Frame(3))
                        Catch ex As Exception
                            dvZ = Nothing
                        End Try
                        If dvZ Is Nothing Then
                            Util.LogError("Alarm Sensor Report for type " & sAlarmType & " received, but the corresponding device Node ID cannot be found. (2)")
                            If gDebugLog Then
                                Util.LogDebugSNL("Set_New_Level FINISHING(G-2) " & SLD.ccType.ToString)
                            End If
                            Exit Sub
                        End If
                        ' Both SLD.zd and the ByRef dvChild are replaced, so the value update
                        ' below and the caller both work on the matched device.
                        SLD.zd = dvZ
                        dvChild = dvZ
                    Else
                        ' Okay, we got the same type.
                    End If
                    If String.IsNullOrEmpty(sAlarmType) Then sAlarmType = "Z-Wave (Unknown) Alarm Sensor"

                    If alarmType = ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES.GENERAL_PURPOSE_ALARM Then

                    End If

                    ' Maps the alarm level to a device value: 0 becomes 0 "NO ALARM", 255 and 100
                    ' are both stored as 255, and 1 to 99 are stored as they are with a severity
                    ' text. For example, a level of 40 stores 40 with "IN ALARM, SEVERITY=40%",
                    ' while 101 to 254 or a negative value is marked invalid.
                    Select Case ValueNew
                        Case 0 ' No alarm
                            Util.UpdateValueMarkChange(dvChild, 0, "NO ALARM (" & ValueNew.ToString & ")")
                            Me.ResetPoll(dvChild)

                        Case 255, 100 ' alarm
                            Util.UpdateValueMarkChange(dvChild, 255, "IN ALARM (" & ValueNew.ToString & ")")
                            Me.ResetPoll(dvChild)

                        Case 1 To 99  ' alarm, with severity values.
                            Util.UpdateValueMarkChange(dvChild, ValueNew, "IN ALARM, SEVERITY=" & ValueNew.ToString & "%")
                            Me.ResetPoll(dvChild)
                        Case Else
                            bLogError = True
                    End Select
                Else
                    bLogError = True
                End If
            End If

            ' The device is flagged and logged only once; while Util.DeviceInvalidValue reports it
            ' as already flagged, repeated bad frames add no further log lines.
            If bLogError Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then
                Util.LogDebugSNL("Set_New_Level FINISHING(G) " & SLD.ccType.ToString)
            End If

        Catch ex As ThreadAbortException
            ' Ignore these, don't return to firing rules.
        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SENSOR ALARM) Exception: " & ex.Message
            Util.LogError(msg)
            Util.LogDebugSNL(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Set a desired new level for a device (from control event).
    ''' </summary>
    ''' <param name="SLD">Set Level data</param>
    Private Sub Set_New_Level_Real_CC_SENSOR_BINARY(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim bLogError As Boolean = False

        ' Zero means the version is unknown; it is taken from the child when the child's command
        ' class is Sensor Binary, and otherwise from the parent.
        Dim version As Byte = 0

        Try
            ' Command class &H30 is Sensor Binary.
            If dvChild IsNot Nothing AndAlso dvChild.ZWData IsNot Nothing AndAlso dvChild.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY Then
                version = dvChild.ZWData.CommandClass_Version
            End If

            ' The parent is consulted only when the child supplied no version.
            If (dvParent IsNot Nothing) AndAlso (version = 0) Then
                If dvParent.ZWData IsNot Nothing AndAlso dvParent.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY Then
                    version = dvParent.ZWData.CommandClass_Version
                End If
            End If

            ' Frame(2) carries the sensor state; a null or two-byte frame leaves targetValue at 0
            ' and is therefore reported as Off rather than marked invalid.
            Dim targetValue As Byte = 0
            If (SLD.Frame IsNot Nothing) AndAlso (SLD.Frame.Length > 2) Then
                targetValue = SLD.Frame(2)
            End If

            ' Byte 3 is read only when the version is above 1 and the frame is long enough;
            ' otherwise duration stays 0.
            Dim duration As Byte
            If (version > 1) AndAlso (SLD.Frame IsNot Nothing) AndAlso (SLD.Frame.Length > 3) Then
                duration = SLD.Frame(3)
            End If

            ' A value other than 0 or 255 is forced to 255 when the device's CCBasic flag is set,
            ' so a level of 1 becomes 255 "On/Open/Motion"; without the flag it falls through to
            ' the invalid-value branch.
            Select Case targetValue
                Case 0, 255
                Case Else
                    If dvChild.ZWData.CCBasic Then targetValue = 255
            End Select

            If targetValue = 0 Then
                Util.UpdateValueMarkChange(dvChild, 0, "Off/Closed/No Motion")
                Me.ResetPoll(dvChild)
            ElseIf targetValue = 255 Then
                Util.UpdateValueMarkChange(dvChild, 255, "On/Open/Motion")
                Me.ResetPoll(dvChild)
            Else
                ' Only values other than 0 and 255 reach this point.
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then
                Util.LogDebugSNL("Set_New_Level FINISHING(K) " & SLD.ccType.ToString)
            End If

        Catch ex As ThreadAbortException
            ' Ignore these, don't return to firing rules.
        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SENSOR BINARY) Exception: " & ex.Message
            Util.LogError(msg)
            Util.LogDebugSNL(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Set a desired new level for a device (from control event).
    ''' </summary>
    ''' <param name="SLD">Set Level State Info</param>
    Private Sub Set_New_Level_Real_CC_SENSOR_MULTILEVEL(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim bLogError As Boolean = False
        ' cmp_value holds the decoded reading and may be converted between temperature units
        ' further down.
        Dim cmp_value As Double
        Dim bSetLastSetString As Boolean = False
        Dim fScaleNew As Byte
        Dim scale As String
        Dim ScaledTextChanged As Boolean
        Dim dvZ As clsZWaveDevice
        Dim gChildNode As Byte
        ' gCCS_Type is set only by Handle_Sensor_Multilevel_Report; on the HSM100 motion path it
        ' keeps its default value, which then drives the temperature and Time checks.
        Dim gCCS_Type As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

        Try

            scale = ""

            bLogError = False
            ' Fewer than three bytes, or no frame at all, marks the device invalid without trying
            ' to decode anything.
            If (SLD.Frame IsNot Nothing) AndAlso (SLD.Frame.Length > 2) Then
                '****Handle_MultiChannel_Encap for Other Devices must come before this*
                '***********************************************************************

                ' Special instance test, the sensor that this device represents says
                ' just close/open value only.
                '******************************************************
                If IsHSM100(dvChild) AndAlso dvChild.ZWData.ccs_Type = 2 Then
                    '******************Special HSM100 Handling***************************
                    Try
                        ' For an HSM100 child of sensor type 2, only byte 2 is used: cmp_value
                        ' keeps the raw byte, 0 gives "No Motion", and any other value gives
                        ' "Motion".
                        cmp_value = SLD.Frame(2)
                    Catch ex As Exception
                        bLogError = True
                    End Try

                    If cmp_value = 0 Then
                        scale = "No Motion"
                    Else
                        scale = "Motion"
                    End If

                Else
                    '******************NOT Special HSM-100 Handling**********************

                    If IsHSM100(dvChild) Then
                        ' The HSM100 adjustment runs before decoding, so the parser reads the
                        ' frame as Fix_Bad_3_dot_5_HSM100 leaves it.
                        ZWave_Utils.Fix_Bad_3_dot_5_HSM100(SLD.Frame)
                    End If

                    ' The parser yields the reading, the scale byte, the scale text and the sensor
                    ' type; a False return marks the device invalid.
                    If ZWave_Utils.Handle_Sensor_Multilevel_Report(SLD.Frame, cmp_value, fScaleNew, scale, gCCS_Type) = True Then
                        ' When the reported sensor type differs from the child's type, the report
                        ' belongs to another device on the same node and instance, found by type
                        ' below.
                        If dvChild.ZWData.ccs_Type <> Convert.ToByte(gCCS_Type) Then
                            ' Need to do a special search here on CCS.
                            dvZ = Nothing
                            gChildNode = SLD.zd.Node_ID
                            If ZWave_Utils.InvalidNode(gChildNode) Then
                                Util.LogError("(1) Sensor Multilevel Report for type " & gCCS_Type.ToString & " received, but the corresponding device Node ID cannot be found. (1)")
                                If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(L-1) " & SLD.ccType.ToString)
                                Exit Sub
                            End If

                            dvZ = Nothing
                            Try ' Fix for bad data received or non-compliant devices.
                                ' Lookup exceptions are treated as no match, which leads to the
                                ' "(2)" error and an early exit.
                                dvZ = Find_Associated_Device_by_ccType_Type(gChildNode, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL, SLD.Instance, Convert.ToInt32(gCCS_Type))
                            Catch ex As Exception
                                dvZ = Nothing
                            End Try
                            If dvZ Is Nothing Then
                                Util.LogError("(2) Sensor Multilevel Report for type " & gCCS_Type.ToString & " received, but the corresponding device Node ID cannot be found.(2) Node/Instance=" & gChildNode.ToString & "/" & SLD.Instance.ToString)
                                If gDebugLog Then Util.LogDebugSNL("Set_New_Level FINISHING(L-2) " & SLD.ccType.ToString)
                                Exit Sub
                            End If
                            ' Only the ByRef dvChild is replaced here, which the caller sees;
                            ' unlike the alarm handler, SLD.zd is left unchanged.
                            dvChild = dvZ
                        Else
                            ' Okay, we got the same type.
                        End If

                        ScaledTextChanged = False

                        dvChild.ZWData.ScaleText = scale

                        ' The scale change has to be detected before ccs_Scale is overwritten on
                        ' the next step.
                        If dvChild.ZWData.ccs_Scale <> fScaleNew Then
                            ScaledTextChanged = True
                        End If

                        dvChild.ZWData.ccs_Scale = fScaleNew

                        ' The value/status pairs are rebuilt on the first report, and again
                        ' whenever the scale byte changes. For example, a stored ccs_Scale of 0
                        ' followed by a report with scale 1 clears and rebuilds them. Both sides
                        ' of Or are evaluated, which is harmless here.
                        If dvChild.ZWData.ScaleSet = False Or ScaledTextChanged Then
                            dvChild.ZWData.ScaleSet = True  ' We only want to do this once.

                            '****************************************************************
                            'Try to clear device VSP.
                            Try
                                ' Existing pairs are cleared before Devices_92_VSVG_Pairs rebuilds
                                ' them; failures in either step are ignored, so the value update
                                ' still runs.
                                Globals.hs.DeviceVSP_ClearAll(dvChild.dvRef, True)

                            Catch ex As Exception
                            End Try

                            '****************************************************************
                            Try
                                Devices_92_VSVG_Pairs(dvChild)
                            Catch ex As Exception
                            End Try
                        End If
                    Else
                        bLogError = True
                    End If
                End If
            Else
                bLogError = True
            End If

            If bLogError = False Then
                '******************************************************
                Select Case gCCS_Type ' For future addition in case of special scale conversion.
                    ' The temperature types follow the global unit. With gGlobalTempScaleF set, a
                    ' "c" scale is converted to Fahrenheit; otherwise an "f" scale is converted to
                    ' Celsius. The test trims and lower-cases, so " C" matches, and readings
                    ' already in the target unit or with any other scale text pass through
                    ' unchanged.
                    Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature, _
                         ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point, _
                         ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature, _
                         ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature, _
                         ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Target_Temperature
                        If gGlobalTempScaleF = True Then
                            ' Converting?
                            If scale.Trim.ToLower = "c" Then
                                cmp_value = Util.Convert_C_to_F(cmp_value, scale)
                            Else
                                ' Previously converted?
                            End If
                        Else ' Direct readings?
                            ' Converting?
                            If scale.Trim.ToLower = "f" Then
                                cmp_value = Util.Convert_F_to_C(cmp_value, scale)
                            Else
                                ' Previously converted?
                            End If
                        End If
                End Select

                Try
                    ' The HomeSeer device's ScaleText is written only for a non-empty scale; a
                    ' failure is logged to debug and does not stop the value update.
                    If Util.StringIsNullOrEmpty(scale) = False Then
                        If dvChild.HSDV() IsNot Nothing Then
                            dvChild.HSDV().ScaleText(Globals.hs) = scale
                        End If
                    End If
                Catch ex As Exception
                    Util.LogDebugSNL("Exception setting ScaleText for " & Util.DeviceName(dvChild) & " to " & scale & ": " & ex.Message)
                End Try


                bSetLastSetString = True
                ' The status text is the reading followed by the scale in parentheses; for
                ' example, 21.5 with scale "C" and Celsius configured gives "21.5 (C)".
                Util.UpdateValueMarkChange(dvChild, cmp_value, cmp_value.ToString & " (" & scale & ")")

                ' For the Time type the reading is taken as seconds and formatted into the device
                ' string; for example, 90 becomes a 1:30 span. A value that CInt or the TimeSpan
                ' constructor rejects clears the string instead.
                If gCCS_Type = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Time Then
                    Dim badTimespan As Boolean = False
                    Dim time As TimeSpan

                    Try
                        time = New TimeSpan(0, 0, CInt(cmp_value))
                    Catch ex As Exception
                        badTimespan = True
                    End Try

                    If badTimespan = False Then
                        Try
                            Globals.hs.SetDeviceString(dvChild.dvRef, Util.FormatTimeSpan(time, True, True, False), True)
                        Catch ex As Exception
                        End Try
                    Else
                        Try
                            Globals.hs.SetDeviceString(dvChild.dvRef, "", False)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Polling is reset only after a successful update; the invalid path below never
                ' calls ResetPoll.
                ResetPoll(dvChild)
            End If

            If bLogError Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then
                Util.LogDebugSNL("Set_New_Level FINISHING(L) " & SLD.ccType.ToString)
            End If

        Catch ex As ThreadAbortException
            ' Ignore these, don't return to firing rules.
        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SENSOR MULTILEVEL) Exception: " & ex.Message
            Util.LogError(msg)
            Util.LogDebugSNL(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Set a desired new level for a device (from control event).
    ''' </summary>
    ''' <param name="SLD">Set Level State parameter</param>
    ''' <remarks>Device may not yet be initialized.</remarks>
    Private Sub Set_New_Level_Real_CC_SWITCH_BINARY(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim bLogError As Boolean = False
        Dim Level As Byte

        Try

            'Handle for Binary Switches.
            ' Frame(0) is &H25
            ' Frame(1) is 1 or 3,
            ' Frame(2) is value. Usually 255/99 or 0. 

            ' OR

            ' Frame(0) is &H28
            ' Frame(1) is 3,
            ' Frame(2) is value. Usually 255/99 or 0. 

            ' Basic Commands on Binary Switches give integer values. not On/Off values.


            If (SLD.Frame IsNot Nothing) AndAlso (SLD.Frame.Length > 2) Then
                ' Each switch class accepts only certain command bytes in Frame(1); any other
                ' command byte, or any other command class, exits silently without flagging the
                ' device or writing the finishing log.
                Select Case SLD.ccType
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY ' Binary On/Off Switch
                        If (SLD.Frame(1) = 1) Or (SLD.Frame(1) = 3) Then
                            Level = SLD.Frame(2)
                        Else
                            Exit Sub
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_TOGGLE_BINARY ' Binary On/Off Switch #2
                        If SLD.Frame(1) = 3 Then
                            Level = SLD.Frame(2)
                        Else
                            Exit Sub
                        End If
                    Case Else
                        Exit Sub
                End Select
            Else
                ' A null or short frame is logged as a warning when poll-error logging is on and
                ' as a debug line when debugging is on; the surrounding Try keeps a failure while
                ' formatting the frame from preventing the invalid flag set below.
                Try ' Unsolicited.
                    If MyNetwork().gLogZWPollErrors Then
                        Util.LogWarning("Probable Invalid (BINARY) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    End If

                    If gDebugLog Then
                        Util.LogDebugSNL("Probable Invalid (BINARY) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    End If
                Catch ex As Exception
                End Try

                bLogError = True
            End If

            If bLogError Then
            Else
                If gDebugLog Then Util.LogDebugSNL("Set_New_Level_Real_SWITCH_BINARY: for " & Util.DeviceName(dvChild.dvRef) & " TO " & Level.ToString)
                '********************************************************
                If IsLeakGopher(dvChild) = True Then
                    If Level = 255 Then ' Level = 255
                        Util.UpdateValueMarkChange(dvChild, Level, "OPEN (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    ElseIf Level = 0 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "CLOSED (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    Else
                        bLogError = True
                    End If
                ElseIf (IsFortrezZValve_Any(dvChild)) Then
                    '*************************************************************
                    If Level = 0 Then ' open
                        Util.UpdateValueMarkChange(dvChild, Level, "OPEN (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    ElseIf Level = 255 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "CLOSED (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    Else
                        bLogError = True
                    End If
                Else ' Assume normal Level = 255                        
                    '*************************************************************
                    If (Level = 255) OrElse (Level > 0 And Level < 100) Then ' Level = 255
                        Util.UpdateValueMarkChange(dvChild, 255, "ON")
                        Me.ResetPoll(dvChild)
                    ElseIf Level = 0 Then
                        ' In this branch ResetPoll runs before the value update, while the other
                        ' branches update first; both steps still happen.
                        Me.ResetPoll(dvChild)
                        Util.UpdateValueMarkChange(dvChild, 0, "OFF")
                    Else
                        bLogError = True
                        Util.LogDebugSNL("Set_New_Level_Real_SWITCH_BINARY:  ELSE FALL-THROUGH")
                    End If
                    '*************************************************************
                End If
                '********************************************************
            End If

            If bLogError Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            ' This finishing line is written whether or not gDebugLog is set.
            Util.LogDebugSNL("Set_New_Level_SWITCH_BINARY FINISHING(H) " & SLD.ccType.ToString)

        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SWITCH BINARY) Exception: " & ex.Message
            Util.LogError(msg)
        End Try
    End Sub

    ''' <summary>
    ''' Set a desired new level for a device (from control event).
    ''' </summary>
    ''' <param name="SLD">Set Level parameter</param>
    Private Sub Set_New_Level_Real_CC_SWITCH_MULTILEVEL(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim bLogError As Boolean = False
        Dim Level As Byte

        Try

            'Handle for multi-level switches.
            ' Frame(0) is &H26
            ' Frame(1) is 1 or 3,
            ' Frame(2) is value. Usually 255/99 or 0. 

            ' OR

            ' Frame(0) is &H29
            ' Frame(1) is 3,
            ' Frame(2) is value. Usually 255/99 or 0. 


            If (SLD.Frame IsNot Nothing) AndAlso (SLD.Frame.Length > 2) Then
                ' Multilevel reports accept the same command bytes in Frame(1) as the binary
                ' handler; anything else exits without flagging the device.
                Select Case SLD.ccType
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL ' Multilevel Switch
                        If (SLD.Frame(1) = 1) Or (SLD.Frame(1) = 3) Then
                            Level = SLD.Frame(2)
                        Else
                            Exit Sub
                        End If
                    Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL
                        If (SLD.Frame(1) = 3) Then
                            Level = SLD.Frame(2)
                        Else
                            Exit Sub
                        End If
                    Case Else
                        Exit Sub
                End Select
            Else
                ' A null or short frame is logged in the same way as for binary switches and then
                ' marked invalid; logging failures are swallowed.
                Try ' Unsolicited.
                    If MyNetwork().gLogZWPollErrors Then
                        Util.LogWarning("Probable Invalid (MULTILEVEL) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    End If

                    If gDebugLog Then
                        Util.LogDebugSNL("Probable Invalid (MULTILEVEL) Frame Received from Node " & dvChild.Node_ID.ToString & " = " & ZWaveAPI.Debug_Frame(SLD.Frame))
                    End If
                Catch ex As Exception
                End Try

                bLogError = True
            End If

            If bLogError Then
            Else
                If gDebugLog Then Util.LogDebugSNL("Set_New_Level_Real_SWITCH_MULTILEVEL: for " & Util.DeviceName(dvChild.dvRef) & " TO " & Level.ToString)
                '********************************************************
                If (IsFortrezZSiren(dvChild)) Then
                    '*************************************************************
                    ' Decode Alarm Siren PhysicalBehavior, to support simultaneous strobe and siren
                    '*************************************************************
                    If Level = 0 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "OFF (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    ElseIf Level = 255 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "SIREN and STROBE (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    ElseIf Level >= 1 And Level <= 33 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "STROBE (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    ElseIf Level >= 34 And Level <= 66 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "SIREN (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    ElseIf Level >= 67 And Level <= 99 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "SIREN and STROBE (" & Level.ToString & ")")
                        Me.ResetPoll(dvChild)
                    Else
                        bLogError = True
                    End If

                Else ' Assume normal Level
                    '*************************************************************

                    If (Level = 99) Or (Level = 100) Or (Level = 255) Then
                        Util.UpdateValueMarkChange(dvChild, 99, "ON")
                        Me.ResetPoll(dvChild)

                    ElseIf Level = 0 Then
                        Me.ResetPoll(dvChild)
                        Util.UpdateValueMarkChange(dvChild, 0, "OFF")

                    ElseIf Level > 0 And Level < 99 Then
                        ' For a dim level from 1 to 98, the status text is looked up from the
                        ' device's value/status pairs, first as a Status pair and then as Both. If
                        ' no text is found, it falls back to "DIM n%", so 40 with no pair gives
                        ' "DIM 40%".
                        Dim svsp As String = ""
                        Dim sStatus As String = ""
                        Try
                            sStatus = Globals.hs.DeviceVSP_GetStatus(dvChild.dvRef, Level, ePairStatusControl.Status)
                            If sStatus Is Nothing Then sStatus = ""
                            If String.IsNullOrEmpty(sStatus.Trim) Then
                                sStatus = Globals.hs.DeviceVSP_GetStatus(dvChild.dvRef, Level, ePairStatusControl.Both)
                                If sStatus Is Nothing Then sStatus = ""
                            End If
                        Catch ex As Exception
                            sStatus = ""
                        End Try

                        If String.IsNullOrEmpty(sStatus.Trim) Then
                            svsp = "DIM " & Level.ToString & "%"
                        Else
                            svsp = sStatus
                        End If
                        Util.UpdateValueMarkChange(dvChild, Level, svsp)
                        Me.ResetPoll(dvChild)
                    ElseIf Level = 254 AndAlso dvChild.ZWData.CommandClass_Version > 2 AndAlso dvChild.ZWData.CommandClass_Version < 255 Then
                        Util.UpdateValueMarkChange(dvChild, Level, "Unknown State/Position", "", "#FF0000")
                        Me.ResetPoll(dvChild)
                    Else
                        bLogError = True
                        If gDebugLog Then Util.LogDebugSNL("Set_New_Level_Real_SWITCH_MULTILEVEL:  ELSE FALL-THROUGH")
                    End If
                    '*************************************************************
                End If
                '********************************************************
            End If

            ' As in the other handlers, the invalid flag and its log entry are applied only if the
            ' device is not already flagged.
            If bLogError Then
                If Not Util.DeviceInvalidValue(dvChild.dvRef) Then
                    If Util.OKToLog(dvChild) Then Util.LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If

            If gDebugLog Then
                Util.LogDebugSNL("Set_New_Level_SWITCH_MULTILEVEL FINISHING(H) " & SLD.ccType.ToString)
            End If

        Catch ex As ThreadAbortException
            ' Ignore these, don't return to firing rules.
        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SWITCH MULTILEVEL) Exception: " & ex.Message
            Util.LogError(msg)
            Util.LogDebugSNL(msg)
        End Try
    End Sub

#End Region

End Class
End Namespace
