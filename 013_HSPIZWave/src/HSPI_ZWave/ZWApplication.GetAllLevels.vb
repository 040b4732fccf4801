' Polls Z-Wave devices for their current values and parses a few related reports. GetAllLevels
' either polls a standalone device alone or walks the associated devices of its node, skipping
' entries not flagged as children and optionally the motion child of HSM100/HSM101 units. It
' passes each device to GetAllLevels_Process. GetAllLevels_Process dispatches on the command class
' to a per-class GET routine and turns its result into a success flag. It also counts consecutive
' failed waiting polls in ZWData.Poll_Failures and marks the device invalid at the network
' threshold. GetAllLevels_GetFrame builds only the raw GET frame bytes for mostly the same command
' classes, Handle_Climate_Control_Override_Report decodes a schedule override report, and
' GetAllNodesForAllGroups gathers node IDs from association group 1 plus the controller node.
Imports System.Text
Imports Newtonsoft.Json
Imports Scheduler
Imports Newtonsoft.Json.Linq
Imports System.IO.Ports

Imports HomeSeerAPI
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums

Imports System.Web

Namespace HSPI_ZWave
Partial Class ZWApplication

#Region "GetAllLevels"
    ''' <summary>
    ''' Builds, without sending, the GET frame for the device's command class. Nothing is returned
    ''' for a missing device or ZWData, command class 0, classes with no frame here, or any
    ''' exception, so callers must treat Nothing as "nothing to send".
    ''' </summary>
    Friend Function GetAllLevels_GetFrame(ByRef zd As clsZWaveDevice) As Byte()
        If zd Is Nothing Then Return Nothing
        If zd.ZWData Is Nothing Then Return Nothing
        If zd.ZWData.CommandClass = 0 Then Return Nothing    'null

        Dim Mfg As String
        Try
            Select Case zd.ZWData.CommandClass
                Case CommandClasses.Types.COMMAND_CLASS_ALARM                  '113
                    ' Below version 2 the V1 notification frame is used. For manufacturer ID 59,
                    ' only products decoded as "cKPD" or "cKPL" get a fixed type 144 frame. Other
                    ' products from that manufacturer fall through to the Alarm_Types fallback
                    ' below.
                    If zd.ZWData.CommandClass_Version < 2 Then
                        If zd.ZWRoot.Manufacturer_ID = 59 Then
                            Mfg = ""
                            Mfg = mvarAPI.gZWave.Schlage_Decode(zd, Schlage_Decode_Enum.Product)
                            If Not String.IsNullOrEmpty(Mfg) Then
                                If Mfg.Trim = "cKPD" Or Mfg.Trim = "cKPL" Then
                                    Return NOTIFICATION_NOTIFICATION_GET_V1_Frame(144)
                                End If
                            End If
                        Else
                            ' A ccs_Type of 0 builds nothing here and drops to the Alarm_Types
                            ' fallback.
                            If zd.ZWData.ccs_Type > 0 Then
                                Return NOTIFICATION_NOTIFICATION_GET_V1_Frame(zd.ZWData.ccs_Type)
                            End If
                        End If
                    Else
                        If zd.ZWData.ccs_Type > 0 Then
                            ' The V2 builder receives ccs_Type for both of its type arguments.
                            Return NOTIFICATION_NOTIFICATION_GET_V2_Frame(zd.ZWData.ccs_Type, zd.ZWData.ccs_Type)
                        End If
                    End If

                    ' Fallback uses only the first recorded alarm type, with the version again
                    ' choosing V1 or V2. Example: version 1, manufacturer 12, ccs_Type 0,
                    ' Alarm_Types {6} gives the V1 frame for 6. With no recorded types the result
                    ' is Nothing.
                    If Not zd.ZWData.Alarm_Types Is Nothing AndAlso zd.ZWData.Alarm_Types.Length > 0 Then
                        Util.LogWarning("Trying " & zd.ZWData.Alarm_Types(0).ToString & " for " & Util.DeviceName(zd))
                        If zd.ZWData.CommandClass_Version > 1 Then
                            Return NOTIFICATION_NOTIFICATION_GET_V2_Frame(zd.ZWData.Alarm_Types(0), zd.ZWData.Alarm_Types(0))
                        Else
                            Return NOTIFICATION_NOTIFICATION_GET_V1_Frame(zd.ZWData.Alarm_Types(0))
                        End If
                    Else
                        Return Nothing
                    End If

                Case CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR       '102
                    ' Assembled by hand as two bytes: the command class, then command byte 2.
                    Dim retval(1) As Byte
                    retval(0) = CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR
                    retval(1) = 2
                    Return retval

                Case CommandClasses.Types.COMMAND_CLASS_BATTERY                '128
                    Return Zensys.ZWave.FrameGenerator.Zw_BatteryGetFrame

                Case CommandClasses.Types.COMMAND_CLASS_CENTRAL_SCENE          '91
                    ' No frame is built for central scene; the same holds for the sensor pulse
                    ' meter case further down.
                    Return Nothing

                Case CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE  '70
                    Return Zensys.ZWave.FrameGenerator.Zw_ScheduleOverrideGetFrame

                Case CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK                  '98
                    Return Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationGetFrame

                Case CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK_LOGGING          '76
                    Return DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET_Frame(0)

                Case CommandClasses.Types.COMMAND_CLASS_LOCK                       '118
                    Return Zensys.ZWave.FrameGenerator.Zw_LockGetFrame

                Case CommandClasses.Types.COMMAND_CLASS_METER                      '50
                    ' Uses the stored scale; the other two builder arguments are passed as 0.
                    Return METER_METER_GET_Frame(zd.ZWData.ccs_Scale, 0, 0)
                Case CommandClasses.Types.ZWPULSE_METER                            '53
                    Return Zensys.ZWave.FrameGenerator.Zw_MeterPulseGetFrame()
                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM           '156
                    Return Zensys.ZWave.FrameGenerator.Zw_SensorAlarmGetFrame(zd.ZWData.ccs_Type)

                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY          '48
                    Return Zensys.ZWave.FrameGenerator.Zw_SensorBinaryGetFrame()

                Case CommandClasses.Types.SENSOR_MULTILEVEL        '49
                    ' Below version 5, type and scale are sent as 0; from version 5 on, the stored
                    ' ones are used. Example: version 3 gives (3, 0, 0), while version 5 with type
                    ' 1 and scale 0 gives (5, 1, 0).
                    If zd.ZWData.CommandClass_Version < 5 Then
                        Return SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, 0, 0)
                    Else
                        Return SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, zd.ZWData.ccs_Type, zd.ZWData.ccs_Scale)
                    End If

                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_PULSE_METER  '148
                    Return Nothing

                Case CommandClasses.Types.SWITCH_BINARY                '37
                    Return Zensys.ZWave.FrameGenerator.Zw_SwitchBinaryGetFrame

                Case CommandClasses.Types.SWITCH_MULTILEVEL            '38
                    Return Zensys.ZWave.FrameGenerator.Zw_SwitchMultilevelGetFrame
                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT  '67
                    Return THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE    '64
                    Return Zensys.ZWave.FrameGenerator.Zw_ThermostatModeGetFrame()

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK  '71
                    Return Zensys.ZWave.FrameGenerator.Zw_ThermostatSetbackGetFrame()

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE  '66
                    Return Zensys.ZWave.FrameGenerator.Zw_ThermostatOperatingStateGetFrame()

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE  '68
                    Return Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeGetFrame()

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE  '69
                    Return Zensys.ZWave.FrameGenerator.Zw_ThermostatFanStateGetFrame()

                Case Else
                    ' Only command classes that are defined members of the enum are logged;
                    ' unknown numeric values return Nothing silently.
                    If [Enum].IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), zd.ZWData.CommandClass) Then
                        Util.LogError("Building GET Frame for CC=" & Util.CleanZWCommandClass(zd.ZWData.CommandClass) & ", this CC is not supported for this function.")
                    End If
                    Return Nothing
            End Select
        Catch ex As Exception
            Util.LogError("Exception in Get All Levels (Get Frame), Device=" & Util.DeviceName(zd) & ", Ex=" & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Update zd Object and the HomeSeer device with the latest value(s) from the associated physical ZW Device.
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="eWait"></param>
    ''' <param name="Priority"></param>
    ''' <param name="SkipHSM100Motion">If set, HSM100/HSM101 children with sensor type 2 are not polled.</param>
    ''' <param name="Res"></param>
    ''' <remarks></remarks>
    Friend Sub GetAllLevels(ByRef zd As clsZWaveDevice, Optional eWait As eWaitOrNot = eWaitOrNot.NoWait, Optional Priority As Boolean = False, Optional SkipHSM100Motion As Boolean = False, Optional ByRef Res As ControllerFunction = Nothing)
        ' A missing device is ignored without logging.
        If zd Is Nothing Then Exit Sub
        Dim Parent As clsZWaveDevice = Nothing
        Dim IsHSM100 As Boolean = False
        Dim AssocDevices() As clsZWaveDevice

        Try
            ' Warnings and errors in this method also go to Res, so a caller passing a
            ' ControllerFunction can see why nothing was polled.
            If ZWave_Utils.InvalidNode(zd.Node_ID) Then

                Util.LogWarning("Could not poll " & Util.DeviceName(zd) & " as the parent Node ID could not be determined.", Res)
                Exit Sub
            End If
        Catch ex As Exception
            Util.LogError("In GetAllLevels for " & Util.DeviceName(zd) & ", Exception getting parent and/or Node ID: " & ex.Message, Res)
            Exit Sub
        End Try

        ' A standalone device is polled by itself, and only if its command class passes
        ' Valid_Device_Command_Class. Any other relationship, or no HomeSeer device at all, polls
        ' every associated child of the node instead.
        If zd.HSDV IsNot Nothing AndAlso zd.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Standalone Then
            'get just current device
            Try
                If mvarAPI.gZWave.Valid_Device_Command_Class(zd.ZWData.CommandClass) Then
                    Call GetAllLevels_Process(zd, eWait, Priority)
                End If
            Catch ex As Exception
                Util.LogError("In GetAllLevels for " & Util.DeviceName(zd) & ", Exception getting level for same device: " & ex.Message, Res)
            End Try
        Else
            'call for all devices
            Try
                ' GetParent is only tried for non-parent devices; if it throws, Parent stays
                ' Nothing and zd itself is used for the lookup.
                If Not zd.PARENT Then
                    Parent = zd.GetParent()
                End If
            Catch
                Parent = Nothing
            End Try
            ' The HSM100/HSM101 check is made once on zd and applied to every child in the loop.
            IsHSM100 = mvarAPI.gZWave.IsHSM100(zd) Or mvarAPI.gZWave.IsHSM101(zd)

            Try
                Try
                    AssocDevices = Find_Associated_Devices_Device(zd.Node_ID, Util.IIf(Parent IsNot Nothing, Parent, zd))
                Catch ex As Exception
                    Util.LogError("Exception in Get All Levels while retrieving child devices: " & ex.Message, Res)
                    AssocDevices = Nothing
                End Try
                ' These branches only log; the actual early exit for a missing or empty list
                ' happens just below.
                If AssocDevices Is Nothing Then
                    Util.LogDebug("Get_All_Levels called for " & Util.DeviceName(zd) & ", but no child devices were found.")
                Else
                    If AssocDevices.Length < 1 Then
                        Util.LogDebug("Get_All_Levels called for " & Util.DeviceName(zd) & ", but no child devices were found.")
                    End If
                End If
            Catch ex As Exception
                Util.LogError("In GetAllLevels for " & Util.DeviceName(zd) & ", Exception getting child devices: " & ex.Message, Res)
                Exit Sub
            End Try

            If AssocDevices Is Nothing Then Exit Sub
            If AssocDevices.Length < 1 Then Exit Sub

            Dim chld As clsZWaveDevice = Nothing

            Try
                ' One shared Try wraps the loop, so an exception on one child stops polling of all
                ' remaining children.
                For Each chld In AssocDevices
                    If chld Is Nothing Then Continue For
                    If Not chld.CHILD Then Continue For

                    If mvarAPI.gZWave.Valid_Device_Command_Class(chld.ZWData.CommandClass) Then
                        ' A child with sensor type 2 is skipped only when the node is an
                        ' HSM100/HSM101 and the caller asked to skip motion.
                        If IsHSM100 And SkipHSM100Motion And chld.ZWData.ccs_Type = 2 Then
                            If gDebugLog Then Util.LogDebug("NOT Getting level for command class " & chld.ZWData.CommandClass.ToString & ", on Node " & zd.Node_ID.ToString & " (" & Util.DeviceName(chld) & "), EndPoint=" & chld.ZWData.CommandClass_Instance.ToString & " due to HSM100 exclusion.")
                        Else
                            If gDebugLog Then Util.LogDebug("Getting level for command class " & chld.ZWData.CommandClass.ToString & ", on Node " & zd.Node_ID.ToString & " (" & Util.DeviceName(chld) & "), EndPoint=" & chld.ZWData.CommandClass_Instance.ToString)
                            ' The success flag is ignored here; failure counting and invalid
                            ' marking happen inside GetAllLevels_Process.
                            GetAllLevels_Process(chld, eWait, Priority)
                        End If
                    End If
                Next
            Catch ex As Exception
                Util.LogError("In GetAllLevels for " & Util.DeviceName(zd) & ", Exception getting level for child " & Util.IIf(chld IsNot Nothing, Util.DeviceName(chld), "") & ": " & ex.Message, Res)
                Exit Sub
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Get one Boolean Value
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="eWait"></param>
    ''' <param name="Priority"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetAllLevels_Process(ByRef zd As clsZWaveDevice, eWait As eWaitOrNot, Priority As Boolean) As Boolean
        ' Returns True when the poll succeeded or when the command class has no handler here.
        ' Returns False for a missing device, missing ZWData or command class 0, without touching
        ' the failure counter.
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWData.CommandClass = 0 Then Return False

        Dim StartDev As String = Util.DeviceName(zd)
        Dim GettingLevel As Boolean = False

        Try

            ' CheckPairs runs for every device before any request is sent.
            Call mvarAPI.gZWave.CheckPairs(zd)

            Dim rawdata() As Byte = Nothing

            Select Case zd.ZWData.CommandClass
                Case CommandClasses.Types.COMMAND_CLASS_IRRIGATION_V2 '107
                    GettingLevel = IRRIGATION_SYSTEM_STATUS_GET_Boolean(zd, eWait, Priority, Nothing)
                Case CommandClasses.Types.COMMAND_CLASS_ALARM
                    If zd IsNot Nothing Then
                        If zd.ZWData.CommandClass_Version < 2 Then
                            If zd.ZWRoot.Manufacturer_ID = 59 Then
                                Dim Mfg As String = ""
                                Mfg = mvarAPI.gZWave.Schlage_Decode(zd, Schlage_Decode_Enum.Product)
                                If Not String.IsNullOrEmpty(Mfg) Then
                                    ' All four V1 notification requests are always sent. One
                                    ' failure does not stop the later ones, and GettingLevel ends
                                    ' True only if every request succeeded.
                                    If Mfg.Trim = "cKPD" Or Mfg.Trim = "cKPL" Then

                                        GettingLevel = True
                                        Dim tmpval As Boolean = False
                                        tmpval = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 144, Priority)
                                        If Not tmpval Then GettingLevel = False
                                        tmpval = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 48, Priority)
                                        If Not tmpval Then GettingLevel = False
                                        tmpval = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 96, Priority)
                                        If Not tmpval Then GettingLevel = False

                                        tmpval = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 112, Priority)
                                        If Not tmpval Then GettingLevel = False
                                    End If
                                End If
                            Else
                                ' With ccs_Type 0 no request is sent and GettingLevel stays False,
                                ' which counts as a failure below when waiting.
                                If zd.ZWData.ccs_Type > 0 Then
                                    GettingLevel = NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, zd.ZWData.ccs_Type, Priority)
                                End If
                            End If
                        Else
                            If zd.ZWData.ccs_Type > 0 Then
                                GettingLevel = NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, zd.ZWData.ccs_Type, zd.ZWData.ccs_Type, Priority)
                            End If
                        End If
                    End If

                Case CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR       '102
                    GettingLevel = BARRIER_OPERATOR_BARRIER_OPERATOR_GET(zd, Nothing, eWait)

                Case CommandClasses.Types.COMMAND_CLASS_BATTERY                '128
                    ' Battery and door lock routines signal failure with a negative result; zero
                    ' or more counts as success.
                    GettingLevel = If(BATTERY_BATTERY_GET(zd, eWait, Priority) < 0, False, True)

                Case CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE  '70
                    rawdata = CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_GET(zd, Priority, True)
                    ' Success means a non-null, non-empty reply.
                    GettingLevel = If(rawdata IsNot Nothing AndAlso rawdata.Length > 0, True, False)

                Case CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK                  '98
                    GettingLevel = If(DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch(zd, eWait, Priority) < 0, False, True)

                Case CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK_LOGGING          '76
                    rawdata = DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(zd, eWait, 0, Priority)

                    ' A five-byte reply that spells "ERROR" in ASCII, in any case, is a failure;
                    ' any other non-null reply counts as success. The pulse meter case below uses
                    ' the same test.
                    If rawdata IsNot Nothing AndAlso rawdata.Length = 5 AndAlso System.Text.Encoding.ASCII.GetString(rawdata).ToUpper = "ERROR" Then
                        GettingLevel = False
                    Else
                        GettingLevel = If(rawdata IsNot Nothing, True, False)
                    End If

                Case CommandClasses.Types.COMMAND_CLASS_LOCK                       '118
                    GettingLevel = LOCK_LOCK_GET_Boolean(zd, eWait, Priority, Nothing)

                Case CommandClasses.Types.COMMAND_CLASS_METER                      '50
                    GettingLevel = METER_METER_GET_Boolean(zd, eWait, Priority)

                Case CommandClasses.Types.ZWPULSE_METER                            '53
                    rawdata = METER_PULSE_METER_PULSE_GET(zd, eWait, Priority)

                    If rawdata IsNot Nothing AndAlso rawdata.Length = 5 AndAlso System.Text.Encoding.ASCII.GetString(rawdata).ToUpper = "ERROR" Then
                        GettingLevel = False
                    Else
                        GettingLevel = If(rawdata IsNot Nothing, True, False)
                    End If
                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM           '156
                    GettingLevel = SENSOR_ALARM_SENSOR_ALARM_GET_Boolean(zd, zd.ZWData.ccs_Type, Priority, Nothing)

                Case CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY          '48
                    GettingLevel = SENSOR_BINARY_SENSOR_BINARY_GET_Boolean(zd, eWait, Priority, Nothing)
                Case CommandClasses.Types.SENSOR_MULTILEVEL        '49
                    GettingLevel = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Boolean(zd, eWait, Priority)

                Case CommandClasses.Types.SWITCH_BINARY                '37
                    ' Binary and multilevel switches share one GET routine.
                    GettingLevel = SWITCH_SWITCH_MULTILEVEL_BINARY_GET_Boolean(zd, eWait, Priority, Nothing)

                Case CommandClasses.Types.SWITCH_MULTILEVEL            '38
                    GettingLevel = SWITCH_SWITCH_MULTILEVEL_BINARY_GET_Boolean(zd, eWait, Priority, Nothing)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT  '67
                    GettingLevel = THERMOSTAT_THERMOSTAT_SETPOINT_GET_Boolean(zd, eWait, Priority)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE    '64
                    GettingLevel = THERMOSTAT_THERMOSTAT_MODE_GET_Boolean(zd, eWait, Priority)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK  '71
                    GettingLevel = THERMOSTAT_THERMOSTAT_SETBACK_GET_Boolean(zd, eWait, Priority, Nothing)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE  '66
                    GettingLevel = THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET_Boolean(zd, eWait, Priority, Nothing)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE  '68
                    GettingLevel = THERMOSTAT_THERMOSTAT_FAN_MODE_GET_Boolean(zd, eWait, Priority, Nothing)

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE  '69
                    GettingLevel = THERMOSTAT_THERMOSTAT_FAN_STATE_GET_Boolean(zd, eWait, Priority, Nothing)

                Case Else
                    GettingLevel = True 'Let this fall to just return true as we don't know how to handle it here.

            End Select


            Dim hz As clsZWNetwork_V3dot0 = Nothing
            Dim LogPollErr As Boolean = False

            ' The logging flag and failure threshold come from the device's own network. When
            ' there is no network, nothing is logged and the first failure marks the device
            ' invalid.
            hz = zd.API.MyNetwork
            If hz IsNot Nothing Then
                If hz.gLogZWPollErrors Then LogPollErr = True
            End If


            'This should handle all failures
            If Not GettingLevel AndAlso eWait = eWaitOrNot.Wait Then
                ' The warning needs both the device's OKToLog and the network's gLogZWPollErrors
                ' flag; the counter increases regardless.
                If Util.OKToLog(zd) And LogPollErr Then Util.LogWarning("Get Level (Poll) for " & Util.DeviceName(zd) & " failed to get a response.")
                zd.ZWData.Poll_Failures += 1
                ' Once the count reaches the network's gZwavePollFailures threshold, the device is
                ' marked invalid and the count restarts. With a threshold of 3, the third failed
                ' waiting poll in a row marks it invalid and sets the count back to 0. With no
                ' network the threshold is 0, as in Request_Node_Level_Real.
                If hz Is Nothing OrElse zd.ZWData.Poll_Failures >= hz.gZwavePollFailures Then

                    Try
                        If Globals.gDebugLog Then Util.LogDebugExec("Device being set to Invalid in GetAllLevels: " & Util.DeviceName(zd))
                        ' A failure to set the invalid value is swallowed so the counter reset
                        ' below still happens.
                        Util.SetDeviceInvalidValue(zd.dvRef)
                    Catch ex As Exception

                    End Try

                    zd.ZWData.Poll_Failures = 0
                End If
            Else
                ' Any success, and any NoWait call even when it failed, clears the counter.
                ' Example: two failed waiting polls, then a NoWait poll, leave Poll_Failures at 0,
                ' so the streak must start again.
                zd.ZWData.Poll_Failures = 0
            End If

        Catch ex As Exception
            ' StartDev was captured before the work so the log names the device even if lookups
            ' fail. After an exception the failure counter is not updated, and the flag as last
            ' set is returned.
            Util.LogError("Exception in Getting Level (Process), Device=" & StartDev & ", Ex=" & ex.Message)
        End Try

        Return GettingLevel
    End Function

    ''' <summary>
    ''' Decodes a climate control schedule override report. ValidReport is set True only after every
    ''' field has been filled, so any early return or exception leaves it False.
    ''' </summary>
    Friend Function Handle_Climate_Control_Override_Report(ByRef Data As Byte()) As ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        Dim retstru As New ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        retstru.ValidReport = False
        Try
            If Data Is Nothing Then Return retstru
            ' At least four bytes are needed: command class, command, override type byte and
            ' setback byte.
            If Data.Length < 4 Then Return retstru
            'First byte should be 0x46 & second should be 8
            If Not Data(0) = 70 Then Return retstru
            If Not Data(1) = 8 Then Return retstru

            ' Only the low two bits of the third byte form the override type. Example: byte 13
            ' gives 13 And 3 = 1.
            Dim SBTimerType As Byte = Data(2) And 3
            retstru.SBType = SBTimerType
            ' The raw setback byte goes to the state string helper; the signed value is derived
            ' separately below.
            retstru.Setback = Get_Climate_Control_Setback_State_String(Data(3))

            ' Reads the byte as two's complement so it fits SByte. Example: 250 becomes 250 - 256
            ' = -6, while 127 stays 127.
            If Data(3) > 127 Then
                retstru.SetbackValue = System.Convert.ToSByte(Data(3) - 256)
            Else
                retstru.SetbackValue = System.Convert.ToSByte(Data(3))
            End If

            retstru.ValidReport = True

        Catch ex As Exception

        End Try
        Return retstru
    End Function
