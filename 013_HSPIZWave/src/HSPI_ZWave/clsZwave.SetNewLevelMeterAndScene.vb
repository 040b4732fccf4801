' Turns received Z-Wave frames for the meter, meter pulse, scene activation or scene controller
' configuration, scene-off and screen command classes into HomeSeer device values. Each handler
' gets a SetLevelData holding the raw frame, plus the child device and sometimes the parent. It
' checks the frame's length and header, decodes the frame and then calls UpdateValueMarkChange and
' ResetPoll. Bad input instead flags the device through DeviceInvalidValue and
' SetDeviceInvalidValue, and LogDevice writes an entry when OKToLog allows it. The meter handler
' also reroutes the report to the child that matches its meter type and scale, sends energy deltas
' to HomeSeer and caches meter-supported data that the parent and its children share.
Imports System.Text
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports Scheduler
Imports System.Math
Imports HSPI_ZWave.ZWaveAPI
Imports HSPI_ZWave.ZWApplication
Imports HSPI_ZWave.ZWave_Utils
Imports System.Linq
Imports Newtonsoft.Json

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Sending a Level as a control event or by REST call"

    ''' <summary>
    '''     Used to set some element of the device's state. 
    ''' </summary>
    ''' <param name="SLD">Data regarding level or class to be set</param>
    Private Sub Set_New_Level_Real_CC_METER(ByRef SLD As SetLevelData,
                                            ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bInvalidValue As Boolean = False
        Dim r_Rate As Double
        Dim r_Value As Double
        Dim i_Delta_Seconds As Integer
        Dim bScale As Byte
        Dim sUnit_of_Measure As String
        Dim Meter_Type As ZW_ConstantsEnums.METER_REPORT_METER_TYPE
        Dim Energy_Type As ZW_ConstantsEnums.ZW_METER_RATES
        Dim bExport_Supported As Boolean

        ' The node id comes from the parent when one is given, otherwise from SLD.zd. If both are
        ' Nothing it stays 0, and the child lookup and the supported-data query below then use
        ' node 0.
        Dim iNID As Byte = 0

        If dvParent IsNot Nothing Then
            iNID = dvParent.Node_ID
        Else
            If SLD.zd IsNot Nothing Then iNID = SLD.zd.Node_ID

        End If

        Try

            If gDebugLog Then
                LogDebugSNL("Handling CLASS_METER for " & DeviceName(dvChild.dvRef) &
                        " at Node " & SLD.zd.Node_ID.ToString & ", EndPoint=" & SLD.Instance.ToString & ", Type=" & SLD.ccType.ToString, Nothing, "")
            End If

            bInvalidValue = False

            ' The length test runs first so that the ElseIf never reads Frame(0) or Frame(1) on a
            ' short frame. A Nothing frame raises at .Length and ends in the outer Catch. Bytes 0
            ' and 1 must be the METER class &H32 and the report command &H2.
            If SLD.Frame.Length < 5 Then
                LogDebugSNL("Frame for METER class is too short (" & SLD.Frame.Length.ToString & ") - will not be processed.", Nothing, "")
                LogDebugSNL("Set_New_Level FINISHING(M-1) " & SLD.ccType.ToString, Nothing, "")
                bInvalidValue = True
            ElseIf Not (SLD.Frame(0) = &H32 And SLD.Frame(1) = &H2) Then
                LogDebugSNL("Frame passed to Set_New_Level_Real_METER is not a METER REPORT frame: " &
                            Debug_Frame(SLD.Frame), Nothing, "")
                LogDebugSNL("Set_New_Level FINISHING(M-2) " & SLD.ccType.ToString, Nothing, "")
                bInvalidValue = True

            End If

            ' These defaults give the ByRef outputs known values before Handle_Meter_Report fills
            ' them. On failure they are never read.
            sUnit_of_Measure = ""
            Meter_Type = METER_REPORT_METER_TYPE.Unknown
            Energy_Type = ZW_ConstantsEnums.ZW_METER_RATES.UNKNOWN
            bExport_Supported = False

            ' Handle_Meter_Report gets the command class version and fills the value, r_Rate
            ' (subtracted from the value below), the delta seconds, the unit text, the scale, the
            ' meter type and the rate type by reference. A False result sends control to the
            ' invalid-value path.
            If Not bInvalidValue AndAlso
                    Handle_Meter_Report(dvChild.ZWData.CommandClass_Version, SLD.Frame, r_Value, r_Rate, i_Delta_Seconds,
                                        sUnit_of_Measure, bScale, Meter_Type, Energy_Type, dvChild) Then

                ' dvChild is ByRef, so replacing it here also changes the caller's reference. The
                ' device that delivered the frame is dropped, and the report goes to the child
                ' that matches node, endpoint, meter type and scale.
                dvChild = Nothing

                ' This is worked out before the lookup and is used later as the index into
                ' Scale_Supported.
                Dim iCCS_TYPE As Byte = Convert_Meter_Report_to_Support(Meter_Type, bScale)

                Try
                    ' An exception from the lookup counts the same as finding no match.
                    dvChild = Find_Associated_Device_by_ccType_Type_Scale(iNID, SLD.ccType, SLD.Instance, Meter_Type, bScale)

                Catch ex As Exception
                    dvChild = Nothing

                End Try

                ' Both failure branches exit before the invalid-value handling. No value is
                ' written and no device is flagged, since dvChild may be Nothing here.
                If dvChild Is Nothing Then
                    LogWarning("(1) Received a METER class report from node " & iNID.ToString & " for MT=" & Meter_Type.ToString & ", MST=" & bScale.ToString &
                               ", but the corresponding child device could not be found.", Nothing, "")

                    LogDebugSNL("Received a METER class report from node " & iNID.ToString & " for MT=" & Meter_Type.ToString & ", MST=" & bScale.ToString &
                                ", but the corresponding child device could not be found.", Nothing, "")
                    LogDebugSNL("Set_New_Level FINISHING(M-3) " & SLD.ccType.ToString, Nothing, "")
                    Exit Sub

                ElseIf dvChild.ZWData.ccs_Scale <> bScale Then
                    ' Can happen with Minimote reports
                    LogWarning("(2) Received a METER class report from node " & iNID.ToString & " for MT=" & Meter_Type.ToString & ", MST=" & bScale.ToString &
                               ", but the corresponding child device could not be found.", Nothing, "")
                    LogDebugSNL("Received a METER class report from node " & iNID.ToString & " for MT=" & Meter_Type.ToString & ", MST=" & bScale.ToString &
                                ", but the corresponding child device could not be found.", Nothing, "")
                    LogDebugSNL("Set_New_Level FINISHING(M-4) " & SLD.ccType.ToString, Nothing, "")
                    Exit Sub
                Else
                    ' The unit is written here and written again below, after the direction suffix
                    ' has been added.
                    dvChild.ZWData.ScaleText = sUnit_of_Measure

                End If

                Dim bIs_Poll_Frame As Boolean = False

                ' Energy records are only built when this flag is set, which needs a command class
                ' version above 1.
                If dvChild.ZWData.CommandClass_Version > 1 Then bIs_Poll_Frame = True

                If Not bIs_Poll_Frame AndAlso (bExport_Supported) Then bIs_Poll_Frame = True

                ' Only export/produced readings change the unit, for example "kWh" becomes "kWh
                ' Produced". Consumed and unknown rates leave it as it is.
                If Energy_Type = ZW_ConstantsEnums.ZW_METER_RATES.IMPORT_CONSUMED Then
                ElseIf Energy_Type = ZW_ConstantsEnums.ZW_METER_RATES.EXPORT_PRODUCED Then
                    sUnit_of_Measure &= " Produced"
                End If

                dvChild.ZWData.ScaleText = sUnit_of_Measure

                dvChild.ZWData.ccs_Scale = bScale

                ' An energy record needs all of these: the flag above, a positive delta time, an
                ' electric meter type and scale 0.
                If bIs_Poll_Frame And (i_Delta_Seconds > 0) And (Meter_Type = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter) Then
                    If bScale = 0 Then
                        Dim NewEnergyData As New EnergyAPIModule.EnergyData(Util.IIf(Energy_Type = ZW_ConstantsEnums.ZW_METER_RATES.EXPORT_PRODUCED, EnergyAPIModule.enumEnergyDirection.Produced, EnergyAPIModule.enumEnergyDirection.Consumed))

                        Try

                            ' The amount is the new value minus r_Rate, for example 105.5 - 105.2
                            ' = 0.3. The period ends now and starts delta seconds earlier, so 300
                            ' seconds gives a five-minute window.
                            NewEnergyData.Amount = r_Value - r_Rate
                            NewEnergyData.Amount_End = DateTime.Now

                            ' Only amounts from -20 to 20 inclusive are kept. A difference of 25
                            ' or -25 leaves the Try before anything is sent.
                            If NewEnergyData.Amount > 20 OrElse (NewEnergyData.Amount < 0 AndAlso Abs(NewEnergyData.Amount) > 20) Then
                                ' out of bounds, throw it out.
                                Exit Try
                            End If

                            NewEnergyData.Amount_Start = DateTime.Now.Subtract(New TimeSpan(0, 0, i_Delta_Seconds))
                            NewEnergyData.dvRef = dvChild.dvRef

                            ' The rate comes from the child's Meter_Energy_Rate.
                            NewEnergyData.Rate = Util.IIf(dvChild.ZWData.Meter_Energy_Rate = 0, 0, dvChild.ZWData.Meter_Energy_Rate)

                            ' If HomeSeer rejects the data, Devices_70_DoEnergyDevice is called
                            ' for the child and the add is tried exactly once more. A second
                            ' failure is only logged as a warning.
                            If Not hs.Energy_AddData(dvChild.dvRef, NewEnergyData) Then
                                Devices_70_DoEnergyDevice(dvChild)
                                If Not hs.Energy_AddData(dvChild.dvRef, NewEnergyData) Then
                                    LogWarning("Failed to add energy data received for " & DeviceName(dvChild) & " to HomeSeer.", Nothing, "")
                                End If
                            End If

                        Catch ex As Exception
                            LogError("Exception adding energy data received for " & DeviceName(dvChild) & " to HomeSeer.", Nothing, "")

                        End Try

                    End If

                End If

                ' The meter-supported object is shared. A child without one takes the parent's,
                ' and an object built below is stored on both, so later children of the same
                ' parent can reuse it without a new query.
                If dvChild.ZWData.Meter_Support_Obj Is Nothing Then
                    If dvParent IsNot Nothing Then dvChild.ZWData.Meter_Support_Obj = dvParent.ZWData.Meter_Support_Obj

                End If

                If dvChild.ZWData.Meter_Support_Obj Is Nothing Then
                    Dim bGET_Frames_Sent As Boolean = False

                    ' A missing Support_Byte, or one shorter than 4 bytes, triggers a fresh
                    ' METER_SUPPORTED_GET to the node and endpoint. Otherwise the cached bytes are
                    ' parsed again.
                    If dvChild.ZWData.Support_Byte Is Nothing Then
                        bGET_Frames_Sent = True

                    ElseIf dvChild.ZWData.Support_Byte.Length < 4 Then
                        bGET_Frames_Sent = True
                    End If

                    If bGET_Frames_Sent Then
                        Dim bReject As Boolean = False

                        If Not bReject Then
                            Dim bPoll_Failure As Boolean = False

                            ' A reply that is Nothing or shorter than 4 bytes counts as a failure.
                            ' Nothing is then cached, so the next report queries again.
                            Dim ca_Data As Byte() = dvChild.API(Nothing).App.METER_METER_SUPPORTED_GET(iNID, SLD.Instance)

                            If ca_Data IsNot Nothing Then
                                If ca_Data.Length < 4 Then
                                    bPoll_Failure = True
                                End If
                            Else
                                bPoll_Failure = True
                            End If

                            Dim cs_new As New clsMETER_SUPPORTED

                            If bPoll_Failure = False Then
                                ' The indexed setter parses the reply for this command class
                                ' version. The bytes and the object are kept only when Populated
                                ' reports a successful parse.
                                cs_new(dvChild.ZWData.CommandClass_Version) = ca_Data

                                If cs_new.Populated = True Then
                                    dvChild.ZWData.Support_Byte = ca_Data
                                    dvChild.ZWData.ccs_Type = cs_new.Meter_Type
                                    dvChild.ZWData.ccs_Scale = bScale

                                    dvChild.ZWData.Meter_Support_Obj = cs_new
                                    If dvParent IsNot Nothing Then dvParent.ZWData.Meter_Support_Obj = cs_new

                                Else
                                    ' Not meter support byte
                                    bPoll_Failure = True
                                End If

                            End If

                        End If
                    Else
                        Dim cs_new As New clsMETER_SUPPORTED
                        ' If the cached bytes do not parse, Meter_Support_Obj stays Nothing and
                        ' this parse repeats on the next report.
                        cs_new(dvChild.ZWData.CommandClass_Version) = dvChild.ZWData.Support_Byte

                        If cs_new.Populated Then
                            dvChild.ZWData.ccs_Type = cs_new.Meter_Type
                            dvChild.ZWData.ccs_Scale = bScale

                            dvChild.ZWData.Meter_Support_Obj = cs_new
                            If dvParent IsNot Nothing Then dvParent.ZWData.Meter_Support_Obj = cs_new

                        End If


                    End If


                End If

                If dvChild.ZWData.Meter_Support_Obj IsNot Nothing Then
                    ' The " (Accu.)" marker goes only onto ZWData.ScaleText, not onto
                    ' sUnit_of_Measure. With "kWh", ZWData holds "kWh (Accu.)" while the HomeSeer
                    ' device ScaleText and the status string below keep "kWh".
                    If dvChild.ZWData.Meter_Support_Obj.Scale_Supported(iCCS_TYPE) = _
                            ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                        dvChild.ZWData.ScaleText &= " (Accu.)"
                    End If
                End If
                Try
                    If dvChild.HSDV IsNot Nothing Then
                        dvChild.HSDV.ScaleText(hs) = sUnit_of_Measure

                    End If

                Catch ex As Exception
                    LogDebugSNL("Exception setting ScaleText for " & DeviceName(dvChild) & " to " & sUnit_of_Measure &
                                ": " & ex.Message, Nothing, "")

                End Try

                ' The status shows the value and then the value with its unit, so 12.5 and "kWh"
                ' give "12.5 (12.5 kWh)".
                UpdateValueMarkChange(dvChild, r_Value, r_Value.ToString & " (" & r_Value.ToString & " " & sUnit_of_Measure & ")", "", "", False)

                ResetPoll(dvChild)

            Else
                bInvalidValue = True

            End If

            ' dvChild is still the device passed in here, because it is only replaced when
            ' Handle_Meter_Report succeeded. The device is flagged and logged only on its first
            ' invalid value, while DeviceInvalidValue is still false.
            If bInvalidValue Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")

                    End If

                    SetDeviceInvalidValue(dvChild.dvRef)
                End If

            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(M) " & SLD.ccType.ToString, Nothing, "")

        Catch ex2 As System.Threading.ThreadAbortException

            ' This is part of the stop process. Do nothing and the exception will rethrow automatically at the end of the catch.

        Catch ex As Exception
            Dim msg As String = "Set_New_Level (METER) Exception: " & ex.Message

            LogError(msg, Nothing, "")
            LogDebugSNL(msg, Nothing, "")

        End Try

    End Sub

    ''' <summary>
    '''     Used to set some element of the device's state. 
    ''' </summary>
    ''' <param name="SLD">Data regarding level or class to be set</param>
    Private Sub Set_New_Level_Real_CC_METER_PULSE(ByRef SLD As SetLevelData,
                                            ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bInvalidValue As Boolean = False
        Dim r_Pulse_Count As Double

        Try
            bInvalidValue = False

            ' The frame must exist and have more than 2 bytes. Handle_Meter_Pulse decodes the
            ' count, and a False result or an exception counts as invalid.
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then

                Try
                    If Not Handle_Meter_Pulse(SLD.Frame, r_Pulse_Count) Then
                        bInvalidValue = True

                    End If

                Catch ex As Exception
                    LogDebugSNL("In Set New Level, exception converting METER_PULSE data bytes to value.  Data=" &
                                Debug_Frame(SLD.Frame) & ", Exception=" & ex.Message, Nothing, "")
                    bInvalidValue = True

                End Try

            Else
                bInvalidValue = True

            End If

            If bInvalidValue Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")

                    End If

                    SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else
                ' The stored value is the raw count, for example 42 with the status "Pulse Count
                ' of 42".
                UpdateValueMarkChange(dvChild, r_Pulse_Count, "Pulse Count of " & r_Pulse_Count.ToString, "", "", False)

                ResetPoll(dvChild)

            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(B-MP) " & SLD.ccType.ToString, Nothing, "")

        Catch ex2 As System.Threading.ThreadAbortException

            ' This is part of the stop process. Do nothing and the exception will rethrow automatically at the end of the catch.

        Catch ex As Exception
            Dim msg As String = "Set_New_Level (METER PULSE) Exception: " & ex.Message

            LogError(msg, Nothing, "")
            LogDebugSNL(msg, Nothing, "")

        End Try

    End Sub

    ''' <summary>
    '''     Used to set some element of the device's state. 
    ''' </summary>
    ''' <param name="SLD">Data regarding Level Or Class To be set</param>
    Private Sub Set_New_Level_Real_CC_SCENE(ByRef SLD As SetLevelData,
                                            ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bInvalidValue As Boolean = False
        Dim bLogErrors As Boolean = True

        If MyNetwork() IsNot Nothing Then bLogErrors = MyNetwork.gLogZWPollErrors

        Dim bSceneReleaseCode As Byte

        Dim bAllow_Async As Boolean = True


        Try
            If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                ' The frame is accepted only for the two scene class types with command byte &H1,
                ' and byte 2 then holds the scene number. The length is already checked, so the
                ' non-short-circuit Or/And never index past the end.
                If (SLD.ccType = CommandClasses.Types.SCENE_ACTIVATION Or
                                        SLD.ccType = CommandClasses.Types.SCENE_CONTROLLER_CONF) And
                                        SLD.Frame(1) = &H1 Then
                    bSceneReleaseCode = SLD.Frame(2)

                Else
                    bInvalidValue = True

                End If

            Else
                bInvalidValue = True

            End If

            ' bSceneReleaseCode stays 0 on every rejected frame, and a scene number of 0 inside a
            ' valid frame is rejected as well.
            If bSceneReleaseCode = 0 Then
                bInvalidValue = True

            End If

            If bSceneReleaseCode > 0 And Not bInvalidValue Then
                ' On this device type the value is set to the scene number and then straight back
                ' to 0, so it records a single press. Other devices are set to 255 with the status
                ' "Scene On".
                If IsAeonMinimote(dvChild) Then
                    UpdateValueMarkChange(dvChild, bSceneReleaseCode, "Button Pressed", "", "", False)
                    UpdateValueMarkChange(dvChild, 0, "", "", "", False)

                    ResetPoll(dvChild)

                Else
                    UpdateValueMarkChange(dvChild, 255, "Scene On", "", "", False)
                    ResetPoll(dvChild)

                    ' The handling thread is blocked for one second before the other scene
                    ' controllers are updated.
                    System.Threading.Thread.Sleep(1000)

                    Dim my_devices_with_scenes As Generic.List(Of clsZWaveDevice) = Nothing

                    ' MyNetwork() is used here without a Nothing check. If it returns Nothing,
                    ' MyDevices raises and the outer Catch logs it.
                    Dim zwNetwork As clsZWNetwork_V3dot0 = MyNetwork()

                    my_devices_with_scenes = zwNetwork.MyDevices

                    ' The loop looks at every other scene-controller device on the network whose
                    ' stored HomeScene equals the received scene number, and calls the LED routine
                    ' with its first flag set to True.
                    For Each zdChk As clsZWaveDevice In my_devices_with_scenes

                        If zdChk Is Nothing Then
                            Continue For

                        ElseIf IsCooperSceneController(zdChk) Then
                            If zdChk.ZWData.Scene IsNot Nothing Then

                                If bSceneReleaseCode <> 0 AndAlso zdChk.ZWData.Scene.HomeScene = bSceneReleaseCode _
                                        AndAlso zdChk.dvRef <> dvChild.dvRef Then
                                    Dim b_Have_Flash_On As Boolean = True

                                    Set_Cooper_LEDs(zdChk, b_Have_Flash_On, False, False)

                                    Dim iSceneLevel As Integer = 0

                                End If

                            End If

                        End If

                    Next

                End If

            End If

            If bInvalidValue Then
                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")

                    End If

                    SetDeviceInvalidValue(dvChild.dvRef)
                End If

            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(D) " & SLD.ccType.ToString, Nothing, "")

        Catch ex2 As System.Threading.ThreadAbortException

            ' This is part of the stop process. Do nothing and the exception will rethrow automatically at the end of the catch.

        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SCENE ACTIVATION/CONTROLLER) Exception: " & ex.Message

            LogError(msg, Nothing, "")
            LogDebugSNL(msg, Nothing, "")

        End Try

    End Sub

    ''' <summary>
    '''     Used to set some element of the device's state.
    ''' </summary>
    ''' <param name="SLD">Data regarding Level Or Class To be set</param>
    Private Sub Set_New_Level_Real_CC_SCENE_OFF(ByRef SLD As SetLevelData,
                                                ByRef dvChild As clsZWaveDevice)

        Dim bLogErrors As Boolean = True

        If MyNetwork() IsNot Nothing Then bLogErrors = MyNetwork.gLogZWPollErrors
        Dim dvParent As clsZWaveDevice = Nothing

        Try

            ' With no device there is nothing to update, so the method logs and returns without
            ' any invalid-value marking.
            If dvChild Is Nothing Then
                LogDebugSNL("Set New Level SCENE OFF Error - dvChild is NOTHING", Nothing, "")

                Exit Sub
            End If

            ' A parent device stands as its own parent. Otherwise GetParent is used, and a failure
            ' there, or a Nothing result, ends the method.
            If dvChild.PARENT Then
                dvParent = dvChild

            Else
                Try
                    dvParent = dvChild.GetParent()

                Catch ex As Exception
                    dvParent = Nothing

                End Try

            End If

            If dvParent Is Nothing Then
                LogDebugSNL("Set New Level SCENE OFF Error - dvParent is NOTHING", Nothing, "")
                Exit Sub
            End If

            ' These class-level scene trackers are reset to 0 on every scene-off that gets this
            ' far.
            LastSceneLevel = 0
            LastSceneSet = 0

            Dim bScenes_Stored As Boolean = False

            ' For scene-controller parents, the indicator bit mask is read with a waiting call,
            ' one bit per button. Other parents go straight to "Scene Off".
            If IsCooperSceneController(dvParent) Then
                If dvParent IsNot Nothing Then
                    Dim iButtonMask As Integer = dvParent.API(Nothing).App.INDICATOR_INDICATOR_GET_queued(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, False)

                    ' A negative result means the indicator read failed. Instead of updating now,
                    ' the parent and its child devices are queued with Cooper_Indicator_Enqueue.
                    ' When no children are found or the enqueue throws, the value is left
                    ' unchanged.
                    If iButtonMask < 0 Then
                        If bLogErrors Then
                            LogWarning("Received indication of a scene being activated on a Cooper controller, but could not get the indicator status. Command will be re-queued. (" &
                                       DeviceName(dvParent) & ")", Nothing, "")
                        End If

                        LogDebugSNL("Received indication of a scene being activated on a Cooper controller, but could not get the indicator status. (" &
                                   DeviceName(dvParent) & ")", Nothing, "")


                        Dim zd_set As clsZWaveDevice = Nothing
                        Dim zda_Child_Devices As clsZWaveDevice() = Nothing

                        Try
                            zda_Child_Devices = Find_Associated_Devices_Device(dvParent.Node_ID, dvParent)

                        Catch ex As Exception
                            zda_Child_Devices = Nothing

                        End Try

                        If zda_Child_Devices IsNot Nothing Then
                            If zda_Child_Devices.Length > 0 Then
                                Try
                                    Dim zci_dta As New clsZWCI_Data
                                    zci_dta.dvParent = dvParent

                                    zci_dta.Kids = zda_Child_Devices

                                    dvParent.API(Nothing).Cooper_Indicator_Enqueue(zci_dta)

                                Catch ex As Exception

                                End Try

                            End If
                        End If

                    Else
                        ' Button n maps to bit n-1, so button 3 gives 2^2 = 4. A mask of &H05 has
                        ' that bit set and the value is left alone, while &H01 clears it to "Scene
                        ' Off". Button 0 gives CInt(0.5) = 0, so the test is always true.
                        Dim iFlag As Integer = CInt(2 ^ (dvChild.ZWData.Scene_Button - 1))

                        If (iButtonMask And iFlag) = 0 Then
                            UpdateValueMarkChange(dvChild, 0, "Scene Off", "", "", False)
                            ResetPoll(dvChild)

                        End If

                    End If
                Else
                    UpdateValueMarkChange(dvChild, 0, "Scene Off", "", "", False)
                    ResetPoll(dvChild)

                End If

            Else
                UpdateValueMarkChange(dvChild, 0, "Scene Off", "", "", False)
                ResetPoll(dvChild)

            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(D) " & SLD.ccType.ToString, Nothing, "")

        Catch ex2 As System.Threading.ThreadAbortException

            ' This is part of the stop process. Do nothing and the exception will rethrow automatically at the end of the catch.

        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SCENE ACTIVATION/CONTROLLER) Exception: " & ex.Message

            LogError(msg, Nothing, "")
            LogDebugSNL(msg, Nothing, "")

        End Try

    End Sub

    ''' <summary>
    '''     Used to set some Element Of the device's state.
    ''' </summary>
    ''' <param name="SLD">Data regarding level Or class to be set</param>
    Private Sub Set_New_Level_Real_CC_SCREEN_MD(ByRef SLD As SetLevelData,
                                                ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice)

        Dim bInvalidValue As Boolean = False

        Dim sScanMode As String

        Dim i, j, iLine, iPosn, MsgReps As Integer

        Try
            sScanMode = ""

            ' The no-status-trigger flag is set on the HomeSeer device for every frame, before any
            ' validation.
            If dvChild.HSDV IsNot Nothing Then _
                    dvChild.HSDV.MISC_Set(hs, Enums.dvMISC.NO_STATUS_TRIGGER)

            bInvalidValue = False

            If SLD.Frame Is Nothing Then
                bInvalidValue = True

            Else
                ' Frames shorter than 7 bytes are invalid.
                If SLD.Frame.Length < 7 Then bInvalidValue = True

            End If

            If Not bInvalidValue Then
                ' Bits 3 to 5 of byte 2 give the line value. For example, &H38 gives (56 >> 3) And
                ' 7 = 7, and &H10 gives 2.
                iLine = CByte((SLD.Frame(2) >> 3) And &H7)

                ' A value of 7 is stored and the method returns at once, without ResetPoll, a
                ' device string or the invalid-value handling.
                If iLine = 7 Then
                    If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(E-1) " & SLD.ccType.ToString, Nothing, "")
                    UpdateValueMarkChange(dvChild, 7, "", "", "", False)

                    Exit Sub

                ElseIf iLine <= 2 Then
                    iPosn = 3
                    ' The VB upper bound 16 gives 17 slots, 0 to 16. Record indexes only reach 15.
                    Dim xml_values(16) As String
                    MsgReps = 0

                    Do
                        ' Each record is: low nibble of the first byte as line index (0 to 15), a
                        ' count of leading spaces, a character count, then that many characters,
                        ' each byte taken as a character code. Only the characters are
                        ' HTML-encoded; the padding is emitted as &nbsp;.
                        Dim iLineIndex As Integer = SLD.Frame(iPosn) And 15
                        Dim sLine As New StringBuilder

                        ' This byte counts the leading spaces, and each one becomes a &nbsp;
                        ' entity.
                        If SLD.Frame(iPosn + 1) > 0 Then
                            For i = 1 To SLD.Frame(iPosn + 1)
                                sLine.Append("&nbsp;")
                            Next
                        End If

                        Dim sChars As New StringBuilder

                        For i = 0 To SLD.Frame(iPosn + 2) - 1
                            sChars.Append(Chr(SLD.Frame(iPosn + 3 + i)))
                        Next

                        sLine.Append(System.Net.WebUtility.HtmlEncode(sChars.ToString))

                        xml_values(iLineIndex) = sLine.ToString
                        MsgReps += 1
                        ' The position moves past the three header bytes and the characters, so a
                        ' record at position 3 with 4 characters puts the next one at 10. The loop
                        ' stops once fewer than two bytes remain.
                        iPosn += SLD.Frame(iPosn + 2) + 3
                    Loop While iPosn < SLD.Frame.Length - 1

                    ' Each filled slot adds its text plus <br>, and each empty slot adds a bare
                    ' <br>, until MsgReps filled slots have been written. Records for indexes 0
                    ' and 2 give "A<br><br>C<br>". A duplicate index overwrites its slot but still
                    ' counts, so the walk can run through all 17 slots.
                    Dim sText As New StringBuilder

                    For i = 0 To 16
                        If j >= MsgReps Then Exit For

                        If xml_values(i) <> "" Then
                            sText.Append(xml_values(i) & "<br>")
                            j += 1
                        Else
                            sText.Append("<br>")
                        End If
                    Next

                    sScanMode = sText.ToString

                ElseIf iLine > 2 Then
                    sScanMode = "(Invalid Screen Settings: " & iLine.ToString & ")"
                    iLine = -1
                    bInvalidValue = True

                End If

            End If

            If bInvalidValue = True Then
                hs.SetDeviceString(dvChild.dvRef, "", True)

                If Not DeviceInvalidValue(dvChild.dvRef) Then
                    If OKToLog(dvChild) Then
                        LogDevice(dvChild, "INVALID VALUE", "#000080", "#FF0000")

                    End If

                    SetDeviceInvalidValue(dvChild.dvRef)
                End If

            Else
                ' The value and its status text are the line value 0, 1 or 2. The assembled HTML
                ' goes into the device string.
                UpdateValueMarkChange(dvChild, iLine, iLine.ToString, "", "", False)
                ResetPoll(dvChild)

                hs.SetDeviceString(dvChild.dvRef, sScanMode, True)

            End If

            If gDebugLog Then LogDebugSNL("Set_New_Level FINISHING(E) " & SLD.ccType.ToString, Nothing, "")

        Catch ex2 As System.Threading.ThreadAbortException

            ' This is part of the stop process. Do nothing and the exception will rethrow automatically at the end of the catch.

        Catch ex As Exception
            Dim msg As String = "Set_New_Level (SCREEN MD) Exception: " & ex.Message

            LogError(msg, Nothing, "")
            LogDebugSNL(msg, Nothing, "")

        End Try

    End Sub

#End Region

End Class
End Namespace
