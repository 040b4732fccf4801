' Answers client requests about HomeSeer devices, cameras and events, and drives device controls
' on request. Each handler takes a Command_Data, builds a delimited payload in sRet and sends
' "id|payload" followed by vbStx through Command_Args.sender. Fields are closed by Chr(3);
' controls or events are separated by Chr(6); device records end with Chr(7) and camera records
' with Chr(4). Both control-list builders add a "Toggle On/Off" entry with value 9000 when a
' device has two or more on/off controls. SetDeviceValue treats 9000 as a request to flip between
' those controls, and HasToggleControls applies the same counting rule.
Imports System.Text
Imports Scheduler.Classes
Imports HomeSeerAPI

Partial Friend Class HSTServer


    ''' <summary>
    ''' Builds one record per device holding the device reference and then each CAPI control's
    ''' label, a fixed "2", its value, an empty field and its ControlUse number. Devices whose
    ''' control lookup throws or returns Nothing are left out of the reply entirely.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceControlAllNew(ByVal Command_Args As Command_Data)

        Dim sb As New StringBuilder
        Dim sbAllDevData As New StringBuilder
        Dim hs_devenum As clsDeviceEnumeration
        ' The enumerator is cached in gDE and reused by later calls; the loop below always walks
        ' gDE.LocalCopy, so gDE must be set before the loop starts.
        If gDE IsNot Nothing Then
            hs_devenum = gDE
        Else
            hs_devenum = hs.GetDeviceEnumerator
            gDE = hs_devenum
        End If
        If hs_devenum Is Nothing Then
            hs.WriteLog("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
            Exit Sub
        End If

        Command_Args.sRet = ""
        Dim dv As DeviceClass
        Dim dvRef As Integer

        Dim ctrls() As CAPI.CAPIControl
        Dim ctrl As CAPI.CAPIControl
        ' Nothing entries in the local copy are skipped, so dvRef is read only from real devices.
        For Each dvItem As DeviceClass In gDE.LocalCopy
            dv = dvItem
            If dv IsNot Nothing Then
                dvRef = dv.Ref(Nothing)
            Else
                Continue For
            End If
            ' A failing control lookup is treated the same as a device with no controls, so one
            ' bad device does not stop the whole list.
            Try
                ctrls = hs.CAPIGetControl(dvRef)
            Catch ex As Exception
                ctrls = Nothing
            End Try
            ' Counts controls that look like On or Off, either by label (case-insensitive) or by
            ' ControlUse. A control with a Nothing label is never counted, matching
            ' HasToggleControls.
            Dim iToggleCount As Integer = 0
            If ctrls Is Nothing = False Then
                Try
                    ' sb holds only the current device; it is cleared here so a record left
                    ' half-built by an exception is never sent.
                    sb.Length = 0
                    sb.Append(dvRef.ToString)
                    For Each ctrl In ctrls
                        If ctrl IsNot Nothing Then
                            ' Every control starts with Chr(6). For device 12 with an "On" control
                            ' of value 100, the record so far is "12", Chr(6), "On", Chr(3), "2",
                            ' Chr(3), "100", Chr(3), Chr(3), then the ControlUse number and
                            ' Chr(3).
                            sb.Append(Chr(6))
                            If ctrl.Label IsNot Nothing Then
                                sb.Append(ctrl.Label & Chr(3))
                                If ctrl.Label.ToLower = "off" Or ctrl.Label.ToLower = "on" Or ctrl.ControlUse = ePairControlUse._On Or ctrl.ControlUse = ePairControlUse._Off Then
                                    iToggleCount = iToggleCount + 1
                                End If
                            Else
                                ' A single space stands in for a missing label so the field
                                ' positions after it stay the same.
                                sb.Append(" " & Chr(3))
                            End If
                            sb.Append("2" & Chr(3))
                            sb.Append(ctrl.ControlValue.ToString & Chr(3))
                            sb.Append(Chr(3))
                            sb.Append(CInt(ctrl.ControlUse).ToString)
                            sb.Append(Chr(3))
                        End If
                    Next
                    ' Two matching controls, such as On and Off, give a count of 2 and add the
                    ' extra entry. Its fields are the label, "2" and 9000, followed by an empty
                    ' field and no ControlUse field.
                    If iToggleCount >= 2 Then
                        sb.Append(Chr(6))
                        sb.Append("Toggle On/Off" & Chr(3))
                        sb.Append("2" & Chr(3))
                        sb.Append("9000" & Chr(3))
                        sb.Append(Chr(3))
                    End If
                    ' Every device record, including the last one, is closed by Chr(7).
                    sbAllDevData.Append(sb.ToString)
                    sbAllDevData.Append(Chr(7))
                    sb.Length = 0
                Catch ex As Exception
                    Command_Args.sRet = "ERROR IN CCobj LOOP"
                    hs.WriteLog("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message)
                End Try
            End If

        Next
        Command_Args.sRet = sbAllDevData.ToString
        ' An empty device list still produces a reply of "id|" followed by vbStx.
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
    End Sub

    ''' <summary>
    ''' Builds the same per-device records as DeviceCommand_GetDeviceControlAllNew, with range data
    ''' added. Each control carries seven fields: label, a range flag (1 for none, 2 when a range
    ''' exists), value, ControlType number, ControlUse number, RangeStart and RangeEnd. Clients
    ''' reporting IsVer3_1 get their controls from CAPIGetControlEx with True as the second
    ''' argument.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceControlAll(ByVal Command_Args As Command_Data)

        Dim sAllDevData As String = ""
        Dim sb As New StringBuilder
        Dim hs_devenum As clsDeviceEnumeration
        If gDE IsNot Nothing Then
            hs_devenum = gDE
        Else
            hs_devenum = hs.GetDeviceEnumerator
            gDE = hs_devenum
        End If
        If hs_devenum Is Nothing Then
            hs.WriteLog("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
            Exit Sub
        End If

        Command_Args.sRet = ""
        Dim dv As DeviceClass
        Dim dvRef As Integer

        Dim ctrls() As CAPI.CAPIControl
        Dim ctrl As CAPI.CAPIControl
        For Each dvItem As DeviceClass In gDE.LocalCopy
            dv = dvItem
            If dv IsNot Nothing Then
                dvRef = dv.Ref(Nothing)
            Else
                Continue For
            End If
            Try
                If Command_Args.sender.IsVer3_1 Then
                    ctrls = hs.CAPIGetControlEx(dvRef, True)
                Else
                    ctrls = hs.CAPIGetControl(dvRef)
                End If
            Catch ex As Exception
                ctrls = Nothing
            End Try
            Dim iToggleCount As Integer = 0
            If ctrls Is Nothing = False Then
                Try
                    sAllDevData = dvRef.ToString
                    For Each ctrl In ctrls
                        If ctrl IsNot Nothing Then
                            ' sAllDevData already starts with the device reference, so this test
                            ' is always true and every control gets a leading Chr(6).
                            If sAllDevData <> "" Then sAllDevData = sAllDevData & Chr(6)
                            If ctrl.Label IsNot Nothing Then
                                sAllDevData = sAllDevData & ctrl.Label & Chr(3)
                                If ctrl.Label.ToLower = "off" Or ctrl.Label.ToLower = "on" Or ctrl.ControlUse = ePairControlUse._On Or ctrl.ControlUse = ePairControlUse._Off Then
                                    iToggleCount = iToggleCount + 1
                                End If
                            Else
                                sAllDevData = sAllDevData & " " & Chr(3)
                            End If


                            '*** include a range, if appropriate
                            If ctrl.Range Is Nothing Then
                                '*** No Range
                                sAllDevData = sAllDevData & Convert.ToInt32(1).ToString & Chr(3)
                            Else
                                '*** We have a range
                                sAllDevData = sAllDevData & Convert.ToInt32(2).ToString & Chr(3)
                            End If


                            '*** Send data about each control
                            sAllDevData = sAllDevData & ctrl.ControlValue.ToString & Chr(3)
                            ' Enum values are sent as their integer form, so the client must map
                            ' them back using the same enum numbering.
                            sAllDevData = sAllDevData & Convert.ToInt32(ctrl.ControlType).ToString & Chr(3)
                            sAllDevData = sAllDevData & Convert.ToInt32(ctrl.ControlUse).ToString & Chr(3)


                            '*** Send data about the Control Range, if appropriate
                            If ctrl.Range IsNot Nothing Then
                                '*** get the range information
                                Dim crt As CAPI.CAPIControl.clsValueRange = ctrl.Range
                                ' A control with a range from 0 to 100 adds "0", Chr(3), "100",
                                ' Chr(3) after the ControlUse field.
                                sAllDevData = sAllDevData & crt.RangeStart.ToString & Chr(3)
                                sAllDevData = sAllDevData & crt.RangeEnd.ToString & Chr(3)
                            Else
                                '*** we have no range info to send
                                sAllDevData = sAllDevData & "0" & Chr(3)
                                sAllDevData = sAllDevData & "0" & Chr(3)
                            End If
                        End If
                    Next
                    ' The toggle entry uses flag 1 and value 9000, then fixed type and use
                    ' numbers. It has five fields and no range pair.
                    If iToggleCount >= 2 Then
                        sAllDevData = sAllDevData & Chr(6)
                        sAllDevData = sAllDevData & "Toggle On/Off" & Chr(3)
                        sAllDevData = sAllDevData & Convert.ToInt32(1).ToString & Chr(3)
                        sAllDevData = sAllDevData & "9000" & Chr(3)
                        sAllDevData = sAllDevData & Convert.ToInt32(5).ToString & Chr(3)
                        sAllDevData = sAllDevData & Convert.ToInt32(0).ToString & Chr(3)
                    End If
                    ' sb collects finished device records, while sAllDevData holds the one being
                    ' built. Clearing it keeps one device's data from leaking into the next.
                    sb.Append(sAllDevData)
                    sb.Append(Chr(7))
                    sAllDevData = ""
                Catch ex As Exception
                    Command_Args.sRet = "ERROR IN CCobj LOOP"
                    hs.WriteLog("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message)
                End Try
            End If

        Next
        Command_Args.sRet = sb.ToString
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

    End Sub


    ''' <summary>
    ''' Replies with twelve Chr(3)-separated fields for a single device: a leading "1", name,
    ''' location, location2, ref, fixed "A" and "1", Can_Dim, "0", current value, type string and
    ''' interface. The last field has no trailing Chr(3).
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceInfo(ByVal Command_Args As Command_Data)
        Try
            Command_Args.dv = Nothing
            Try
                ' Val reads only the leading number, so "15abc" gives 15 and text with no leading
                ' digits gives 0. If the lookup throws, dv stays Nothing and the reply payload is
                ' empty.
                Command_Args.dv = hs.GetDeviceByRef(CInt(Val(Command_Args.parms.Trim)))
            Catch ex As Exception
                Command_Args.dv = Nothing
            End Try
            Command_Args.sRet = ""

            If Not Command_Args.dv Is Nothing Then
                Command_Args.sRet = Command_Args.sRet & "1" & Chr(3) '0
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Name(Nothing) & Chr(3) '1
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Location(Nothing) & Chr(3) '2
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Location2(Nothing) & Chr(3) '3
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Ref(Nothing).ToString & Chr(3) '4
                Command_Args.sRet = Command_Args.sRet & "A" & Chr(3) '5
                Command_Args.sRet = Command_Args.sRet & "1" & Chr(3) '6 
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3) '7
                Command_Args.sRet = Command_Args.sRet & "0" & Chr(3) '8
                Dim fVal As Double
                Try
                    ' If reading the value fails, 0 is sent so the field count stays fixed.
                    fVal = hs.DeviceValueEx(Command_Args.dv.Ref(Nothing))
                Catch ex As Exception
                    fVal = 0
                End Try
                Command_Args.sRet = Command_Args.sRet & fVal.ToString & Chr(3) '9
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Device_Type_String(Nothing) & Chr(3) '10
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Interface(Nothing) '11
            End If
            ' An unknown device still gets a reply of "id|" followed by vbStx, so the client is
            ' not left waiting.
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Exception in GetDeviceInfo: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Lists the Foscam cameras first and then the manual cameras. Each camera gives its name, its
    ''' URL and eight pan URLs in this order: right start/stop, left start/stop, up start/stop, down
    ''' start/stop. Each camera record ends with Chr(4) instead of Chr(3).
    ''' </summary>
    Protected Sub OtherCommand_CamerasGetList(ByVal Command_Args As Command_Data)
        Try
            ' The lock on the Foscam list's SyncRoot is held while both lists are walked,
            ' including the manual camera list.
            SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
                If FoscamAccess.CamList.Count > 0 Then
                    Dim de As DictionaryEntry, d As FoscamFinder.CamDesc
                    For Each de In FoscamAccess.CamList
                        d = CType(de.Value, FoscamFinder.CamDesc)

                        Command_Args.sRet = Command_Args.sRet & d.CamName & Chr(3)
                        ' URLs are looked up by camera name, so each name must be unique within
                        ' its list.
                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURL(d.CamName) & Chr(3)

                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START) & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP) & Chr(3)

                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_LEFT_START) & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP) & Chr(3)

                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_UP_START) & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_UP_STOP) & Chr(3)

                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_DOWN_START) & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & HST_Server.FoscamAccess.GetURLPan(d.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP) & Chr(4)

                    Next

                End If
                ' Manual cameras reuse the Foscam PanCommand values, so both kinds of camera share
                ' one set of pan codes on the client.
                For Each de As DictionaryEntry In ManualCameraAccess.CamList
                    Dim d2 As ManualCamera.CamDescManual = CType(de.Value, ManualCamera.CamDescManual)

                    Command_Args.sRet = Command_Args.sRet & d2.CamName & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURL(d2.CamName) & Chr(3)

                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP) & Chr(3)

                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_LEFT_START) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP) & Chr(3)

                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_UP_START) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_UP_STOP) & Chr(3)

                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_DOWN_START) & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & HST_Server.ManualCameraAccess.GetURLPan(d2.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP) & Chr(4)
                Next
            End SyncLock
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        Catch ex As Exception
            WriteDebug("Error getting camera info: " & ex.Message)
            ' On an exception the cameras gathered before the failure are still sent, which gives
            ' a partial list rather than no reply.
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        End Try
    End Sub

    ''' <summary>
    ''' Replies with the current value of the device whose reference is in parms, as returned by
    ''' DeviceValueEx.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceValue(ByVal Command_Args As Command_Data)
        Try
            Dim iDevRef As Integer

            Try
                ' Convert.ToInt32 is stricter than Val: text such as "12.5" or "abc" throws
                ' instead of being read as a leading number.
                iDevRef = Convert.ToInt32(Command_Args.parms.Trim)
            Catch ex As Exception
                hs.WriteLog("HSTouch Server", "Error in GetDeviceValue (Bad parameter):" & ex.Message)
            End Try

            Command_Args.sRet = ""
            Command_Args.sRet = hs.DeviceValueEx(iDevRef).ToString
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Exception in GetDeviceValue: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Expects parms of the form "device|value", for example "42|50". It sets a ranged control to
    ''' the given value, flips between on and off for 9000, or else fires the control whose value
    ''' matches exactly.
    ''' </summary>
    Protected Sub DeviceCommand_SetDeviceValue(ByVal Command_Args As Command_Data)

        Dim iDevice As Integer
        Dim iCommand As Double

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray Is Nothing Then
            hs.WriteLog("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & vbStx)
            Exit Sub
        Else
            ' UBound below 1 means there are fewer than two pipe-separated parts, for example "42"
            ' with no value.
            If UBound(Command_Args.dataArray) < 1 Then
                hs.WriteLog("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & vbStx)
                Exit Sub
            End If
        End If

        Try
            ' Val turns text with no leading number into 0, so a bad device part selects reference
            ' 0.
            iDevice = CInt(Val(Command_Args.dataArray(0).Trim))
        Catch ex As Exception
        End Try
        Try
            iCommand = Val(Command_Args.dataArray(1).Trim)
        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "SetDeviceValue was given an invalid device value parameter.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was given an invalid device value parameter." & vbStx)
            Exit Sub
        End Try

        Dim ctrls() As CAPI.CAPIControl = hs.CAPIGetControl(iDevice)

        If ctrls Is Nothing = False Then
            Dim cControlled As Boolean = False
            For Each ctrl As CAPI.CAPIControl In ctrls
                If ctrl Is Nothing = False Then
                    ' The first control with a range takes the requested value directly. For
                    ' example, "42|50" on a dimmer sets its ranged control to 50. When the value
                    ' is 9000 and the device has toggle controls, ranged controls are passed over
                    ' so the toggle logic below runs.
                    If ctrl.Range Is Nothing = False AndAlso Not (iCommand = 9000 AndAlso HasToggleControls(ctrls)) Then
                        ctrl.ControlValue = iCommand

                        If hs.CAPIControlHandler(ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                            hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & iDevice.ToString)
                        End If
                        ' Only one ranged control is driven. cControlled then skips every fallback
                        ' path below.
                        cControlled = True
                        Exit For
                    End If
                End If
            Next

            If cControlled = False Then

                ' 9000 is the value of the "Toggle On/Off" entry that the control lists add. A
                ' device with a ranged control reaches this branch only when it also has the
                ' On/Off controls that make the lists advertise that entry.
                If iCommand = 9000 Then
                    ' The current device value picks which control is considered active. With
                    ' On=100 and Off=0 and a current value of 100, the On control matches, so the
                    ' Off control is fired.
                    Dim iDevVal As Double = hs.DeviceValue(iDevice)
                    For Each ctrl As CAPI.CAPIControl In ctrls
                        If ctrl Is Nothing = False Then
                            If ctrl.ControlValue = iDevVal Then
                                ' A device at a dim level counts as on, so toggling it fires its
                                ' Off control.
                                If ctrl.ControlUse = ePairControlUse._On Or ctrl.ControlUse = ePairControlUse._Dim Then
                                    For Each temp_ctrl As CAPI.CAPIControl In ctrls
                                        If temp_ctrl IsNot Nothing AndAlso temp_ctrl.ControlUse = ePairControlUse._Off Then
                                            If hs.CAPIControlHandler(temp_ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                                                hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & iDevice.ToString)
                                            End If
                                            cControlled = True
                                            Exit For
                                        End If
                                    Next
                                ElseIf ctrl.ControlUse = ePairControlUse._Off Then
                                    For Each temp_ctrl As CAPI.CAPIControl In ctrls
                                        If temp_ctrl IsNot Nothing AndAlso temp_ctrl.ControlUse = ePairControlUse._On Then
                                            If hs.CAPIControlHandler(temp_ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                                                hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & iDevice.ToString)
                                            End If
                                            cControlled = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Label matching runs only if no ControlUse pair was found and the
                                ' active control has a label.
                                If cControlled = True OrElse ctrl.Label Is Nothing Then Exit For

                                ' Checking labels covers devices whose on/off controls are named
                                ' "on" and "off" but lack the matching ControlUse values.
                                If ctrl.Label.ToLower = "on" Then
                                    For Each temp_ctrl As CAPI.CAPIControl In ctrls
                                        If temp_ctrl IsNot Nothing AndAlso temp_ctrl.Label IsNot Nothing AndAlso temp_ctrl.Label.ToLower = "off" Then
                                            If hs.CAPIControlHandler(temp_ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                                                hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & iDevice.ToString)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                ElseIf ctrl.Label.ToLower = "off" Then
                                    For Each temp_ctrl As CAPI.CAPIControl In ctrls
                                        If temp_ctrl IsNot Nothing AndAlso temp_ctrl.Label IsNot Nothing AndAlso temp_ctrl.Label.ToLower = "on" Then
                                            If hs.CAPIControlHandler(temp_ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                                                hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & iDevice.ToString)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Only the first control whose value equals the current device
                                ' value is checked. If no control matches that value, the toggle
                                ' does nothing.
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' Without a ranged control or a toggle request, the value must equal some
                    ' control's ControlValue exactly. If none does, nothing is sent to the device.
                    For Each ctrl As CAPI.CAPIControl In ctrls
                        If ctrl Is Nothing = False Then
                            If ctrl.ControlValue = iCommand Then
                                If hs.CAPIControlHandler(ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                                    hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & iDevice.ToString)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' Success is replied whenever the parameters parsed. Handler failures and the case where
        ' no control matched are only logged.
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Applies the same count as the control-list builders: a control counts when its label is not
    ''' Nothing and it is labeled on or off (case-insensitive) or has On or Off ControlUse. Two or
    ''' more give True, for example one On and one Off control.
    ''' </summary>
    Private Function HasToggleControls(ByVal ctrls() As CAPI.CAPIControl) As Boolean
        Dim iToggleCount As Integer = 0
        For Each c As CAPI.CAPIControl In ctrls
            If c IsNot Nothing AndAlso c.Label IsNot Nothing Then
                If c.Label.ToLower = "off" Or c.Label.ToLower = "on" Or c.ControlUse = ePairControlUse._On Or c.ControlUse = ePairControlUse._Off Then
                    iToggleCount = iToggleCount + 1
                End If
            End If
        Next
        Return iToggleCount >= 2
    End Function

    ''' <summary>
    ''' Sends every HomeSeer event as a Chr(6)-separated list. Each event has seven fields: a fixed
    ''' "1", event name, group name, event ref, two fixed "0" fields and the last-triggered time.
    ''' </summary>
    Protected Sub EventCommand_GetAllEvents(ByVal Command_Args As Command_Data)
        WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)

        Try
            Dim events() As HomeSeerAPI.strEventData = hs.Event_Info_All
            Dim evi As Integer

            ' If Event_Info_All returns Nothing, reading Length throws and the outer handler sends
            ' an empty payload.
            For evi = 0 To events.Length - 1
                Dim ev As HomeSeerAPI.strEventData = events(evi)

                Try
                    ' A separator is added only once sRet already holds text, so the first event
                    ' has no leading Chr(6).
                    If Command_Args.sRet.Trim <> "" Then
                        Command_Args.sRet = Command_Args.sRet & Chr(6)
                    End If
                    Command_Args.sRet = Command_Args.sRet & "1" & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & ev.Event_Name & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & ev.GroupName & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & ev.Event_Ref.ToString & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & "0" & Chr(3)
                    Command_Args.sRet = Command_Args.sRet & "0" & Chr(3)
                    ' The last field has no trailing Chr(3), because events are split by Chr(6)
                    ' alone.
                    Command_Args.sRet = Command_Args.sRet & ev.Last_Triggered.ToString


                Catch ex As Exception
                End Try

            Next
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        Catch ex As Exception
            ' The client still gets a reply with an empty payload, so it does not wait for an
            ' answer that never comes.
            Command_Args.sender.SendData(Command_Args.id & "|" & vbStx)
            WriteDebug("Exception in GetAllEvents: " & ex.Message)
            hs.WriteLog("HSTouch Server", "Error getting events, do you have more than one event configured in HomeSeer?")
        End Try
    End Sub



End Class
