' Gives a HomeSeer device its value-to-text status pairs, control buttons and status graphics for
' two Z-Wave command classes: a barrier operator (garage-style door) and a battery report. Each
' routine builds one VSPair or VGPair at a time and passes it to Default_VS_Pairs_AddUpdateUtil or
' Default_VG_Pairs_AddUpdateUtil with the device reference. Both routines return early unless the
' device object exists and is flagged as a parent or a child. Option Strict Off lets a Byte be
' assigned straight to an enum variable in the barrier routine.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Maps barrier states onto single device values: 0 Closed, 255 Open, 252 Closing, 254 Opening,
    ''' 253 Stopped. 1 to 99 means stopped part way. Close and Open buttons go on row 1. Each
    ''' supported subsystem then gets its own row, using values above 255 so they never collide with
    ''' a state.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BARRIER_OPERATOR(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        ' Exits when both PARENT and CHILD are false, so a device that is neither gets no pairs.
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub

        Dim VSP As VSVGPairs.VSPair
        Dim VGP As VSVGPairs.VGPair

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 0
        VSP.Status = "Closed"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 255
        VSP.Status = "Open"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 252
        VSP.Status = "Closing"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 254
        VSP.Status = "Opening"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 253
        VSP.Status = "Stopped"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        ' IncludeValues puts the value between prefix and suffix, so a value of 40 reads "Stopped
        ' at Position 40%".
        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.Range
        VSP.RangeStart = 1
        VSP.RangeEnd = 99
        VSP.RangeStatusPrefix = "Stopped at Position "
        VSP.RangeStatusSuffix = "%"
        VSP.IncludeValues = True
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        ' Close is tagged as the Off control use and Open (next pair) as On, side by side in
        ' columns 1 and 2 of row 1.
        VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.ControlUse = ePairControlUse._Off
        VSP.Value = 0
        VSP.Status = "Close"
        VSP.Render = Enums.CAPIControlType.Button
        VSP.Render_Location.Row = 1
        VSP.Render_Location.Column = 1
        VSP.Render_Location.ColumnSpan = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.ControlUse = ePairControlUse._On
        VSP.Value = 255
        VSP.Status = "Open"
        VSP.Render = Enums.CAPIControlType.Button
        VSP.Render_Location.Row = 1
        VSP.Render_Location.Column = 2
        VSP.Render_Location.ColumnSpan = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

        ' A Nothing or empty Support_Byte adds no subsystem buttons, leaving only the Open and
        ' Close controls.
        If zd.ZWData.Support_Byte IsNot Nothing AndAlso zd.ZWData.Support_Byte.Length > 0 Then
            Dim val As Double
            Dim sType As ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE
            Dim sTypeName As String = ""
            ' Starts at 1 and is incremented before use, so the first accepted subsystem lands on
            ' row 2, under Open/Close. Skipped bytes do not use up a row.
            Dim subnum As Integer = 1
            For Each subtype As Byte In zd.ZWData.Support_Byte
                ' Only subtypes 1 and 2 pass; 0 and anything from 3 up are ignored.
                If subtype < 1 Then
                    Continue For
                ElseIf subtype > 2 Then
                    Continue For
                End If
                ' Offsetting by 256 keeps these values clear of the 0 to 255 states. Subtype 1
                ' gives Disable 257 and Enable 257.1; subtype 2 gives 258 and 258.1.
                val = 256 + subtype
                ' This implicit Byte-to-enum conversion relies on Option Strict Off.
                sType = subtype
                ' The button and status text come from the enum member's name, with underscores
                ' turned into spaces.
                sTypeName = sType.ToString.Replace("_", " ")
                subnum += 1

                'Disable
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = val
                VSP.Status = "Disable " & sTypeName
                VSP.Render = Enums.CAPIControlType.Button
                VSP.Render_Location.Row = subnum
                VSP.Render_Location.Column = 1
                VSP.Render_Location.ColumnSpan = 1
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                ' A status pair with the same value as the Disable button, so that value reads as
                ' "<name> Disabled" on the device.
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = val
                VSP.Status = sTypeName & " Disabled"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                ' The 0.1 step gives Enable its own value inside the same subsystem while staying
                ' below the next subsystem's value (for example 257.1 < 258).
                val += 0.1
                'Enable
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = val
                VSP.Status = "Enable " & sTypeName
                VSP.Render = Enums.CAPIControlType.Button
                VSP.Render_Location.Row = subnum
                VSP.Render_Location.Column = 2
                VSP.Render_Location.ColumnSpan = 1
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = val
                VSP.Status = sTypeName & " Enabled"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, VSP)

            Next
        End If

        ' Graphics mirror the state values above. No image is registered for the subsystem
        ' enable/disable values above 256.
        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VGP.Set_Value = 0
        VGP.Graphic = "/images/HomeSeer/status/Garage-Closed.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VGP.Set_Value = 255
        VGP.Graphic = "/images/HomeSeer/status/Garage-Open.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        ' Any part-way position from 1 to 99 shares one "partial" image.
        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 1
        VGP.RangeEnd = 99
        VGP.Graphic = "/images/HomeSeer/status/Garage-Partial.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VGP.Set_Value = 252
        VGP.Graphic = "/images/HomeSeer/status/Garage-Closing.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VGP.Set_Value = 254
        VGP.Graphic = "/images/HomeSeer/status/Garage-Opening.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VGP.Set_Value = 253
        VGP.Graphic = "/images/HomeSeer/status/Garage-Stopped.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, VGP)

    End Sub

    ''' <summary>
    ''' Battery level is a single value: 0 to 100 is a percentage, 101 to 254 is invalid, and 255 is
    ''' the low-battery warning.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BATTERY(ByRef dv As clsZWaveDevice)

        If dv Is Nothing Then Exit Sub
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub

        Dim VSP As VSVGPairs.VSPair
        Dim VGP As VSVGPairs.VGPair

        ' Covers the 0 to 100 level band, with a "%" suffix on the status text.
        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.Range
        VSP.RangeStart = 0
        VSP.RangeEnd = 100
        VSP.RangeStatusSuffix = "%"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.Range
        VSP.RangeStart = 101
        VSP.RangeEnd = 254
        ' With IncludeValues off, every value from 101 to 254 shows the same "Invalid State" text
        ' without the number.
        VSP.RangeStatusPrefix = "Invalid State"
        VSP.IncludeValues = False
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
        VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
        VSP.Value = 255
        VSP.Status = "Battery Low Warning"
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, VSP)

        ' Level bands for icons are 0–3, 4–36, 37–64, 65–89 and 90–100. For example, a reading of
        ' 50 falls in 37–64 and shows battery_50.
        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 0
        VGP.RangeEnd = 3
        VGP.Graphic = "/images/HomeSeer/status/battery_0.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 4
        VGP.RangeEnd = 36
        VGP.Graphic = "/images/HomeSeer/status/battery_25.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 37
        VGP.RangeEnd = 64
        VGP.Graphic = "/images/HomeSeer/status/battery_50.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 65
        VGP.RangeEnd = 89
        VGP.Graphic = "/images/HomeSeer/status/battery_75.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 90
        VGP.RangeEnd = 100
        VGP.Graphic = "/images/HomeSeer/status/battery_100.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)


        ' This one range covers both the invalid band and 255, so a low-battery warning shows the
        ' same empty-battery icon as 0 to 3.
        VGP = New VSVGPairs.VGPair
        VGP.PairType = VSVGPairs.VSVGPairType.Range
        VGP.RangeStart = 101
        VGP.RangeEnd = 255
        VGP.Graphic = "/images/HomeSeer/status/battery_0.png"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, VGP)

    End Sub

End Class
End Namespace
