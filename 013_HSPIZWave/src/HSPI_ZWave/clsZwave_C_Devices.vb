' Builds the HomeSeer value/status pairs (VSPair) and value/graphic pairs (VGPair) for devices
' that have the Z-Wave SWITCH_MULTILEVEL command class. The main routine checks zd, resolves its
' parent, and confirms the class through ZWRoot. It then hands certain device models to dedicated
' builders, or builds a generic layout. The generic layout comes from fixed labels or from the
' supported switch-type bytes in ZWData, depending on SWITCH_MULTILEVEL_V3_and_POPULATED. Every
' pair is handed to Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil with
' zd.dvRef. The same 0/99/255 level scheme and the 1000/2000 level-change codes recur across the
' branches.
Imports System.Data.SQLite
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports Newtonsoft.Json
Imports Scheduler
Imports Zensys.ZWave
Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Picks one of three pair layouts for zd. Named models go to their own builders. Otherwise a
    ''' fixed Off/Dim/On/Last layout is used when the V3 supported data is not populated. When it is
    ''' populated, labels come from Support_Byte(0) and, for start/stop level change, from the
    ''' parent's Support_Byte(1). It returns silently on any missing input rather than raising.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL(ByRef zd As clsZWaveDevice)
        ' Both guards are needed because ZWData is read throughout, for CommandClass_Version and
        ' Support_Byte.
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub

        ' DeviceParent is used only in the secondary-support block, where the level-change labels
        ' are read from the parent's support bytes. A device flagged PARENT is its own parent. A
        ' device that is neither PARENT nor CHILD gets no pairs at all.
        Dim DeviceParent As clsZWaveDevice = Nothing
        If zd.PARENT Then
            DeviceParent = zd
        ElseIf zd.CHILD Then
            DeviceParent = zd.GetParent
        Else
            Exit Sub
        End If
        ' GetParent can yield Nothing for an orphaned child, so the routine stops before any pair
        ' is written.
        If DeviceParent Is Nothing Then Exit Sub
        '*************************************************
        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL) = False Then Exit Sub


        ' Order matters: the first matching model test wins. Valve and siren both route to the
        ' same FortrezZ builder, which repeats the same two tests to choose its layout. The
        ' argument 3 passed for HSFC200 is forwarded unchanged.
        If (IsFortrezZValve_Any(zd)) Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_FortrezZ(zd)
        ElseIf IsFortrezZSiren(zd) Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_FortrezZ(zd)
        ElseIf IsHSFC200(zd) Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_HSFC200(zd, 3)
        ElseIf IsIblinds(zd) Then
            Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_IBLINDS(zd)
        Else
            ' One vsp variable is reused. Each pair is a fresh object, and it is handed off before
            ' the next assignment.
            Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = Nothing
            ' This is the fixed-label path. It covers devices whose V3 support data is absent, in
            ' which case Support_Byte cannot supply labels.
            If SWITCH_MULTILEVEL_V3_and_POPULATED(zd) = False Then
                ' Value 0 is Off, shown as the first button in row 1. Row 1 holds Off, the slider,
                ' On and Last in columns 1 to 4.
                vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                vsp.PairType = VSVGPairType.SingleValue
                vsp.ControlUse = ePairControlUse._Off
                vsp.Value = 0
                vsp.Status = "Off"
                vsp.Render = Enums.CAPIControlType.Button
                vsp.Render_Location.Row = 1
                vsp.Render_Location.Column = 1
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                ' The slider covers 1 to 98 only, so 0, 99 and 255 keep their own buttons. A value
                ' of 50 reads as "Dim 50%".
                vsp.PairType = VSVGPairType.Range
                vsp.ControlUse = ePairControlUse._Dim
                vsp.RangeStart = 1
                vsp.RangeEnd = 98
                vsp.RangeStatusPrefix = "Dim "
                vsp.RangeStatusSuffix = "%"
                vsp.Render = Enums.CAPIControlType.ValuesRangeSlider
                vsp.Render_Location.Row = 1
                vsp.Render_Location.Column = 2
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                'add on last 99
                vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                vsp.PairType = VSVGPairType.SingleValue
                vsp.ControlUse = ePairControlUse._On
                ' 99 is the top multilevel level and is labelled On here, not as 99%.
                vsp.Value = 99
                vsp.Status = "On"
                vsp.Render = Enums.CAPIControlType.Button
                vsp.Render_Location.Row = 1
                vsp.Render_Location.Column = 3
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                'add on last
                vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                vsp.PairType = VSVGPairType.SingleValue
                vsp.ControlUse = ePairControlUse._On_Alternate
                ' 255 asks the device to return to its previous on level. It is labelled Last and
                ' uses the _On_Alternate control role.
                vsp.Value = 255
                vsp.Status = "Last"
                vsp.Render = Enums.CAPIControlType.Button
                vsp.Render_Location.Row = 1
                vsp.Render_Location.Column = 4
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                ' Only versions 3 to 254 get the level-change buttons. For example, version 2 or
                ' version 255 falls to the Else branch and clears STATUS_ONLY. `And` evaluates
                ' both comparisons, and the test does no harm because both only read the version.
                If zd.ZWData.CommandClass_Version > 2 And zd.ZWData.CommandClass_Version < 255 Then


                    ' Exceptions from setting the flag are swallowed, so a failure here does not
                    ' stop the level-change pairs from being added.
                    Try
                        zd.HSDV.MISC_Set(Scheduler.Globals.hs, Enums.dvMISC.STATUS_ONLY)
                    Catch ex As Exception
                    End Try

                    'start dim
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                    ' Each level-change control (1000 start dim, 1001 start brighten, 1255 stop)
                    ' has a status-only partner at the control value plus 1000 (2000, 2001, 2255).
                    ' This keeps commanded values apart from reported ones.
                    vsp.PairType = VSVGPairType.SingleValue
                    ' In row 3, Start Dimming sits in column 1, Stop in column 2 and Start
                    ' Brightening in column 3, even though they are created in a different order.
                    vsp.Render_Location.Row = 3 'row in device detail
                    vsp.Render_Location.Column = 1 'column in device detail
                    vsp.Render_Location.ColumnSpan = 1
                    vsp.Value = 1000
                    vsp.Status = "Start Dimming"
                    vsp.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    'status only
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                    vsp.PairType = VSVGPairType.SingleValue
                    vsp.Value = 2000
                    vsp.Status = "Dimming"
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    'start brt
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                    vsp.PairType = VSVGPairType.SingleValue
                    vsp.Render_Location.Row = 3 'row in device detail
                    vsp.Render_Location.Column = 3 'column in device detail
                    vsp.Render_Location.ColumnSpan = 1
                    vsp.Value = 1001
                    vsp.Status = "Start Brightening"
                    ' This pair shares the _On_Alternate role with the Last pair at 255, so two
                    ' pairs carry that role on this device.
                    vsp.ControlUse = ePairControlUse._On_Alternate
                    vsp.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    'status only
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                    vsp.PairType = VSVGPairType.SingleValue
                    vsp.Value = 2001
                    vsp.Status = "Brightening"
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    'stop
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                    vsp.PairType = VSVGPairType.SingleValue
                    vsp.Render_Location.Row = 3 'row in device detail
                    vsp.Render_Location.Column = 2 'column in device detail
                    vsp.Render_Location.ColumnSpan = 1
                    vsp.Value = 1255
                    vsp.Status = "Stop"
                    vsp.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    'status only
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                    vsp.PairType = VSVGPairType.SingleValue
                    vsp.Value = 2255
                    vsp.Status = "Stopped"
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)


                Else

                    ' The flag is cleared explicitly so that a device whose version drops out of 3
                    ' to 254 on a later rebuild does not keep STATUS_ONLY from an earlier pass.
                    Try
                        zd.HSDV.MISC_Clear(Scheduler.Globals.hs, Enums.dvMISC.STATUS_ONLY)
                    Catch ex As Exception
                    End Try

                End If


                ' This fixed-label path always gets the default dimmer graphics. In the populated
                ' path below, graphics depend on the primary switch type.
                Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_Default_Graphics(zd)

            Else

                ' This is the populated V3 path. Primary support decides whether on/off/dim labels
                ' come from Support_Byte(0) or whether a generic position layout is used.
                If SWITCH_MULTILEVEL_SUPPORTED_Primary_Valid(zd) Then
                    ' The conversion is expected to return two labels. Index 0 names the 0 state
                    ' and index 1 names the 99 state. Any other length, or Nothing, adds no pairs
                    ' from this block, but graphics may still be added below.
                    Dim level() As String = ZWApplication.Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_ToString(zd.ZWData.Support_Byte(0))
                    If level IsNot Nothing Then
                        If level.Length = 2 Then
                            ' The layout is row 1 with the off label in column 1, the on label in
                            ' column 2 and Last in column 3, and row 2 with the slider spanning
                            ' three columns.
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.ControlUse = ePairControlUse._On
                            vsp.Value = 99
                            vsp.Status = level(1)
                            vsp.Render = Enums.CAPIControlType.Button
                            vsp.Render_Location.Row = 1
                            vsp.Render_Location.Column = 2
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.ControlUse = ePairControlUse._Off
                            vsp.Value = 0
                            vsp.Status = level(0)
                            vsp.Render = Enums.CAPIControlType.Button
                            vsp.Render_Location.Row = 1
                            vsp.Render_Location.Column = 1
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                            vsp.PairType = VSVGPairType.Range
                            vsp.ControlUse = ePairControlUse._Dim
                            vsp.RangeStart = 1
                            vsp.RangeEnd = 98
                            ' No prefix is set, unlike the fixed-label slider, so a value of 40
                            ' reads as "40%".
                            vsp.RangeStatusSuffix = "%"

                            vsp.Render = Enums.CAPIControlType.ValuesRangeSlider
                            vsp.Render_Location.Row = 2
                            vsp.Render_Location.Column = 1
                            vsp.Render_Location.ColumnSpan = 3
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)



                            'add on last 
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.ControlUse = ePairControlUse._On_Alternate
                            vsp.Value = 255
                            vsp.Status = "Last"
                            vsp.Render = Enums.CAPIControlType.Button
                            vsp.Render_Location.Row = 1
                            vsp.Render_Location.Column = 3
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'add 100 to 254
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            ' This status-only range labels 100 to 254, which sit between the
                            ' slider's 98 and the Last value 255, as "Unknown " followed by the
                            ' value.
                            vsp.PairType = VSVGPairType.Range
                            vsp.RangeStart = 100
                            vsp.RangeEnd = 254
                            vsp.RangeStatusPrefix = "Unknown "
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                        End If
                    End If
                    'Note on pg 228 and pg 256
                    'polling switch multilevel when at 00% returns 0x01 
                    ' and an endpoint of the device is set to 00%, it will report 0xFF 
                    ' (Restore last on level) instead. To prevent this situation, 
                    ' multichannel devices must not be associated. 
                    ' Single Channel devices should support both "Set/Get Basic" and "Set/Get"
                    'this should be ok because we only poll endpoint 0 so...
                    If zd.ZWData.Support_Byte(0) = 1 Or zd.ZWData.Support_Byte(0) = 2 Then
                        ' add graphics
                        Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_Default_Graphics(zd)
                    End If
                Else
                    ' a Vshade maybe position reported in percent
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                    ' When primary support is not valid, the level is treated as a position from 0
                    ' to 99 in one range control, with no separate on or off buttons. No graphics
                    ' are added in this branch.
                    vsp.PairType = VSVGPairType.Range
                    vsp.RangeStart = 0
                    vsp.RangeEnd = 99
                    vsp.RangeStatusPrefix = "Position "
                    vsp.Render = Enums.CAPIControlType.ValuesRange
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    ' invalid 100 to 254
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                    ' 100 to 254 is status only, so these values can be reported and labelled but
                    ' are never offered as commands.
                    vsp.PairType = VSVGPairType.Range
                    vsp.RangeStart = 100
                    vsp.RangeEnd = 254
                    vsp.RangeStatusPrefix = "Unknown Position "
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                    ' maybe on command verify
                    vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                    ' 255 is kept as both a control and a status so that a 255 report is labelled
                    ' instead of falling outside every range.
                    vsp.PairType = VSVGPairType.SingleValue
                    vsp.Value = 255
                    vsp.Status = "Position 255"
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                End If

                ' This check runs after either primary branch and does not depend on its outcome.
                ' It reads Support_Byte(1) from DeviceParent, not from zd, so a child takes its
                ' level-change labels from its parent.
                If SWITCH_MULTILEVEL_SUPPORTED_Secondary_Valid(zd) Then
                    Dim switch_step As String() = ZWApplication.Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_ToString(DeviceParent.ZWData.Support_Byte(1))
                    Dim switch_in_progress As String() = ZWApplication.Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_In_Progress_ToString(DeviceParent.ZWData.Support_Byte(1))
                    ' Both label arrays must exist and hold two entries. Index 0 labels the
                    ' 1000/2000 pair and index 1 labels the 1001/2001 pair. If either check fails,
                    ' no level-change pairs are added and STATUS_ONLY is left unchanged.
                    If switch_step IsNot Nothing AndAlso switch_in_progress IsNot Nothing Then
                        If switch_step.Length = 2 AndAlso switch_in_progress.Length = 2 Then
                            Try
                                ' Unlike the fixed-label path, this path never clears STATUS_ONLY,
                                ' so a flag set here stays until something else clears it.
                                zd.HSDV.MISC_Set(Scheduler.Globals.hs, Enums.dvMISC.STATUS_ONLY)
                            Catch ex As Exception
                            End Try
                            'start dim
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.Render_Location.Row = 3 'row in device detail
                            vsp.Render_Location.Column = 1 'column in device detail
                            vsp.Render_Location.ColumnSpan = 1
                            ' These values and rows match the fixed-label level-change buttons.
                            ' Only the start and in-progress labels differ, and they come from the
                            ' switch-type conversion.
                            vsp.Value = 1000
                            vsp.Status = switch_step(0)
                            vsp.Render = Enums.CAPIControlType.Button
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'status only
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.Value = 2000
                            vsp.Status = switch_in_progress(0)
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'start brt
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.Render_Location.Row = 3 'row in device detail
                            vsp.Render_Location.Column = 3 'column in device detail
                            vsp.Render_Location.ColumnSpan = 1
                            vsp.Value = 1001
                            vsp.Status = switch_step(1)
                            vsp.ControlUse = ePairControlUse._On_Alternate
                            vsp.Render = Enums.CAPIControlType.Button
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'status only
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.Value = 2001
                            vsp.Status = switch_in_progress(1)
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'stop
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.Render_Location.Row = 3 'row in device detail
                            vsp.Render_Location.Column = 2 'column in device detail
                            vsp.Render_Location.ColumnSpan = 1
                            vsp.Value = 1255
                            vsp.Status = "Stop"
                            vsp.Render = Enums.CAPIControlType.Button
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'status only
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            vsp.PairType = VSVGPairType.SingleValue
                            vsp.Value = 2255
                            vsp.Status = "Stopped"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

                            'Unknown Position ' in progress
                            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                            vsp.PairType = VSVGPairType.SingleValue
                            ' 254 is added as a single status value labelled "Unknown Position"
                            ' for devices that report this value while a level change is in
                            ' progress.
                            vsp.Value = 254
                            vsp.Status = "Unknown Position"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps levels to the stock HomeSeer status images: on for 99 and 255, off for 0, and a dim
    ''' image for each ten-point band from 1 to 98. Values 100 to 254 get no graphic from this
    ''' routine.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_Default_Graphics(ByRef zd As clsZWaveDevice)
        ' add graphics
        If zd Is Nothing Then Exit Sub
        ' This mirrors the main routine's guard, because pairs are only built for parent or child
        ' devices.
        If zd.PARENT = False AndAlso zd.CHILD = False Then Exit Sub

        Dim vgp As New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.SingleValue
        ' 99 (full on) and 255 (Last) both show on.gif, so a device restoring its last level looks
        ' on before it reports an actual level.
        vgp.Set_Value = 99
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.SingleValue
        vgp.Set_Value = 255
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.SingleValue
        vgp.Set_Value = 0
        vgp.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 1
        ' The bands end just below the next integer so that fractional values such as 5.5 still
        ' fall into a band. For example, 5.5 gives dim-00 and 6 gives dim-10.
        vgp.RangeEnd = 5.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-00.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        ' Each dim-NN image covers NN-4 to NN+5.99999999. For example, 50 falls in 46 to
        ' 55.99999999 and shows dim-50, and 23 falls in 16 to 25.99999999 and shows dim-20.
        vgp.RangeStart = 6
        vgp.RangeEnd = 15.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-10.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 16
        vgp.RangeEnd = 25.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-20.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 26
        vgp.RangeEnd = 35.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-30.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 36
        vgp.RangeEnd = 45.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-40.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 46
        vgp.RangeEnd = 55.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-50.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 56
        vgp.RangeEnd = 65.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-60.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 66
        vgp.RangeEnd = 75.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-70.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 76
        vgp.RangeEnd = 85.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-80.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        vgp.RangeStart = 86
        vgp.RangeEnd = 95.99999999
        vgp.Graphic = "/images/HomeSeer/status/dim-90.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        vgp = New HomeSeerAPI.VSVGPairs.VGPair
        vgp.PairType = VSVGPairType.Range
        ' The top band, 96 to 98.99999999, already shows on.gif, and 99 is covered by the
        ' single-value pair above.
        vgp.RangeStart = 96
        vgp.RangeEnd = 98.99999999
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)


    End Sub

    ''' <summary>
    ''' Builds the model-specific layouts for the valve and siren models. Each model gets a separate
    ''' set of values, and only the valve also gets graphics. A device matching neither test gets
    ''' nothing.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_FortrezZ(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        ' The caller has already checked parent status, but this guard keeps the routine
        ' self-contained.
        If zd.PARENT = False AndAlso zd.CHILD = False Then Exit Sub

        Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = Nothing

        If (IsFortrezZValve_Any(zd)) Then
            ' For the valve, each value has a status-only pair and a control-only pair with
            ' different wording. 0 reads "Opened" as a status and "Open" as a button, and 255
            ' reads "Closed" and "Close".
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            vsp.PairType = VSVGPairType.SingleValue
            vsp.Value = 0
            vsp.Status = "Opened"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            vsp.PairType = VSVGPairType.SingleValue
            ' Open sends 0 but takes the _On role, and Close sends 255 but takes the _Off role.
            ' The roles follow the valve action, not the numeric level.
            vsp.ControlUse = ePairControlUse._On
            vsp.Render_Location.Row = 1
            vsp.Render_Location.Column = 1
            vsp.Value = 0
            vsp.Status = "Open"
            vsp.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            vsp.PairType = VSVGPairType.SingleValue
            vsp.Value = 255
            vsp.Status = "Closed"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            vsp.PairType = VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._Off
            vsp.Render_Location.Row = 1
            vsp.Render_Location.Column = 2
            vsp.Value = 255
            vsp.Status = "Close"
            vsp.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' The valve graphics cover only 0 and 255. Any other reported value has no image.
            Dim vgp As New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = VSVGPairType.SingleValue
            vgp.Set_Value = 0
            vgp.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

            vgp = New HomeSeerAPI.VSVGPairs.VGPair
            vgp.PairType = VSVGPairType.SingleValue
            vgp.Set_Value = 255
            vgp.Graphic = "/images/HomeSeer/status/valveclosed.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

        ElseIf IsFortrezZSiren(zd) Then
            'limited to 4 columns with some glitches at the edges
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            ' For the siren, 0 (Off) and 255 (Siren and Strobe) are full-width buttons in rows 1
            ' and 2. Row 3 splits into Strobe (value 1) and Siren (value 34), two columns each.
            vsp.PairType = VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._Off
            vsp.Value = 0
            vsp.Render_Location.Row = 1
            vsp.Render_Location.Column = 1
            vsp.Render_Location.ColumnSpan = 4
            vsp.Status = "Off"
            vsp.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            vsp.PairType = VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._On
            vsp.Value = 255
            vsp.Render_Location.Row = 2
            vsp.Render_Location.Column = 1
            vsp.Render_Location.ColumnSpan = 4
            vsp.Status = "Siren and Strobe"
            vsp.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            vsp.PairType = VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._On_Alternate
            ' Value 1 lies in the 1 to 33 band and 34 in the 34 to 66 band below. A device
            ' reporting the commanded level back therefore reads as "Strobe" or "Siren".
            vsp.Value = 1
            vsp.Render_Location.Row = 3
            vsp.Render_Location.Column = 1
            vsp.Render_Location.ColumnSpan = 2
            vsp.Status = "Strobe"
            vsp.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
            vsp.PairType = VSVGPairType.SingleValue
            vsp.ControlUse = ePairControlUse._On_Alternate
            vsp.Value = 34
            vsp.Render_Location.Row = 3
            vsp.Render_Location.Column = 3
            vsp.Render_Location.ColumnSpan = 2
            vsp.Status = "Siren"
            vsp.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            ' The three bands 1 to 33, 34 to 66 and 67 to 99 divide the multilevel range into the
            ' siren's three modes. IncludeValues is False, so only the mode label is shown, for
            ' example 50 reads "Siren".
            vsp.PairType = VSVGPairType.Range
            vsp.RangeStart = 1
            vsp.RangeEnd = 33
            vsp.RangeStatusPrefix = "Strobe"
            vsp.RangeStatusSuffix = ""
            vsp.IncludeValues = False
            vsp.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            vsp.PairType = VSVGPairType.Range
            vsp.RangeStart = 34
            vsp.RangeEnd = 66
            vsp.RangeStatusPrefix = "Siren"
            vsp.RangeStatusSuffix = ""
            vsp.IncludeValues = False
            vsp.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            vsp.PairType = VSVGPairType.Range
            vsp.RangeStart = 67
            vsp.RangeEnd = 99
            vsp.RangeStatusPrefix = "Siren and Strobe"
            vsp.RangeStatusSuffix = ""
            vsp.IncludeValues = False
            vsp.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' 100 to 254 lies outside every mode band. This is the only siren band with
            ' IncludeValues True, so the offending value appears after "INVALID STATE=". 255 is
            ' excluded because the Siren and Strobe pair already covers it.
            vsp = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
            vsp.PairType = VSVGPairType.Range
            vsp.RangeStart = 100
            vsp.RangeEnd = 254
            vsp.RangeStatusPrefix = "INVALID STATE="
            vsp.RangeStatusSuffix = ""
            vsp.IncludeValues = True
            vsp.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

        End If
    End Sub


End Class

End Namespace
