' Polls one Z-Wave device for its current level and returns the value as a Double, or a negative
' code when the poll can't be made or fails. After guard checks on the device and its node, it
' picks a query by zd.ZWData.CommandClass, sends the matching Get through this class's request
' helpers, checks the report bytes that come back and pulls out the value. Settings looked up by
' the device's home ID decide whether poll failures are logged and how many failures in a row are
' allowed before a level refresh is queued. The per-device Poll_Failures counter on zd.ZWData is
' the state each pass updates, but only when the pass reaches the bookkeeping step after the
' dispatch. Codes used here are -2 when the node isn't listening or the caller didn't wait, -3 for
' a missing, short or bad report, -4 as the starting value and for unsupported alarm setups, and
' -5 for a command class with no handler.
Imports HomeSeerAPI.Enums
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' WaitForResponse becomes eWaitOrNot.Wait or DoNotWait for every Get below. When it is False,
    ''' most branches return -2 right after sending, because no reply is read. Priority is handed to
    ''' the Get helpers. It also gates every timeout warning: a warning is written only when
    ''' Priority and the network's log-poll-errors flag are both True, so background polls fail
    ''' quietly.
    ''' </summary>
    Friend Function Request_Node_Level_Real(ByRef zd As clsZWaveDevice, ByVal WaitForResponse As Boolean, ByVal Priority As Boolean) As Double
        Dim dValue As Double
        Dim bLevel As Byte
        ' Output slots for the sensor, setback and setpoint report parsers. Only dValue,
        ' SetbackType and SetbackState feed Result; the scale, units, type, precision and size
        ' outputs are filled and then ignored, except bScale, which is kept the first time a
        ' multilevel sensor reports.
        Dim SensorType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
        Dim bScale As Byte
        Dim SetbackType As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE
        Dim SetbackState As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE
        Dim dSetback As Double
        Dim iSetpointScale As Integer
        Dim SetpointType As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type
        Dim bPrecision As Byte, bSize As Byte
        Dim Result As Double

        ' A missing device returns -3 straight away, before Node is read from it, so the later
        ' code can use zd freely.
        If zd Is Nothing Then Return -3

        Dim StartTime As Date
        Dim Elapsed As TimeSpan = New TimeSpan
        Dim iIndicatorLevel As Integer
        Dim Network As clsZWNetwork_V3dot0 = Nothing
        Dim Node As Byte = zd.Node_ID
        ' Result starts at -4 and stays there on any path that never assigns it. One such path is
        ' an irrigation failure when logging or Priority is off.
        Result = -4
        Dim bLogPollErrors As Boolean
        Dim iPollFailureLimit As Integer

        ' The node must have a local root record flagged Exists. If it doesn't, -3 is returned
        ' before any network traffic or poll-failure bookkeeping.
        If zd.API(Nothing) Is Nothing Then Return -3
        If zd.API(Nothing).LocalRoot(Node) Is Nothing Then Return -3
        If Not zd.API(Nothing).LocalRoot(Node).Exists Then Return -3

        If zd Is Nothing Then
            Util.LogWarning("A request to get a Z-Wave node level (2) did not complete because the device reference passed was nothing.", Nothing, "")
            Return -4
        End If

        ' For devices whose root reports manufacturer ID 26, a node flagged by IgnoreHAIL is left
        ' alone and gets -3 without a Get being sent.
        If zd.ZWRoot.Manufacturer_ID = 26 Then
            If mvarAPI.gZWave.IgnoreHAIL(Node) Then
                Util.LogWarning("A request to get a Z-Wave node level did not complete because the device referenced is currently a part of an Alarm operation.", Nothing, "")
                Return -3
            End If
        End If

        ' A node that isn't listening is never queried. It gets -2, and because the failure
        ' counter and timing log live in the Else branch, its Poll_Failures value is not changed.
        If Not mvarAPI.IsListening(Node) Then
            Result = -2
        Else
            ' Defaults if no network record is found: warnings allowed and a failure limit of 0.
            ' With a limit of 0, the first failed poll already reaches the refresh step below.
            bLogPollErrors = True
            iPollFailureLimit = 0
            ' The network lookup is wrapped so that an exception during it only leaves Network
            ' empty and keeps the defaults above, rather than aborting the poll.
            Try
                Network = Nothing
                If zd IsNot Nothing Then Network = Globals.DM.Network_Get(zd.HomeIDRaw)
                If Network IsNot Nothing Then
                    bLogPollErrors = Network.gLogZWPollErrors
                    iPollFailureLimit = Network.gZwavePollFailures
                End If
            Catch ex As Exception
                Network = Nothing
            End Try

            ' Start time for the elapsed-milliseconds debug line at the end of the bookkeeping.
            ' Paths that leave with Exit Try skip that line.
            StartTime = Now
            Try
                Dim bLEDOn As Boolean
                ' Scene controllers are handled before the command-class switch. For a button
                ' device, the helper is asked for LED state instead of a level, and True or False
                ' maps to 255 or 0 on the stored device value.
                If clsZwave.IsCooperSceneController(zd) Then
                    If clsZwave.IsSceneControllerButton(zd) Then
                        Util.LogDebug("RNLR: Getting LED status for Cooper Controller " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                        bLEDOn = mvarAPI.gZWave.Set_Cooper_LEDs(zd, True, True, Priority)
                        If bLEDOn Then
                            Result = 255
                            Util.UpdateValueMarkChange(zd, 255, "ON (255)", "", "", False)
                            ' ResetPoll is called on both outcomes, because either answer counts
                            ' as a good reply from the device.
                            clsZwave.ResetPoll(zd)
                        Else
                            Result = 0
                            Util.UpdateValueMarkChange(zd, 0, "OFF (0)", "", "", False)
                            clsZwave.ResetPoll(zd)
                        End If
                        ' Exit Try jumps past the poll-failure bookkeeping. The LED result is
                        ' returned without touching Poll_Failures or logging the elapsed time.
                        Exit Try
                    End If
                    ' A scene controller that isn't a button has no level to read here. The -2
                    ' does reach the bookkeeping, so it counts as a poll failure.
                    Result = -2
                Else
                    ' Each Case sends one Get and sets Result. Cases that end with Exit Select, or
                    ' fall off their end, go on to the Poll_Failures update. Cases that use Exit
                    ' Try skip it and return Result as is.
                    Select Case zd.ZWData.CommandClass

                        Case Types.COMMAND_CLASS_IRRIGATION
                            Dim IrrigationFrame As Byte() = Nothing
                            ' The status Get fills IrrigationFrame through its ByRef argument.
                            ' Only a True return lets the frame be handed to the irrigation level
                            ' handler.
                            If IRRIGATION_SYSTEM_STATUS_GET(zd.Node_ID, IrrigationFrame) Then
                                Try
                                    Dim LevelData As SetLevelData
                                    LevelData = New SetLevelData()
                                    LevelData.Frame = IrrigationFrame
                                    LevelData.zd = zd
                                    ' The frame is wrapped in a SetLevelData so the shared
                                    ' level-update routine can parse it. bLevel goes in ByRef, and
                                    ' Result takes whatever bLevel holds after the call. An
                                    ' exception while handling the frame gives -3.
                                    clsZwave.Set_New_Level_Real_CC_IRRIGATION(LevelData, zd, Nothing, bLevel)
                                    Result = bLevel
                                Catch ex As Exception
                                    Result = -3
                                End Try
                            Else
                                ' On a failed status Get, -3 is set only inside the logging test.
                                ' When logging or Priority is off, Result keeps its -4, which
                                ' still counts as a failure below.
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response or error for IRRIGATION SYSTEM STATUS GET on " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                    Result = -3
                                End If
                            End If

                        Case Types.COMMAND_CLASS_BARRIER_OPERATOR
                            Dim BarrierReport As Byte() = Nothing
                            ' This Get has no early exit when not waiting. A DoNotWait call is
                            ' judged by its return value and report like any other, and the three
                            ' checks below treat a False return, a null report or fewer than three
                            ' bytes alike as -3.
                            If Not BARRIER_OPERATOR_BARRIER_OPERATOR_GET(zd, BarrierReport, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait)) Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response or error for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                            ElseIf BarrierReport Is Nothing Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response or error for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                            ElseIf BarrierReport.Length < 3 Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response or error for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                            Else
                                Dim BarrierState As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE
                                Dim sBarrierStatus As String = ""
                                ' Byte 2 of the report holds the barrier state. The handler turns
                                ' it into an enum and a status text, and only the text is used
                                ' here to decide success.
                                BarrierState = Handle_BARRIER_OPERATOR_REPORT(BarrierReport(2), sBarrierStatus)
                                ' A status text containing "error" or "invalid" in any case marks
                                ' the report bad. Otherwise the raw state byte itself is returned;
                                ' for example, a report whose byte 2 is 252 yields 252.
                                If sBarrierStatus.ToLower().Contains("error") Or sBarrierStatus.ToLower().Contains("invalid") Then
                                    If bLogPollErrors And Priority Then
                                        Util.LogWarning("Error processing report for OPERATOR GET on " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                    End If
                                    Result = -3
                                Else
                                    Result = BarrierReport(2)
                                End If
                            End If

                        Case Types.COMMAND_CLASS_BATTERY
                            If zd.ZWData.CommandClass = Types.COMMAND_CLASS_BATTERY Then
                                Util.LogDebug("RNLR: Getting battery level for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                ' The battery helper returns the level directly as a number. A
                                ' negative value is its failure signal, checked once waiting is
                                ' confirmed.
                                dValue = BATTERY_BATTERY_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Priority)
                                ' When the caller didn't wait, the returned value isn't used as a
                                ' reading. -2 is returned through Exit Try, so an unanswered
                                ' request does not add to Poll_Failures. The same pattern repeats
                                ' in most cases below.
                                If Not WaitForResponse Then
                                    Result = -2
                                    Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                    Exit Try
                                End If
                                ' A negative battery value means no usable reply and becomes -3.
                                ' Zero or above, for example 85, is returned as the level.
                                If dValue < 0 Then
                                    If bLogPollErrors And Priority Then
                                        Util.LogWarning("No response before timeout to Get Battery Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                    End If
                                    Result = -3
                                Else
                                    Result = dValue
                                End If
                            End If

                        Case Types.COMMAND_CLASS_DOOR_LOCK
                            Util.LogDebug("RNLR: Getting DOOR LOCK status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            ' The door lock helper also returns the level as a number, with
                            ' negative meaning failure. It is handled the same way as battery.
                            dValue = DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Priority)
                            If Not WaitForResponse Then
                                Result = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Exit Try
                            End If
                            If dValue < 0 Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get Door Lock level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                            Else
                                Result = dValue
                            End If

                        Case Types.COMMAND_CLASS_DOOR_LOCK_LOGGING
                            Util.LogDebug("RNLR: Getting DOOR LOCK LOGGING status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            ' The last argument before Priority is 0, the record number requested.
                            ' The reply comes back as raw report bytes.
                            Dim LoggingReport As Byte() = DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), 0, Priority)
                            ' A five-byte reply is tested as ASCII text first. If it reads "ERROR"
                            ' in any case, the helper has signalled failure instead of returning a
                            ' report, and the result is -3.
                            If LoggingReport IsNot Nothing AndAlso LoggingReport.Length = 5 Then
                                If System.Text.Encoding.ASCII.GetString(LoggingReport).ToUpper() = "ERROR" Then
                                    Result = -3
                                    Exit Select
                                End If
                            End If
                            ' A null reply while waiting is a failure that goes to the
                            ' bookkeeping. Without waiting it is the expected outcome and returns
                            ' -2 without counting.
                            If LoggingReport Is Nothing Then
                                If WaitForResponse Then
                                    Result = -3
                                    Exit Select
                                End If
                                Result = -2
                                Exit Try
                            End If
                            ' A usable logging report needs more than three bytes and the two
                            ' expected header values in bytes 0 and 1. Byte 2 is then returned and
                            ' the bookkeeping is skipped.
                            If LoggingReport.Length > 3 Then
                                If LoggingReport(0) = 76 And LoggingReport(1) = 4 Then
                                    Result = LoggingReport(2)
                                    Exit Try
                                End If
                            End If
                            ' Anything else, such as a non-null reply after a DoNotWait call that
                            ' fails the header test, ends as -3 and counts as a failure.
                            Result = -3
                            If bLogPollErrors And Priority Then
                                Util.LogWarning("No response or bad response before timeout to Door Lock Logging Get Record for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                            End If

                        Case Types.COMMAND_CLASS_SCREEN_MD
                            Util.LogDebug("RNLR: Getting SCREEN MD status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            Dim ScreenReport As Byte() = Nothing
                            ' This Get takes the node number and instance rather than the device
                            ' object. The reply is only checked for presence and length.
                            ScreenReport = SCREEN_MD_SCREEN_MD_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance)
                            If Not WaitForResponse Then
                                Result = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Exit Try
                            End If
                            ' A reply of fewer than seven bytes, or no reply, is a failure. A
                            ' reply of seven or more bytes is treated as success.
                            Dim bScreenFailed As Boolean = False
                            If ScreenReport Is Nothing Then
                                bScreenFailed = True
                            ElseIf ScreenReport.Length < 7 Then
                                bScreenFailed = True
                            End If
                            If bScreenFailed Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get ScreenMD Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                                Exit Select
                            End If
                            ' A valid screen report yields 0, not a level; no field of the report
                            ' is used.
                            Result = 0

                        Case Types.COMMAND_CLASS_LOCK
                            Util.LogDebug("RNLR: Getting ENTRY CONTROL status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            ' The lock state is taken from byte 2, so the reply must have at least
                            ' three bytes.
                            Dim LockReport As Byte() = LOCK_LOCK_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                            If Not WaitForResponse Then
                                Result = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Exit Try
                            End If
                            Dim bLockFailed As Boolean = False
                            If LockReport Is Nothing Then
                                bLockFailed = True
                            ElseIf LockReport.Length < 3 Then
                                bLockFailed = True
                            End If
                            If bLockFailed Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get Lock Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                                Exit Select
                            End If
                            Result = LockReport(2)

                        Case Types.COMMAND_CLASS_INDICATOR
                            ' Only pollable indicator devices get a Get. For other devices the
                            ' value already stored on the host device is returned without any
                            ' radio traffic.
                            If mvarAPI.gZWave.IsPollable(zd) Then
                                Util.LogDebug("RNLR: Getting REMOTE SWITCH status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                iIndicatorLevel = INDICATOR_INDICATOR_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance)
                                If Not WaitForResponse Then
                                    Result = -2
                                    Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                    Exit Try
                                End If
                                ' A negative indicator level is the helper's no-reply signal. Zero
                                ' and above is returned as the level.
                                If iIndicatorLevel < 0 Then
                                    If bLogPollErrors And Priority Then
                                        Util.LogWarning("No response before timeout to Get Indicator Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                    End If
                                    Result = -3
                                    Exit Select
                                End If
                                Result = iIndicatorLevel
                            Else
                                ' Exit Try here means reading the stored value neither resets nor
                                ' increments Poll_Failures.
                                Result = Globals.hs.DeviceValue(zd.dvRef)
                                Exit Try
                            End If

                        Case Types.COMMAND_CLASS_SENSOR_BINARY
                            Dim BinaryReport As Byte() = Nothing
                            If Globals.gDebugLog Then
                                Util.LogDebug("RNLR: Getting BINARY SENSOR status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            End If
                            ' Version 2 and later of the binary sensor class can carry a sensor
                            ' type, so the V2 Get asks for zd.ZWData.ccs_Type. Version 1 devices
                            ' get the plain Get.
                            If zd.ZWData.CommandClass_Version > 1 Then
                                BinaryReport = SENSOR_BINARY_SENSOR_BINARY_GET_V2(Node, zd.ZWData.ccs_Type, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                            Else
                                BinaryReport = SENSOR_BINARY_SENSOR_BINARY_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                            End If
                            If Not WaitForResponse Then
                                Result = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Exit Try
                            End If
                            Dim bBinaryFailed As Boolean = False
                            If BinaryReport Is Nothing Then
                                bBinaryFailed = True
                            ElseIf BinaryReport.Length < 3 Then
                                bBinaryFailed = True
                            End If
                            ' The empty Then branch inverts the test. A report fails unless bytes
                            ' 0 and 1 match the expected header values.
                            If Not bBinaryFailed Then
                                If BinaryReport(0) = 48 And BinaryReport(1) = 3 Then
                                Else
                                    bBinaryFailed = True
                                End If
                                ' For version 2 and later, byte 3 must also echo the requested
                                ' sensor type. For example, a device configured with ccs_Type 12
                                ' whose reply has byte 3 set to 6 is rejected, as is a three-byte
                                ' reply with no type byte.
                                If zd.ZWData.CommandClass_Version > 1 Then
                                    If BinaryReport.Length < 4 OrElse Not (BinaryReport(3) = zd.ZWData.ccs_Type) Then bBinaryFailed = True
                                End If
                            End If
                            If bBinaryFailed Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get Sensor Binary Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                                Exit Select
                            End If
                            ' Byte 2 is the sensor value. Success leaves by Exit Try, so it does
                            ' not reset Poll_Failures.
                            Result = BinaryReport(2)
                            Exit Try

                        Case Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                            ' Listening is checked again here even though the outer branch already
                            ' required it. If the node is not listening at this point, -2 is
                            ' returned without counting.
                            If mvarAPI.IsListening(Node) Then
                                Util.LogDebug("RNLR: Getting MULTILEVEL SENSOR status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Dim MultilevelReport As Byte()
                                ' Versions before 5 build the Get frame with type and scale 0.
                                ' From version 5 the stored ccs_Type and ccs_Scale are sent, so
                                ' the device reports that specific sensor and unit.
                                If zd.ZWData.CommandClass_Version < 5 Then
                                    MultilevelReport = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, 0, 0), Priority)
                                Else
                                    MultilevelReport = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, zd.ZWData.ccs_Type, zd.ZWData.ccs_Scale), Priority)
                                End If
                                If Not WaitForResponse Then
                                    Result = -2
                                    Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                    Exit Try
                                End If
                                Dim sSensorUnits As String = ""
                                ' The HSM100 correction rewrites the report in place. It must run
                                ' before the generic parser reads the bytes.
                                If clsZwave.IsHSM100(zd) Then ZWave_Utils.Fix_Bad_3_dot_5_HSM100(MultilevelReport)
                                ' The parser fills dValue with the scaled reading along with
                                ' scale, units and sensor type. A False return means no usable
                                ' report, which includes the case where no reply came back.
                                If ZWave_Utils.Handle_Sensor_Multilevel_Report(MultilevelReport, dValue, bScale, sSensorUnits, SensorType) Then
                                    ' The first good report fixes the device's scale. The existing
                                    ' value/status pairs are cleared and rebuilt so their labels
                                    ' follow that scale. ScaleSet stops this from repeating on
                                    ' later polls.
                                    If Not zd.ZWData.ScaleSet Then
                                        zd.ZWData.ccs_Scale = bScale
                                        zd.ZWData.ScaleSet = True
                                        ' Both host calls are wrapped separately so that a failure
                                        ' to rebuild the value pairs does not turn a good reading
                                        ' into a poll failure.
                                        Try
                                            Globals.hs.DeviceVSP_ClearAll(zd.dvRef, True)
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            mvarAPI.gZWave.Devices_92_VSVG_Pairs(zd)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    ' The decoded reading is returned, for example 21.5, and Exit
                                    ' Try skips the Poll_Failures reset.
                                    Result = dValue
                                    Exit Try
                                End If
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get Sensor Multilevel Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                                Exit Select
                            End If
                            Result = -2
                            Exit Try

                        Case Types.COMMAND_CLASS_SWITCH_BINARY, Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                            Util.LogDebug("RNLR: Getting SWITCH MULTILEVEL status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            Dim SwitchReport As Byte() = Nothing
                            Dim bSwitchFailed As Boolean = False
                            ' One helper serves both switch classes. Its third argument is True
                            ' for binary switches and False for multilevel ones, worked out from
                            ' the device's command class.
                            SwitchReport = SWITCH_SWITCH_MULTILEVEL_BINARY_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Util.IIf(zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL, False, True), zd.ZWData.CommandClass_Instance, Priority)
                            If Not WaitForResponse Then
                                Result = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Exit Try
                            End If
                            If SwitchReport Is Nothing Then
                                bSwitchFailed = True
                            Else
                                If SwitchReport.Length < 3 Then bSwitchFailed = True
                            End If
                            If bSwitchFailed Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get Switch Multilevel/Switch Binary Level for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                                Exit Select
                            End If
                            ' Byte 2 is the switch level, for example 0 for off or 99 for a dimmer
                            ' at full. It is returned through Exit Try.
                            Result = SwitchReport(2)
                            Exit Try

                        Case Types.COMMAND_CLASS_METER
                            Dim MeterReport As Byte() = Nothing
                            Util.LogDebug("RNLR: Getting METER status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                            ' The stored ccs_Type is read as the meter type. Only electric, gas
                            ' and water meters are queried; any other type logs a rescan hint at
                            ' warning and debug level and fails with -3.
                            Dim MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE = zd.ZWData.ccs_Type
                            If MeterType = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.ELECTRIC_METER Or MeterType = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.GAS_METER Or MeterType = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.WATER_METER Then
                                ' A negative stored scale means no scale is known. No Get is sent,
                                ' MeterReport stays Nothing, and the branch ends as -2 without
                                ' waiting or -3 with waiting.
                                If zd.ZWData.ccs_Scale > -1 Then
                                    MeterReport = METER_METER_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), METER_METER_GET_Frame(zd.ZWData.ccs_Scale, 0, 0), zd.ZWData.CommandClass_Instance, Priority)
                                End If
                            Else
                                Util.LogWarning("Device " & Util.DeviceName(zd.dvRef) & " has no associated meter type for the meter command class - the node may need to be Rescanned by HomeSeer.", Nothing, "")
                                Util.LogDebug("Device " & Util.DeviceName(zd.dvRef) & " has no associated meter type for the meter command class - the node may need to be Rescanned by HomeSeer.", Nothing, "")
                                Result = -3
                                Exit Select
                            End If
                            If Not WaitForResponse Then
                                Result = -2
                                Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                Exit Try
                            End If
                            Dim bMeterFailed As Boolean = False
                            ' A meter reply needs at least four bytes to count as valid.
                            If MeterReport Is Nothing Then
                                bMeterFailed = True
                            ElseIf MeterReport.Length < 4 Then
                                bMeterFailed = True
                            End If
                            If bMeterFailed Then
                                If bLogPollErrors And Priority Then
                                    Util.LogWarning("No response before timeout to Get Meter for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                End If
                                Result = -3
                                Exit Select
                            End If
                            ' A valid meter report yields 0, not the meter reading; the report
                            ' bytes are not decoded here.
                            Result = 0
                            Exit Try

                        Case Types.COMMAND_CLASS_THERMOSTAT_MODE, Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                            ' All thermostat classes share one listening check. Non-listening
                            ' nodes get -2 without counting, and the inner Select picks the
                            ' specific Get.
                            If mvarAPI.IsListening(Node) Then
                                Dim ThermostatReport As Byte()
                                Select Case zd.ZWData.CommandClass
                                    Case Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT FAN status for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                        ThermostatReport = THERMOSTAT_THERMOSTAT_FAN_MODE_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Result = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                            Exit Try
                                        End If
                                        If ThermostatReport IsNot Nothing AndAlso ThermostatReport.Length > 2 Then
                                            ' Only the low four bits of byte 2 are kept. For
                                            ' example, a byte of 0x83 (131) gives 131 And 15 = 3.
                                            ' Fan state and operating state use the same mask.
                                            Result = ThermostatReport(2) And 15
                                            Exit Try
                                        End If
                                        If bLogPollErrors And Priority Then
                                            Util.LogWarning("No response before timeout to Get Thermostat Fan Mode for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                        End If
                                        Result = -3

                                    Case Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT FAN STATE for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                        ThermostatReport = THERMOSTAT_THERMOSTAT_FAN_STATE_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Result = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                            Exit Try
                                        End If
                                        If ThermostatReport IsNot Nothing AndAlso ThermostatReport.Length > 2 Then
                                            Result = ThermostatReport(2) And 15
                                            Exit Try
                                        End If
                                        If bLogPollErrors And Priority Then
                                            Util.LogWarning("No response before timeout to Get Thermostat Fan State for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                        End If
                                        Result = -3

                                    Case Types.COMMAND_CLASS_THERMOSTAT_MODE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT MODE for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                        ThermostatReport = THERMOSTAT_THERMOSTAT_MODE_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Result = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                            Exit Try
                                        End If
                                        If ThermostatReport IsNot Nothing AndAlso ThermostatReport.Length > 2 Then
                                            ' Mode uses a five-bit mask, so values 0 to 31 come
                                            ' through. For example, 0x21 (33) And 31 = 1.
                                            Result = ThermostatReport(2) And 31
                                            Exit Try
                                        End If
                                        If bLogPollErrors And Priority Then
                                            Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                        End If
                                        Result = -3

                                    Case Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                                        Util.LogDebug("RNLR: Getting THERMOSTAT OPERATING STATE for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                        ThermostatReport = THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Result = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                            Exit Try
                                        End If
                                        If ThermostatReport IsNot Nothing AndAlso ThermostatReport.Length > 2 Then
                                            Result = ThermostatReport(2) And 15
                                            Exit Try
                                        End If
                                        If bLogPollErrors And Priority Then
                                            Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                        End If
                                        Result = -3

                                    Case Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                                        Util.LogDebug("RNLR: Getting THERMOSTAT SETBACK for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                        ThermostatReport = THERMOSTAT_THERMOSTAT_SETBACK_GET(Node, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Result = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                            Exit Try
                                        End If
                                        If ThermostatReport IsNot Nothing AndAlso ThermostatReport.Length > 2 Then
                                            ' The setback parser fills the type, state and setback
                                            ' amount. Type and state are packed into one number as
                                            ' type × 1000 + state, so type 1 with state 5 returns
                                            ' 1005. dSetback is not used.
                                            If ZWave_Utils.Handle_Thermostat_Setback_Report(ThermostatReport, Node, SetbackType, SetbackState, dSetback) Then
                                                Result = Convert.ToInt32(SetbackType) * 1000 + Convert.ToInt32(SetbackState)
                                                Exit Try
                                            End If
                                            If bLogPollErrors And Priority Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                            End If
                                            Result = -3
                                        Else
                                            If bLogPollErrors And Priority Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Mode for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                            End If
                                            Result = -3
                                        End If

                                    Case Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                                        Util.LogDebug("RNLR: Getting THERMOSTAT SETPOINT for " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                        ' The Get frame is built from the stored setpoint type, so
                                        ' a device with several setpoints reports the one this
                                        ' device record stands for.
                                        ThermostatReport = THERMOSTAT_THERMOSTAT_SETPOINT_GET(Node, THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type), Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), zd.ZWData.CommandClass_Instance, Priority)
                                        If Not WaitForResponse Then
                                            Result = -2
                                            Util.LogDebug("RNLR: Not waiting for response on " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & ")", Nothing, "")
                                            Exit Try
                                        End If
                                        ' A setpoint report must be longer than four bytes before
                                        ' the parser is tried. The parser's decoded dValue, for
                                        ' example 68 or 20.5, becomes the result.
                                        If ThermostatReport IsNot Nothing AndAlso ThermostatReport.Length > 4 Then
                                            Dim sSetpointUnits As String = ""
                                            If ZWave_Utils.Handle_Thermostat_Setpoint_Report(ThermostatReport, dValue, iSetpointScale, sSetpointUnits, SetpointType, bPrecision, bSize) Then
                                                Result = dValue
                                                Exit Try
                                            End If
                                            If bLogPollErrors And Priority Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                            End If
                                            Result = -3
                                        Else
                                            If bLogPollErrors And Priority Then
                                                Util.LogWarning("No response before timeout to Get Thermostat Operating State for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                            End If
                                            Result = -3
                                        End If
                                End Select
                            Else
                                Result = -2
                                Exit Try
                            End If

                        Case Types.COMMAND_CLASS_METER_PULSE
                            Dim PulseReport As Byte() = Nothing
                            ' The pulse Get is passed the wait mode. Its reply, which may be
                            ' empty, is always handed to the pulse parser.
                            PulseReport = METER_PULSE_METER_PULSE_GET(zd, Util.IIf(WaitForResponse, ZW_ConstantsEnums.eWaitOrNot.Wait, ZW_ConstantsEnums.eWaitOrNot.DoNotWait), Priority)
                            ' A parse failure warns no matter what the logging settings are, and
                            ' it counts as a poll failure.
                            If Not Handle_Meter_Pulse(PulseReport, dValue) Then
                                Util.LogWarning("Failed on Get Meter Pulse for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                Result = -3
                                Exit Select
                            End If
                            ' A parsed but negative pulse count is read as no reply. It becomes -3
                            ' when waiting, which counts as a failure, and -2 when not waiting,
                            ' which returns at once.
                            If dValue < 0 Then
                                If WaitForResponse Then
                                    If bLogPollErrors And Priority Then
                                        Util.LogWarning("No response before timeout to Get Meter Pulse for " & Util.DeviceName(zd.dvRef) & " (" & Node.ToString() & ")", Nothing, "")
                                    End If
                                    Result = -3
                                    Exit Select
                                End If
                                Result = -2
                                Exit Try
                            End If
                            ' The pulse count from the parser is the result, and it goes on to the
                            ' Poll_Failures reset.
                            Result = dValue

                        Case Types.COMMAND_CLASS_ALARM
                            ' Alarm devices from manufacturer ID 59 are handled by decoding the
                            ' product code. For the two product codes listed, four version 1
                            ' notification Gets are sent with the fixed type values shown. The
                            ' replies are not read, and 0 is returned for every device of that
                            ' manufacturer.
                            If zd.ZWRoot.Manufacturer_ID = 59 Then
                                Dim sProduct As String = ""
                                sProduct = mvarAPI.gZWave.Schlage_Decode(zd, ZW_ConstantsEnums.Schlage_Decode_Enum.Product)
                                If Not String.IsNullOrEmpty(sProduct) Then
                                    If sProduct.Trim() = "cKPD" Or sProduct.Trim() = "cKPL" Then
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 144, Priority)
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 48, Priority)
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 96, Priority)
                                        NOTIFICATION_NOTIFICATION_GET_V1_Boolean(zd, 112, Priority)
                                    End If
                                End If
                                Result = 0
                                Exit Try
                            End If
                            ' Other alarm devices need command class version 2 or later. Version 1
                            ' returns -4 through Exit Try, so it does not count as a failure.
                            If zd.ZWData.CommandClass_Version < 2 Then
                                Result = -4
                                Exit Try
                            End If
                            ' The stored ccs_Type is sent as both byte arguments of the version 2
                            ' Get. Convert.ToByte throws for values above 255, and that exception
                            ' lands in the outer handler. The reply isn't read, so 0 means only
                            ' that the Get was sent.
                            If zd.ZWData.ccs_Type > 0 Then
                                NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, Convert.ToByte(zd.ZWData.ccs_Type), Convert.ToByte(zd.ZWData.ccs_Type), Priority)
                                Result = 0
                                Exit Try
                            End If
                            ' A type of 0 or below means there is nothing to request. -4 falls
                            ' through to the bookkeeping and counts as a failure.
                            Result = -4

                        Case Else
                            ' A command class with no case here returns -5 immediately and does
                            ' not touch Poll_Failures.
                            Result = -5
                            Exit Try
                    End Select
                End If

                ' Any non-negative result clears the failure count. Negative results add one, and
                ' that includes -2 from a non-button scene controller and the -4 values that fall
                ' through.
                If Result >= 0 Then
                    zd.ZWData.Poll_Failures = 0
                Else
                    zd.ZWData.Poll_Failures += 1
                    ' The refresh fires once the count reaches the network's limit. With a limit
                    ' of 3, the first two failures only count up and the third queues a level
                    ' refresh and resets the count to 0. A limit of 0 or 1 fires on every failure.
                    If Not (zd.ZWData.Poll_Failures < iPollFailureLimit) Then
                        Util.LogWarning("No response from device when getting level: " & Util.DeviceName(zd.dvRef) & ", Node: " & Node.ToString(), Nothing, "")
                        Util.LogDebug("SET_NEW_LEVEL is called from REQUEST_NODE_LEVEL_REAL for device " & Util.DeviceName(zd.dvRef) & ", Instance=" & zd.ZWData.CommandClass_Instance.ToString(), Nothing, "")
                        ' The queued Set_New_Level request uses the device's own command class and
                        ' instance, so a device that keeps failing gets a fresh level through the
                        ' normal update path rather than from this poll.
                        mvarAPI.gZWave.Set_New_Level_Enqueue(zd, zd.ZWData.CommandClass, Nothing, zd.ZWData.CommandClass_Instance)
                        zd.ZWData.Poll_Failures = 0
                    End If
                End If
                ' Elapsed time is only measured on paths that reach this point. Cases that leave
                ' with Exit Try, and the thread-abort handler, never log it.
                Elapsed = Now.Subtract(StartTime)
                Util.LogDebug("GetNodeLevel for node " & Node.ToString() & " (" & Util.DeviceName(zd.dvRef) & ") took " & Elapsed.TotalMilliseconds.ToString() & "ms. ", Nothing, "")
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                ' A ThreadAbortException is caught silently by the empty handler above it. The
                ' runtime raises it again when that handler ends, so neither the exit log nor the
                ' return runs in that case. Every other exception is logged with Util.Erl and
                ' ex.ToString, and Result keeps whatever value it had when the exception was
                ' thrown.
                If zd IsNot Nothing Then
                    Util.LogWarning("Polling Z-Wave device " & Util.DeviceName(zd.dvRef) & " (Node " & Node.ToString() & "): " & ex.Message & " at " & Util.Erl().ToString() & " of " & ex.ToString(), Nothing, "")
                Else
                    Util.LogWarning("Polling Z-Wave device: " & ex.Message & " at  of " & ex.ToString(), Nothing, "")
                End If
            End Try
        End If

        ' The exit line is written on every path that reaches the end, including the -2 for a node
        ' that isn't listening. The early guard returns above bypass it.
        If zd IsNot Nothing Then
            Util.LogDebug("EXITING RNLR for " & Util.DeviceName(zd.dvRef) & ", Node " & Node.ToString(), Nothing, "")
        Else
            Util.LogDebug("EXITING RNLR for (Unknown Device), Node " & Node.ToString(), Nothing, "")
        End If

        ' Result is returned as it stands. It may still be the starting -4 if no branch assigned
        ' it, and callers must tell negative codes apart from real levels.
        Return Result
    End Function

End Class
End Namespace
