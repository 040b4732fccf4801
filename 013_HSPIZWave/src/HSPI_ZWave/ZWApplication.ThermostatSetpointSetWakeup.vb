Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Builds a Thermostat Setpoint Set frame and queues it for the device's next wake-up. Returns
    ''' False if the device is not a THERMOSTAT_SETPOINT value, if its setpoint type is outside 1 to
    ''' 13, or if building the frame throws.
    ''' </summary>
    Friend Shared Function THERMOSTAT_SETPOINT_THERMOSTAT_SETPOINT_SET_Wakeup(ByVal ToValue As Double, _
                                                                        ByVal Scale As Byte, _
                                                                        ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False
        If zd Is Nothing Then Return False

        If zd.ZWData.CommandClass <> CommandClasses.Types.THERMOSTAT_SETPOINT Then Return False

        ' ccs_Type is the setpoint type sent in the frame. It is also cast to the setpoint enum
        ' for the log line.
        If zd.ZWData.ccs_Type < 1 Or zd.ZWData.ccs_Type > 13 Then
            Return False
        End If

        Dim r() As Byte

        Try
            Dim thermostatType As String = ""

            ' Need to combine degrees and fractional degrees into a value for sending to the thermostat
            ' for now, convert degrees based on a temp scale so it works if you have a non reporting thermostat
            If ((gGlobalTempScaleF) And (Scale = 0)) Then
                ToValue = Util.Convert_F_to_C(ToValue, thermostatType)
            ElseIf ((Not (gGlobalTempScaleF)) And (Scale = 1)) Then
                ToValue = Util.Convert_C_to_F(ToValue, thermostatType)
            End If

            ' Determine if using Two Byte Values or Single Byte Value in round robin mode
            Dim SingleByteValueMode As Boolean = False

            'Defaults
            Dim ValueSize As New ZWSensor_PrecisionScaleSize
            Dim ConvertedLevel As Integer
            ' Only devices that I know have problems with larger setpoint values will get the smaller setpoints.
            ' I've tested normal 1 byte setpoints only with the honeywell devices listed below.  The Horstmann only accepts a 1 byte setpoint in its frame.
            Select Case zd.ZWRoot.Manufacturer_ID
                Case 0
                    SingleByteValueMode = True
                Case 16 ' Resideo
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H5442 And zd.ZWRoot.Manufacturer_Prod_ID = &H5431 Then
                        ' Honeywell Pro-Series TH8320U
                        ' let it be done normally
                    Else
                        ' Round Robin Honeywells are 1 byte....
                        SingleByteValueMode = True
                    End If
                Case 91 ' Sinope
                    If zd.ZWRoot.Manufacturer_Prod_ID = &H1 And zd.ZWRoot.Manufacturer_Prod_Type = &H1 Then
                        ' Sinope RM3250ZB
                        SingleByteValueMode = True
                    End If
                Case 34 ' Radio Thermostat Company of America
                    If zd.ZWRoot.Manufacturer_Prod_ID = &H3030 And zd.ZWRoot.Manufacturer_Prod_Type = &H5454 Then
                        ' Radio Thermostat Company of America CT-30
                        SingleByteValueMode = True
                    End If
                Case 26 'Danfoss
                    ' Danfoss TP5b Thermostat: *Setpoint values for Comfort are stored in 0.5C
                    If (zd.ZWRoot.Manufacturer_Prod_Type = &H5448) Then
                        SingleByteValueMode = True
                    End If
                Case 8
                    If (zd.ZWRoot.Manufacturer_Prod_ID = &H20 And zd.ZWRoot.Manufacturer_Prod_Type = 7) Then
                        'Orbit TR-072 uses Celcius setpoints
                        SingleByteValueMode = True
                    End If
                Case 139 'Ecobee (Single Byte = Value Only)
                    SingleByteValueMode = True
                Case 275 'Evolve
                    If clsZwave.IsEvolveThermostat(zd) Then
                        SingleByteValueMode = True
                    End If
            End Select
            If SingleByteValueMode Then
                ' Only single byte values.
                ' Round the value so the integer conversion doesn't result in errors.
                ConvertedLevel = CInt(Math.Round(ToValue, 0))
                ValueSize.Precision = 0
                ValueSize.Size = 1
            Else
                ' Double value
                ConvertedLevel = CInt(Math.Round(ToValue, 2) * 100)
                ValueSize.Precision = 2
                ValueSize.Size = 4
            End If

            ' This overrides the choice above for these devices: 1 decimal in 2 bytes, so 21.5
            ' becomes 215.
            If clsZwave.IsHorstmann_HRT4ZW_Transmitter(zd) Then
                ConvertedLevel = CInt(Math.Round(ToValue, 1) * 10) '1 precision for Horstmann
                ValueSize.Precision = 1
                ValueSize.Size = 2
            ElseIf zd.ZWRoot.Manufacturer_ID = 328 Then ' Mapping "Manufacturer_Hildebrand"
                ConvertedLevel = CInt(Math.Round(ToValue, 1) * 10) '1 precision for Horstmann
                ValueSize.Precision = 1
                ValueSize.Size = 2
            End If

            Dim Setpoint_Value_Data() As Byte
            ' Bytes are written most significant first. For example, 2150 with size 4 becomes
            ' 00-00-08-66, and 215 with size 2 becomes 00-D7.
            Select Case ValueSize.Size
                Case 1
                    ReDim Setpoint_Value_Data(0)
                    Setpoint_Value_Data(0) = ConvertedLevel And &HFF
                Case 2
                    ReDim Setpoint_Value_Data(1)
                    Setpoint_Value_Data(0) = (ConvertedLevel And &HFF00) >> 8
                    Setpoint_Value_Data(1) = ConvertedLevel And &HFF
                Case 4
                    ReDim Setpoint_Value_Data(3)
                    Setpoint_Value_Data(0) = (ConvertedLevel >> 24) And &HFF
                    Setpoint_Value_Data(1) = (ConvertedLevel And &HFF0000) >> 16
                    Setpoint_Value_Data(2) = (ConvertedLevel And &HFF00) >> 8
                    Setpoint_Value_Data(3) = ConvertedLevel And &HFF
                Case Else
                    ReDim Setpoint_Value_Data(0)
                    Setpoint_Value_Data(0) = ConvertedLevel And &HFF
            End Select

            ' logging only...
            Dim SetpointString As String = ""
            For i As Integer = 0 To Setpoint_Value_Data.Length - 1
                If i = Setpoint_Value_Data.Length - 1 Then
                    SetpointString += Hex(Setpoint_Value_Data(i))
                Else
                    SetpointString += Hex(Setpoint_Value_Data(i)) & "-"
                End If
            Next

            ' Scale is assigned here, next to the precision and size chosen above, before
            ' SetpointConfigByte is read for the frame.
            ValueSize.Scale = Scale
            r = FrameGenerator.Zw_ThermostatSetpointSetFrame(zd.ZWData.ccs_Type, ValueSize.SetpointConfigByte, Setpoint_Value_Data)
            If gDebugLog Then
                LogDebug("Z-Wave Thermostat - Setting setpoint FOR WAKEUP on SP Type " & _
                            zd.ZWData.ccs_Type.ToString & " to value " & ToValue.ToString & ", Converted=" & ConvertedLevel.ToString & ", Send as " & SetpointString & _
                            ", Scale=" & Scale.ToString & ", FRAME=" & ZWaveAPI.Debug_Frame(r), Nothing, "")
            End If
        Catch ex As Exception
            LogError("Exception setting thermostat setpoint for WAKEUP on device " & DeviceName(zd) & ":=" & ex.Message, Nothing, "")
            Return False
        End Try

        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
        Dim wi As New clsWakeUp_Queue_Item
        wi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wi.send_bytes = r
        ' The frame is queued before the type name is formatted. A failure while formatting or
        ' logging is logged and the frame stays queued.
        zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
        Try
            Dim SetpointTypeName As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type = CType(zd.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
            Dim SetpointTypeStr As String = SetpointTypeName.ToString.Substring(3).Replace("_", " ")
            LogInfo(zd.API(Nothing).gFriendlyName & ": Thermostat Setpoint " & SetpointTypeStr & _
                    " value " & ToValue.ToString & " has been added to the Wake-Up queue for " & DeviceName(zd), Nothing, "")
        Catch ex As Exception
            LogError("Exception logging thermostat setpoint for WAKEUP on device " & DeviceName(zd) & ":=" & ex.Message, Nothing, "")
        End Try

        Return True

    End Function

End Class
End Namespace
