' Builds the HomeSeer value/status and value/graphic pairs for one Z-Wave color control device,
' choosing a layout from the device's color component subtype. It first checks the device, then
' rewrites a raw version 2 capability reply into a plain list of supported subtypes and saves the
' device. Only then does it add pairs. Manufacturer IDs 30 and 12 get a fixed grid of preset color
' buttons, whatever their subtype. Other devices get an index range for the indexed subtype,
' Off/On buttons with a level slider for single channels, or a full color picker for subtype 9.
' Any exception is swallowed, so a failure ends the work silently.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace HSPI_ZWave
Partial Class clsZwave
#Region "ZWave Device Classes"

#Region "Private Utility routines"

    ''' <summary>
    ''' Handles one device record, reading its ZWData and ZWRoot fields. Each pair is passed to
    ''' Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil together with zd.dvRef, so
    ''' the device must already have a HomeSeer reference.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_COLOR_CONTROL(ByRef zd As clsZWaveDevice)

        If zd Is Nothing Then Exit Sub
        ' A record that is neither parent nor child gets no pairs and no support-byte conversion.
        If zd.PARENT = False And zd.CHILD = False Then Exit Sub

        ' The Catch below is empty. An exception partway through leaves in place any pairs already
        ' handed off, and the caller sees no error.
        Try
            If zd.ZWData Is Nothing Then Exit Sub
            If zd.ZWData.Support_Byte Is Nothing Then Exit Sub
            ' An empty Support_Byte array ends the method here. This also catches an earlier
            ' conversion that found no supported bits.
            If zd.ZWData.Support_Byte.Length < 1 Then Exit Sub
            ' The first two bytes identify the raw version 2 report. After conversion the array
            ' holds only values 0 to 15, so byte 0 can never be &H33 again, and this block runs at
            ' most once per stored device.
            If zd.ZWData.Support_Byte.Length >= 2 AndAlso zd.ZWData.Support_Byte(0) = &H33 AndAlso zd.ZWData.Support_Byte(1) = &H2 Then
                'Version 2 color control returns the supported components as a bit mask.
                'Byte 2 holds subtypes 0 through 7 and byte 3 holds subtypes 8 through 15.
                'Here the mask is turned into a list of the supported subtypes.
                Dim nsb As New List(Of Byte)
                ' Reads mask byte 2, and byte 3 when present. With a length of 2 the loop runs
                ' zero times, a length of 3 reads only byte 2, and bytes past index 3 are ignored.
                For j As Integer = 2 To Math.Min(3, zd.ZWData.Support_Byte.Length - 1)
                    For i As Byte = &H0 To 7
                        ' Math.Pow gives a Double, which Option Strict Off lets the And combine
                        ' with the byte. For example, byte 2 = &H1C sets bits 2, 3 and 4, giving
                        ' subtypes 2, 3 and 4. Byte 3 = &H05 sets bits 0 and 2, giving subtypes 8
                        ' and 10.
                        If (Math.Pow(2, i) And zd.ZWData.Support_Byte(j)) <> 0 Then
                            Dim v As Byte
                            If (j = 2) Then
                                v = i
                            Else
                                v = i + 8
                            End If
                            nsb.Add(v)
                        End If
                    Next
                Next
                ' The raw reply is replaced by the list, so later code reading Support_Byte sees
                ' subtype numbers rather than the mask.
                zd.ZWData.Support_Byte = nsb.ToArray()
                ' Saves the device so the converted list is stored with it, not just held in
                ' memory.
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)

            End If

            ' Only ccs_Type 1 produces pairs, and subtypes above 9 produce none.
            If zd.ZWData.ccs_Type <> 1 Then Exit Sub
            If zd.ZWData.ccs_SubType > 9 Then Exit Sub
            Dim v3ColorChanels(2) As Boolean
            Dim spair As VSVGPairs.VSPair
            Dim gPair As VSVGPairs.VGPair
            ' The numeric subtype is cast straight to the enum. colorname is built from the enum
            ' member's name, turning underscores into spaces, so it can be matched against strings
            ' such as "Warm White" in the Select Case blocks below.
            Dim ccsn As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID = zd.ZWData.ccs_SubType
            Dim colorname As String = ccsn.ToString.Replace("_", " ")
            ' Subtypes 0 to 8 are treated as single channels or as the index. Subtype 9 falls to
            ' the color picker branch.
            If CInt(zd.ZWData.ccs_SubType) < 9 Then
                'Do the standard color controll pairs

                If zd.ZWRoot.Manufacturer_ID = 30 Or zd.ZWRoot.Manufacturer_ID = 12 Then
                    'Intermatic RGB lights do not respond on get for color values and do not load with on/off. 
                    'So here we will create pairs to control RGB values.

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    ' Eight single-value buttons follow, with values 0 to 7 in a two-row grid. Row
                    ' 1 holds Off, Red, Green and Blue, and row 2 holds Magenta, Yellow, Cyan and
                    ' White. Each value is the button's position, so value 5 is row 2, column 2,
                    ' "Yellow".
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 1
                    spair.Render_Location.Column = 1
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 0
                    spair.Status = "Off"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)


                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 1
                    spair.Render_Location.Column = 2
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 1
                    spair.Status = "Red"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 1
                    spair.Render_Location.Column = 3
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 2
                    spair.Status = "Green"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 1
                    spair.Render_Location.Column = 4
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 3
                    spair.Status = "Blue"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    ' Second row of the preset grid, for values 4 to 7.
                    spair.Render_Location.Row = 2
                    spair.Render_Location.Column = 1
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 4
                    spair.Status = "Magenta"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 2
                    spair.Render_Location.Column = 2
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 5
                    spair.Status = "Yellow"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 2
                    spair.Render_Location.Column = 3
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 6
                    spair.Status = "Cyan"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    spair.Render_Location.Row = 2
                    spair.Render_Location.Column = 4
                    spair.Render_Location.ColumnSpan = 1
                    spair.Value = 7
                    spair.Status = "White"
                    spair.Render = Enums.CAPIControlType.Button
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)

                    ' Leaving here skips every subtype-specific pair, so these devices get only
                    ' the eight preset buttons.
                    Exit Sub
                Else
                    Select Case ccsn
                        Case ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Indexed

                            If zd.ZWRoot.Manufacturer_ID = 30 Or zd.ZWRoot.Manufacturer_ID = 12 Then
                                Exit Select
                            Else
                                ' The indexed subtype gets one range pair spanning columns 2 and
                                ' 3. Any value from 0 to 255 is shown with the prefix, for example
                                ' 12 becomes "Color Index 12".
                                spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                                spair.PairType = VSVGPairs.VSVGPairType.Range
                                spair.Render_Location.Row = 1
                                spair.Render_Location.Column = 2
                                spair.Render_Location.ColumnSpan = 2
                                spair.RangeStart = 0
                                spair.RangeEnd = 255
                                spair.ValueOffset = 0
                                spair.RangeStatusPrefix = "Color Index "
                                spair.RangeStatusSuffix = ""
                                spair.Render = Enums.CAPIControlType.Values
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)
                                Exit Select
                            End If
                        Case Else
                            If (ccsn = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Red) Then v3ColorChanels(0) = True
                            If (ccsn = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Green) Then v3ColorChanels(1) = True
                            If (ccsn = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Blue) Then v3ColorChanels(2) = True
                            ' A single channel gets row 1 laid out as Off in column 1, a level
                            ' slider in columns 2 and 3, and On in column 4. Value 255 is the On
                            ' button.
                            spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            spair.Render_Location.Row = 1
                            spair.Render_Location.Column = 4
                            spair.Render_Location.ColumnSpan = 1
                            spair.Value = 255
                            spair.Status = "On"
                            spair.Render = Enums.CAPIControlType.Button
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)
                            ' Only the two white channels get a status image for full on. Red,
                            ' green and blue rely on the range graphic added further down.
                            Select Case colorname
                                Case "Warm White"
                                    gPair = New VSVGPairs.VGPair
                                    gPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    gPair.Set_Value = 255
                                    gPair.Graphic = "/images/HomeSeer/status/white-warm.png"
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                                Case "Cold White"
                                    gPair = New VSVGPairs.VGPair
                                    gPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    gPair.Set_Value = 255
                                    gPair.Graphic = "/images/HomeSeer/status/white-cold.png"
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                            End Select
                            ' Value 0 is the Off button, added after On but placed in column 1.
                            spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                            spair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            spair.Render_Location.Row = 1
                            spair.Render_Location.Column = 1
                            spair.Render_Location.ColumnSpan = 1
                            spair.Value = 0
                            spair.Status = "Off"
                            spair.Render = Enums.CAPIControlType.Button
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)
                            ' The white channels also get an image for value 0. Intermediate
                            ' levels of a white channel get no graphic from this method.
                            Select Case colorname
                                Case "Warm White"
                                    gPair = New VSVGPairs.VGPair
                                    gPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    gPair.Set_Value = 0
                                    gPair.Graphic = "/images/HomeSeer/status/white-warm.png"
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                                Case "Cold White"
                                    gPair = New VSVGPairs.VGPair
                                    gPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    gPair.Set_Value = 0
                                    gPair.Graphic = "/images/HomeSeer/status/white-cool.png"
                                    Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                            End Select
                            ' Devices with manufacturer IDs 30 or 12 never reach this check,
                            ' because they left the method earlier.
                            If zd.ZWRoot.Manufacturer_ID = 30 Or zd.ZWRoot.Manufacturer_ID = 12 Then
                                Exit Select
                            Else
                                spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                                spair.PairType = VSVGPairs.VSVGPairType.Range
                                spair.Render_Location.Row = 1
                                spair.Render_Location.Column = 2
                                spair.Render_Location.ColumnSpan = 2
                                ' The slider runs from 1 to 254 so that it does not overlap the
                                ' Off (0) and On (255) buttons. For the red channel at 128, the
                                ' status reads "Red Level 128".
                                spair.RangeStart = 1
                                spair.RangeEnd = 254
                                spair.ValueOffset = 0
                                spair.IncludeValues = True
                                spair.RangeStatusPrefix = colorname & " Level "
                                spair.RangeStatusSuffix = ""
                                spair.Render = Enums.CAPIControlType.ValuesRangeSlider
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)
                                ' Red, green and blue each get one graphic covering 0 to 255, so
                                ' the image stays the same at every level, including Off and On.
                                ' The white cases add nothing here.
                                Select Case colorname
                                    Case "Green"
                                        gPair = New VSVGPairs.VGPair
                                        gPair.PairType = VSVGPairs.VSVGPairType.Range
                                        gPair.RangeStart = 0
                                        gPair.RangeEnd = 255
                                        gPair.Graphic = "/images/HomeSeer/status/green.png"
                                        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                                    Case "Blue"
                                        gPair = New VSVGPairs.VGPair
                                        gPair.PairType = VSVGPairs.VSVGPairType.Range
                                        gPair.RangeStart = 0
                                        gPair.RangeEnd = 255
                                        gPair.Graphic = "/images/HomeSeer/status/blue.png"
                                        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                                    Case "Red"
                                        gPair = New VSVGPairs.VGPair
                                        gPair.PairType = VSVGPairs.VSVGPairType.Range
                                        gPair.RangeStart = 0
                                        gPair.RangeEnd = 255
                                        gPair.Graphic = "/images/HomeSeer/status/red.png"
                                        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
                                    Case "Warm White"

                                    Case "Cold White"

                                End Select
                            End If

                            Exit Select
                    End Select
                End If
            Else
                ' Subtype 9 gets a single color picker spanning six columns of row 1, marked with
                ' ControlUse so HomeSeer treats it as a color control. The value is a number
                ' rather than a list of steps, because IncludeValues is False.
                spair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                spair.PairType = VSVGPairs.VSVGPairType.Range
                spair.Render_Location.Row = 1
                spair.Render_Location.Column = 1
                spair.Render_Location.ColumnSpan = 6
                spair.RangeStart = 0
                ' 256 ^ 3 - 1 = 16,777,215, the largest value that fits in three bytes of 0 to
                ' 255. The ^ operator yields a Double that is assigned to the range end.
                spair.RangeEnd = 256 ^ 3 - 1
                spair.ValueOffset = 0
                spair.IncludeValues = False
                spair.RangeStatusPrefix = "Custom Color"
                spair.RangeStatusSuffix = ""
                spair.Render = Enums.CAPIControlType.Color_Picker
                spair.ControlUse = ePairControlUse._ColorControl
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, spair)
                ' One graphic covers the whole picker range, so every chosen color shows the same
                ' status image.
                gPair = New VSVGPairs.VGPair
                gPair.PairType = VSVGPairs.VSVGPairType.Range
                gPair.RangeStart = 0
                gPair.RangeEnd = 256 ^ 3 - 1
                gPair.Graphic = "/images/HomeSeer/status/custom-color.png"
                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPair)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region


#End Region

End Class

End Namespace