#End Region
    ''' <summary>
    ''' Only association group 1 is read, taken from the parent device, and the controller node is
    ''' always added. Nothing is returned for a missing or invalid parent, missing ZWData or API, or
    ''' any exception.
    ''' </summary>
    Private Function GetAllNodesForAllGroups(ByRef zd As clsZWaveDevice) As List(Of Byte)
        If zd Is Nothing Then Return Nothing

        Try
            Dim warn As String = ""
            Dim retnodes As New List(Of Byte)
            Dim x As Integer
            Dim Res As ZW_ConstantsEnums.Get_Associations_Return
            Dim Parent As clsZWaveDevice = Nothing

            ' Association data lives on the parent, so a child device is mapped to its parent
            ' first.
            If zd.PARENT Then
                Parent = zd
            Else
                Parent = zd.GetParent
            End If

            If Parent Is Nothing Then Return Nothing
            If Parent.ZWData Is Nothing Then Return Nothing
            If Parent.API Is Nothing Then Return Nothing
            If ZWave_Utils.InvalidNode(Parent.Node_ID) Then Return Nothing

            ' When the associations need updating, group 1 is fetched from the device, with
            ' multi-channel association requested if the root supports that class. Otherwise the
            ' result is rebuilt from the cached group 1 entries.
            If Util.Associations_Need_Updating(Parent, 1) Then
                Res = Nothing
                Res = Parent.API.App.ASSOCIATION_ASSOCIATIONS_GET(Parent, 1, Parent.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION))
            Else
                Res.Success = True
                Res.GroupID = 1
                Res.MaxNodes = Parent.ZWRoot.Associations(1).MaxThisGroup
                Res.NodeList = Parent.ZWRoot.Associations(1).Associations.ToArray
            End If

            If Res.Success Then
                If Res.MaxNodes > 0 Then
                    If Res.NodeList IsNot Nothing Then
                        If Res.NodeList.Count > 0 Then
                            For x = 0 To Res.NodeList.Length - 1
                                ' Node 0 entries are skipped and repeated node IDs are added once.
                                If Not (Res.NodeList(x).Node = 0) Then
                                    Try
                                        If Not retnodes.Contains(Res.NodeList(x).Node) Then
                                            retnodes.Add(Res.NodeList(x).Node)
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            ' The controller node is added even if the association fetch failed. Example: group 1
            ' holding nodes 1, 5, 5 and 0 with controller node 1 yields {1, 5}.
            If Not retnodes.Contains(zd.API.CTRL_Node) Then
                retnodes.Add(zd.API.CTRL_Node)
            End If
            Return retnodes
        Catch ex As Exception
            Util.LogError("Getting all nodes for all association groups(): " & ex.Message)
            ' Exceptions return Nothing, the same as the validation failures above, so callers
            ' cannot tell the two apart.
            Return Nothing
        End Try
    End Function
End Class
End Namespace
