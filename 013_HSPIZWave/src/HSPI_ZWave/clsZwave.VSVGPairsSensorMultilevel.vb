Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports System.Collections.Concurrent
Imports System.Data.SQLite

Namespace HSPI_ZWave
Partial Friend Class clsZwave
    ''' <summary>
    ''' Builds the status text and icon pairs for a multilevel sensor device, chosen by command
    ''' class version, sensor type and device model. Pairs are registered against dv.dvRef through
    ''' the shared add/update helpers.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL(ByRef dv As clsZWaveDevice)

        ' A null device is ignored and nothing is registered.
        If dv Is Nothing Then Exit Sub
        ' Only devices flagged as PARENT or CHILD get pairs. Any other device leaves the method
        ' with its pairs unchanged.
        If dv.PARENT = True Or dv.CHILD = True Then
            'Ok do nothing
        Else
            ' Leaving here before ZWData is read means a device with neither flag never reaches
            ' the version or type checks below, and whatever pairs it already has stay untouched.
            Exit Sub
        End If


        ' A command class version below 1 gets one generic pair and no icons. The sensor type is
        ' not looked at in this case.
        If dv.ZWData.CommandClass_Version < 1 Then
            Dim sen_Type As Integer = -1
            'Default VS
            Dim myVS = New VSPair(ePairStatusControl.Status)
            ' Spanning Int32.MinValue to Int32.MaxValue means every possible reading matches this
            ' one pair.
            myVS.PairType = VSVGPairType.Range
            myVS.RangeStart = Int32.MinValue
            myVS.RangeEnd = Int32.MaxValue
            ' The prefix is the only label in this pair. There is no unit or @S@ scale token,
            ' unlike the luminance percentage pair further down.
            myVS.RangeStatusPrefix = "Sensor Value: "
            myVS.RangeStatusSuffix = ""
            ' IncludeValues puts the reading itself in the text with 3 decimals, e.g. "Sensor
            ' Value: 21.500".
            myVS.IncludeValues = True
            myVS.RangeStatusDecimals = 3
            myVS.ZeroPadding = False
            ' A zero offset leaves the reading unchanged before it is put into the text.
            myVS.ValueOffset = 0

            ' Nothing is cleared before this add, so any pairs the device already carries stay
            ' next to this generic one.
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, myVS)
            ' Exiting here keeps the type-specific pairs below from being added to a version 0
            ' device.
            Exit Sub
        End If

        ' ccs_Type is the raw sensor type. It is mapped to the sensor type enum in the final Else
        ' branch.
        Dim SensorTypeID As Integer = dv.ZWData.ccs_Type

        ' Type 2 is checked against two device models before the generic mapping. Models that
        ' match get on/off style pairs instead of numeric ranges. Any other type 2 device falls
        ' through to the Select below.
        If dv.ZWData.ccs_Type = 2 AndAlso IsHSM100(dv) Then
            ' Motion sensor reporting through the multilevel sensor class
            Dim myVS = New VSPair(ePairStatusControl.Status)
            ' Reading 0 is the only value shown as "No Motion".
            myVS.PairType = VSVGPairType.SingleValue
            ' For this model, type 2 readings are split into exactly two states: 0 here and 1 to
            ' 255 below. A value below 0 or above 255 matches neither status pair.
            myVS.Value = 0
            myVS.Status = "No Motion"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, myVS)

            ' Each pair gets its own new object instead of changing the one just passed to the
            ' helper. The same pattern runs through every branch of this method.
            myVS = New VSPair(ePairStatusControl.Status)
            ' Every non-zero reading from 1 to 255 counts as motion.
            myVS.PairType = VSVGPairType.Range
            myVS.RangeStart = 1
            myVS.RangeEnd = 255
            ' The prefix carries the whole status text here, since the suffix is empty and the
            ' value is left out.
            myVS.RangeStatusPrefix = "Motion"
            myVS.RangeStatusSuffix = ""
            ' IncludeValues is False, so the status reads just "Motion" without the number.
            myVS.IncludeValues = False
            myVS.ValueOffset = 0
            ' This range pair and the single-value pair above are the only status pairs this
            ' branch adds.
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, myVS)

            ' The icon ranges match the status pairs: 0 gives the no-motion icon and 1 to 255 give
            ' the motion icon.
            Dim myVG = New VGPair()
            ' Icons mirror the status split exactly, so for any reading from 0 to 255 the picture
            ' and the text agree.
            myVG.PairType = VSVGPairType.SingleValue
            myVG.Set_Value = 0
            myVG.Graphic = "/images/HomeSeer/status/nomotion.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

            myVG = New VGPair() '2 = VSVGPairType.Range
            myVG.PairType = VSVGPairType.Range
            myVG.RangeStart = 1
            myVG.RangeEnd = 255
            ' For example, a reading of 17 falls in 1 to 255, so it shows motion.gif with the text
            ' "Motion".
            myVG.Graphic = "/images/HomeSeer/status/motion.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

        ElseIf dv.ZWData.ccs_Type = 2 AndAlso IsMIMO(dv) Then
            ' Relay with On/Off buttons
            Dim myVS = New VSPair(ePairStatusControl.Both)
            ' Both makes these pairs status text and clickable controls at once. 255 is sent and
            ' shown as On, 0 as Off.
            myVS.PairType = VSVGPairType.SingleValue
            ' ControlUse tags this pair as the On action, apart from its displayed Status text.
            myVS.ControlUse = ePairControlUse._On
            ' 255 stands for On in this branch. The branch above reads the same raw type 2 value
            ' differently, so 255 means motion there and On here.
            myVS.Value = 255
            myVS.Status = "On"
            myVS.Render = Enums.CAPIControlType.Button
            ' Both buttons share row 1. Off is placed in column 1 and On in column 2, so Off
            ' renders to the left of On.
            myVS.Render_Location.Row = 1
            myVS.Render_Location.Column = 2
            ' Row and column only place the button in the control layout. They do not affect which
            ' value is sent.
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, myVS)

            myVS = New VSPair(ePairStatusControl.Both)
            myVS.PairType = VSVGPairType.SingleValue
            ' The Off pair is tagged _Off and sits in column 1 of the same row as On.
            myVS.ControlUse = ePairControlUse._Off
            ' Only 0 reads Off. Readings from 1 to 254 match no status pair in this branch.
            myVS.Value = 0
            myVS.Status = "Off"
            myVS.Render = Enums.CAPIControlType.Button
            myVS.Render_Location.Row = 1
            myVS.Render_Location.Column = 1
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, myVS)

            ' Only the exact values 255 and 0 have icons. Any other reading shows no icon.
            Dim myVG = New VGPair()
            myVG.PairType = VSVGPairType.SingleValue
            myVG.Set_Value = 255
            myVG.Graphic = "/images/HomeSeer/status/on.gif"
            ' The on icon is tied to 255 only, the same value the On button sends.
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

            myVG = New VGPair()
            myVG.PairType = VSVGPairType.SingleValue
            myVG.Set_Value = 0
            myVG.Graphic = "/images/HomeSeer/status/off.gif"
            ' Here 0 is the only value that shows the off icon, matching the Off button's value.
            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

        Else
            ' Types outside the explicit cases above are mapped through the sensor type enum.
            Dim SensorType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
            ' Only the cast is guarded here. An exception from any pair helper later in this
            ' method is not caught by this block.
            Try
                ' CByte throws when ccs_Type is negative or above 255. Casting a byte to the enum
                ' does not check that the value is defined.
                SensorType = CType(CByte(SensorTypeID), ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
            Catch ex As Exception
                ' An out-of-range type becomes 255 instead of stopping the method.
                SensorType = CType(255, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
            End Try

            ' If no Case matches, no pairs are added for the device.
            Select Case SensorType
                ' Temperatures
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Target_Temperature
                    ' All five temperature types share the same status pair and the same
                    ' thermometer icons.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    ' The icon bands follow the global temperature scale, not the scale the device
                    ' reports. Changing gGlobalTempScaleF only affects devices processed after the
                    ' change.
                    If gGlobalTempScaleF Then
                        ' The lowest Fahrenheit band runs from -50 to 5, so a reading below -50
                        ' matches no thermometer icon.
                        Dim myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = -50
                        myVG.RangeEnd = 5

                        ' Icon names go up by tens from 00 to 110, one per band from coldest to
                        ' hottest.
                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-00.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' Each band starts just above the previous band's end, so a boundary
                        ' reading such as 5 belongs to exactly one band.
                        myVG.RangeStart = 5.00000001
                        ' This band runs from just above 5 up to 16, before the 10-degree bands
                        ' begin.
                        myVG.RangeEnd = 15.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-10.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' Example: 20°F falls in 16 to 25.99999999 and shows Thermometer-20.png.
                        myVG.RangeStart = 16
                        myVG.RangeEnd = 25.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-20.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 26
                        ' Ending each band at .99999999 leaves whole numbers such as 36 to open
                        ' the next band.
                        myVG.RangeEnd = 35.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-30.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 36
                        ' Example: 40°F falls in 36 to 45.99999999 and shows Thermometer-40.png.
                        myVG.RangeEnd = 45.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-40.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 46
                        myVG.RangeEnd = 55.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-50.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 56
                        ' Example: 60°F lies in 56 to 65.99999999, the Thermometer-60 band.
                        myVG.RangeEnd = 65.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-60.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 66
                        ' Example: 72°F falls in 66 to 75.99999999 and shows Thermometer-70.png.
                        myVG.RangeEnd = 75.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-70.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 76
                        myVG.RangeEnd = 85.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-80.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 86
                        ' Example: 90°F lies in 86 to 95.99999999 and shows Thermometer-90.png.
                        myVG.RangeEnd = 95.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-90.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 96
                        ' Fahrenheit bands are 10 degrees wide from 16 up to 96. The outer bands
                        ' are wider, so together they cover -50 to 150.99999999.
                        myVG.RangeEnd = 104.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-100.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' The top band runs from 105 to just under 151, so every reading in that
                        ' stretch shows the hottest icon. Above 151, no icon applies.
                        myVG.RangeStart = 105
                        myVG.RangeEnd = 150.99999999

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-110.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                    Else

                        ' The Celsius bands reuse the same eleven icons and cover -45 to 75.
                        Dim myVG = New VGPair() '2 = VSVGPairType.Range
                        ' Example: -20°C lies in -45 to -15 and shows Thermometer-00. Its
                        ' Fahrenheit equivalent, -4°F, gets the same icon on the other scale.
                        myVG.PairType = VSVGPairType.Range
                        ' -45°C is about -49°F, close to the -50 start of the Fahrenheit scale.
                        myVG.RangeStart = -45
                        ' -15°C is exactly 5°F, the end of the first Fahrenheit band, so both
                        ' scales change icon at the same temperature.
                        myVG.RangeEnd = -15

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-00.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' Starting just above -15 keeps a reading of exactly -15 in the first
                        ' band.
                        myVG.RangeStart = -14.999999
                        ' The inner Celsius bounds are the Fahrenheit values 15, 25 … 95 converted
                        ' with (F − 32) × 5/9. For example, (15 − 32) × 5/9 ≈ -9.44 and (45 − 32)
                        ' × 5/9 ≈ 7.22.
                        myVG.RangeEnd = -9.44

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-10.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' Starting just above -9.44 keeps a reading of exactly -9.44 in the
                        ' Thermometer-10 band.
                        myVG.RangeStart = -9.43999999
                        ' -3.88 is 25°F: (25 − 32) × 5/9 ≈ -3.889, cut to two decimals.
                        myVG.RangeEnd = -3.88

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-20.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = -3.8799999
                        ' 1.66 is 35°F: (35 − 32) × 5/9 ≈ 1.667, cut to two decimals so that 1.67
                        ' can open the next band.
                        myVG.RangeEnd = 1.66

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-30.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 1.67
                        ' 7.22 is 45°F, the same boundary as the Fahrenheit Thermometer-40 band.
                        myVG.RangeEnd = 7.22

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-40.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 7.23
                        ' 12.77 is 55°F: (55 − 32) × 5/9 ≈ 12.78, set to 12.77 so that 12.78 can
                        ' open the next band.
                        myVG.RangeEnd = 12.77

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-50.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 12.78
                        ' 18.33 is 65°F: (65 − 32) × 5/9 ≈ 18.33.
                        myVG.RangeEnd = 18.33

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-60.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' Example: 20°C lies in 18.34 to 23.88 and shows Thermometer-70. 68°F, the
                        ' Fahrenheit equivalent, gets the same icon on the Fahrenheit scale.
                        myVG.RangeStart = 18.34
                        myVG.RangeEnd = 23.88

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-70.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 23.89
                        ' 29.44 is 85°F: (85 − 32) × 5/9 ≈ 29.44.
                        myVG.RangeEnd = 29.44

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-80.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 29.45
                        ' This band ends at 35, which is 95°F. That matches the Fahrenheit
                        ' Thermometer-90 band, which ends just under 96.
                        myVG.RangeEnd = 35

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-90.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' 35 is 95°F. From here on the bands end at 40 and 75 instead of
                        ' continuing the 10°F steps.
                        myVG.RangeStart = 35.0000001
                        ' 40°C is 104°F, so this band lines up with the Fahrenheit Thermometer-100
                        ' band of 96 to 104.99999999.
                        myVG.RangeEnd = 40
                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-100.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 40.0000001
                        ' The hottest Celsius band runs to 75, about 167°F. A reading above 75
                        ' matches no thermometer icon.
                        myVG.RangeEnd = 75

                        myVG.Graphic = "/images/HomeSeer/status/Thermometer-110.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                    End If

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose
                    ' General purpose values get only the helper's status pair, called with
                    ' argument 0. No icon is added.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance ' Percentage or Lux
                    ' Luminance is treated as a percentage when no scale is set or the scale is 0.
                    ' Any other scale uses the lux bands.
                    If (dv.ZWData.ScaleSet AndAlso dv.ZWData.ccs_Scale = 0) OrElse Not dv.ZWData.ScaleSet Then
                        ' Status pairs are cleared before adding, so pairs written for the other
                        ' luminance scale on an earlier run do not remain. No other sensor type
                        ' clears first.
                        hs.DeviceVSP_ClearAll(dv.dvRef, True)
                        ' The percentage status pair is built here directly. The lux branch gets
                        ' its status pair from the shared helper instead.
                        Dim myVS = New VSPair(ePairStatusControl.Status) '1
                        myVS.PairType = VSVGPairType.Range
                        myVS.RangeStart = Int32.MinValue
                        myVS.RangeEnd = Int32.MaxValue
                        ' With no prefix, the text is the number followed by the scale text
                        ' substituted for @S@.
                        myVS.RangeStatusPrefix = ""
                        ' HasScale lets the @S@ token in the suffix be replaced with the device's
                        ' scale text. The number itself is shown with no decimals.
                        myVS.RangeStatusSuffix = " @S@"
                        myVS.IncludeValues = True

                        myVS.ValueOffset = 0
                        ' With zero decimals, a reading such as 45.6 is shown without a fractional
                        ' part.
                        myVS.RangeStatusDecimals = 0
                        myVS.ZeroPadding = False
                        myVS.HasScale = True
                        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, myVS)

                        ' Icon pairs are also cleared, for the same reason as the status pairs.
                        hs.DeviceVGP_ClearAll(dv.dvRef, True)
                        Dim myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' The percentage bands run from 0 to 101, so a reading of exactly 100
                        ' still gets an icon.
                        myVG.RangeStart = 0
                        ' Example: a reading of 45 falls in 30.00000001 to 47 and shows
                        ' luminance-43-75.png. A negative percentage matches no band and shows no
                        ' icon.
                        myVG.RangeEnd = 5
                        myVG.Graphic = "/images/HomeSeer/status/luminance-00.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 5.00000001
                        myVG.RangeEnd = 10
                        ' Each percentage band starts just above the previous end, so a boundary
                        ' reading such as 10 stays in the lower band.
                        myVG.Graphic = "/images/HomeSeer/status/luminance-6-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 10.00000001
                        myVG.RangeEnd = 23
                        myVG.Graphic = "/images/HomeSeer/status/luminance-18-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 23.00000001
                        myVG.RangeEnd = 26
                        ' The bands are uneven, from 3 units wide (23 to 26) up to 17 (30 to 47),
                        ' to line up with the fixed set of icon images.
                        myVG.Graphic = "/images/HomeSeer/status/luminance-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 26.00000001
                        myVG.RangeEnd = 30
                        myVG.Graphic = "/images/HomeSeer/status/luminance-31-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 30.00000001
                        myVG.RangeEnd = 47
                        myVG.Graphic = "/images/HomeSeer/status/luminance-43-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 47.00000001
                        myVG.RangeEnd = 51
                        ' Example: a reading of exactly 50 lies in 47.00000001 to 51 and shows
                        ' luminance-50.png.
                        myVG.Graphic = "/images/HomeSeer/status/luminance-50.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 51.00000001
                        myVG.RangeEnd = 57
                        myVG.Graphic = "/images/HomeSeer/status/luminance-56-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 57.00000001
                        myVG.RangeEnd = 73
                        myVG.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 73.00000001
                        myVG.RangeEnd = 76
                        ' Example: 75 percent falls in 73.00000001 to 76 and shows
                        ' luminance-75.png.
                        myVG.Graphic = "/images/HomeSeer/status/luminance-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 76.00000001
                        myVG.RangeEnd = 82
                        myVG.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 82.00000001
                        myVG.RangeEnd = 94
                        myVG.Graphic = "/images/HomeSeer/status/luminance-93-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 94.00000001
                        myVG.RangeEnd = 101
                        myVG.Graphic = "/images/HomeSeer/status/luminance-100.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                    Else ' Lux
                        ' The clear must come before the helper call, or the pair the helper adds
                        ' would be removed again.
                        hs.DeviceVSP_ClearAll(dv.dvRef, True)
                        ' The lux status text comes from the shared helper with argument 3, not
                        ' from the custom @S@ pair used for percentages.
                        Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)

                        ' Icons are cleared here so that the lux bands below replace any
                        ' percentage bands left by an earlier run.
                        hs.DeviceVGP_ClearAll(dv.dvRef, True)
                        Dim myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' The lowest lux band is open at the bottom, so any reading up to 0.002
                        ' shows the darkest icon.
                        myVG.RangeStart = Int32.MinValue
                        myVG.RangeEnd = 0.002
                        myVG.Graphic = "/images/HomeSeer/status/luminance-00.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        ' Each lux band starts a tiny fraction above the previous end, so a
                        ' boundary reading such as 0.01 lands in the lower band.
                        myVG.RangeStart = 0.00200000001
                        myVG.RangeEnd = 0.01
                        myVG.Graphic = "/images/HomeSeer/status/luminance-6-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 0.0100000001
                        ' The low bands are narrow, from 0.01 to 0.27 and 0.27 to 1, which spreads
                        ' several icons over very dim readings.
                        myVG.RangeEnd = 0.27
                        myVG.Graphic = "/images/HomeSeer/status/luminance-18-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 0.2700000001
                        myVG.RangeEnd = 1
                        myVG.Graphic = "/images/HomeSeer/status/luminance-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 1.00000001
                        ' Example: 2 lux falls in 1.00000001 to 3.4 and shows luminance-31-25.png.
                        myVG.RangeEnd = 3.4
                        myVG.Graphic = "/images/HomeSeer/status/luminance-31-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 3.400000001
                        ' The bands shared by all models end at 100 lux. The bands above 100
                        ' depend on the model.
                        myVG.RangeEnd = 50
                        myVG.Graphic = "/images/HomeSeer/status/luminance-43-75.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 50.00000001
                        ' Example: 75 lux falls in 50.00000001 to 80 and shows luminance-50.png,
                        ' whatever the model.
                        myVG.RangeEnd = 80
                        myVG.Graphic = "/images/HomeSeer/status/luminance-50.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        myVG = New VGPair() '2 = VSVGPairType.Range
                        myVG.PairType = VSVGPairType.Range
                        myVG.RangeStart = 80.00000001
                        ' 100 lux is the last value in the shared bands. Every model branch below
                        ' starts at 100.00000001.
                        myVG.RangeEnd = 100
                        myVG.Graphic = "/images/HomeSeer/status/luminance-56-25.png"
                        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                        ' This check runs before the G2 check. A device for which both checks are
                        ' true gets this scale, which tops out at 250.
                        If Me.IsHSFLS100(dv) Then
                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 100.00000001
                            ' Example on this model: 150 lux falls in 100.00000001 to 200 and
                            ' shows luminance-68-75.png.
                            myVG.RangeEnd = 200
                            myVG.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 200.00000001
                            ' Example on this model: 230 lux lies in 200.00000001 to 240 and shows
                            ' luminance-81-25.png.
                            myVG.RangeEnd = 240
                            myVG.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 240.00000001
                            ' On this model, a reading above 250 matches no band and shows no
                            ' icon.
                            myVG.RangeEnd = 250
                            myVG.Graphic = "/images/HomeSeer/status/luminance-100.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                        ElseIf Me.IsHSFLS100G2(dv) Then
                            ' This model's scale tops out at 900.
                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 100.00000001
                            ' This model reuses the same three icons as the branch above,
                            ' stretched over 100 to 900.
                            myVG.RangeEnd = 400
                            myVG.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 400.00000001
                            ' Example: 500 lux on this model lies in 400.00000001 to 600 and shows
                            ' luminance-81-25.png.
                            myVG.RangeEnd = 600
                            myVG.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 600.00000001
                            ' A reading above 900 on this model matches no band and shows no icon.
                            myVG.RangeEnd = 900
                            myVG.Graphic = "/images/HomeSeer/status/luminance-100.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                        Else
                            ' All other models are covered from 100 up to Int32.MaxValue, spread
                            ' over five icons.
                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 100.00000001
                            ' Unlike the two model branches, this one adds luminance-75 and
                            ' luminance-93-75 to the upper bands.
                            myVG.RangeEnd = 450
                            myVG.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 450.00000001
                            myVG.RangeEnd = 800
                            myVG.Graphic = "/images/HomeSeer/status/luminance-75.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 800.00000001
                            ' Example: 900 lux falls in 800.00000001 to 1000 and shows
                            ' luminance-81-25.png.
                            myVG.RangeEnd = 1000
                            myVG.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 1000.00000001
                            ' Example: 5,000 lux falls in 1000.00000001 to 25000 and shows
                            ' luminance-93-75.png.
                            myVG.RangeEnd = 25000
                            myVG.Graphic = "/images/HomeSeer/status/luminance-93-75.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                            myVG = New VGPair() '2 = VSVGPairType.Range
                            myVG.PairType = VSVGPairType.Range
                            myVG.RangeStart = 25000.00000001
                            ' An open top end, so very bright readings still get the brightest
                            ' icon.
                            myVG.RangeEnd = Int32.MaxValue
                            myVG.Graphic = "/images/HomeSeer/status/luminance-100.png"
                            Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                        End If
                    End If
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Power ' Power Sensor
                    ' Power passes 3 to the helper, the same argument as lux, solar radiation and
                    ' current, and gets one fixed icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    ' Most remaining types use one icon that spans the full Int32 range, so every
                    ' reading shows the same icon.
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    ' electricity.gif is shared by power, voltage and current, so these three
                    ' types show the same picture.
                    myVG.Graphic = "/images/HomeSeer/status/electricity.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Relative_Humidity, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Humidity ' Relative humidity; Soil humidity
                    ' Relative and soil humidity share one branch, so both pass argument 0 and get
                    ' the water icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    ' water.gif is also used by rain rate and moisture further down.
                    myVG.Graphic = "/images/HomeSeer/status/water.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Smoke_Density ' Smoke
                    ' Smoke density passes argument 0, as general purpose and humidity do.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    ' The smoke icon stays the same whatever the reading.
                    myVG.Graphic = "/images/HomeSeer/status/smoke.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity ' Velocity 
                    ' Within this Select, only temperature, luminance and direction change the
                    ' icon with the reading. Velocity keeps one fixed icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/velocity.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Direction ' Direction angle
                    ' Direction takes the helper's status pair with argument 0, then adds sixteen
                    ' sector icons and a second band for north.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    ' Direction uses 16 compass sectors of 22.5 degrees. Each sector is centred on
                    ' its heading, so the bounds fall at odd multiples of 11.25. For example, NE
                    ' covers 33.75 to 56.25, which is 45 ± 11.25.
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 0
                    ' 11.2499999999 stops just short of 11.25, so a reading of exactly 11.25
                    ' belongs to NNE.
                    myVG.RangeEnd = 11.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_N.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 11.25
                    myVG.RangeEnd = 33.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_NNE.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 33.75
                    myVG.RangeEnd = 56.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_NE.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 56.25
                    ' Each sector here follows the same 22.5-degree step: 56.25 + 22.5 = 78.75,
                    ' where the next sector starts.
                    myVG.RangeEnd = 78.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_ENE.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 78.75
                    ' Example: a reading of 90 falls in 78.75 to 101.2499999999 and shows
                    ' wind_E.png.
                    myVG.RangeEnd = 101.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_E.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 101.25
                    myVG.RangeEnd = 123.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_ESE.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 123.75
                    myVG.RangeEnd = 146.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_SE.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 146.25
                    ' Example: 160 lies in 146.25 to 168.7499999999 and shows wind_SSE.png.
                    myVG.RangeEnd = 168.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_SSE.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 168.75
                    ' Example: 180 lies in 168.75 to 191.2499999999, the south sector.
                    myVG.RangeEnd = 191.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_S.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 191.25
                    myVG.RangeEnd = 213.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_SSW.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 213.75
                    ' Example: 225 lies in 213.75 to 236.2499999999 and shows wind_SW.png.
                    myVG.RangeEnd = 236.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_SW.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 236.25
                    myVG.RangeEnd = 258.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_WSW.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 258.75
                    ' Example: 270 lies in 258.75 to 281.2499999999 and shows wind_W.png.
                    myVG.RangeEnd = 281.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_W.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 281.25
                    myVG.RangeEnd = 303.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_WNW.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 303.75
                    ' Example: 315 falls in 303.75 to 326.2499999999, the north-west sector.
                    myVG.RangeEnd = 326.2499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_NW.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 326.25
                    myVG.RangeEnd = 348.7499999999
                    myVG.Graphic = "/images/HomeSeer/status/wind_NNW.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                    myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = 348.75
                    ' North appears twice, for 348.75 to 360.99 and for 0 to 11.25. A reading of
                    ' exactly 360 still shows north.
                    myVG.RangeEnd = 360.9999999999
                    ' A negative angle, or one above 360.9999999999, matches none of the sectors
                    ' and gets no icon.
                    myVG.Graphic = "/images/HomeSeer/status/wind_N.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure ' Atmospheric / Barometric Pressure
                    ' Atmospheric and barometric pressure share one branch, helper argument 1 and
                    ' the pressure icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/pressure.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Solar_Radiation ' Solar Radiation W/m2
                    ' Solar radiation passes 3 and shows radiation.png for every reading.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/radiation.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate ' Rain Rate mm/hr
                    ' Rain rate passes 2, as do weight, tank capacity, time, radon and the body
                    ' composition types.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/water.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level ' Tide Level m
                    ' Tide level passes 1 and uses tide.gif for every reading.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/tide.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight ' Weight Kg
                    ' Weight passes 2. The body composition types below pass the same 2 but use
                    ' body.png, not weight.png.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/weight.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Voltage ' Voltage Measures volt V
                    ' Voltage passes 1 while current passes 3, though both show electricity.gif.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/electricity.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Current 'Current Measures A
                    ' Current shares its helper argument with power and its icon with both power
                    ' and voltage.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue

                    myVG.Graphic = "/images/HomeSeer/status/electricity.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level ' CO2 Level
                    ' CO2 level passes 1 and shows CO2.gif for every reading.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/CO2.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow ' Air Flow
                    ' Air flow passes 1 and has a single airflow icon over the full Int32 span.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/airflow.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity 'Tank Capacity measures liter (L) ,Percentage 
                    ' Tank capacity passes 2 and shows the same tank icon at any level.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/tank-capacity.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance 'Distance (m)
                    ' Distance passes 3 and shows distance.png for every reading.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue

                    myVG.Graphic = "/images/HomeSeer/status/distance.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Methane_Density_CH4 'Methane Density (CH4)
                    ' Methane is one of four types that pass 4 to the helper, with VOC, carbon
                    ' monoxide and soil salinity. No other case passes 4.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/methane.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Volatile_Organic_Compound 'Volatile Organic Compound (VOC) level
                    ' VOC passes 4 and gets its own organic compound icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/organic_compound.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Carbon_Monoxide_CO_Level 'Carbon Monoxide (CO) Level
                    ' Carbon monoxide shows alarmco.png for every reading, so the icon does not
                    ' change with the level.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/alarmco.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Salinity 'Soil Salinity
                    ' Soil salinity shares soil.png with soil reactivity, which passes 1 instead
                    ' of 4.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 4)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/soil.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Muscle_Mass, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Fat_Mass, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Bone_Mass, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Total_Body_Water ' Muscle Mass, Fat Mass, Bone Mass, Total Body Water (Kg)
                    ' Four body composition types share one branch, helper argument 2 and
                    ' body.png.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/body.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_X_Axis, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Y_Axis, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Z_Axis ' Acceleration X,Y or Z Axis
                    ' All three acceleration axes share argument 3 and the angle-position icon, so
                    ' the axes look the same.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/angle-position.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)


                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rotation ' Rotation
                    ' Rotation passes 1 and shows rotate.png whatever the value.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/rotate.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Intensity, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Magnitude 'Seismic Intensity and Seismic Magnitude
                    ' Seismic intensity and magnitude share one branch, helper argument 3 and the
                    ' seismic icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/seismic.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Ultraviolet ' Ultraviolet
                    ' Ultraviolet passes 1 and shows one ultraviolet icon over the full range.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/ultraviolet.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Resistivity ' Electrical Resistivity
                    ' Electrical resistivity passes 1, while conductivity below passes 0.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/resistance.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Conductivity ' Electrical Conductivity
                    ' Conductivity passes 0 and has its own icon path, separate from the one used
                    ' by power, voltage and current.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/Electricity.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Loudness ' Loudness
                    ' Loudness passes 0 and keeps the loudness icon at any level.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/loudness.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Moisture ' Moisture
                    ' Moisture passes 3, unlike humidity's 0, but shows the same water.gif.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/water.gif"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Frequency ' Frequency
                    ' Frequency passes 3 and shows frequency.png for every reading.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/frequency.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Time ' Time (s)
                    ' Time passes 2 and shows the clock icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/clock.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                ' PM2.5, formaldehyde and radon get only the status pair from the helper, with no
                ' icon.
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Particulate_Matter_2_5 ' Particulate Matter 2.5
                    ' PM2.5 and formaldehyde pass 0, while radon passes 2. None of the three gets
                    ' an icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Formaldehyde_CH2O_Level ' Formaldehyde (CH2O) Level
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Radon_Concentration ' Radon Concentration 
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 2)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Reactivity ' Soil Reactivity  
                    ' Soil reactivity passes 1 and shares soil.png with soil salinity.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 1)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range

                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue

                    myVG.Graphic = "/images/HomeSeer/status/soil.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)
                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Heart_Rate ' Heart Rate
                    ' Heart rate passes 0 and shows heart.png for every reading.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/heart.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)



                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Blood_Pressure ' Blood Pressure
                    ' Blood pressure passes 0 and has its own blood pressure icon.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)

                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/blood_pressure.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Basic_Metabolic_Rate ' Basic Metabolic Rate
                    ' Basic metabolic rate passes 3 yet shares body.png with the body composition
                    ' types and body mass index.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 3)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/body.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

                Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Body_Mass_Index ' Body Mass Index
                    ' Body mass index passes 0 and uses body.png. It is the last case, so any
                    ' other enum value, including the fallback 255, adds nothing unless an earlier
                    ' case matched it.
                    Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(dv, 0)
                    Dim myVG = New VGPair() '2 = VSVGPairType.Range
                    myVG.PairType = VSVGPairType.Range
                    myVG.RangeStart = Int32.MinValue
                    myVG.RangeEnd = Int32.MaxValue
                    myVG.Graphic = "/images/HomeSeer/status/body.png"
                    Default_VG_Pairs_AddUpdateUtil(dv.dvRef, myVG)

            End Select
        End If
    End Sub


End Class
End Namespace
