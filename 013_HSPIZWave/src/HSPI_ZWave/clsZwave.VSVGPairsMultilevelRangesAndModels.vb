' Builds HomeSeer value/status and value/graphic pairs for Z-Wave devices: an open-ended numeric
' status range for multilevel sensors, and fixed button, slider and image layouts for a blind
' device and a fan controller. It also checks that a multilevel switch reports version 3 or later
' with enough support bytes before the primary and secondary checks read those bytes. Each pair
' builder returns at once unless the device is a parent or child. The blind and fan builders first
' clear every existing status and graphic pair on the device. They then add new pairs one at a
' time, keyed by dvRef, through Default_VS_Pairs_AddUpdateUtil and Default_VG_Pairs_AddUpdateUtil.
Imports Newtonsoft.Json.Linq
Imports Scheduler
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Friend Class clsZwave


#Region "Specific Status Graphics Updiming"

    ''' <summary>
    ''' Only certain Command Class & Commands should create a Status Pairing and Graphic.
    ''' </summary>
    ''' <remarks>Labeled like HS3 example</remarks>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SENSOR_MULTILEVEL_StandardRangePair(ByRef dv As clsZWaveDevice, RangeStatusDecimals As Integer)
        ' Pairs are only attached to parent or child devices; any other device, or Nothing, leaves
        ' HomeSeer untouched.
        If dv Is Nothing Then Exit Sub
        If dv.PARENT Or dv.CHILD Then
        Else
            Exit Sub
        End If

        ' Status-only pair, so it adds display text and no control button.
        Dim p As New VSVGPairs.VSPair(ePairStatusControl.Status)
        p.PairType = VSVGPairs.VSVGPairType.Range
        ' The bounds are the full Int32 range, so this single pair formats any value the device
        ' reports.
        p.RangeStart = -2147483648
        p.RangeEnd = 2147483647
        p.RangeStatusPrefix = ""
        ' The suffix token is used together with HasScale below, and IncludeValues makes the
        ' number itself appear before it.
        p.RangeStatusSuffix = " @S@"
        p.IncludeValues = True
        p.ValueOffset = 0
        ' The caller decides how many decimals are shown, so each sensor type can keep its own
        ' precision.
        p.RangeStatusDecimals = RangeStatusDecimals
        p.ZeroPadding = False
        p.HasScale = True
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, p)


    End Sub

    ''' <summary>
    ''' Returns True only when the version and population check passes and the first entry of
    ''' support_byte_switch_multilevel is 1 through 7. For example, 3 gives True, while 0 or 8 gives
    ''' False.
    ''' </summary>
    Private Function SWITCH_MULTILEVEL_SUPPORTED_Primary_Valid(ByRef zd As clsZWaveDevice) As Boolean

        If SWITCH_MULTILEVEL_V3_and_POPULATED(zd) = False Then Return False


        Try


            ' Only index 0 is read here. An empty or missing array throws, and the Catch turns
            ' that into False.
            Select Case zd.ZWData.support_byte_switch_multilevel(0)
                Case 0
                    Return False
                Case 1, 2, 3, 4, 5, 6, 7
                    Return True
                Case Else
                    Return False
            End Select


        Catch ex As Exception
            ' Any exception during the lookup counts as unsupported rather than reaching the
            ' caller.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same rule as the primary check, but it reads Support_Byte at index 1. The population check
    ''' already requires more than one element, so that index exists.
    ''' </summary>
    Private Function SWITCH_MULTILEVEL_SUPPORTED_Secondary_Valid(ByRef zd As clsZWaveDevice) As Boolean

        If SWITCH_MULTILEVEL_V3_and_POPULATED(zd) = False Then Return False


        Try


            Select Case zd.ZWData.Support_Byte(1)
                Case 0
                    Return False
                Case 1, 2, 3, 4, 5, 6, 7
                    Return True
                Case Else
                    Return False
            End Select


        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fails on a missing device or missing ZWData. A stored version below 3, or 255, triggers a
    ''' live lookup of the SWITCH_MULTILEVEL version from the network.
    ''' </summary>
    Private Function SWITCH_MULTILEVEL_V3_and_POPULATED(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If zd.ZWData.CommandClass_Version < 3 Or zd.ZWData.CommandClass_Version = 255 Then
            Try


                ' A network answer from 3 to 250 lets the check continue. For example, a stored
                ' 255 with a network answer of 4 proceeds to the support byte test.
                Select Case zd.API.MyNetwork.CCVersion(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL)
                    Case Is < 3
                        Return False
                    ' Values above 250 are treated as a version that has not been learned yet, so
                    ' support cannot be confirmed.
                    Case Is > 250 'Version not known yet
                        Return False
                End Select

            Catch ex As Exception
                Return False
            End Try

        End If

        ' At least two support bytes are needed; a null array or one with 0 or 1 element returns
        ' False.
        If zd.ZWData.Support_Byte Is Nothing Then
            Return False
        ElseIf zd.ZWData.Support_Byte.Length > 1 Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Used to Create & Graphics & Strings for IBlinds
    ''' </summary>
    ''' <remarks>Labeled like HS3 example</remarks>
    Public Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_IBLINDS(ByRef zd As clsZWaveDevice)
        ' Rebuilds the blind layout from scratch: Close, Open and Last buttons on row 1, and a
        ' position slider on row 2.
        If zd Is Nothing Then Exit Sub
        If zd.PARENT Or zd.CHILD Then
        Else
            Exit Sub
        End If

        ' Both clears come before any add, so pairs from an earlier layout cannot overlap the new
        ' ones.
        hs.DeviceVSP_ClearAll(zd.dvRef, True)
        hs.DeviceVGP_ClearAll(zd.dvRef, True)

        ' The Close button is control-only. Status text for value 0 comes from the separate
        ' "Closed" pair added next, so the button label and the shown status can differ.
        Dim p As New VSVGPairs.VSPair(ePairStatusControl.Control)

        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.ControlUse = ePairControlUse._Off
        p.Value = 0
        p.Status = "Close"
        p.Render = Enums.CAPIControlType.Button
        p.Render_Location.Row = 1
        p.Render_Location.Column = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.Value = 0
        p.Status = "Closed"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        Dim v As New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 0
        v.Graphic = "/images/HomeSeer/status/Shades-Closed.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

        ' Value 50 acts as both the Open button and its status, and has its own image.
        p = New VSVGPairs.VSPair(ePairStatusControl.Both)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.ControlUse = ePairControlUse._On
        p.Value = 50
        p.Status = "Open"
        p.Render = Enums.CAPIControlType.Button
        p.Render_Location.Row = 1
        p.Render_Location.Column = 2
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        v = New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 50
        v.Graphic = "/images/HomeSeer/status/Shades-Open.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

        ' Value 255 is sent as "Last" and shown with the open image.
        p = New VSVGPairs.VSPair(ePairStatusControl.Both)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.ControlUse = ePairControlUse._On
        p.Value = 255
        p.Status = "Last"
        p.Render = Enums.CAPIControlType.Button
        p.Render_Location.Row = 1
        p.Render_Location.Column = 3
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        v = New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 255
        v.Graphic = "/images/HomeSeer/status/Shades-Open.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

        ' Slider covers 1 through 98 and spans two columns under the buttons. Together with 0, 50
        ' and 255 these are the only values given status text here.
        p = New VSVGPairs.VSPair(ePairStatusControl.Both)
        p.PairType = VSVGPairs.VSVGPairType.Range
        p.ControlUse = ePairControlUse._Dim
        p.RangeStart = 1
        p.RangeEnd = 98
        p.RangeStatusPrefix = ""
        p.RangeStatusSuffix = "%"
        p.Render = Enums.CAPIControlType.ValuesRangeSlider
        p.Render_Location.Row = 2
        p.Render_Location.Column = 1
        p.Render_Location.ColumnSpan = 2
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        ' The two partial-open ranges skip 50, which already has its single-value image. Values 1
        ' to 49 and 51 to 98 therefore share the partial image.
        v = New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.Range
        v.RangeStart = 1
        v.RangeEnd = 49
        v.Graphic = "/images/HomeSeer/status/Shades-Partially-Open.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

        v = New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.Range
        v.RangeStart = 51
        v.RangeEnd = 98
        v.Graphic = "/images/HomeSeer/status/Shades-Partially-Open.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

    End Sub

    ''' <summary>
    ''' Used to Create & Graphics & Strings for HSFC200
    ''' </summary>
    ''' <remarks>Labeled like HS3 example</remarks>
    Public Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_HSFC200(ByRef zd As clsZWaveDevice, speed As Integer)
        ' Builds the fan layout: Off at 0 and On at 99 on row 1, and a speed slider from 1 to 98
        ' on row 2. The speed argument only changes how slider values map to images.
        If zd Is Nothing Then Exit Sub
        If zd.PARENT Or zd.CHILD Then
        Else
            Exit Sub
        End If

        ' Existing pairs are cleared first so the image bands from a previous speed setting do not
        ' remain.
        hs.DeviceVSP_ClearAll(zd.dvRef, True)
        hs.DeviceVGP_ClearAll(zd.dvRef, True)

        Dim p As New VSVGPairs.VSPair(ePairStatusControl.Both)

        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.ControlUse = ePairControlUse._Off
        p.Value = 0
        p.Status = "Off"
        p.Render = Enums.CAPIControlType.Button
        p.Render_Location.Row = 1
        p.Render_Location.Column = 1
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        Dim v As New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 0
        v.Graphic = "/images/HomeSeer/status/fan-state-off.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

        p = New VSVGPairs.VSPair(ePairStatusControl.Both)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.ControlUse = ePairControlUse._On
        p.Value = 99
        p.Status = "On"
        p.Render = Enums.CAPIControlType.Button
        p.Render_Location.Row = 1
        p.Render_Location.Column = 2
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        v = New VSVGPairs.VGPair
        v.PairType = VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 0
        v.Graphic = "/images/HomeSeer/status/fan-state-off.png"
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

        ' A speed of exactly 3 splits 1 through 99 into three image bands; any other value uses
        ' four bands. For example, a level of 60 shows fan2 with speed 3 but fan3 otherwise.
        If (speed = 3) Then
            p = New VSVGPairs.VSPair(ePairStatusControl.Both)
            p.PairType = VSVGPairs.VSVGPairType.Range
            p.ControlUse = ePairControlUse._DimFan
            p.RangeStart = 1
            p.RangeEnd = 98
            p.RangeStatusPrefix = ""
            p.RangeStatusSuffix = "%"
            p.Render = Enums.CAPIControlType.ValuesRangeSlider
            p.Render_Location.Row = 2
            p.Render_Location.Column = 1
            p.Render_Location.ColumnSpan = 2
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 1
            v.RangeEnd = 33
            v.Graphic = "/images/HomeSeer/status/fan1.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 34
            v.RangeEnd = 66
            v.Graphic = "/images/HomeSeer/status/fan2.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 67
            v.RangeEnd = 99
            v.Graphic = "/images/HomeSeer/status/fan3.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)
        Else
            ' The slider pair is the same in both branches; only the graphic ranges below differ.
            p = New VSVGPairs.VSPair(ePairStatusControl.Both)
            p.PairType = VSVGPairs.VSVGPairType.Range
            p.ControlUse = ePairControlUse._DimFan
            p.RangeStart = 1
            p.RangeEnd = 98
            p.RangeStatusPrefix = ""
            p.RangeStatusSuffix = "%"
            p.Render = Enums.CAPIControlType.ValuesRangeSlider
            p.Render_Location.Row = 2
            p.Render_Location.Column = 1
            p.Render_Location.ColumnSpan = 2
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

            ' The four bands are 1–24, 25–49, 50–74 and 75–99. The last band includes 99, which is
            ' the On button value.
            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 1
            v.RangeEnd = 24
            v.Graphic = "/images/HomeSeer/status/fan1.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 25
            v.RangeEnd = 49
            v.Graphic = "/images/HomeSeer/status/fan2.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 50
            v.RangeEnd = 74
            v.Graphic = "/images/HomeSeer/status/fan3.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)

            v = New VSVGPairs.VGPair
            v.PairType = VSVGPairs.VSVGPairType.Range
            v.RangeStart = 75
            v.RangeEnd = 99
            v.Graphic = "/images/HomeSeer/status/fan4.png"
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, v)
        End If
    End Sub

#End Region

End Class
End Namespace
