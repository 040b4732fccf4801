' Turns incoming Z-Wave report frames into HomeSeer device values for door lock logging, the
' thermostat fan, mode, operating state, setback and setpoint reports, and a motion-style sensor
' child; a separate routine re-syncs each device's poll counter. Each report handler follows the
' same path: check the frame, decode the payload (directly or through a Handle_* parser), then
' call UpdateValueMarkChange followed by ResetPoll. When a frame cannot be decoded, the device is
' flagged with SetDeviceInvalidValue, which is only called if DeviceInvalidValue is not already
' set, so the "INVALID VALUE" log line appears once per run of bad frames. Other exceptions are
' logged, and ThreadAbortException is caught without logging.
Option Strict Off
Option Explicit On
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports HSCF
Imports Newtonsoft.Json
Imports Scheduler
Imports System.Linq
Imports System.Math
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Decodes a door lock logging record report into the event type as the device value, the event
    ''' name as its string, and a when/who line shown as additional display data.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_DOOR_LOCK_LOGGING(ByRef SLD As SetLevelData, ByRef zd As clsZWaveDevice)
        'Meant to be called internally only by Set_New_Level  
        Dim do_invalid_value As Boolean = True
        Dim newValue As Double
        Dim do_reset_poll As Boolean
        Dim index As Byte
        Dim event_type As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT
        Dim user_id As Byte, user_code_id As Byte
        Dim timeDT As DateTime
        Dim time_s As Byte()
        Dim pin_user As String
        Dim event_type_u As String
        Dim EventValue As Double

        If SLD Is Nothing Then Exit Sub
        If zd Is Nothing Then Exit Sub
        ' ThreadAbortException has its own empty catch so aborts are not logged as errors; .NET
        ' raises it again at the end of that catch block.
        Try
            If SLD.Frame Is Nothing Then Exit Sub
            If SLD.Frame.Length < 1 Then Exit Sub
            ' Only frames whose first two bytes are 76 and 4 are handled; anything else returns
            ' without touching the device.
            If SLD.Frame(0) <> 76 Then Exit Sub
            If SLD.Frame(1) <> 4 Then Exit Sub
            ' do_reset_poll is set to True before the parser runs, and the time defaults to
            ' DateTime.MinValue, which later stands for "no time in the record".
            newValue = zd.devValue
            do_reset_poll = True
            timeDT = DateTime.MinValue
            time_s = Nothing
            Try
                ' The parser fills index, time, event type and user IDs from the frame; a False
                ' result counts as an invalid value.
                If Handle_Door_Lock_Logging_Record_Report(SLD.Frame, do_reset_poll, index, timeDT, event_type, user_id, user_code_id, time_s) = False Then
                    do_invalid_value = True
                    Exit Try
                End If
                ' If do_reset_poll is True after parsing, the record slot is treated as empty. For
                ' manufacturer 144 this check is skipped and the record is always displayed.
                If do_reset_poll AndAlso zd.ZWRoot.Manufacturer_ID <> 144 Then
                    If OKToLog(zd) Then LogWarning("Received a Door Lock Logging record report, but there was no record data at the requested record location for " & DeviceName(zd))
                    ' An empty record is stored as -1000 with a blank string, and it is not
                    ' counted as invalid.
                    UpdateValueMarkChange(zd, -1000.0, "")
                    ResetPoll(zd)
                    do_invalid_value = False
                    Exit Try
                End If
                Dim addData(0) As String
                ' Builds the display prefix from the record time. For example, a record from the
                ' previous calendar day gives " Yesterday at " followed by the long time; older
                ' records give " on " plus the short date.
                If timeDT <> DateTime.MinValue Then
                    Dim yesterdayS As New TimeSpan(1, 0, 0, 0)
                    If timeDT.Date = Date.Today Then
                        addData(0) = " Today at "
                    ElseIf timeDT.Date = Date.Now.Subtract(yesterdayS).Date Then
                        addData(0) = " Yesterday at "
                    Else
                        addData(0) = " on " & timeDT.ToShortDateString & " at "
                    End If
                    addData(0) &= timeDT.ToLongTimeString
                Else
                    addData(0) = ""
                End If
                ' The device value is the event type's byte value, so automations compare against
                ' enum numbers rather than text.
                EventValue = CDbl(CByte(event_type))
                ' Prefers the PIN user name stored for this home, node and user slot. When the
                ' lookup returns "", the raw slot number is shown instead, e.g. " User Code=5".
                pin_user = Client.plugin.SettingsPage.LockGetPinUser(zd.HomeID, zd.Node_ID, user_id)
                If pin_user <> "" Then
                    addData(0) &= " User=" & pin_user
                Else
                    addData(0) &= " User Code=" & user_id.ToString
                End If
                ' Failures when setting the additional display data are ignored, so the value
                ' update below still happens.
                If zd.HSDV IsNot Nothing Then
                    Try
                        zd.HSDV.AdditionalDisplayData(hs) = addData
                    Catch ex0 As Exception

                    End Try
                End If
                event_type_u = ""
                Try
                    ' If the event type cannot be named, a fixed error text is stored as the
                    ' device string, but the numeric value is kept.
                    event_type_u = DOOR_LOCK_LOGGING_EVENT_Name(event_type)
                Catch ex As Exception
                    event_type_u = "ERROR DECODING EVENT TYPE"
                End Try
                UpdateValueMarkChange(zd, EventValue, event_type_u)
                ResetPoll(zd)
                do_invalid_value = False
            Catch ex As Exception
                do_invalid_value = True
            End Try
            ' Reached both after a parse failure and after an exception inside the inner Try.
            If do_invalid_value Then
                If Not DeviceInvalidValue(zd.dvRef) Then
                    If OKToLog(zd) Then LogDevice(zd, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(zd.dvRef)
                End If
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (DOOR LOCK LOGGING) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (DOOR LOCK LOGGING) Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the fan mode byte from a thermostat fan mode report on the child device, with the
    ''' enum name as its string.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_FAN_MODE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim do_invalid_value As Boolean = False
        Dim fanM As Byte
        Dim nLev As Double
        Dim Fan_Mode_Type As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type

        Try
            ' The mode is read from the third byte. A frame with three or fewer bytes... more
            ' precisely, a frame shorter than three bytes leaves fanM at 0 but is already marked
            ' invalid.
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                fanM = SLD.Frame(2)
            Else
                do_invalid_value = True
            End If
            ' Only values 0 through 10 are accepted; for example, 12 marks the device invalid and
            ' leaves its value unchanged.
            If fanM > 10 Then
                do_invalid_value = True
            End If


            If do_invalid_value Then
                nLev = fanM
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                ' The mask keeps the low four bits. Because fanM is at most 10 here, the value
                ' passes through unchanged; for example, 3 stays 3.
                nLev = (fanM And 15)
                ' If the byte has no name in the enum, ToString returns the number itself, e.g.
                ' "Fan Mode 7".
                Fan_Mode_Type = fanM
                UpdateValueMarkChange(dvChild, nLev, "Fan Mode " & Fan_Mode_Type.ToString)
                ResetPoll(dvChild)
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (THERMOSTAT FAN MODE) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (THERMOSTAT FAN MODE) Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the fan state byte from a thermostat fan state report; the string shows the number,
    ''' not a name.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_FAN_STATE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim do_invalid_value As Boolean = False
        Dim fanS As Byte
        Dim nLev As Double

        Try
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                fanS = SLD.Frame(2)
            Else
                do_invalid_value = True
            End If
            ' Accepts 0 through 8; a missing byte leaves fanS at 0, but the frame is already
            ' marked invalid above.
            If fanS > 8 Then
                do_invalid_value = True
            End If


            If do_invalid_value Then
                nLev = fanS
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                ' With fanS at most 8, the four-bit mask does not change the value; for example, 2
                ' gives "Fan State 2".
                nLev = (fanS And 15)
                UpdateValueMarkChange(dvChild, nLev, "Fan State " & nLev.ToString)
                ResetPoll(dvChild)
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (THERMOSTAT FAN STATE) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (THERMOSTAT FAN STATE) Exception: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Stores the thermostat mode byte on the child device. The frame's second byte must be 1 or 3,
    ''' and the mode is read from the third.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_MODE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim do_invalid_value As Boolean = False
        Dim Mode As Byte
        Dim nLev As Double
        Dim Mode_Type As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type

        Try
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                ' Or evaluates both sides, which is harmless here because the length check above
                ' guarantees index 1 exists.
                If SLD.Frame(1) = 1 Or SLD.Frame(1) = 3 Then
                    Mode = SLD.Frame(2)
                Else
                    do_invalid_value = True
                End If
            Else
                do_invalid_value = True
            End If


            If do_invalid_value Then
                nLev = Mode
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                nLev = Mode
                ' The mode itself is not range-checked. An unnamed value is still stored, and its
                ' string shows the number.
                Mode_Type = Mode
                UpdateValueMarkChange(dvChild, nLev, "Mode " & Mode_Type.ToString)
                ResetPoll(dvChild)
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (THERMOSTAT MODE) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (THERMOSTAT MODE) Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the thermostat operating state byte, accepting 0 through 6, with the number as the
    ''' string.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_OPERATING_STATE(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim do_invalid_value As Boolean = False
        Dim operS As Byte
        Dim nLev As Double

        Try
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                operS = SLD.Frame(2)
            Else
                do_invalid_value = True
            End If
            ' For example, 7 marks the device invalid and leaves its value unchanged; 6 is stored
            ' as "Operating State 6".
            If operS > 6 Then
                do_invalid_value = True
            End If


            If do_invalid_value Then
                nLev = operS
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                nLev = operS
                UpdateValueMarkChange(dvChild, nLev, "Operating State " & nLev.ToString)
                ResetPoll(dvChild)
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (THERMOSTAT OPERATING STATE) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (THERMOSTAT OPERATING STATE) Exception: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Decodes a thermostat setback report into a packed numeric value plus a descriptive string
    ''' holding type, state and value.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_SETBACK(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim do_invalid_value As Boolean = False
        Dim Setback_Type As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE
        Dim Setback_State As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE
        Dim Setback_Value As Double
        Dim nLev As Double

        Try
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 3 Then
                ' Requires more than three bytes. A False result from the parser, like a short
                ' frame, flags the device invalid.
                If Handle_Thermostat_Setback_Report(SLD.Frame, 0, Setback_Type, Setback_State, Setback_Value) Then

                Else
                    do_invalid_value = True
                End If
            Else
                do_invalid_value = True
            End If
            If do_invalid_value Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            Else
                ' Packs type and state into one number as type*1000 + state; for example, type 2
                ' with state 5 gives 2005. The setback value appears only in the string.
                nLev = (Convert.ToInt32(CType(Setback_Type, Byte)) * 1000) + Convert.ToInt32(CType(Setback_State, Byte))
                UpdateValueMarkChange(dvChild, nLev, "SetBack Type=" & Setback_Type.ToString & ", SetBack State=" & Setback_State.ToString & ", SetBack Value=" & Setback_Value.ToString)
                ResetPoll(dvChild)
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (THERMOSTAT SETBACK) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (THERMOSTAT SETBACK) Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stores a thermostat setpoint on the child device that matches the report's setpoint type,
    ''' converting its temperature to the global scale first.
    ''' </summary>
    Private Sub Set_New_Level_Real_CC_THERMOSTAT_SETPOINT(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)
        Dim do_invalid_value As Boolean = False
        Dim Set_Point As Double
        Dim scaleT As String
        Dim scaleInt As Integer
        Dim ccsType As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type
        Dim precision As Byte
        Dim size As Byte

        Try
            scaleT = "Unknown"
            do_invalid_value = False
            ' The parser returns the setpoint value, its scale number and text, the setpoint type,
            ' and the precision and size used to encode it.
            If Handle_Thermostat_Setpoint_Report(SLD.Frame, Set_Point, scaleInt, scaleT, ccsType, precision, size) Then
                ' A report may carry a different setpoint type than the child it was routed to; in
                ' that case the matching sibling for the same node and instance is looked up.
                If dvChild.ZWData.ccs_Type <> CType(ccsType, Byte) Then
                    Dim other_device As clsZWaveDevice = Nothing
                    ' The node ID comes from SLD.zd, not from dvChild, so the lookup searches the
                    ' node that sent the frame.
                    Dim other_deviceNodeID As Byte = SLD.zd.Node_ID
                    If InvalidNode(other_deviceNodeID) Then
                        LogError("(1) Thermostat Setpoint Report for type " & ccsType.ToString & " received, but the corresponding device Node ID cannot be found. (1)")
                        If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(L-1) " & SLD.ccType.ToString)
                        Exit Sub
                    Else
                        other_device = Nothing
                        Try
                            ' Lookup failures are treated the same as "not found": an error is
                            ' logged and the routine exits without flagging the device invalid.
                            other_device = Find_Associated_Device_by_ccType_Type(other_deviceNodeID, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT, SLD.Instance, CType(ccsType, Byte))
                        Catch ex As Exception
                            other_device = Nothing
                        End Try
                        If other_device Is Nothing Then
                            LogError("(2) Thermostat Setpoint Report for type " & ccsType.ToString & " received, but the corresponding device Node ID cannot be found.(2) Node/Instance=" & other_deviceNodeID.ToString & "/" & SLD.Instance.ToString)
                            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(L-2) " & SLD.ccType.ToString)
                            Exit Sub
                        Else
                            ' dvChild is ByRef, so this also redirects the caller's reference to
                            ' the matched device. Everything below then writes to that device.
                            dvChild = other_device
                        End If
                    End If
                End If

                ' Scale, precision and size are saved before conversion, so they describe the
                ' device's own encoding.
                dvChild.ZWData.ScaleText = scaleT
                dvChild.ZWData.ccs_Scale = CByte(scaleInt)
                dvChild.ZWData.ThermSetPointPrecision = precision
                dvChild.ZWData.ThermSetPointSize = size

                ' Marks the precision and size as learned from a real report.
                dvChild.ZWData.ThermSetPointPrecisionValid = True
            Else
                do_invalid_value = True
            End If

            If Not do_invalid_value Then
                ' Converts when the report's scale differs from the global setting. ccs_Scale is
                ' set to 1 in the Fahrenheit branch and 0 in the Celsius branch, and scaleT is
                ' stored again after conversion.
                If gGlobalTempScaleF And scaleT.Trim.ToLower = "c" Then
                    Set_Point = Convert_C_to_F(Set_Point, scaleT)
                    dvChild.ZWData.ScaleText = scaleT
                    dvChild.ZWData.ccs_Scale = 1
                ElseIf Not gGlobalTempScaleF And scaleT.Trim.ToLower = "f" Then
                    Set_Point = Convert_F_to_C(Set_Point, scaleT)
                    dvChild.ZWData.ScaleText = scaleT
                    dvChild.ZWData.ccs_Scale = 0
                End If
                Try
                    If dvChild.HSDV IsNot Nothing Then
                        ' A failure when setting the HomeSeer scale text is only logged to debug,
                        ' so the value update below still runs.
                        dvChild.HSDV.ScaleText(hs) = scaleT
                    End If
                Catch ex As Exception
                    LogDebugSNL("Exception setting ScaleText for " & DeviceName(dvChild) & " to " & scaleT & ": " & ex.Message)
                End Try
                ' The string shows the converted value and scale, e.g. "Setpoint 72 (F)".
                UpdateValueMarkChange(dvChild, Set_Point, "Setpoint " & Set_Point.ToString & " (" & scaleT & ")")
                ResetPoll(dvChild)

            End If
            ' Reached only when the parser returned False. The early exits for an unmatched
            ' setpoint type skip this block.
            If do_invalid_value Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")
                    SetDeviceInvalidValue(dvChild.dvRef)
                End If
            End If
            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(L) " & SLD.ccType.ToString)

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Set_New_Level (THERMOSTAT SETPOINT) Exception: " & ex.Message)
            LogDebugSNL("Set_New_Level (THERMOSTAT SETPOINT) Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Finds a sensor child of the parent and stores a two-state motion value on it (0 or 255).
    ''' do_commit reports whether that stored value changed.
    ''' </summary>
    Private Sub Set_New_Level_Real_HSM100(ByRef dvParent As clsZWaveDevice, ByVal NodeID As Integer, ByVal Instance As Integer, ByVal SensorType As Integer, ByVal Value As Double, ByRef do_commit As Boolean)

        ' Returns before logging or touching any device when no parent is given.
        If dvParent Is Nothing Then Exit Sub

        Dim dvTempN As clsZWaveDevice
        Dim ONValue As Integer
        Dim ScaleT As String
        Try
            If gDebugLog Then LogDebugSNL("SNLRFB with Parent=" & DeviceName(dvParent) & ", Node=" & NodeID.ToString & ", EndPoint=" & Instance.ToString & ", SType=" & SensorType.ToString & ", Value=" & Value.ToString & ", Commit=" & do_commit.ToString)

            dvTempN = Nothing
            Try

                ' The child is searched under SENSOR_MULTILEVEL for manufacturer 30 and
                ' SENSOR_BINARY for 134. For any other manufacturer dvTempN stays Nothing and the
                ' routine exits.
                If dvParent.ZWRoot.Manufacturer_ID = 30 Then
                    dvTempN = Find_Associated_Device_by_ccType_Type(CType(NodeID, Byte), Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL, Instance, SensorType)
                ElseIf dvParent.ZWRoot.Manufacturer_ID = 134 Then
                    dvTempN = Find_Associated_Device_by_ccType_Type(CType(NodeID, Byte), Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY, Instance, SensorType)
                End If
            Catch ex1 As Exception
                dvTempN = Nothing
            End Try

            If dvTempN Is Nothing Then
                If gDebugLog Then LogDebugSNL("ERROR: Could not find the child device in SNLRFB for node " & NodeID.ToString & ", Device=" & DeviceName(dvParent))
                Exit Sub
            End If

            ' For this manufacturer, sensor type and product, any positive reading becomes 255.
            ' The block below applies the same 0-or-255 rule for every device anyway.
            If dvParent.ZWRoot.Manufacturer_ID = 30 Then
                If SensorType = 2 Then
                    If dvParent.ZWRoot.Manufacturer_Prod_Type = 2 And dvParent.ZWRoot.Manufacturer_Prod_ID = 1 Then
                        If Value > 0 Then
                            Value = 255
                        End If
                    End If
                End If
            End If

            ' Status pairs are only built when the child has none yet, so pairs a user has edited
            ' are never replaced.
            If hs.DeviceVSP_CountStatus(dvTempN.dvRef) < 1 Then
                If dvParent.ZWRoot.Manufacturer_ID = 30 Then
                    If SensorType = 2 Then
                        If dvParent.ZWRoot.Manufacturer_Prod_Type = 2 And dvParent.ZWRoot.Manufacturer_Prod_ID = 1 Then
                            hs.DeviceVSP_ClearAll(dvTempN.dvRef, True)
                            Dim VSP As New VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            VSP.PairType = VSVGPairType.SingleValue
                            VSP.Value = 0
                            VSP.Status = "No Motion"
                            Default_VS_Pairs_AddUpdateUtil(dvTempN.dvRef, VSP)

                            VSP = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            VSP.PairType = VSVGPairType.SingleValue
                            VSP.Value = 255
                            VSP.Status = "Motion"
                            Default_VS_Pairs_AddUpdateUtil(dvTempN.dvRef, VSP)

                            VSP = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            ' Covers every value between the two states, so a stray 1–254 shows as
                            ' invalid rather than unlabeled.
                            VSP.PairType = VSVGPairType.Range
                            VSP.RangeStart = 1
                            VSP.RangeEnd = 254
                            VSP.RangeStatusPrefix = "Invalid State"
                            VSP.IncludeValues = False
                            Default_VS_Pairs_AddUpdateUtil(dvTempN.dvRef, VSP)

                            ' Clears the device string so the pair text is shown instead.
                            hs.SetDeviceString(dvTempN.dvRef, "", False)
                        End If
                    End If
                End If
            End If

            ' The previous value is captured before UpdateValueMarkChange overwrites it, because
            ' the do_commit test below compares against it.
            ONValue = CInt(dvTempN.devValue)

            ' Any nonzero reading is stored as 255. For example, 37 becomes 255 "Motion"; if the
            ' previous value was already 255, do_commit ends False.
            If Value = 0 Then
                UpdateValueMarkChange(dvTempN, Value, "No Motion")
            Else
                UpdateValueMarkChange(dvTempN, 255, "Motion")
            End If
            ResetPoll(dvTempN)

            ScaleT = ""

            ' A missing HSDV or an API failure leaves the scale text empty instead of aborting the
            ' update.
            Try
                ScaleT = dvTempN.HSDV.ScaleText(hs)
            Catch ex As Exception
                ScaleT = ""
            End Try

            ' do_commit tells the caller whether the stored value differs from the previous device
            ' value. With status pairs, the string is cleared so the pair text shows. Without
            ' them, it shows number and scale; for example, 12.5 with scale "F" gives "12.5 F".
            If ONValue <> If(Value = 0, 0, 255) Then
                do_commit = True
                If hs.DeviceVSP_CountStatus(dvTempN.dvRef) < 1 Then
                    hs.SetDeviceString(dvTempN.dvRef, Format(Value, "##########.#####") & " " & ScaleT, True)
                Else
                    hs.SetDeviceString(dvTempN.dvRef, "", False)
                End If
            Else
                If hs.DeviceVSP_CountStatus(dvTempN.dvRef) < 1 Then
                    hs.SetDeviceString(dvTempN.dvRef, Format(Value, "##########.#####") & " " & ScaleT, False)
                Else
                    hs.SetDeviceString(dvTempN.dvRef, "", False)
                End If
                do_commit = False
            End If

        Catch ex As ThreadAbortException
        Catch ex As Exception
            LogError("Exception in SNLRFB: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Recomputes PollCounter for every device in the network list from its PollChanges and
    ''' PollRate, so polling timers start from the value PollChanges_GetCurrent gives.
    ''' </summary>
    Friend Sub SyncPolling()
        Dim dev As clsZWaveDevice = Nothing
        ' Returns at once when DM.Device_Count is below 1, without reading the network list.
        If DM.Device_Count < 1 Then Exit Sub
        Dim childList As List(Of clsZWaveDevice) = Nothing
        Try
            If MyNetwork IsNot Nothing Then
                childList = MyNetwork.MyDevices
            End If
            If childList Is Nothing OrElse childList.Count < 1 Then
                Exit Sub
            End If
            For Each dev In childList
                ' Null entries, invalid node IDs and devices without ZWData are skipped, so one
                ' bad entry does not stop the others from being synced.
                If dev Is Nothing Then Continue For
                If InvalidNode(dev.Node_ID) Then Continue For
                If dev.ZWData Is Nothing Then Continue For
                ' Any exception ends the loop early; devices after the failing one keep their old
                ' counters, and the error is logged with its source.
                dev.ZWData.PollCounter = Class_NoObfuscation.PollChanges_GetCurrent(dev.ZWData.PollChanges, dev.ZWData.PollRate)
            Next
        Catch ex As Exception
            Dim errMsg As String = ("SyncPolling error, " & ex.Message & ", " & ex.Source)
            LogError(errMsg)
        End Try
    End Sub
End Class
End Namespace
