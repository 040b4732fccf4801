' Builds the default value-to-text (status and control) pairs and value-to-image (graphic) pairs
' for HomeSeer devices that represent Z-Wave nodes, with one method per command class: binary
' switch, binary sensor, sensor alarm, screen MD and lock. Each method first exits unless the
' device is a parent or a child. It then picks a pair set from the device's identity, found either
' through helper checks such as IsLeakGopher or through manufacturer, product type and product ID
' numbers. Every pair is built as a fresh VSPair or VGPair object and handed to
' Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil under the device's dvRef.
' Status pairs turn a reported value into text, control pairs add buttons that send their value,
' and graphic pairs turn a value into an image path.
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Data.SQLite


Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses


Namespace HSPI_ZWave
Partial Friend Class clsZwave


    'the following are overrides for devices which do not obey the specs for a particular command class

#Region "ZWave_Device_Pairs_Generic"

    ''' <summary>
    ''' Registers binary-switch pairs, using the first branch that matches: leak gopher, any
    ''' FortrezZ valve, FortrezZ siren, or else the standard set. The two valve branches give
    ''' opposite meanings to 0 and 0xFF, so a device that matches the wrong branch shows inverted
    ''' state and sends inverted commands.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_BINARY(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        ' A device flagged as neither parent nor child gets no pairs at all. Both flags are tested
        ' before any add call, so no partial set is ever written for such a device.
        If (zd.PARENT = False) And (zd.CHILD = False) Then Exit Sub


        Dim VSP As VSVGPairs.VSPair
        Dim VGP As VSVGPairs.VGPair


        ' Leak gopher polarity: a reported 0 means the valve is closed and 0xFF means it is open.
        ' The control buttons below follow the same polarity, so pressing Close sends 0 and the
        ' next report of 0 reads "Closed".
        If IsLeakGopher(zd) Then

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Closed"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Opened"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            ' The Off role is tied to value 0 (Close) and the On role to 0xFF (Open), which
            ' matches the status pairs above.
            VSP.ControlUse = ePairControlUse._Off

            VSP.Value = 0
            VSP.Status = "Close"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._On

            VSP.Value = &HFF
            VSP.Status = "Open"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            ' The graphics use the same polarity as the status text: 0xFF shows the open-valve
            ' image and 0 shows the closed-valve image.
            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = &HFF
            VGP.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = 0
            VGP.Graphic = "/images/HomeSeer/status/valveclosed.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        ElseIf IsFortrezZValve_Any(zd) Then
            ' FortrezZ valves use the opposite polarity to the leak gopher: 0 means opened and
            ' 0xFF means closed. For that reason the On role sends 0 (Open) and the Off role sends
            ' 0xFF (Close), and the two valve images are swapped relative to the branch above.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Opened"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Closed"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._On

            VSP.Value = 0
            VSP.Status = "Open"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._Off

            VSP.Value = &HFF
            VSP.Status = "Close"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = 0
            VGP.Graphic = "/images/HomeSeer/status/valveopen.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = &HFF
            VGP.Graphic = "/images/HomeSeer/status/valveclosed.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        ElseIf IsFortrezZSiren(zd) Then

            ' Siren layout uses a four-column grid. Rows 1 and 2 hold full-width Off and "Siren
            ' and Strobe" buttons that are also status pairs (Both). Row 3 is split into two
            ' buttons two columns wide, at columns 1 and 3.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._Off
            VSP.Value = 0
            VSP.Render_Location.Row = 1
            VSP.Render_Location.Column = 1
            VSP.Render_Location.ColumnSpan = 4
            VSP.Status = "Off"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._On
            VSP.Value = 255
            VSP.Render_Location.Row = 2
            VSP.Render_Location.Column = 1
            VSP.Render_Location.ColumnSpan = 4
            VSP.Status = "Siren and Strobe"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            ' These alternate-on buttons are control-only. Their values, 1 and 34, are the first
            ' values of the Strobe (1-33) and Siren (34-66) ranges below, so a report of either
            ' value is named by those range pairs.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._On_Alternate
            VSP.Value = 1
            VSP.Render_Location.Row = 3
            VSP.Render_Location.Column = 1
            VSP.Render_Location.ColumnSpan = 2
            VSP.Status = "Strobe"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.ControlUse = ePairControlUse._On_Alternate
            VSP.Value = 34
            VSP.Render_Location.Row = 3
            VSP.Render_Location.Column = 3
            VSP.Render_Location.ColumnSpan = 2
            VSP.Status = "Siren"
            VSP.Render = Enums.CAPIControlType.Button
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            ' The status ranges 1-33, 34-66 and 67-99 sit next to each other without overlap and
            ' leave out 0 and 255, which the single-value pairs above already cover. With
            ' IncludeValues False only the prefix is shown, so a report of 50 reads "Siren" and a
            ' report of 80 reads "Siren and Strobe".
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.Range
            VSP.RangeStart = 1
            VSP.RangeEnd = 33
            VSP.RangeStatusPrefix = "Strobe"
            VSP.RangeStatusSuffix = ""
            VSP.IncludeValues = False
            VSP.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.Range
            VSP.RangeStart = 34
            VSP.RangeEnd = 66
            VSP.RangeStatusPrefix = "Siren"
            VSP.RangeStatusSuffix = ""
            VSP.IncludeValues = False
            VSP.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.Range
            VSP.RangeStart = 67
            VSP.RangeEnd = 99
            VSP.RangeStatusPrefix = "Siren and Strobe"
            VSP.RangeStatusSuffix = ""
            VSP.IncludeValues = False
            VSP.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            ' Every value from 100 to 254 is marked invalid. IncludeValues is True here, so the
            ' reported number appears after the "INVALID STATE=" prefix, which makes unexpected
            ' readings visible.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.Range
            VSP.RangeStart = 100
            VSP.RangeEnd = 254
            VSP.RangeStatusPrefix = "INVALID STATE="
            VSP.RangeStatusSuffix = ""
            VSP.IncludeValues = True
            VSP.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        Else
            ' Any other binary switch gets the standard pairs first, with False passed as the
            ' second argument. For manufacturer 266, and only when the root node also supports
            ' multi-instance association, one extra graphic is added below.
            Devices_92_VSVG_Pairs_STANDARD(zd, False)

            'Misc:
            If (zd.ZWRoot.Manufacturer_ID = 266) AndAlso (zd.ZWRoot.CheckClass(CommandClasses.Types.ZWAVE_COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION)) Then
                ' Value 99 is given the "on" image in addition to whatever graphics the standard
                ' set already registered.
                VGP = New VSVGPairs.VGPair()
                VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGP.Set_Value = 99
                VGP.Graphic = "/images/HomeSeer/status/on.gif"
                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)
            End If

        End If

    End Sub

#End Region

#Region "ZWave_Device_Pairs"

#Region "Device_92_Pairs_HOMESEER"

    ''' <summary>
    ''' Registers binary-sensor pairs. Every branch adds exactly two status-only pairs, for 0 and
    ''' 0xFF, and only the transbent and mousetrap branches also add graphics; no branch adds
    ''' control buttons. The branches are checked in order and the first match wins. For example,
    ''' manufacturer 543 with product type 3 gets door/window text for product ID 2, water text for
    ''' 0x85, motion text for 0x83 and mousetrap text for 0x104.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_BINARY(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT = False) And (dv.CHILD = False) Then Exit Sub

        Dim VSP As VSVGPairs.VSPair

        ' Door/window group, named "Closed"/"Opened". Manufacturer 271 matches any of four
        ' combinations: product type 0x700 or 0x701, each with product ID 0x2000 or 0x2001.
        ' Manufacturer 134 with type 2 matches here only for product IDs 3 and 4; ID 5 falls
        ' through to the motion group.
        If ((dv.ZWRoot.Manufacturer_ID = 96) And (dv.ZWRoot.Manufacturer_Prod_Type = &H202) And (dv.ZWRoot.Manufacturer_Prod_ID = &H1)) Or
                ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = &H2) And (dv.ZWRoot.Manufacturer_Prod_ID = &H3)) Or
                ((dv.ZWRoot.Manufacturer_ID = 112) And (dv.ZWRoot.Manufacturer_Prod_Type = &H102) And (dv.ZWRoot.Manufacturer_Prod_ID = &H1)) Or
                ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = &H2) And (dv.ZWRoot.Manufacturer_Prod_ID = &H4)) Or
                ((dv.ZWRoot.Manufacturer_ID = 271) And ((dv.ZWRoot.Manufacturer_Prod_Type = &H700) Or (dv.ZWRoot.Manufacturer_Prod_Type = &H701)) And ((dv.ZWRoot.Manufacturer_Prod_ID = &H2000) Or (dv.ZWRoot.Manufacturer_Prod_ID = &H2001))) Or
                ((dv.ZWRoot.Manufacturer_ID = 330) And (dv.ZWRoot.Manufacturer_Prod_Type = &H1) And (dv.ZWRoot.Manufacturer_Prod_ID = &H3)) Or
                ((dv.ZWRoot.Manufacturer_ID = 335) And (dv.ZWRoot.Manufacturer_Prod_Type = &H2001) And (dv.ZWRoot.Manufacturer_Prod_ID = &H102)) Or
                ((dv.ZWRoot.Manufacturer_ID = 362) And (dv.ZWRoot.Manufacturer_Prod_Type = &H102) And (dv.ZWRoot.Manufacturer_Prod_ID = &H70)) Or
                ((dv.ZWRoot.Manufacturer_ID = 600) And (dv.ZWRoot.Manufacturer_Prod_Type = &H3) And (dv.ZWRoot.Manufacturer_Prod_ID = &H82)) Or
                ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = &H3) And (dv.ZWRoot.Manufacturer_Prod_ID = &H2)) Or
                ((dv.ZWRoot.Manufacturer_ID = 278) And (dv.ZWRoot.Manufacturer_Prod_Type = &H1) And (dv.ZWRoot.Manufacturer_Prod_ID = &H1)) Then 'qubino flush door/window sensor

            ' 0 reads as closed and 0xFF as opened.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Closed"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Opened"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ElseIf ((dv.ZWRoot.Manufacturer_ID = 265) And (dv.ZWRoot.Manufacturer_Prod_Type = &H201C)) Or
                ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = &H3) And (dv.ZWRoot.Manufacturer_Prod_ID = &H85)) Then 'sensative water sensor pairs

            ' Water group. Manufacturer 265 matches on product type 0x201C alone, so any product
            ' ID of that type is named as a water sensor.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "OK"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Water Detected"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ElseIf (dv.ZWRoot.Manufacturer_ID = &H84) And ((dv.ZWRoot.Manufacturer_Prod_Type = &H13) Or (dv.ZWRoot.Manufacturer_Prod_Type = &H63) Or (dv.ZWRoot.Manufacturer_Prod_Type = &H61)) Then 'dome smoke/co2 sensor
            ' Manufacturer 0x84 matches on product type 0x13, 0x63 or 0x61 with any product ID,
            ' and reports "In Alarm" for 0xFF.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "OK"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "In Alarm"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ElseIf ((dv.ZWRoot.Manufacturer_ID = 1) And (dv.ZWRoot.Manufacturer_Prod_Type = &H4952) And (dv.ZWRoot.Manufacturer_Prod_ID = &H3030)) Or
                ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = &H2) And (dv.ZWRoot.Manufacturer_Prod_ID = &H5)) Or
                ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = &H102) And (dv.ZWRoot.Manufacturer_Prod_ID = &H4A)) Or
                ((dv.ZWRoot.Manufacturer_ID = 96) And (dv.ZWRoot.Manufacturer_Prod_Type = &H101) And (dv.ZWRoot.Manufacturer_Prod_ID = &H1)) Or
                ((dv.ZWRoot.Manufacturer_ID = 96) And (dv.ZWRoot.Manufacturer_Prod_Type = &H1) And (dv.ZWRoot.Manufacturer_Prod_ID = &H3)) Or
                ((dv.ZWRoot.Manufacturer_ID = 330) And (dv.ZWRoot.Manufacturer_Prod_Type = &H1) And (dv.ZWRoot.Manufacturer_Prod_ID = &H1)) Or
                ((dv.ZWRoot.Manufacturer_ID = 108) And (dv.ZWRoot.Manufacturer_Prod_Type = &H1) And (dv.ZWRoot.Manufacturer_Prod_ID = &H1)) Or
                ((dv.ZWRoot.Manufacturer_ID = 271) And (dv.ZWRoot.Manufacturer_Prod_Type = &H800) And ((dv.ZWRoot.Manufacturer_Prod_ID = &H2001) Or (dv.ZWRoot.Manufacturer_Prod_ID = &H1001))) Or
                ((dv.ZWRoot.Manufacturer_ID = 265) And (dv.ZWRoot.Manufacturer_Prod_Type = &H2002)) Or
                ((dv.ZWRoot.Manufacturer_ID = 335) And (dv.ZWRoot.Manufacturer_Prod_Type = &H2002) And (dv.ZWRoot.Manufacturer_Prod_ID = &H203)) Or
                ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = &H3) And (dv.ZWRoot.Manufacturer_Prod_ID = &H83)) Or
                IsHSM100(dv) Or
                IsHSM101(dv) Then ' aeon labs motion sensor, HSM-100 & HSM-101

            ' Motion group, named "No Motion"/"Motion". It also covers devices found by the
            ' IsHSM100 and IsHSM101 helpers, which are reached only when none of the earlier
            ' groups matched.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "No Motion"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Motion"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ElseIf ((dv.ZWRoot.Manufacturer_ID = 134) And (dv.ZWRoot.Manufacturer_Prod_Type = &H102) And (dv.ZWRoot.Manufacturer_Prod_ID = &H61)) Then 'transbent door/window sensor
            ' This device uses inverted contact wording: 0 is "Contact Open" and 0xFF is "Contact
            ' Closed". The graphics follow the same mapping, with the zone-opened image at 0 and
            ' the zone-restored image at 0xFF.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Contact Open"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Contact Closed"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            ' VGP is declared inside this branch and inside the mousetrap branch because this
            ' method has no method-level graphic variable. Each declaration is scoped to its own
            ' ElseIf block.
            Dim VGP As VSVGPairs.VGPair
            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = 0
            VGP.Graphic = "/images/HomeSeer/status/zoneopened.png"
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = &HFF
            VGP.Graphic = "/images/HomeSeer/status/zonerestored.png"
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

        ElseIf ((dv.ZWRoot.Manufacturer_ID = 543) And (dv.ZWRoot.Manufacturer_Prod_Type = &H3) And (dv.ZWRoot.Manufacturer_Prod_ID = &H104)) Then 'capcella mousetrap pairs

            ' Mousetrap: 0 reads "Not Tripped" and 0xFF reads "Tripped", each with a matching
            ' image.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Not Tripped"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Tripped"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            Dim VGP As VSVGPairs.VGPair
            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = 0
            VGP.Graphic = "/images/HomeSeer/status/mousetrap-untripped.png"
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

            VGP = New VSVGPairs.VGPair()
            VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VGP.Set_Value = &HFF
            VGP.Graphic = "/images/HomeSeer/status/mousetrap-tripped.png"
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)
        Else
            ' Fallback for unrecognized sensors. The device kind is unknown, so each text names
            ' all the possible meanings of the value at once.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Off-Closed-No Motion"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "On-Open-Motion"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)
        End If

    End Sub


    ''' <summary>
    ''' Registers sensor-alarm pairs. Both branches use the same value layout: 0 means no alarm,
    ''' 1-100 is a severity percentage and 0xFF is a plain alarm. They differ only in wording, which
    ''' depends on whether a command class version was reported.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_ALARM(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT = False) And (dv.CHILD = False) Then Exit Sub

        Dim VSP As VSVGPairs.VSPair

        If dv.ZWData.CommandClass_Version > 0 Then 'if the CC is unsupported, then a version of 0 will be reported and we create a different set of default pairs
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "OK"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)


            ' With IncludeValues True, the prefix and suffix wrap the reported number, so a
            ' severity of 40 reads "ALARM (Severity 40%)".
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.Range
            VSP.RangeStart = 1
            VSP.RangeEnd = 100
            VSP.RangeStatusPrefix = "ALARM (Severity "
            VSP.RangeStatusSuffix = "%)"
            VSP.IncludeValues = True
            VSP.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            ' 0xFF gets its own pair outside the 1-100 range. Values 101-254 match none of the
            ' pairs in this set.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "ALARM"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        Else
            ' This is the version-0 set. It keeps the same numbers as the branch above but states
            ' in every text that the alarm type is unknown.
            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = 0
            VSP.Status = "Unknown Alarm Type NO ALARM"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)


            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.Range
            VSP.RangeStart = 1
            VSP.RangeEnd = 100
            VSP.RangeStatusPrefix = "Unknown Alarm Type IN ALARM (Severity "
            VSP.RangeStatusSuffix = "%)"
            VSP.IncludeValues = True
            VSP.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

            VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
            VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSP.Value = &HFF
            VSP.Status = "Unknown Alarm Type IN ALARM"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)
        End If

    End Sub

    ''' <summary>
    ''' Registers screen-MD pairs. All of them are status-only, for the values -1, 0, 1, 2 and 7; no
    ''' controls are created, and values 3-6 match none of the pairs.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCREEN_MD(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT = False) And (dv.CHILD = False) Then Exit Sub

        Dim VSP As VSVGPairs.VSPair

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' -1 marks bad data received from the screen. It lies outside the 0-7 values listed here,
        ' so it cannot be confused with a valid screen action.
        VSP.Value = -1
        VSP.Status = "(Screen MD Bad Data Received)"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 0
        VSP.Status = "Clear Screen, Write Lines"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 1
        VSP.Status = "Screen Contents Scroll Down One Line"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 2
        VSP.Status = "Screen Contents Scroll Up One Line"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 7
        VSP.Status = "Screen Contents Unchanged"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)
    End Sub

    ''' <summary>
    ''' Registers door-lock pairs. The invalid range is added first, then the two buttons, then the
    ''' two single-value status pairs. Together they give every value from 0 to 255 a status text.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_LOCK(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT = False) And (dv.CHILD = False) Then Exit Sub

        'Cmd: 0 - unlock, 1- lock; Status: 0- unlocked, 1 - locked, 2- not used, 3 - unknown
        Dim VSP As VSVGPairs.VSPair

        ' Any value from 2 to 255 is shown as invalid with the number appended; for example, a
        ' report of 3 shows "INVALID VALUE=" followed by 3.
        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.Range
        VSP.RangeStart = 2
        VSP.RangeEnd = 255
        VSP.RangeStatusPrefix = "INVALID VALUE="
        VSP.IncludeValues = True
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ' The buttons send the same 0/1 values that the status pairs read back, so after Lock
        ' sends 1, a report of 1 reads "Locked".
        VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 0
        VSP.Status = "Unlock"
        VSP.ControlUse = ePairControlUse._DoorUnLock
        VSP.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 1
        VSP.Status = "Lock"
        VSP.ControlUse = ePairControlUse._DoorLock
        VSP.Render = Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ' These status-only pairs also carry the door unlock/lock control roles, using the same
        ' values as the buttons above.
        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 0
        VSP.Status = "Unlocked"
        VSP.ControlUse = ePairControlUse._DoorUnLock
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 1
        VSP.Status = "Locked"
        VSP.ControlUse = ePairControlUse._DoorLock
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

    End Sub


#End Region ' Device_92_Pairs_HOMESEER

#End Region 'ZWave_Device_Pairs

End Class
End Namespace
