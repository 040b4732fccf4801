' Turns Z-Wave notification reports, meter type and scale codes, and multilevel sensor enum values
' into display text, and decodes product and version details for devices with manufacturer ID 59.
' The notification function takes the event name and the more-data flag from the device's own
' ZWData, then reads the event parameter bytes according to the notification type. It returns the
' name and hands any extra text back through the ByRef AdditionalData. The lock-classifying
' functions build on the version text from the decode functions, and each comes as a pair with one
' overload for clsZWaveDevice and one for clsDevicesInfo, following the same steps.
Imports System.Text
Imports System.Data.SQLite
Imports Scheduler

Namespace HSPI_ZWave
Partial Friend Class clsZwave


    ''' <summary>
    ''' Returns the event name and writes any parameter-derived suffix into AdditionalData. The
    ''' suffix starts with a space or comma so a caller can append it to the name. Validation
    ''' problems and exceptions come back as message strings rather than being thrown.
    ''' </summary>
    Friend Function Get_Notification_Event_String( _
    ByRef zd As clsZWaveDevice _
    , ByVal Notification_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE _
    , ByVal Notification_Event As Byte _
    , ByVal EVParms() As Byte _
    , ByRef AdditionalData As String _
    ) As String

        If zd Is Nothing Then Return "Notification Event Invalid Device Passed"
        If zd.ZWData Is Nothing Then Return "Notification Event Invalid Device Data Passed"
        ' Enum.IsDefined rejects numeric codes with no matching member, so an unknown type stops
        ' here before any device lookup.
        If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), Notification_Type) = False Then Return "Notification Event Invalid Notification Type"

        ' Reserved is a defined member, but it is still treated as invalid.
        If Notification_Type = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved Then Return "Notification Event Invalid Notification Type"

        ' First works as a wildcard meaning "use the device's own type". Only a specific type has
        ' to equal ccs_Type, and First is replaced by the real type after the event name lookup.
        If Notification_Type <> ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then
            If Notification_Type <> zd.ZWData.ccs_Type Then Return "Notification Event Device Notification Type does not match Notification Report Type"
        End If

        ' Placeholder text, returned if the lookup below never replaces it.
        Dim eventStr = "(ERROR)"
        Dim moreData = False

        Dim moreInfo As String = ""
        ' AdditionalData is not cleared here; only Nothing is turned into an empty string. Cases
        ' that match no parameter value therefore leave whatever text the caller passed in.
        If AdditionalData Is Nothing Then AdditionalData = ""

        Try
            Try
                ' The name and the more-data flag both come from the device's notification data,
                ' not from the report. The device must already know its events for this byte.
                eventStr = zd.ZWData.get_Notification_Event(Notification_Event)
                If Notification_Type = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then
                    ' The Select below branches on the concrete type, so First must be resolved
                    ' here. Left as First, no case would match and only the name would be
                    ' returned.
                    Notification_Type = CType(zd.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
                End If
                moreData = zd.ZWData.get_Notification_Event_More_Data(Notification_Event)
            Catch ex As Exception
                ' A failed lookup puts the exception text in place of the name and forces moreData
                ' to False. No parameter parsing is then attempted for a device whose data could
                ' not be read.
                eventStr = "Exception getting the event notification name: " & ex.Message
                moreData = False
            End Try

            ' Parameters are read only for events flagged as carrying more data; other events
            ' return just the name even when bytes were sent.
            If moreData = False Then
                Return eventStr
            End If

            If EVParms Is Nothing Then Return eventStr

            ' From here on at least one byte exists, so EVParms(0) reads are in range. Reads of
            ' later indexes rely on the surrounding catches.
            If EVParms.Length < 1 Then Return eventStr

            Select Case Notification_Type
                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control

                    ' For manufacturer 59, a report with exactly one byte is read as the user
                    ' number, e.g. {5} gives " User 5". Any other manufacturer or length goes to
                    ' the per-event parsing instead.
                    If (zd.ZWRoot.Manufacturer_ID = 59 AndAlso EVParms.Length = 1) Then
                        ' Schlage Deadbolt, appends the user ID in parameter 1
                        If EVParms IsNot Nothing Then
                            If EVParms.Length = 1 Then
                                Try
                                    AdditionalData = " User " & EVParms(0).ToString
                                Catch ex As Exception
                                    AdditionalData = ""
                                End Try
                                Return eventStr
                            End If
                        End If
                    Else

                        Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL)
                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Door_Lock_locked_Operation_Code, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Door_Lock_unlocked_Operation_Code
                                Try
                                    ' Keypad lock and unlock events look for the user number in
                                    ' the third byte first. If the report is shorter, the index
                                    ' error is caught and the first byte is used, so {1,0} gives "
                                    ' User 1".
                                    AdditionalData = " User " & EVParms(2).ToString
                                Catch ex As Exception
                                    Try
                                        AdditionalData = " User " & EVParms(0).ToString
                                    Catch ex2 As Exception
                                        AdditionalData = ""
                                    End Try
                                End Try
                                Return eventStr
                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Initializing_DATA
                                ' Only 0 and 255 get text; other values leave AdditionalData as it
                                ' was.
                                Select Case EVParms(0)
                                    Case 0
                                        AdditionalData = " Process Complete"
                                    Case 255
                                        AdditionalData = " Performing Process"
                                End Select
                                Return eventStr

                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Motor_Time_Limit_Exceeded_DATA

                                Dim t1 As TimeSpan
                                ' Bytes below 128 are read as seconds and the rest as minutes
                                ' using the whole byte. For example, 45 gives 45 seconds, while
                                ' 130 gives TimeSpan(0,130,0), which is 2 hours 10 minutes.
                                If EVParms(0) < 128 Then
                                    t1 = New TimeSpan(0, 0, CInt(EVParms(0)))
                                Else
                                    t1 = New TimeSpan(0, CInt(EVParms(0)), 0)
                                End If
                                ' This case and the following barrier cases have no Return of
                                ' their own; they drop out of the inner Select to the shared
                                ' Return after it.
                                AdditionalData = " " & Util.FormatTimeSpan(t1, True, True, False)

                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Safety_Beam_Obstacle_DATA
                                ' 0 and 255 are the only values given text here.
                                If EVParms(0) = 0 Then
                                    AdditionalData = " No Obstruction"
                                ElseIf EVParms(0) = 255 Then
                                    AdditionalData = " Obstruction"
                                End If
                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Sensor_Low_Battery_Warning_DATA
                                If EVParms(0) = 0 Then
                                    AdditionalData = " Sensor Not Defined"
                                Else
                                    ' Any nonzero byte is shown as the sensor number, e.g. 3 gives
                                    ' " Sensor ID=3".
                                    AdditionalData = " Sensor ID=" & EVParms(0)
                                End If
                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Sensor_Not_Detected_Supervisory_Error_DATA
                                If EVParms(0) = 0 Then
                                    AdditionalData = " Sensor Not Defined"
                                Else
                                    AdditionalData = " Sensor ID=" & EVParms(0)
                                End If
                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Barrier_Vacation_Mode_DATA
                                ' Values other than 0 and 255 leave AdditionalData unchanged.
                                If EVParms(0) = 0 Then
                                    AdditionalData = " Disabled"
                                ElseIf EVParms(0) = 255 Then
                                    AdditionalData = " Enabled"
                                End If

                        End Select

                        ' Reached by the barrier cases without their own Return and by any
                        ' access-control event not listed, which gets only the name.
                        Return eventStr

                    End If

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                    ' The raw event byte is compared directly with the enum value.
                    If Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK.Time_hour_minute_Date_Date_year Then
                        ' Three bytes are needed, read as hours, minutes and seconds. For example,
                        ' {13,5,0} builds a TimeSpan of 13:05:00 that Util.FormatTimeSpan turns
                        ' into the suffix.
                        If EVParms.Length < 3 Then
                            AdditionalData = " (Bad Time Provided)"
                            Return eventStr
                        End If

                        Dim t1 As New TimeSpan(EVParms(0), EVParms(1), EVParms(2))
                        AdditionalData = " " & Util.FormatTimeSpan(t1, True, True, False)
                        Return eventStr
                    End If
                    Return eventStr

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                    If Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_CO.CO_1_s_location_DATA Then
                        ' Convert_ZWave_Name turns the parameter bytes into a location name; a
                        ' blank or Nothing result leaves AdditionalData untouched.
                        moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                        If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                            AdditionalData = " Location " & moreInfo
                        End If
                        Return eventStr
                    ElseIf Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_CO.CO_test Then
                        ' The result byte maps 1 to OK and 2 to FAILED; any other value, or no
                        ' byte, clears AdditionalData. This branch has no Return and ends at the
                        ' final Return after the outer Select.
                        If EVParms IsNot Nothing AndAlso EVParms.Length > 0 Then
                            Select Case EVParms(0)
                                Case 1
                                    AdditionalData = ", Test OK"
                                Case 2
                                    AdditionalData = ", Test FAILED"
                                Case Else
                                    AdditionalData = ""
                            End Select
                        Else
                            AdditionalData = ""
                        End If

                    Else
                        Return eventStr
                    End If

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                    ' Same handling as the CO branch, keyed on the CO2 event values: location
                    ' text, or a test result that has no Return of its own.
                    If Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2.CO2_1_s_location_DATA Then
                        moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                        If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                            AdditionalData = " Location " & moreInfo
                        End If
                        Return eventStr
                    ElseIf Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2.CO2_test Then
                        If EVParms IsNot Nothing AndAlso EVParms.Length > 0 Then
                            Select Case EVParms(0)
                                Case 1
                                    AdditionalData = ", Test OK"
                                Case 2
                                    AdditionalData = ", Test FAILED"
                                Case Else
                                    AdditionalData = ""
                            End Select
                        Else
                            AdditionalData = ""
                        End If

                    Else
                        Return eventStr
                    End If


                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat

                    ' Only the three location-carrying heat events read the bytes as a location
                    ' name; every other heat event returns the name alone.
                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM)
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM.Overheat_Detected_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM.Rapid_Temperature_Rise_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM.Under_Heat_Detected_DATA
                            moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                            If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                                AdditionalData = " Location " & moreInfo
                            End If
                            Return eventStr

                        Case Else
                            Return eventStr

                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                    ' Intrusion, glass breakage and motion events read a location name from the
                    ' bytes; other security events return just the name.
                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY)
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Intrusion_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Glass_Breakage_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Motion_DATA
                            moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                            If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                                AdditionalData = " Location " & moreInfo
                            End If
                            Return eventStr

                        Case Else
                            Return eventStr

                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH)
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH.Volatile_Organic_Compound_Level_DATA

                            ' VOC levels 1 to 4 map to a pollution grade; other values keep
                            ' AdditionalData as it was.
                            Select Case EVParms(0)
                                Case 1
                                    AdditionalData = " Clean"
                                Case 2
                                    AdditionalData = " Slightly Polluted"
                                Case 3
                                    AdditionalData = " Moderately Polluted"
                                Case 4
                                    AdditionalData = " Highly Polluted"

                            End Select
                            Return eventStr
                        Case Else
                            Return eventStr

                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                    ' Only the location event reads the bytes; every other smoke event returns the
                    ' name alone.
                    If Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE.Smoke_1_s_location_DATA Then
                        moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                        If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                            AdditionalData = " Location " & moreInfo
                        End If
                        Return eventStr
                    Else
                        Return eventStr
                    End If


                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM)
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM.Hardware_Failure_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM.Software_Failure_DATA
                            ' Every byte is listed in order after one prefix, so {3,7} gives ",
                            ' Failure Codes: 3, 7". This case has no Return and ends at the final
                            ' Return.
                            If EVParms IsNot Nothing AndAlso EVParms.Length > 0 Then
                                Dim FailStr = ""
                                For Each by As Byte In EVParms
                                    ' The prefix is added only while FailStr is still blank, which
                                    ' means only for the first byte.
                                    If String.IsNullOrEmpty(FailStr.Trim) Then
                                        FailStr = ", Failure Codes: " & by.ToString
                                    Else
                                        FailStr = FailStr & ", " & by.ToString
                                    End If
                                Next
                                AdditionalData = FailStr
                            Else
                                AdditionalData = " (No Additional Codes Available)"
                            End If


                        Case Else
                            Return eventStr
                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water

                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM)
                        ' Leak and level-drop events read a location name; other water events
                        ' return just the name.
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM.Water_Leak_Detected_DATA, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM.Water_Level_Dropped_DATA
                            moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                            If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                                AdditionalData = " Location " & moreInfo
                            End If
                            Return eventStr

                        Case Else
                            Return eventStr

                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE)
                            ' Notification Event Type 1: Valve Operation

                            ' Notification Event 1: Valve Operation 
                            ' Notification Event 2: Master Valve Operation
                            ' Event Parameter Length: 1 Byte 
                            ' Event Parameter[0]: 
                            '   Event Parameter [0] Open: 0x01 
                            '   Event Parameter [0] Closed: 0x00
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Valve_Operation, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Master_Valve_Operation
                            ' Byte values other than those listed leave AdditionalData unchanged.
                            Select Case EVParms(0)
                                Case 0
                                    AdditionalData = " Closed"
                                Case 1
                                    AdditionalData = " Open"
                            End Select
                            Return eventStr

                            ' Notification Event Type 5: Valve Short Circuit

                            ' Notification Event 5: Valve short Circuit
                            ' Notification Event 6: Master Valve short Circuit
                            ' Event Parameter Length: 1 Byte 
                            ' Event Parameter[0]: 
                            '   Event Parameter [0] Below low threshold: 0x02
                            '   Event Parameter [0] Above high threshold: 0x03
                            '   Event Parameter [0] Max: 0x04

                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Valve_short_Circuit, ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE.Master_Valve_short_Circuit
                            ' Values outside 2 to 4 leave AdditionalData as it was.
                            Select Case EVParms(0)
                                Case 2
                                    AdditionalData = " Below low threshold"
                                Case 3
                                    AdditionalData = " Above high threshold"
                                Case 4
                                    AdditionalData = " Max"
                            End Select
                            Return eventStr

                        Case Else
                            Return eventStr

                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation

                    Select Case CType(Notification_Event, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION)
                        Case ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.Maintenance, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.Leak_Detected, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.Low_Flow, ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION.High_Flow
                            ' Any first byte is shown as the ID, e.g. 4 gives " ID:4".
                            AdditionalData = " ID:" & EVParms(0).ToString
                            Return eventStr

                        Case Else
                            Return eventStr

                    End Select

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                    ' Only the two location-provided gas events read the bytes as a location name.
                    If Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM.Combustible_gas_detected_location_Provided Or _
                                Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM.Toxic_gas_detected_location_Provided Then
                        moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                        If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                            AdditionalData = " Location " & moreInfo
                        End If
                        Return eventStr
                    End If
                    Return eventStr

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                    ' Only the four location-provided pest events read a location name; others
                    ' return the name alone.
                    If Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL.Trap_armed_location_provided Or _
                        Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL.Trap_re_arm_required_location_Provided Or _
                        Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL.Pest_detected_location_Provided Or _
                        Notification_Event = ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL.Pest_exterminated_location_Provided Then
                        moreInfo = ZWave_Utils.Convert_ZWave_Name(EVParms)
                        If moreInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(moreInfo.Trim) Then
                            AdditionalData = " Location " & moreInfo
                        End If
                        Return eventStr
                    End If
                    Return eventStr

                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Light_Detected
                    ' Light detection has nothing to parse. Types not listed in this Select reach
                    ' the final Return with the name only.
                    Return eventStr
            End Select

            Return eventStr

        Catch ex As Exception
            ' The outer catch covers parameter-parsing failures. Its message includes the type,
            ' which is the resolved type when First was passed and the lookup succeeded.
            If gDebugLog Then
                Util.LogDebug("Exception in Get Notification Event String: Type: " & Notification_Type.ToString & ":" & ex.Message, Nothing, "")
            End If

            Return "Notification Event Exception: Type: " & Notification_Type.ToString & ":" & ex.Message
        End Try

    End Function

    Friend Function Get_Meter_Type_String( _
    ByVal MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE _
    ) As String

        ' Only electric, gas and water get names; any other value gives "UNKNOWN".
        Select Case MeterType
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                Return "Electric"
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                Return "Gas"
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                Return "Water"
            Case Else
                Return "UNKNOWN"
        End Select

    End Function

    ''' <summary>
    ''' Each scale is a single bit value (1, 2, 4 ... 64) matched exactly, so a byte with several
    ''' bits set, such as 3, gives "Unknown". The same bit means different units per meter type: 4
    ''' is Watts for electric and Gallons for water, while gas has no 4.
    ''' </summary>
    Friend Function Get_Meter_Supported_Scale_String(ByVal MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByVal SuppScale As Byte) As String


        Select Case MeterType
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                Select Case SuppScale
                    Case 2
                        Return "kVA Hours"
                    Case 1
                        Return "kW Hours"
                    Case 8
                        Return "Pulses"
                    Case 4
                        Return "Watts"
                    Case 16
                        Return "Volts"
                    Case 32
                        Return "Amperes"
                    Case 64
                        Return "Power Factor"
                    Case Else
                        Return "Unknown"
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                Select Case SuppScale
                    Case 8
                        Return "Pulses"
                    Case 2
                        Return "Cubic Feet"
                    Case 1
                        Return "Cubic Meters"
                    Case Else
                        Return "Unknown"
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                Select Case SuppScale
                    Case 8
                        Return "Pulses"
                    Case 2
                        Return "Cubic Feet"
                    Case 1
                        Return "Cubic Meters"
                    Case 4
                        Return "Gallons"
                    Case Else
                        Return "Unknown"
                End Select
            Case Else
                Return "Unknown Meter Type"
        End Select


    End Function

    ''' <summary>
    ''' Builds a label from the enum member's name. Underscores become spaces, and StrConv proper
    ''' case capitalizes the first letter of each word and lowercases the rest.
    ''' </summary>
    Friend Function CleanZWMultiSensorType(ByVal ZWM As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) As String
        Dim Return_S As String = ZWM.ToString
        Return_S = Return_S.Replace("_", " ")

        Return_S = StrConv(Return_S, vbProperCase)

        ' Proper case would turn "CO2 Level" into "Co2 Level", so this member's text is set
        ' directly.
        If ZWM = ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level Then
            Return_S = "CO2 Level"
        End If
        Return Return_S

    End Function

    ''' <summary>
    ''' Returns Nothing for a null device, for any manufacturer other than 59, for an unhandled What
    ''' value, or when decoding fails. Callers therefore check for Nothing or empty text.
    ''' </summary>
    Friend Function Schlage_Decode(ByRef dv As clsZWaveDevice, ByVal What As ZW_ConstantsEnums.Schlage_Decode_Enum) As String
        If dv Is Nothing Then Return Nothing
        If dv.ZWRoot.Manufacturer_ID <> 59 Then Return Nothing

        If What = ZW_ConstantsEnums.Schlage_Decode_Enum.Product Then
            ' With the Boolean And here, decoding stops only when both IDs are zero.
            If dv.ZWRoot.Manufacturer_Prod_ID = 0 And dv.ZWRoot.Manufacturer_Prod_Type = 0 Then
                Return Nothing
            End If
            Dim Product_Data(3) As Byte

            Try
                ' Each ID is split into a high byte (\ 256) and a low byte (And &HFF), type first
                ' and then ID, so a type of 513 gives bytes 2 and 1. The four bytes are then read
                ' as ASCII text. A value too large for a byte throws on assignment, and the catch
                ' returns Nothing.
                Product_Data(0) = dv.ZWRoot.Manufacturer_Prod_Type \ 256
                Product_Data(1) = dv.ZWRoot.Manufacturer_Prod_Type And &HFF
                Product_Data(2) = dv.ZWRoot.Manufacturer_Prod_ID \ 256
                Product_Data(3) = dv.ZWRoot.Manufacturer_Prod_ID And &HFF

                Dim Product_String As String = ""
                Product_String = System.Text.ASCIIEncoding.ASCII.GetString(Product_Data)

                Return Product_String

            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If What = ZW_ConstantsEnums.Schlage_Decode_Enum.Version Then
            ' A nonzero application version is returned as its plain number, e.g. "36", with no
            ' nibble split. It never takes the dotted form the parsing below produces.
            If dv.ZWRoot.Node_Version_Info._App > 0 Then
                Return dv.ZWRoot.Node_Version_Info._App.ToString
            End If

            ' With no library version recorded, the version string is not parsed at all.
            If dv.ZWRoot.Node_Version_Info._ZWave = 0 Then Return Nothing

            Try
                Dim Version_String As String = ""
                ' After "Lib: " is removed, the text must split on " App: " into exactly two
                ' parts. The application part must then split on "." into exactly two, otherwise
                ' Nothing is returned.
                Version_String = dv.ZWRoot.Node_Version_Info.ToVersionString
                Version_String = Replace(Version_String, "Lib: ", "")
                Dim Parts() As String = Split(Version_String, " App: ")
                If Parts Is Nothing Then Return Nothing
                If Parts.Length <> 2 Then Return Nothing
                Dim App_String As String = ""
                App_String = Parts(1)
                Parts = Split(App_String, ".")
                If Parts Is Nothing Then Return Nothing
                If Parts.Length <> 2 Then Return Nothing

                ' Only the number before the dot is used, read as two packed nibbles: 36 is &H24,
                ' giving 2 and 4 and the text "2.4". A number above 255 makes Convert.ToByte
                ' throw, and non-numeric text makes Convert.ToInt32 throw; both end in Nothing.
                Dim Version_Numbers As Byte = Convert.ToByte(Convert.ToInt32(Parts(0).Trim))
                Dim v1 As Byte = Version_Numbers And &HF0
                v1 = v1 >> 4

                Dim v2 As Byte = Version_Numbers And &HF

                Return v1.ToString & "." & v2.ToString
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Same decoding as the clsZWaveDevice overload, but the manufacturer and product IDs are read
    ''' from the clsDevicesInfo record itself.
    ''' </summary>
    Friend Function Schlage_Decode(ByRef CD As clsDevicesInfo, ByVal What As ZW_ConstantsEnums.Schlage_Decode_Enum) As String
        If CD Is Nothing Then Return Nothing
        If CD.Manufacturer_ID <> 59 Then Return Nothing

        If What = ZW_ConstantsEnums.Schlage_Decode_Enum.Product Then
            If CD.Manufacturer_Prod_ID = 0 And CD.Manufacturer_Prod_Type = 0 Then
                Return Nothing
            End If
            Dim Product_Data(3) As Byte

            Try
                Product_Data(0) = CD.Manufacturer_Prod_Type \ 256
                Product_Data(1) = CD.Manufacturer_Prod_Type And &HFF
                Product_Data(2) = CD.Manufacturer_Prod_ID \ 256
                Product_Data(3) = CD.Manufacturer_Prod_ID And &HFF

                Dim Product_String As String = ""
                Product_String = System.Text.ASCIIEncoding.ASCII.GetString(Product_Data)

                Return Product_String

            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If What = ZW_ConstantsEnums.Schlage_Decode_Enum.Version Then
            ' The application-number shortcut reads CD.ZWRoot only when it is present. The parsing
            ' below reads the record's own Node_Version_Info instead.
            If CD.ZWRoot IsNot Nothing Then
                If CD.ZWRoot.Node_Version_Info._App > 0 Then
                    Return CD.ZWRoot.Node_Version_Info._App.ToString
                End If
            End If
            If CD.Node_Version_Info._ZWave = 0 Then Return Nothing

            Try
                Dim Version_String As String = ""
                Version_String = CD.Node_Version_Info.ToVersionString
                Version_String = Replace(Version_String, "Lib: ", "")
                Dim Parts() As String = Split(Version_String, " App: ")
                If Parts Is Nothing Then Return Nothing
                If Parts.Length <> 2 Then Return Nothing
                Dim App_String As String = ""
                App_String = Parts(1)
                Parts = Split(App_String, ".")
                If Parts Is Nothing Then Return Nothing
                If Parts.Length <> 2 Then Return Nothing

                ' Same nibble split as the other overload: 36 becomes "2.4", and values above 255
                ' end in Nothing through the catch.
                Dim Version_Numbers As Byte = Convert.ToByte(Convert.ToInt32(Parts(0).Trim))
                Dim v1 As Byte = Version_Numbers And &HF0
                v1 = v1 >> 4

                Dim v2 As Byte = Version_Numbers And &HF

                Return v1.ToString & "." & v2.ToString
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Classifies the lock by its decoded version text. No decodable version gives Unknown and
    ''' exactly "2.4" gives Version1. Any other text, including a plain application number such as
    ''' "36", gives After_Version1.
    ''' </summary>
    Friend Function Schlage_Lock(ByRef dv As clsZWaveDevice) As ZW_ConstantsEnums.Schlage_Lock_Enum
        If dv Is Nothing Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown

        Dim Vers As String = ""
        Vers = Schlage_Decode(dv, ZW_ConstantsEnums.Schlage_Decode_Enum.Version)
        If String.IsNullOrEmpty(Vers) Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
        If Vers.Trim = "2.4" Then
            ' Version 1 is 2.4
            Return ZW_ConstantsEnums.Schlage_Lock_Enum.Version1
        End If
        Return ZW_ConstantsEnums.Schlage_Lock_Enum.After_Version1
    End Function

    ''' <summary>
    ''' Same classification for a clsDevicesInfo record, using its own decode overload.
    ''' </summary>
    Friend Function Schlage_Lock(ByRef CD As clsDevicesInfo) As ZW_ConstantsEnums.Schlage_Lock_Enum
        If CD Is Nothing Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown

        Dim Vers As String = ""
        Vers = Schlage_Decode(CD, ZW_ConstantsEnums.Schlage_Decode_Enum.Version)
        If String.IsNullOrEmpty(Vers) Then Return ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
        If Vers.Trim = "2.4" Then
            ' Version 1 is 2.4
            Return ZW_ConstantsEnums.Schlage_Lock_Enum.Version1
        End If
        Return ZW_ConstantsEnums.Schlage_Lock_Enum.After_Version1
    End Function

End Class
End Namespace
