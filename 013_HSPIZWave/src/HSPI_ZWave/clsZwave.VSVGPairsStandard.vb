' Builds the value-to-status, control-button and graphic pairs for Z-Wave devices and stores them
' on each device through two add-or-update helpers. The standard builder covers on/off and
' dimmable switches. The dispatcher picks one builder per device, first by model checks and node
' type and then by command class. Each pair goes to Default_VS_Pairs_AddUpdateUtil or
' Default_VG_Pairs_AddUpdateUtil, which check what is already stored at the same value and replace
' or split it rather than adding beside it. Devices that are neither parent nor child are skipped
' by both entry points.
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Private Sub"

    ''' <summary>
    ''' Sets the Value-Status CONTROL pairs for the device. Except for those dimmable switch applaince adds 
    ''' the CONTROL-Display type pair.
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="Dimmable"></param>
    ''' <remarks></remarks>
    Friend Sub Devices_92_VSVG_Pairs_STANDARD(ByRef zd As clsZWaveDevice, ByVal Dimmable As Boolean)
        'PGM: HSPI_ZWave.clsZwave.Devices_92_VSVG_Pairs_STANDARD, Args: ZW_Device, Dimmable|#True#
        If zd Is Nothing Then Exit Sub
        ' Only a device flagged as parent or child goes on; a device that is neither returns with
        ' nothing written.
        If zd.PARENT = True Or zd.CHILD = True Then
        Else
            Exit Sub
        End If
        Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = Nothing
        Dim vgp As HomeSeerAPI.VSVGPairs.VGPair = Nothing
        ' On a dimmable device, value 255 is split into two pairs: a control-only "On Last Level"
        ' button and a status-only "On" text. Pressing the button sends 255, and a report of 255
        ' still reads "On". Value 99 is the full-on button and status.
        If Dimmable Then
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._On_Alternate
            vsp.Value = 255
            vsp.Status = "On Last Level"
            vsp.Render = Enums.CAPIControlType.Button
            vsp.Render_Location.Row = 1
            vsp.Render_Location.Column = 3
            ' Each pair goes through the helper, so rerunning this on a device that already has
            ' pairs replaces them instead of duplicating them. Example: if a Both pair is stored
            ' at 255, this Control pair makes the helper turn that stored pair into Status-only
            ' and then add this one.
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' Added after the control-only 255 pair so that the status role at 255 ends up as this
            ' plain "On" text.
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.Value = 255
            vsp.Status = "On"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' 99 is the full-on value for a dimmable device. It is placed in column 2, between Off
            ' (column 1) and On Last Level (column 3).
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Both)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._On
            vsp.Value = 99
            vsp.Status = "On"
            vsp.Render = Enums.CAPIControlType.Button
            vsp.Render_Location.Row = 1
            vsp.Render_Location.Column = 2
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
        Else
            ' Dimmable = False
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Both)
            ' A non-dimmable device has no last-level idea, so one Both pair at 255 acts as the On
            ' button and the status text, in column 2 beside Off.
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._On
            vsp.Value = 255
            vsp.Status = "On"
            vsp.Render = Enums.CAPIControlType.Button
            vsp.Render_Location.Row = 1
            vsp.Render_Location.Column = 2
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
        End If

        ' Off at 0 is shared by both kinds of device and is always the leftmost button in row 1.
        vsp = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Both)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.ControlUse = ePairControlUse._Off
        vsp.Value = 0
        vsp.Status = "Off"
        vsp.Render = Enums.CAPIControlType.Button
        vsp.Render_Location.Row = 1
        vsp.Render_Location.Column = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

        If Dimmable Then
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Both)
            ' The range 1 to 98 fills every level between Off (0) and full on (99). For example, a
            ' value of 37 is shown as "Dim 37%". The slider sits on row 2 and spans the three
            ' button columns above it.
            vsp.PairType = VSVGPairs.VSVGPairType.Range
            vsp.ControlUse = ePairControlUse._Dim
            vsp.RangeStart = 1
            vsp.RangeEnd = 98
            vsp.RangeStatusPrefix = "Dim "
            vsp.RangeStatusSuffix = "%"
            vsp.Render = Enums.CAPIControlType.ValuesRangeSlider
            vsp.Render_Location.Row = 2
            vsp.Render_Location.Column = 1
            vsp.Render_Location.ColumnSpan = 3
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
        End If

        If Dimmable Then
            ' The 99 graphic is added only for dimmable devices, because only they have a pair at
            ' 99.
            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
            vgp.Set_Value = 99
            vgp.Graphic = "/images/HomeSeer/status/on.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)
        End If

        ' Both kinds of device get a single-value on graphic at 255 and an off graphic at 0.
        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 255
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 0
        vgp.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        If Dimmable Then
            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            ' The dim bands run in steps of ten, and each ends at .99999999 so that a fractional
            ' level still lands in a band. For example, 5.5 gives dim-00, 6 gives dim-10 and 45.9
            ' gives dim-40. Together the bands cover 1 up to just below 99.
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 1
            vgp.RangeEnd = 5.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-00.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 6
            vgp.RangeEnd = 15.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-10.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 16
            vgp.RangeEnd = 25.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-20.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 26
            vgp.RangeEnd = 35.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-30.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 36
            vgp.RangeEnd = 45.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-40.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 46
            vgp.RangeEnd = 55.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-50.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 56
            vgp.RangeEnd = 65.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-60.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 66
            vgp.RangeEnd = 75.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-70.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 76
            vgp.RangeEnd = 85.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-80.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            vgp.RangeStart = 86
            vgp.RangeEnd = 95.99999999
            vgp.Graphic = "/images/HomeSeer/status/dim-90.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            ' The top band, 96 to just under 99, uses the on graphic instead of a dim image. Exact
            ' 99 and 255 are matched by the single-value pairs above.
            vgp.RangeStart = 96
            vgp.RangeEnd = 98.99999999
            vgp.Graphic = "/images/HomeSeer/status/on.gif"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)
        End If
    End Sub

    ''' <summary>
    ''' Chooses which pair builder runs for a device. The ElseIf chain is checked in order and the
    ''' first match wins, so model checks and node type override the command-class Select below. A
    ''' device that matches nothing adds no pairs.
    ''' </summary>
    Friend Sub Devices_92_VSVG_Pairs(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If zd.PARENT = True Or zd.CHILD = True Then
        Else
            Exit Sub
        End If


        ' The minimote check comes first and has no command-class condition, so every parent or
        ' child of that model goes to its own builder.
        If IsAeonMinimote(zd) = True Then
            Devices_92_VSVG_Pairs_AEON_MINIMOTE(zd)
        ElseIf IsAeonPanicButton(zd) = True And zd.ZWData.CommandClass <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY Then
            ' i am not sure the second version of the panic buttons need to be processed
            ' some have those same command classes
            Devices_92_VSVG_Pairs_AEON_PANIC_BUTTON(zd)
        ElseIf IsAeonKeyFob(zd) = True And zd.ZWData.CommandClass <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY Then
            Devices_92_VSVG_Pairs_AEON_KEYFOB(zd)
        ElseIf zd.CHILD = True And IsSceneControllerButton(zd) = True Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCENE(zd)
        ElseIf zd.ZWRoot.Node_Type = GenericDevices.Types.Switch_Remote Then
            Devices_92_VSVG_Pairs_ZWAVE_SWITCH_REMOTE(zd)
        Else

            ' The Select is reached only when none of the checks above matched. It routes on the
            ' device's single command class.
            Select Case zd.ZWData.CommandClass
                ' put any special devices here
                ' at the end
                ' put any devices here that do not report as they should
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SOUND_SWITCH
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SOUND_SWITCH(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCENE_ACTIVATION(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_IRRIGATION
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_IRRIGATION(zd)

                    ' put any sensors here
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER_PULSE
                    ' This builder takes two extra arguments, and here it gets an empty string and
                    ' 0.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER_PULSE(zd, "", 0)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_APPLICATION_STATUS
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_APPLICATION_STATUS(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BARRIER_OPERATOR(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CENTRAL_SCENE
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_CENTRAL_SCENE(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC_WINDOW_COVERING
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BASIC_WINDOW_COVERING(zd)

                    ' put any PUD here
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_NOTIFICATION(zd)

                    ' put any controls here
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BATTERY(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_DOOR_LOCK(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK_LOGGING
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_DOOR_LOCK_LOGGING(zd)

                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_LOCK
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_LOCK(zd)

                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCREEN_MD
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCREEN_MD(zd)

                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_ALARM
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_ALARM(zd)

                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_BINARY
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_BINARY(zd)

                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL(zd)

                    ' Switch class
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_BINARY
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_BINARY(zd)
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL(zd)

                ' All six thermostat command classes share one builder.
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, _
                        Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, _
                        Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK

                    Devices_92_VSVG_Pairs_ZWAVE_THERM_CLASS(zd)

                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_COLOR_CONTROL
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_COLOR_CONTROL(zd)

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Adds a value-status pair to the device, or reconciles it with a pair already stored at the
    ''' same value. Nothing is written when the pair is Nothing, the reference is below 1, or
    ''' hs.DeviceExistsRef reports the device missing.
    ''' </summary>
    Friend Sub Default_VS_Pairs_AddUpdateUtil(ByVal dvRef As Integer, ByRef Pair As VSVGPairs.VSPair)

        If Pair Is Nothing Then Exit Sub
        If dvRef < 1 Then Exit Sub
        If hs.DeviceExistsRef(dvRef) = False Then
            Exit Sub
        End If

        Dim vgp As VSVGPairs.VSPair = Nothing

        ' Any exception from the hs calls is caught and dropped, so the caller gets no sign of
        ' whether the pair was stored.
        Try
            ' The lookup is keyed on the value and on the new pair's role (Control, Status or
            ' Both).
            vgp = hs.DeviceVSP_Get(dvRef, Pair.Value, Pair.ControlStatus)
            If vgp IsNot Nothing Then
                ' A stored Both pair meeting a single-role pair is split rather than replaced. The
                ' stored pair is narrowed to the other role, and the new pair then takes its own
                ' role. If the narrowing fails, the stored pair at that value is cleared first.
                ' Example: stored Both at 255 plus a new Status pair at 255 gives the stored pair
                ' as Control and the new pair as Status.
                If vgp.ControlStatus = ePairStatusControl.Both And Not (Pair.ControlStatus = ePairStatusControl.Both) Then
                    If Pair.ControlStatus = ePairStatusControl.Status Then
                        If hs.DeviceVSP_ChangePair(dvRef, vgp, ePairStatusControl.Control) = False Then
                            hs.DeviceVSP_ClearBoth(dvRef, Pair.Value)
                            hs.DeviceVSP_AddPair(dvRef, Pair)
                        Else
                            hs.DeviceVSP_AddPair(dvRef, Pair)
                        End If
                    Else
                        If hs.DeviceVSP_ChangePair(dvRef, vgp, ePairStatusControl.Status) = False Then
                            hs.DeviceVSP_ClearBoth(dvRef, Pair.Value)
                            hs.DeviceVSP_AddPair(dvRef, Pair)
                        Else
                            hs.DeviceVSP_AddPair(dvRef, Pair)
                        End If
                    End If
                Else
                    ' A stored single-role pair has that role cleared at this value, and the new
                    ' pair is then added in its place.
                    If vgp.ControlStatus = ePairStatusControl.Control Then
                        hs.DeviceVSP_ClearControl(dvRef, Pair.Value)
                        hs.DeviceVSP_AddPair(dvRef, Pair)
                    ElseIf vgp.ControlStatus = ePairStatusControl.Status Then
                        hs.DeviceVSP_ClearStatus(dvRef, Pair.Value)
                        hs.DeviceVSP_AddPair(dvRef, Pair)
                    Else
                        ' When the stored pair and the new pair are both Both, the stored one is
                        ' replaced only if its ControlUse differs. With the same ControlUse, the
                        ' stored pair stays as it is, so changes to its text or render settings
                        ' are not applied here.
                        If Not vgp.ControlUse = Pair.ControlUse Then
                            hs.DeviceVSP_ClearBoth(dvRef, Pair.Value)
                            hs.DeviceVSP_AddPair(dvRef, Pair)
                        End If
                    End If
                End If
            Else
                ' Nothing is stored for this value and role, so the pair is simply added.
                hs.DeviceVSP_AddPair(dvRef, Pair)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Adds a value-graphic pair to the device, replacing any graphic already stored at the same
    ''' value. It uses the same guards and the same silent exception handling as the status helper.
    ''' </summary>
    Friend Sub Default_VG_Pairs_AddUpdateUtil(ByVal dvRef As Integer, ByRef Pair As VSVGPairs.VGPair)

        If Pair Is Nothing Then Exit Sub

        If dvRef < 1 Then Exit Sub
        If hs.DeviceExistsRef(dvRef) = False Then
            Exit Sub
        End If

        Dim vgp As VSVGPairs.VGPair = Nothing

        Try
            ' The lookup uses only Pair.Value. A match is cleared before the add so that the value
            ' keeps one graphic and the new one wins.
            vgp = hs.DeviceVGP_Get(dvRef, Pair.Value)
            If vgp IsNot Nothing Then
                hs.DeviceVGP_Clear(dvRef, Pair.Value)
                hs.DeviceVGP_AddPair(dvRef, Pair)
            Else
                hs.DeviceVGP_AddPair(dvRef, Pair)
            End If
        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
End Namespace
