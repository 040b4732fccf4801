' Builds the value-to-status (VS) and value-to-graphic (VG) pair tables through which the host
' shows and controls Z-Wave devices of several command classes: window covering, application
' status, scene activation, sound switch, irrigation, meter and meter pulse. Each builder returns
' early unless the device is non-null and flagged PARENT or CHILD, and several also skip a device
' whose host device is the root parent. Every pair is built fresh and handed, with the device's
' dvRef, to Default_VS_Pairs_AddUpdateUtil or Default_VG_Pairs_AddUpdateUtil. Some tables depend
' on live data: counts from ZWData.Support_Byte, tone names queried from the node, or the meter's
' type and scale.
Option Explicit On
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.VSVGPairs

Namespace HSPI_ZWave
Partial Friend Class clsZwave


    ''' <summary>
    ''' Builds three button rows, each paired with a status of the same value: 0 is close, 1 is open
    ''' and 255 is stop. This lets a reported value show the state matching the button that
    ''' requested it. A device that is neither parent nor child gets no pairs.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_BASIC_WINDOW_COVERING(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub

        Dim vsp As VSPair

        ' Row 1 spans two columns so the three buttons stack vertically. ControlUse tags the
        ' button's role for the host: _On_Alternate for closing, _On for opening and _Off for
        ' stopping.
        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Control)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Render_Location.Row = 1
            .Render_Location.Column = 1
            .Render_Location.ColumnSpan = 2
            .Value = 0
            .Status = "Start Closing" : .Render = HomeSeerAPI.Enums.CAPIControlType.Button
            .ControlUse = HomeSeerAPI.ePairControlUse._On_Alternate
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        ' Status-only pair using the same value 0 as the close button, so a reported 0 reads
        ' "Closing".
        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 0
            .Status = "Closing"
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Control)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Render_Location.Row = 2
            .Render_Location.Column = 1
            .Render_Location.ColumnSpan = 2
            .Value = 1
            .Status = "Start Opening" : .ControlUse = HomeSeerAPI.ePairControlUse._On
            .Render = HomeSeerAPI.Enums.CAPIControlType.Button
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 1
            .Status = "Opening"
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        ' Value 255 is shared by the stop button and the "Stopped" status below it.
        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Control)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Render_Location.Row = 3
            .Render_Location.Column = 1
            .Render_Location.ColumnSpan = 2
            .Value = 255
            .Status = "Stop Movement" : .ControlUse = HomeSeerAPI.ePairControlUse._Off
            .Render = HomeSeerAPI.Enums.CAPIControlType.Button
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 255
            .Status = "Stopped"
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)


        Exit Sub
    End Sub


    ''' <summary>
    ''' Builds one reset button at value 0 plus status texts for reported values. The single values
    ''' are 0, 100, 102 and 103, and the range 200 to 456 carries a wait time in seconds.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_APPLICATION_STATUS(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub

        Dim vsp As VSPair

        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Control)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 0
            .Status = "Reset Application Status"
            .Render = HomeSeerAPI.Enums.CAPIControlType.Button

        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        ' Reuses value 0 as a status, so after the reset button is used, a reported 0 reads
        ' "Status Was Reset".
        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 0
            .Status = "Status Was Reset" ' Reported status
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 100
            .Status = "Try Again Later"
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        ' Range pair for waits. The -200 offset shifts the shown number, so a value of 230 is
        ' displayed as "Try Again In 30 Seconds". Across the range, the displayed seconds run from
        ' 0 at 200 to 256 at 456.
        vsp = New VSPair(ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.Range
            .RangeStart = 200
            .RangeEnd = 456
            .RangeStatusPrefix = "Try Again In " : .RangeStatusSuffix = " Seconds"
            .ValueOffset = -200
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        ' The range starts at 200, so the single values 102 and 103 do not overlap it and keep
        ' their own texts.
        vsp = New VSPair(ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 102
            .Status = "Request Queued, Executed Later"
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSPair(ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Value = 103
            .Status = "Application Rejected the Request"
        End With
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

    End Sub

    ''' <summary>
    ''' Adds status-only pairs for one specific dimmer model, selected by IsFibaroDimmer2. Any other
    ''' device ends with no pairs from this method.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCENE_ACTIVATION(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub

        ' The relationship is checked only when the host device exists; without one the method
        ' carries on. A root parent device is skipped so its pairs go on the child instead.
        If Not zd.HSDV Is Nothing Then
            If zd.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then Exit Sub
        End If

        ' Fibaro Dimmer 2
        If IsFibaroDimmer2(zd) Then

            ' In these values, the tens digit matches the input named in the label. For example,
            ' 16 and 26 are a single click on S1 and S2, and 14 and 24 are a double click on each.
            ' All pairs are status-only and rendered as Values, so the user cannot send them.
            Dim vsp As VSPair = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 16
                .Status = "S1 1 Click"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 14
                .Status = "S1 2 Click"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 12
                .Status = "S1 Hold"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 13
                .Status = "S1 Release"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 26
                .Status = "S2 1 Click"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 24
                .Status = "S2 2 Click"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 25
                .Status = "S2 3 Click"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 22
                .Status = "S2 Hold"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 23
                .Status = "S2 Release"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' Values 10/11 and 20/21 label the off-to-on and on-to-off changes of S1 and S2.
            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 10
                .Status = "S1 Off to On"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 11
                .Status = "S1 On to Off"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 20
                .Status = "S2 Off to On"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 21
                .Status = "S2 On to Off"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' Only S1 gets brightening (17) and dimming (18) labels.
            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 17
                .Status = "S1 Brightening"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Status)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = 18
                .Status = "S1 Dimming"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)


        End If

        Dim ua As VGPair
    End Sub

    ''' <summary>
    ''' Builds mute and unmute controls, ten volume presets, and one play entry for each tone the
    ''' node reports. The tone names are fetched from the node while the table is built.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SOUND_SWITCH(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub

        If Not zd.HSDV Is Nothing Then
            If zd.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                Exit Sub
            End If
        End If

        Dim i As Integer
        Dim NumberOfSounds As Integer
        ' Byte 2 of the stored support data gives the tone count. If reading it throws, an error
        ' is logged and no pairs are added.
        Try
            NumberOfSounds = CInt(zd.ZWData.Support_Byte(2))
        Catch ex As Exception
            Util.LogError("Error determining number of valves for creating devices: " & ex.Message)
            Exit Sub
        End Try

        Dim vsp As VSPair
        Dim ua As VGPair

        ' Mute is value 0 and unmute is 255. Neither collides with the volume values 10 to 100 or
        ' the tone values from 1001 upward.
        vsp = New VSPair(ePairStatusControl.Control)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Render = CAPIControlType.Values
            .Value = 0
            .Status = "Mute Audio"
        End With
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

        vsp = New VSPair(ePairStatusControl.Control)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Render = CAPIControlType.Values
            .Value = 255
            .Status = "UnMute Audio"
        End With
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

        ' Runs ten times, making controls 10, 20, … 100 whose value equals the percentage in the
        ' label.
        For i = 10 To 100 Step 10
            vsp = New VSPair(ePairStatusControl.Control)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(i)
                .Status = "Set Volume " & i & "%"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
        Next i

        ' Tones are numbered from 1. A count of 0 skips the loop, leaving only the mute and volume
        ' controls.
        For i = 1 To NumberOfSounds Step 1
            Dim nameData As String = ""
            Dim SoundNameInfo As Byte()
            Dim SoundNameLength As Integer
            ' Issues a tone info request to the node for each tone. The reply is read as a byte
            ' array: byte 5 holds the name length, and the name starts at byte 6.
            SoundNameInfo = zd.API.App.SOUNDSWITCH_TONE_INFO_GET(zd.Node_ID, i, -1)
            SoundNameLength = CInt(SoundNameInfo(5))
            ' With a length of 4, bytes 6 through 9 are copied. With a length of 0, nameData stays
            ' empty and the label becomes "Play Sound " with nothing after it.
            If SoundNameLength > 0 Then
                Dim temp(SoundNameLength - 1) As Byte
                For j As Integer = 0 To SoundNameLength - 1
                    temp(j) = SoundNameInfo(6 + j)
                Next
                ' Name bytes are decoded with the system's default code page.
                nameData = System.Text.Encoding.Default.GetString(temp)
            End If
            ' The pair is both status and control. Its value is the tone number plus 1000, so tone
            ' 3 becomes 1003 and cannot clash with the volume range.
            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(i + 1000)
                .Status = "Play Sound " & nameData
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
        Next i
    End Sub

    ''' <summary>
    ''' Builds an Off entry and, for each valve, seven timed-on entries, each with a matching
    ''' graphic pair. The valve count comes from the stored support data.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_IRRIGATION(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub

        If Not zd.HSDV Is Nothing Then
            If zd.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                Exit Sub
            End If
        End If

        Dim i As Integer
        Dim NumberOfValves As Integer
        Try
            ' Byte 3 of the support data is read as the valve count. If that fails, an error is
            ' logged and no pairs are created.
            NumberOfValves = CInt(zd.ZWData.Support_Byte(3))
        Catch ex As Exception
            Util.LogError("Error determining number of valves for creating devices: " & ex.Message)
            Exit Sub
        End Try

        Dim vsp As VSPair

        ' Value 0 means all off. It is the only entry shown with the closed-valve graphic.
        vsp = New VSPair(ePairStatusControl.Both)
        With vsp
            .PairType = VSVGPairType.SingleValue
            .Render = CAPIControlType.Values
            .Value = 0
            .Status = "Off"
        End With
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

        Dim ua As VGPair
        ua = New VGPair
        With ua
            .PairType = VSVGPairType.SingleValue
            .Set_Value = 0
            .Graphic = "/images/HomeSeer/status/valveclosed.png"

        End With
        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)


        ' Each base value is the run time in minutes times 256: 1280 is 5×256 and 15360 is 60×256.
        ' Adding the valve number to it means valve 3 for 20 minutes becomes 5120+3 = 5123. While
        ' the count stays below 256, the minutes and the valve number never overlap.
        For i = 1 To NumberOfValves Step 1
            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(1280 + i)
                .Status = "Valve " & i.ToString & " On for 5 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(2560 + i)
                .Status = "Valve " & i.ToString & " On for 10 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(5120 + i)
                .Status = "Valve " & i.ToString & " On for 20 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(7680 + i)
                .Status = "Valve " & i.ToString & " On for 30 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(10240 + i)
                .Status = "Valve " & i.ToString & " On for 40 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(12800 + i)
                .Status = "Valve " & i.ToString & " On for 50 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
            vsp = New VSPair(ePairStatusControl.Both)
            With vsp
                .PairType = VSVGPairType.SingleValue
                .Render = CAPIControlType.Values
                .Value = CDbl(15360 + i)
                .Status = "Valve " & i.ToString & " On for 60 min"
            End With
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

            ' Graphic pairs repeat the seven values from above, so every timed-on state shows the
            ' open-valve image.
            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(1280 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"

            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)

            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(2560 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"

            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)

            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(5120 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"
            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)

            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(7680 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"

            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)

            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(10240 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"

            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)

            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(12800 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"

            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)

            ua = New VGPair
            With ua
                .PairType = VSVGPairType.SingleValue
                .Set_Value = CDbl(15360 + i)
                .Graphic = "/images/HomeSeer/status/valveopen.png"

            End With
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, ua)
        Next i

    End Sub

    ''' <summary>
    ''' Builds the meter's status range, an optional reset button and a graphic chosen by meter
    ''' type. For electric meters it also sets the host device type from the scale. The method skips
    ''' null devices, devices that are neither parent nor child, and root parents.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If Not (zd.PARENT Or zd.CHILD) Then Exit Sub

        If Not zd.HSDV Is Nothing Then
            If zd.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                Exit Sub
            End If
        End If

        Dim vsp As VSPair
        Dim vgp As VGPair

        ' The stored command class type is cast directly to the meter type enumeration. It drives
        ' both the device type choice and the graphic choice below.
        Dim METER_TYPE As METER_REPORT_METER_TYPE = CType(zd.ZWData.ccs_Type, METER_REPORT_METER_TYPE)

        ' Stays NOT_SUPPORTED unless the support data is present, populated and reports reset
        ' support. In all those other cases no reset button is made.
        Dim ScaleSupported As ZW_METER_SCALE_SUPPORTED_VALUES = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
        If Not zd.ZWData.Meter_Support_Obj Is Nothing Then
            If zd.ZWData.Meter_Support_Obj.Populated Then
                If zd.ZWData.Meter_Support_Obj.Reset_Supported Then
                    ' Converts the report's meter type and scale into the index used by the
                    ' support object's Scale_Supported.
                    Dim val = Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)
                    ScaleSupported = zd.ZWData.Meter_Support_Obj.Scale_Supported(val)
                    ' Matches on the enumeration member's name, upper-cased, so any supported
                    ' value whose name contains "accumulated" in any case adds the reset button.
                    If ScaleSupported.ToString.ToUpper.Contains("ACCUMULATED") Then
                        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Control)
                        With vsp
                            .PairType = VSVGPairType.SingleValue
                            .Value = 0
                            .Status = "Reset Accumulated Values"
                            .Render = HomeSeerAPI.Enums.CAPIControlType.Button
                        End With
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)
                    End If

                End If
            End If
        End If

        ' The range spans the full Int32 scale and shows three decimals. It is built here but only
        ' added after the device type is set, because the Select below does not touch it.
        vsp = New VSPair(HomeSeerAPI.ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.Range
            .RangeStart = Int32.MinValue
            .RangeEnd = Int32.MaxValue ' max allowable values
            .RangeStatusPrefix = ""
            ' The " @S@" suffix is paired with HasScale = True for the scale shown after the
            ' number.
            .RangeStatusSuffix = " @S@"
            .IncludeValues = True
            .ValueOffset = 0
            .HasScale = True
            .RangeStatusDecimals = 3
            .ZeroPadding = True
        End With

        Select Case METER_TYPE
            Case METER_REPORT_METER_TYPE.Electric_meter
                ' Device type is changed only when both the support object and the host device
                ' exist. Otherwise the Select is left and the device type is not changed.
                If zd.ZWData.Meter_Support_Obj Is Nothing OrElse zd.HSDV Is Nothing Then Exit Select
                Dim val = Util.Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)

                ' Maps the converted scale to an Energy device type: 1 gives type 4, 4 gives type
                ' 1, 32 gives type 2 and 16 gives type 3. Any other scale leaves the type as it
                ' was. Each case reads the type, edits two fields and writes it back through
                ' DeviceType_Set.
                Select Case val
                    Case 1 ' ID_KWHRS
                        Dim ptd = zd.HSDV.DeviceType_Get(hs)
                        ptd.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                        ptd.Device_Type = 4
                        zd.HSDV.DeviceType_Set(hs) = ptd

                    Case 4 ' ID_WATTS
                        Dim ptd = zd.HSDV.DeviceType_Get(hs)
                        ptd.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                        ptd.Device_Type = 1
                        zd.HSDV.DeviceType_Set(hs) = ptd

                    Case 32 ' ID_AMPS
                        Dim ptd = zd.HSDV.DeviceType_Get(hs)
                        ptd.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                        ptd.Device_Type = 2
                        zd.HSDV.DeviceType_Set(hs) = ptd

                    Case 16 ' ID_VOLTS
                        Dim ptd = zd.HSDV.DeviceType_Get(hs)
                        ptd.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy
                        ptd.Device_Type = 3
                        zd.HSDV.DeviceType_Set(hs) = ptd

                End Select
        End Select

        ' The status range is added whatever the meter type, including when the Select changed
        ' nothing.
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vsp)

        ' A single full-range graphic pair, so one image covers every reported value.
        vgp = New VGPair
        With vgp
            .PairType = VSVGPairType.Range
            .RangeStart = Int32.MinValue
            .RangeEnd = Int32.MaxValue
            ' Only electric, gas and water meters get an image. For other types the pair is still
            ' added, without a graphic.
            Select Case METER_TYPE
                Case METER_REPORT_METER_TYPE.Electric_meter
                    .Graphic = "/images/HomeSeer/status/electricity.gif"
                Case METER_REPORT_METER_TYPE.Gas_meter
                    .Graphic = "/images/HomeSeer/status/airflow.png"
                Case METER_REPORT_METER_TYPE.Water_meter
                    .Graphic = "/images/HomeSeer/status/water.gif"
            End Select

        End With

        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vgp)

    End Sub
    ''' <summary>
    ''' Friend entry point that passes its arguments unchanged to the private meter pulse builder,
    ''' so other code in the assembly can build these pairs.
    ''' </summary>
    Friend Sub Friend_VSVG_Pairs_METER_PULSE(ByRef dv As clsZWaveDevice, Optional RangeSuffix As String = "", Optional RangeDivisor As Double = 0)
        Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER_PULSE(dv, RangeSuffix, RangeDivisor)
    End Sub
    ''' <summary>
    ''' Adds one status-only range over the full Int32 span, shown with three decimals. The display
    ''' suffix and divisor are chosen by the caller.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_METER_PULSE(ByRef dv As clsZWaveDevice, Optional RangeSuffix As String = "", Optional RangeDivisor As Double = 0)
        If dv Is Nothing Then Exit Sub
        If Not (dv.PARENT Or dv.CHILD) Then Exit Sub
        Dim vsp As VSPair

        vsp = New VSPair(ePairStatusControl.Status)
        With vsp
            .PairType = VSVGPairType.Range
            .RangeStart = Int32.MinValue ' minimum allowable value
            .RangeEnd = Int32.MaxValue ' max allowable values
            .RangeStatusPrefix = ""
            ' A space is always put in front, so the default empty RangeSuffix gives a suffix of
            ' just " ", and "kWh" gives " kWh".
            .RangeStatusSuffix = " " & RangeSuffix
            .IncludeValues = True
            .RangeStatusDecimals = 3
            .ZeroPadding = True
            .ValueOffset = 0
            ' The caller's RangeDivisor is stored as given, including its default of 0.
            .RangeStatusDivisor = RangeDivisor
        End With

        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

    End Sub

End Class
End Namespace
