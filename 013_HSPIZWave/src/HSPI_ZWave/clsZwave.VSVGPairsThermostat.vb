Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' Builds the default status text and icon pairs for one thermostat-related device, chosen by
    ''' its command class. Parent and child devices are handled. A null device, a device that is
    ''' neither, or a command class not listed below gets no pairs.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_THERM_CLASS(ByRef dv As clsZWaveDevice)
        'Default_VSVG_Pairs
        If dv Is Nothing Then Exit Sub
        ' Or does not short-circuit, so both flags are read even when PARENT is already True.
        ' Either flag alone is enough to go on and build pairs.
        If Not ((dv.PARENT) Or (dv.CHILD)) Then Exit Sub

        ' VSPTemp and VGPTemp are shared by every branch. Each is reassigned with New before its
        ' fields are filled, so nothing set on one pair carries into the next. A pair that never
        ' sets ControlUse or Render keeps whatever the VSPair constructor gives it.
        Dim VSPTemp As VSVGPairs.VSPair
        Dim VGPTemp As VSVGPairs.VGPair
        ' VVCount is the grid column and RowCount the grid row for the button layouts. Only the
        ' fan mode and thermostat mode branches move them. The setback and setpoint branches write
        ' fixed row and column numbers instead.
        Dim VVCount As Integer = 0
        Dim RowCount As Integer = 1

        ' One branch runs per call, chosen by the command class held in ZWData, so a device gets
        ' pairs for a single command class only. Both kinds of pair are handed over with dv.dvRef,
        ' which ties them to this device's reference.
        Select Case dv.ZWData.CommandClass
            ' Fan mode branch. Each supported fan mode becomes one pair that both shows the
            ' current mode and lets the user set it. The pairs are laid out as buttons in a
            ' four-column grid, in the order the decoded support list gives.
            Case Zensys.ZWave.CommandClasses.Types.ctFanMode

                'VSVG Pairs
                'ZWData.Support_Byte = Command Support Byte Values for the device Command Class
                VVCount = 0
                ' Both counters are reset at the top of the branch so the grid starts at row 1.
                ' VVCount starts at 0 because it is raised before the first pair is placed.
                RowCount = 1

                ' Declared inside this Case, so it exists only in this branch. The thermostat mode
                ' branch declares its own Actual_Modes of a different enum type without a clash.
                ' It stays Nothing unless the support bytes below are decoded.
                Dim Actual_Modes() As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type = Nothing

                If dv.ZWData IsNot Nothing Then
                    If dv.ZWData.Support_Byte IsNot Nothing Then
                        ' Support_Byte must hold more than one byte before it is decoded. Shorter
                        ' or missing data leaves Actual_Modes as Nothing.
                        If dv.ZWData.Support_Byte.Length > 1 Then
                            ' The decoded array decides two things: which fan mode pairs are
                            ' built, and the order they take on the grid. The loop below walks it
                            ' from first element to last.
                            Actual_Modes = ZWave_Utils.ZW_Thermostat_Fan_Mode_SupportList(dv.ZWData.Support_Byte)
                        End If
                    End If
                End If
                ' With no support list, or a list of zero or one mode, no fan mode pairs are
                ' added.
                If Actual_Modes Is Nothing Then Exit Select
                ' For example, a list of Auto and On gives two buttons, at row 1 column 1 and row
                ' 1 column 2. A list holding only Auto adds nothing at all.
                If Actual_Modes.Length <= 1 Then Exit Select

                ' A mode that matches no Case below still raises VVCount, so it leaves an empty
                ' cell in the grid. For example, with the list Auto, X, On, where X matches no
                ' Case, Auto lands in column 1 and On in column 3.
                For Each FanMode As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type In Actual_Modes

                    ' The column is raised before the wrap test, so the first mode gets column 1
                    ' and a count of 5 is the signal to wrap.
                    VVCount += 1
                    ' Four buttons go in each row. The fifth supported mode starts row 2 at column
                    ' 1, and the ninth starts row 3. Columns follow the order of the list returned
                    ' by ZW_Thermostat_Fan_Mode_SupportList.
                    If VVCount > 4 Then
                        ' The wrap sets the column to 1, not 0, because the mode now being placed
                        ' is itself the first button on the new row.
                        RowCount += 1
                        VVCount = 1
                    End If

                    ' Each Case builds a pair whose Value is the mode's enum number, so the fan
                    ' mode the device reports is matched to its text and icon by that number. An
                    ' enum member with no Case here gets neither text nor icon.
                    Select Case FanMode
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto
                            ' Fan modes render as buttons that both show and set the mode. Only
                            ' Auto and On carry a ControlUse tag.
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            ' SingleValue means this pair matches only the one value set below.
                            ' The setback and setpoint branches use Range pairs, which match a
                            ' span of values.
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            ' Row and column come from the counters updated at the top of the
                            ' loop. That puts this button in the next free cell of the shared
                            ' four-column grid.
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            ' The status Value here and the icon Set_Value below use the same enum
                            ' member. This keeps the text "Auto" and the fan-auto icon tied to one
                            ' device value.
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto
                            VSPTemp.Status = "Auto"
                            VSPTemp.ControlUse = ePairControlUse._ThermoFanAuto
                            ' Every fan mode Case renders as a Button. The thermostat mode branch
                            ' renders its modes as a Values control instead.
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            ' The status pair is registered first, and the matching icon pair is
                            ' built and registered right after it with the same device reference.
                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            ' A VGPair carries no Render_Location. Its value and graphic path are
                            ' all it needs to link an icon to the status value.
                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto
                            ' Icon paths are site-relative under /images/HomeSeer/status. Each fan
                            ' mode with an icon has its own file, except Circulation, which reuses
                            ' fan-on.png.
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-auto.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On
                            ' On mirrors Auto. It is a button in the next grid cell, tagged with
                            ' the fan-on ControlUse and paired with fan-on.png.
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On
                            VSPTemp.Status = "On"
                            VSPTemp.ControlUse = ePairControlUse._ThermoFanOn
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-on.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto_High
                            ' Auto High and every fan mode after it set no ControlUse. Only the
                            ' value, status text and grid cell identify the button.
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto_High
                            ' The text "Auto High" is what the device's status shows whenever it
                            ' reports this mode's enum value.
                            VSPTemp.Status = "Auto High"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_Auto_High
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-auto-high.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' On High follows the Auto High pattern. Its pairs differ only in value,
                        ' text and graphic (fan-on-high.png).
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On_High
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On_High
                            VSPTemp.Status = "On High"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v1_On_High
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-on-high.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' The v2 modes are built the same way as the v1 modes. Whether they appear
                        ' depends only on the decoded support list.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Auto_Medium
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Auto_Medium
                            VSPTemp.Status = "Auto Medium"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Auto_Medium
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-auto-medium.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Medium
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Medium
                            ' The enum member is v2_Medium, but the status text reads "On Medium",
                            ' in line with "On High" for v1_On_High. The fan state branch uses the
                            ' same text for its value 3.
                            VSPTemp.Status = "On Medium"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v2_Medium
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-on-medium.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' Circulation has its own value and status text but shares fan-on.png with
                        ' On. A user looking only at the icon cannot tell the two apart.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Circulation
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Circulation
                            VSPTemp.Status = "Circulation"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Circulation
                            VGPTemp.Graphic = "/images/HomeSeer/status/fan-on.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' Humidity circulation and the v4 modes below get status text and a button
                        ' but no icon pair.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Humidity_Circulation
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v3_Humidity_Circulation
                            ' "Humidity Circ" is a shortened label. The fan state branch spells
                            ' out "On Humidity Circulation" for its value 5.
                            VSPTemp.Status = "Humidity Circ"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        ' The fan mode labels here are set on their own, apart from the fan state
                        ' branch. For example, the fan state branch reports its value 6 as "On
                        ' Right-Left Circulation", while this pair reads "Left-Right Circ".
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Left_and_Right
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Left_and_Right
                            VSPTemp.Status = "Left-Right Circ"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Up_and_Down
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Up_and_Down
                            VSPTemp.Status = "Up-Down Circ"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        ' Quiet is the last fan mode with a Case. Any later enum member in the
                        ' support list falls through the Select and only takes up a grid cell.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Quiet
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type.v4_Quiet
                            VSPTemp.Status = "Quiet"
                            VSPTemp.Render = Enums.CAPIControlType.Button

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                    End Select

                Next

            ' Fan state branch. It adds status-only pairs for the fixed values 0 to 8: no support
            ' list, no grid position and no control. The device can show the fan's running state
            ' but offers nothing to set.
            Case Zensys.ZWave.CommandClasses.Types.ctFanState
                'VSVG Pairs
                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' The values here are literal numbers rather than enum members, so each status
                ' text is tied straight to its number. A reported value of 9 or more, or a
                ' negative one, matches none of these pairs.
                VSPTemp.Value = 0
                VSPTemp.Status = "Off"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = 0
                ' Values 0 to 3 each get an icon pair next to the text. Values 4 to 8 get text
                ' only.
                VGPTemp.Graphic = "/images/HomeSeer/status/fan-state-off.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 1 reads "On" and uses fan-state-on.png, a file separate from the
                ' fan-on.png that the fan mode branch uses.
                VSPTemp.Value = 1
                VSPTemp.Status = "On"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = 1
                VGPTemp.Graphic = "/images/HomeSeer/status/fan-state-on.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 2 reads "On High", the same wording the fan mode branch gives v1_On_High.
                VSPTemp.Value = 2
                VSPTemp.Status = "On High"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = 2
                VGPTemp.Graphic = "/images/HomeSeer/status/fan-state-on-high.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 3 reads "On Medium" and is the last fan state value that gets an icon.
                VSPTemp.Value = 3
                VSPTemp.Status = "On Medium"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = 3
                VGPTemp.Graphic = "/images/HomeSeer/status/fan-state-on-medium.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = 4
                ' From 4 upward only text pairs are added. A fan reporting 4 shows "On
                ' Circulation" with no graphic.
                VSPTemp.Status = "On Circulation"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = 5
                VSPTemp.Status = "On Humidity Circulation"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = 6
                VSPTemp.Status = "On Right-Left Circulation"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)
                '-----------------------------------

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = 7
                VSPTemp.Status = "On Up-Down Circulation"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 8 ends the list. This branch adds nine status pairs and four icon pairs in
                ' all.
                VSPTemp.Value = 8
                VSPTemp.Status = "On Quiet Circulation"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

            ' Thermostat mode branch. It decodes the support list and lays out the grid the same
            ' way as the fan mode branch, but uses the thermostat mode enum. Each mode renders as
            ' a Values control rather than a button.
            Case Zensys.ZWave.CommandClasses.Types.ctThermostatMode
                'ZWData.Support_Byte = Command Support Byte Values for the device Command Class

                'VSVG Pairs
                VVCount = 0
                ' The counters are reset here as well, so the mode grid also starts at row 1,
                ' column 1.
                RowCount = 1

                ' This array is separate from the fan mode Actual_Modes: the Case has its own
                ' scope and the element type is the thermostat mode enum.
                Dim Actual_Modes() As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type = Nothing

                If dv.ZWData IsNot Nothing Then
                    If dv.ZWData.Support_Byte IsNot Nothing Then
                        If dv.ZWData.Support_Byte.Length > 1 Then
                            ' Decoding uses the thermostat mode support list. The order of the
                            ' returned array sets the grid order, just as in the fan branch.
                            Actual_Modes = ZWave_Utils.ZW_Thermostat_Mode_SupportList(dv.ZWData.Support_Byte)
                        End If
                    End If
                End If
                ' With no support list, or a list of zero or one mode, no thermostat mode pairs
                ' are added.
                If Actual_Modes Is Nothing Then Exit Select
                ' For example, a list of Off and Heat gives two pairs, at row 1 columns 1 and 2. A
                ' list holding only Off adds nothing.
                If Actual_Modes.Length <= 1 Then Exit Select

                Dim Valve_Open_Default As Boolean = False
                If dv.ZWRoot.Manufacturer_ID = 139 Then Valve_Open_Default = True

                ' As in the fan loop, a mode with no Case below still moves the grid position
                ' forward and leaves a gap.
                For Each Mode As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type In Actual_Modes

                    ' The column is raised before the wrap test, so VVCount reaches 5 only for the
                    ' fifth, ninth and thirteenth modes. Each of those then moves to column 1 of a
                    ' new row.
                    VVCount += 1
                    ' Mod 5 = 0 moves to a new row after four columns, the same layout as the fan
                    ' mode loop. The sixth mode therefore lands on row 2, column 2.
                    If VVCount Mod 5 = 0 Then
                        ' Resetting to 1 puts the mode that triggered the wrap in the first column
                        ' of the new row.
                        VVCount = 1
                        RowCount += 1
                    End If

                    'specific
                    If dv.ZWRoot.Manufacturer_ID = 271 And
                       dv.ZWRoot.Manufacturer_Prod_Type = 4865 And
                       dv.ZWRoot.Manufacturer_Prod_ID = 4096 Then

                        VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VSPTemp.Render_Location.Row = RowCount
                        VSPTemp.Render_Location.Column = VVCount
                        VSPTemp.Value = 31
                        VSPTemp.Status = "Valve Open"
                        VSPTemp.Render = Enums.CAPIControlType.Values

                        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        VGPTemp = New VSVGPairs.VGPair
                        VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        VGPTemp.Set_Value = 31
                        VGPTemp.Graphic = "/images/HomeSeer/status/heating.png"

                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    End If

                    ' Each Case sets Value to the mode's enum number, and the device's reported
                    ' mode is looked up against these values.
                    Select Case Mode
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Off
                            ' Off is built with Both, like every mode here except Resume. It
                            ' therefore serves as status text and as a choice the user can select.
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            ' Value, Set_Value and the ControlUse tag all refer to Off, so status,
                            ' icon and control role agree on one number.
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Off
                            VSPTemp.Status = "Off"
                            VSPTemp.ControlUse = ePairControlUse._ThermoModeOff
                            ' Thermostat modes render as a Values control. Only Off, Heat, Cool
                            ' and Auto carry a ControlUse tag.
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Off
                            ' modeoff.png is used by Off alone.
                            VGPTemp.Graphic = "/images/HomeSeer/status/modeoff.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Heat
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Heat
                            VSPTemp.Status = "Heat"
                            VSPTemp.ControlUse = ePairControlUse._ThermoModeHeat
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Heat
                            ' Heat.png is also used by Furnace and Energy Save Heat. Those three
                            ' modes show the same icon and differ only in status text.
                            VGPTemp.Graphic = "/images/HomeSeer/status/Heat.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Cool
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Cool
                            VSPTemp.Status = "Cool"
                            VSPTemp.ControlUse = ePairControlUse._ThermoModeCool
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Cool
                            ' Cool.png is shared with Energy Save Cool, which has a different
                            ' value and text.
                            VGPTemp.Graphic = "/images/HomeSeer/status/Cool.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto
                            VSPTemp.Status = "Auto"
                            VSPTemp.ControlUse = ePairControlUse._ThermoModeAuto
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto
                            ' v1_Auto uses Auto-Mode.png, while Auto Changeover uses Auto.png. The
                            ' two auto modes get different icons.
                            VGPTemp.Graphic = "/images/HomeSeer/status/Auto-Mode.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Aux_Emerg
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Aux_Emerg
                            ' Aux or Emergency Heat uses AuxHeat.png, which no other mode in this
                            ' branch uses.
                            VSPTemp.Status = "Aux or Emergency Heat"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Aux_Emerg
                            VGPTemp.Graphic = "/images/HomeSeer/status/AuxHeat.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Resume
                            ' Resume is a control-only pair, so it is offered as a choice but
                            ' never matched as the reported mode.
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Control)
                            ' With no VGPair added, Resume has no icon. It is the only mode in
                            ' this branch built as Control rather than Both.
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Resume
                            VSPTemp.Status = "Resume Last"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        ' Fan Only uses fanonly.png, the same file the operating state branch uses
                        ' for its Fan_Only state.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Fan_Only
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Fan_Only
                            VSPTemp.Status = "Fan Only"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Fan_Only
                            VGPTemp.Graphic = "/images/HomeSeer/status/fanonly.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' Furnace reuses Heat.png. Its own status text, "Furnace", is what tells
                        ' it apart from Heat.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Furnace
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Furnace
                            VSPTemp.Status = "Furnace"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Furnace
                            VGPTemp.Graphic = "/images/HomeSeer/status/Heat.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' Dry Air and the Moist Air mode after it add a status-and-control pair
                        ' with no icon pair.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Dry_Air
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Dry_Air
                            VSPTemp.Status = "Dry Air"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Moist_Air
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Moist_Air
                            VSPTemp.Status = "Moist Air"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        ' Auto Changeover carries no ControlUse, unlike v1_Auto. Only v1_Auto is
                        ' tagged as the auto mode.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto_Change
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto_Change
                            VSPTemp.Status = "Auto Changeover"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v1_Auto_Change
                            VGPTemp.Graphic = "/images/HomeSeer/status/Auto.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' The v2 and v3 modes follow the v1 pattern. They appear only when the
                        ' support list includes them.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Heat
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Heat
                            VSPTemp.Status = "Energy Save Heat"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Heat
                            VGPTemp.Graphic = "/images/HomeSeer/status/Heat.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Cool
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Cool
                            VSPTemp.Status = "Energy Save Cool"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                            VGPTemp = New VSVGPairs.VGPair
                            VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Energy_Save_Cool
                            VGPTemp.Graphic = "/images/HomeSeer/status/Cool.png"

                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                        ' Away and Full Power each add a text pair with no icon, in the grid cell
                        ' their place in the support list gives them.
                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Away
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v2_Away
                            VSPTemp.Status = "Away"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                        Case Is = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v3_Full_Power
                            VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            VSPTemp.Render_Location.Row = RowCount
                            VSPTemp.Render_Location.Column = VVCount
                            VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_Mode_Type.v3_Full_Power
                            VSPTemp.Status = "Full Power"
                            VSPTemp.Render = Enums.CAPIControlType.Values

                            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                    End Select

                Next

            ' Operating state branch. It adds fixed status-only pairs, one for each listed state,
            ' with no support list. The device shows what the thermostat is doing but has no
            ' control pairs.
            Case Zensys.ZWave.CommandClasses.Types.ctThermostatOperatingState
                'VSVG Pairs
                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Values come from the operating state enum, so each state is matched by whatever
                ' number that enum gives it.
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Idle
                VSPTemp.Status = "Idle"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Idle
                ' idle.png is the icon for the Idle state only.
                VGPTemp.Graphic = "/images/HomeSeer/status/idle.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Heating
                VSPTemp.Status = "Heating"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Heating
                ' Heating and Cooling use heating.png and cooling.png. These files are separate
                ' from the Heat.png and Cool.png used for thermostat modes.
                VGPTemp.Graphic = "/images/HomeSeer/status/heating.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Cooling
                VSPTemp.Status = "Cooling"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Cooling
                VGPTemp.Graphic = "/images/HomeSeer/status/cooling.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Fan_Only
                VSPTemp.Status = "Fan Only"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VGPTemp = New VSVGPairs.VGPair
                VGPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGPTemp.Set_Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Fan_Only
                ' Fan_Only shares fanonly.png with the Fan Only thermostat mode, so both devices
                ' show the same icon for that case.
                VGPTemp.Graphic = "/images/HomeSeer/status/fanonly.png"

                Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Pending Heat, Pending Cool and Vent-Economizer get text pairs only, with no
                ' icon. An operating state not listed in this branch matches no pair at all.
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Pending_Heat
                VSPTemp.Status = "Pending Heat"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Pending_Cool
                VSPTemp.Status = "Pending Cool"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Vent-Economizer is the last state listed. This branch adds seven status pairs
                ' and four icon pairs in total.
                VSPTemp.Value = ZW_ConstantsEnums.ZW_Thermostat_OperatingState_Type.Vent_Economizer
                VSPTemp.Status = "Vent-Economizer"
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

            ' Setback branch. It builds nine rows, each spanning the full width, covering three
            ' value bands (plain, temporary and permanent). The bands are told apart by their
            ' offset, and each has a slider and two named codes.
            Case Zensys.ZWave.CommandClasses.Types.ctThermostatSetback
                'VSVG Pairs
                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                ' A Range pair matches any device value between RangeStart and RangeEnd. This one
                ' pair therefore covers the whole plain setback span instead of one pair per
                ' value.
                VSPTemp.PairType = VSVGPairs.VSVGPairType.Range
                VSPTemp.Render_Location.Row = 1
                VSPTemp.Render_Location.Column = 1
                ' Every setback row spans all four columns, so rows 1 to 9 each hold one control.
                VSPTemp.Render_Location.ColumnSpan = 4
                ' Setback is held in tenths of a degree from -128 to 120, which the divisor of 10
                ' scales for the status text. The codes 121 and 122 sit just past this range end
                ' and get their own named pairs below.
                VSPTemp.RangeStart = -128
                VSPTemp.RangeEnd = 120
                ' The prefix and suffix wrap the scaled number, giving status text in the form
                ' "Setback <n> Degrees".
                VSPTemp.RangeStatusPrefix = "Setback "
                VSPTemp.RangeStatusSuffix = " Degrees"
                VSPTemp.IncludeValues = True
                VSPTemp.ValueOffset = 0
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                ' ValuesRangeSlider makes this pair the control for choosing a plain setback
                ' value.
                VSPTemp.Render = Enums.CAPIControlType.ValuesRangeSlider
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Fixed row numbers lay out the setback controls, one per row, instead of the
                ' VVCount and RowCount counters.
                VSPTemp.Render_Location.Row = 2
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                ' 121 is the first value past the range end of 120. It needs its own single-value
                ' pair to show as frost protection rather than as a number.
                VSPTemp.Value = 121
                VSPTemp.ValueOffset = 0
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Status = "Setback Frost Protection"
                ' Rendering as Values lets the user pick this single code directly, apart from the
                ' slider.
                VSPTemp.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Render_Location.Row = 3
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                ' 122 follows the same rule as 121, here for energy saving mode.
                VSPTemp.Value = 122
                VSPTemp.ValueOffset = 0
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Status = "Setback Energy Saving Mode"
                VSPTemp.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                ' The temporary band is a second Range pair. Only its value window, prefix and
                ' offset set it apart from the plain band.
                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.Range
                VSPTemp.Render_Location.Row = 4
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                ' 872 is 1000 - 128 and 1120 is 1000 + 120: the plain band's limits shifted by the
                ' offset set below.
                VSPTemp.RangeStart = 872
                VSPTemp.RangeEnd = 1120
                VSPTemp.RangeStatusPrefix = "Temporary Setback "
                VSPTemp.RangeStatusSuffix = " Degrees"
                VSPTemp.IncludeValues = True
                ' ValueOffset 1000 shifts the temporary band so that device values 872 to 1120
                ' stand for the same -128 to 120 setback as the plain band. For example, 1025 is a
                ' temporary setback of 25 tenths of a degree.
                VSPTemp.ValueOffset = 1000
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Render = Enums.CAPIControlType.ValuesRangeSlider
                ' For example, a device value of 975 falls in 872 to 1120 and is read through this
                ' temporary pair, not the plain one.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Render_Location.Row = 5
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                VSPTemp.Value = 1121
                ' 1121 and 1122 are the frost protection and energy saving codes plus the
                ' temporary offset of 1000.
                VSPTemp.ValueOffset = 1000
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Status = "Temporary Setback Frost Protection"
                VSPTemp.Render = Enums.CAPIControlType.Values
                ' The temporary frost protection code takes its own row, just as 121 does in the
                ' plain band.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Render_Location.Row = 6
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                VSPTemp.Value = 1122
                VSPTemp.ValueOffset = 1000
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Status = "Temporary Setback Energy Saving Mode"
                VSPTemp.Render = Enums.CAPIControlType.Values
                ' After this pair the temporary band is complete: a slider on row 4 and its two
                ' named codes on rows 5 and 6.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                ' Permanent Setback

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.Range
                VSPTemp.Render_Location.Row = 7
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                VSPTemp.RangeStart = 1872
                VSPTemp.RangeEnd = 2120
                VSPTemp.RangeStatusPrefix = "Permanent Setback "
                VSPTemp.RangeStatusSuffix = " Degrees"
                VSPTemp.IncludeValues = True
                ' Permanent setbacks use the same scheme with an offset of 2000. Values 2000 +
                ' (-128 to 120) fall into 1872 to 2120, and 2121 and 2122 repeat the frost
                ' protection and energy saving codes. The thousands digit tells the setback type
                ' apart. Values between the bands, such as 123 to 871, match no status pair.
                VSPTemp.ValueOffset = 2000
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Render = Enums.CAPIControlType.ValuesRangeSlider
                ' For example, 2050 falls in 1872 to 2120 and is read through the permanent pair.
                ' Rows 7 to 9 hold this band's slider and its two codes.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Render_Location.Row = 8
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                VSPTemp.Value = 2121
                VSPTemp.ValueOffset = 2000
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Status = "Permanent Setback Frost Protection"
                VSPTemp.Render = Enums.CAPIControlType.Values
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSPTemp.Render_Location.Row = 9
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                VSPTemp.Value = 2122
                VSPTemp.ValueOffset = 2000
                VSPTemp.RangeStatusDecimals = 0
                VSPTemp.RangeStatusDivisor = 10
                VSPTemp.Status = "Permanent Setback Energy Saving Mode"
                VSPTemp.Render = Enums.CAPIControlType.Values
                ' With this pair all nine rows are filled, three for each of the plain, temporary
                ' and permanent bands.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                ' Only the setback device is marked to show values. Its status comes from ranges
                ' and single values spread over nine rows.
                dv.MISC_Set(Enums.dvMISC.SHOW_VALUES)

            ' Setpoint branch. It adds a status range that covers every value, a separate control
            ' range for entering a setpoint, and thermometer icon bands. The global temperature
            ' scale flag chooses between the Fahrenheit and Celsius band sets.
            Case Zensys.ZWave.CommandClasses.Types.ctThermostatSetpoint

                ' The status pair covers the whole Int32 range, so any reported setpoint gets a
                ' status text. HasScale is set together with the @S@ marker in the suffix.
                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.Range
                VSPTemp.RangeStart = Int32.MinValue
                VSPTemp.RangeEnd = Int32.MaxValue
                ' An empty prefix means the status text begins with the number itself, followed by
                ' the suffix.
                VSPTemp.RangeStatusPrefix = ""
                VSPTemp.RangeStatusSuffix = " @S@"
                VSPTemp.IncludeValues = True
                VSPTemp.ValueOffset = 0
                ' RangeStatusDecimals is 1 for both the status pair and the control pair, so the
                ' two show the same precision.
                VSPTemp.RangeStatusDecimals = 1
                VSPTemp.HasScale = True
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                ' A control-only range. It supplies the entry control but never the status text,
                ' which comes from the status pair above.
                VSPTemp = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSPTemp.PairType = VSVGPairs.VSVGPairType.Range
                ' The setpoint device has this one control, placed at row 1 and spanning all four
                ' columns.
                VSPTemp.Render_Location.Row = 1
                VSPTemp.Render_Location.Column = 1
                VSPTemp.Render_Location.ColumnSpan = 4
                ' The control range follows gGlobalTempScaleF when the pairs are built: 40 to 90
                ' in Fahrenheit, 4 to 32 in Celsius.
                If gGlobalTempScaleF = True Then
                    VSPTemp.RangeStart = 40
                    VSPTemp.RangeEnd = 90
                Else
                    VSPTemp.RangeStart = 4
                    VSPTemp.RangeEnd = 32
                End If
                VSPTemp.RangeStatusPrefix = ""
                VSPTemp.RangeStatusSuffix = " @S@"
                VSPTemp.IncludeValues = True
                VSPTemp.ValueOffset = 0
                VSPTemp.RangeStatusDecimals = 1
                VSPTemp.HasScale = True
                ' TextBox_Number renders a number entry box, and the range set above is the one
                ' attached to it.
                VSPTemp.Render = Enums.CAPIControlType.TextBox_Number
                ' Subtype 1 is tagged as the heat setpoint and subtype 2 as the cool setpoint. Any
                ' other subtype gets the control with no ControlUse.
                If dv.DeviceType.Device_SubType = 1 Then
                    VSPTemp.ControlUse = ePairControlUse._HeatSetPoint ' = 12
                ElseIf dv.DeviceType.Device_SubType = 2 Then
                    VSPTemp.ControlUse = ePairControlUse._CoolSetPoint ' = 13
                End If
                ' The status pair and the control pair are registered one after the other for the
                ' same device. Any setpoint can show as status even when it lies outside the
                ' control range.
                Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSPTemp)

                ' Icon bands step by ten degrees. Each Fahrenheit band ends at .99999999 so the
                ' next band's whole-number start follows on; for example, 75.5 falls in 66 to
                ' 75.99999999.
                If gGlobalTempScaleF = True Then
                    ' The Fahrenheit set runs from -40 to 150.99999999. A setpoint outside that
                    ' span gets no icon.
                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The first band runs from -40 to 5 in one step, wider than the ten-degree
                    ' bands that follow.
                    VGPTemp.RangeStart = -40
                    VGPTemp.RangeEnd = 5
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-00.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The band starts just above 5 so that a value of exactly 5 belongs only to
                    ' the lowest band.
                    VGPTemp.RangeStart = 5.00000001
                    VGPTemp.RangeEnd = 15.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-10.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 16
                    ' For example, 20 F falls in 16 to 25.99999999 and shows Thermometer-20.png.
                    VGPTemp.RangeEnd = 25.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-20.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 26
                    VGPTemp.RangeEnd = 35.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-30.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 36
                    VGPTemp.RangeEnd = 45.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-40.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 46
                    VGPTemp.RangeEnd = 55.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-50.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 56
                    VGPTemp.RangeEnd = 65.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-60.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 66
                    VGPTemp.RangeEnd = 75.99999999
                    ' For example, a 72 F setpoint falls in 66 to 75.99999999 and shows
                    ' Thermometer-70.png.
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-70.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 76
                    VGPTemp.RangeEnd = 85.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-80.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 86
                    VGPTemp.RangeEnd = 95.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-90.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 96
                    ' This band, 96 to 104.99999999, is nine degrees wide, one short of the
                    ' ten-degree steps below it.
                    VGPTemp.RangeEnd = 104.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-100.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 105
                    ' Everything from 105 up to 150.99999999 shares Thermometer-110.png. For
                    ' example, 120 F shows that icon.
                    VGPTemp.RangeEnd = 150.99999999
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-110.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                Else

                    ' The Celsius limits are Fahrenheit decade edges converted. For example, 23.89
                    ' C is (75 - 32) × 5 / 9 and 29.44 C is 85 F, which together bound the
                    ' Thermometer-80 band.
                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The Celsius set runs from -45 to 75. Its first edge, -15 C, is 5 F, the
                    ' first edge of the Fahrenheit set.
                    VGPTemp.RangeStart = -45
                    VGPTemp.RangeEnd = -15
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-00.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The band starts just above -15 so that -15 itself stays in the lowest band.
                    ' Its end, -9.44, is 15 F.
                    VGPTemp.RangeStart = -14.999999
                    VGPTemp.RangeEnd = -9.44
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-10.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The band opens just above -9.44 and ends at -3.88, which is 25 F.
                    VGPTemp.RangeStart = -9.43999999
                    VGPTemp.RangeEnd = -3.88
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-20.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The band opens just above -3.88 and ends at 1.66, the converted value of 35
                    ' F cut to two decimals.
                    VGPTemp.RangeStart = -3.8799999
                    VGPTemp.RangeEnd = 1.66
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-30.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' From here each band starts 0.01 above the previous end. For example, 7.23
                    ' follows 7.22, which is 45 F.
                    VGPTemp.RangeStart = 1.67
                    VGPTemp.RangeEnd = 7.22
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-40.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 7.23
                    VGPTemp.RangeEnd = 12.77
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-50.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 12.78
                    VGPTemp.RangeEnd = 18.33
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-60.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' For example, 21 C lies in 18.34 to 23.88 and shows Thermometer-70.png. 21 C
                    ' is 69.8 F, which the Fahrenheit set also places in Thermometer-70.
                    VGPTemp.RangeStart = 18.34
                    VGPTemp.RangeEnd = 23.88
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-70.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 23.89
                    VGPTemp.RangeEnd = 29.44
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-80.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' 29.45 to 35 C covers about 85 F to 95 F.
                    VGPTemp.RangeStart = 29.45
                    VGPTemp.RangeEnd = 35
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-90.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    ' The band starts just above 35 and 40 so those exact values stay in the band
                    ' below.
                    VGPTemp.RangeStart = 35.0000001
                    VGPTemp.RangeEnd = 40
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-100.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)

                    VGPTemp = New VSVGPairs.VGPair
                    VGPTemp.PairType = VSVGPairs.VSVGPairType.Range
                    VGPTemp.RangeStart = 40.0000001
                    ' 75 C is 167 F, so the top Celsius band reaches higher than the Fahrenheit
                    ' set's limit of 150.99999999.
                    VGPTemp.RangeEnd = 75
                    VGPTemp.Graphic = "/images/HomeSeer/status/Thermometer-110.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGPTemp)
                End If

            ' Any other command class leaves the device as it is: no pairs are added and
            ' SHOW_VALUES is not set.
            Case Else
                'Do Nothing
        End Select

    End Sub

End Class
End Namespace
