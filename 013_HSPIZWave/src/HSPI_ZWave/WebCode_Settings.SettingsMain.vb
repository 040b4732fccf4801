Imports System.Text
Imports Newtonsoft.Json
Imports Scheduler

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Z-Wave Node Settings"
    ''' <summary>
    ''' This builds the settings HTML for one device. When zNet is Nothing it is looked up and
    ''' written back to the caller. With Rube set, fixed values replace the device queries for
    ''' Switch All and wake-up. Failures are returned as plain message text, not thrown.
    ''' </summary>
    Friend Function ZWave_Settings_MAIN(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef Rube As Boolean, ByVal PageName As String) As String

        ' data is a scratch value shared by all sections. It is still 0 when passed to the
        ' manufacturer routines.
        Dim data As Integer
        Dim data2 As Integer
        Dim ZWCONFIG As Boolean
        Dim ok As Boolean = False

        Dim i As Integer
        Dim o As Integer

        Dim sb As New StringBuilder
        Dim dl As clsJQuery.jqDropList = Nothing
        Dim btn As clsJQuery.jqButton = Nothing
        Dim sendWakeUpButton As Boolean = False

        Dim vers As Byte

        If zd Is Nothing Then Return "Error, Z-Wave Device Configuration was called with an empty Z-Wave device."

        If zNet Is Nothing Then
            Try
                ' A lookup exception is treated the same as not found.
                zNet = DM.Network_Get(zd.HomeIDRaw)
            Catch ex As Exception
                zNet = Nothing
            End Try
            If zNet Is Nothing Then Return "Error, could not find a Z-Wave network that " & DeviceName(zd) & " belongs to."
        End If

        If zNet.gZWave Is Nothing Then
            'This should never happen
            Return "Error, the main Z-Wave object for " & DeviceName(zd) & " is not set."
        End If

        ZWCONFIG = False
        ' The table opened here is closed at the end on every path, including the GoTo, so a
        ' non-error result is always a complete table.
        sb.Append(HTML_StartTable(0, -1, 100))
        sb.Append(HTML_StartRow & HTML_StartCell("") & vbCrLf)

        sb.Append(DivStart("SettingsMessage", "") & vbCrLf)
        ' Pending messages are shown once and then cleared. Nothing resets them back to Nothing,
        ' so a null value is normalised first.
        If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""
        sb.Append(gLastConfigMessage)
        ' The text is appended even if it is only whitespace, but the break is added only when it
        ' has content.
        If Not String.IsNullOrEmpty(gLastConfigMessage.Trim()) Then
            sb.Append("<br>" & vbCrLf & vbCrLf)
        End If
        sb.Append(DivEnd() & vbCrLf)
        gLastConfigMessage = ""

        sb.Append(DivStart("SettingsError", "") & vbCrLf)
        If gLastConfigError Is Nothing Then gLastConfigError = ""
        If Not String.IsNullOrEmpty(gLastConfigError.Trim()) Then
            sb.Append(HTML_StartFont("#FF0000") & "<b>" & gLastConfigError & "</b></font>" & vbCrLf)
        End If
        sb.Append(DivEnd() & vbCrLf)
        gLastConfigError = ""
        sb.Append("</td></tr>" & vbCrLf & vbCrLf)

        Dim devicedefined As Boolean = False

        If zwave_settings_all IsNot Nothing AndAlso zwave_settings_all.ZwaveSettingsDevices IsNot Nothing Then 'if there is a ZwaveSettingsDevices object that exists
            For Each zsd As ZwaveSettingsDevice In zwave_settings_all.ZwaveSettingsDevices
                ' A device matches on an equal manufacturer ID plus product ID and product type
                ' contained in the entry's lists. Every matching entry with items is rendered, not
                ' just the first.
                If zd.ZWRoot.Manufacturer_ID = zsd.manufacturer_id And zsd.product_id.Contains(zd.ZWRoot.Manufacturer_Prod_ID) And zsd.product_type.Contains(zd.ZWRoot.Manufacturer_Prod_Type) Then 'does it matches the manufacturer ID for this device
                    If zsd.ZwaveSettingItems IsNot Nothing Then 'and if there are settings items
                        ' Once any file entry matches, all of the hard-coded manufacturer branches
                        ' below are bypassed.
                        devicedefined = True
                        sb.Append(HTML_StartRow & HTML_StartCell() & vbCrLf)
                        sb.Append(zsd.Title)
                        If zd.ZWRoot.Node_Version_Info._App <> 0 Then
                            sb.Append(" Version " & zd.ZWRoot.Node_Version_Info._App.ToString())
                        End If
                        sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                        For Each zsi As ZwaveSettingItem In zsd.ZwaveSettingItems 'for each setting item in the file for this manufacturer
                            ' version_range is "start-end", inclusive on both ends, compared with
                            ' the application version. Only the first two parts of the split are
                            ' used. If parsing fails, the catch leaves the item shown, not
                            ' skipped.
                            If zsi.version_range IsNot Nothing AndAlso zsi.version_range <> "" AndAlso zsi.version_range.Contains("-") Then
                                Try
                                    Dim version As Single = zd.ZWRoot.Node_Version_Info._App
                                    Dim start_version As Single = Convert.ToSingle(zsi.version_range.Split("-"c)(0))
                                    Dim end_version As Single = Convert.ToSingle(zsi.version_range.Split("-"c)(1))
                                    If version >= start_version And version <= end_version Then

                                    Else
                                        Continue For
                                    End If
                                Catch ex As Exception

                                End Try
                            End If

                            ' When sendWakeUpButton is False after this call, reading stops and no
                            ' further items are rendered.
                            Dim l As String = zwave_setting_item(zsd, zsi, zd, PageName, sendWakeUpButton)
                            If Not sendWakeUpButton Then
                                sb.Append(HTML_StartRow())
                                sb.Append(HTML_StartCell())
                                sb.Append(HTML_StartFont("#FF0000"))
                                sb.Append("Device did not respond, aborting reading parameters, make sure device is awake and try again")
                                sb.Append("</font>")
                                sb.Append("</td>")
                                sb.Append("</tr>" & vbCrLf)
                                ' This skips every later section, including Switch All, wake-up,
                                ' user codes and configuration. ok is still False here, so no
                                ' ZWCONFIG hidden field is emitted.
                                GoTo AllDone
                            Else
                                sb.Append(l)
                            End If
                        Next

                    End If
                End If
            Next
        End If

        'next check for scene buttons, these woill be handled in the same was as switches but the PARENT will actuall identifity as a numner not parent so we check for that, if so the node is set for the parent and we look for PARENT = true and FID which is the button number

        If clsZwave.IsSceneControllerButton(zd) Then
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)
            ok = True
            ' Scene controller buttons are handled whether or not the device was file-defined.
            ModDevice_ZWave_SceneController(zd, zNet, sb, data, ZWCONFIG, PageName)
        End If

        If devicedefined Then 'Then if me have a device store it defined configurations, ext time don;t run the hard coced fixed configurations and by pass this entire If statement.

        Else

            ' First match wins, so the HSM checks must stay ahead of the manufacturer ID tests.
            ' Some branches set ok themselves by receiving it, while the others set it here.
            If clsZwave.IsHSM200(zd) Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_HSM200(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                ok = True
            ElseIf clsZwave.IsHSM100(zd) Or clsZwave.IsHSM101(zd) Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_HSM100(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                ok = True
            ElseIf zd.ZWRoot.Manufacturer_ID = 271 Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_Fibaro(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 134 Or zd.ZWRoot.Manufacturer_ID = 362 Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)

                ModDevice_ZWave_AeonLabs(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 297 And (zd.ZWRoot.Manufacturer_Prod_Type > 0 And zd.ZWRoot.Manufacturer_Prod_Type < 5) Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_Yale(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf (zd.ZWRoot.Manufacturer_ID = 26 Or zd.ZWRoot.Manufacturer_ID = 121) And Not clsZwave.IsCooperSceneController(zd) Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_Cooper(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                ok = True
            ElseIf zd.ZWRoot.Manufacturer_ID = 96 Then 'odd new devices with slightly different version numbers!!
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_Hawking(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 132 Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_FortrezZ(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 5 Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_Intermatic(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 99 Then 'jasco
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                ModDevice_ZWave_Jasco(zd, zNet, sb, data, ZWCONFIG, ok, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 113 And zd.ZWRoot.Manufacturer_Prod_ID = 861 Then
                ' For 113/861, only product types 2, 4 and 5 get a section; other types add
                ' nothing.
                If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 4 Or zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                    sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                    sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                    If zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                        ModDevice_ZWave_LS861_Temp(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                    ElseIf zd.ZWRoot.Manufacturer_Prod_Type = 4 Then
                        ModDevice_ZWave_LS861_Humidity(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                    ElseIf zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                        ModDevice_ZWave_LS861_VariControl(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                    End If

                    ok = True
                End If
            ElseIf zd.ZWRoot.Manufacturer_ID = 1 Or zd.ZWRoot.Manufacturer_ID = 0 Then
                If (zd.ZWRoot.Manufacturer_Prod_ID = &H3030 And zd.ZWRoot.Manufacturer_Prod_Type = &H4952) Or zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5257 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5457 Or _
                    zd.ZWRoot.Manufacturer_Prod_Type = &H4450 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5252 Or _
                   (zd.ZWRoot.Manufacturer_Prod_Type = &H5250 And zd.ZWRoot.Manufacturer_Prod_ID = &H3030) Then
                    sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                    sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                    ' ACT_Evolve LE500
                    ModDevice_ZWave_ACT_Evolve(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
                    ok = True
                End If
            ElseIf zd.ZWRoot.Manufacturer_ID = 388 Or zd.ZWRoot.Manufacturer_ID = 12 Or zd.ZWRoot.Manufacturer_ID = 789 Then 'Dragon 8/16 port
                ' Dragon and Linear add no spacer row and never set ok.
                ModDevice_ZWave_Dragon(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
            ElseIf zd.ZWRoot.Manufacturer_ID = 335 Then
                ModDevice_ZWave_Linear(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
            End If


        End If

        ' 39 (0x27) is the Z-Wave Switch All command class.
        If zNet.NodeSupportsClass(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) Then
            ' SLOW!
            ' Check and set All On/Off Ignore

            ok = True
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)

            If Rube Then
                ' 256 matches none of the list values, so no option is preselected in Rube mode.
                data = 256
            Else
                data = zd.API.App.SWITCH_ALL_SWITCH_ALL_GET(zd.Node_ID, -1)
            End If
            sb.Append(HTML_StartRow())
            sb.Append(HTML_StartCell)
            sb.Append("Set how this device responds to the ALL ON and ALL OFF commands.")
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf & vbCrLf)
            sb.Append(HTML_StartRow)
            sb.Append(HTML_StartCell(, 1, , False))
            btn = New clsJQuery.jqButton("set_all_on_off", "Set", PageName, True)
            sb.Append(btn.Build())
            sb.Append("</td>")
            sb.Append(HTML_StartCell(, 3, , False))
            dl = New clsJQuery.jqDropList("all_on_off", PageName, False)
            ' The list values are the Switch All mode bytes 0, 1, 2 and 255.
            dl.AddItem("Not Included", "0", IIf(data = 0, True, False))
            dl.AddItem("All Off Only", "1", IIf(data = 1, True, False))
            dl.AddItem("All On Only", "2", IIf(data = 2, True, False))
            dl.AddItem("Both All On and All Off", "255", IIf(data = 255, True, False))
            sb.Append(dl.Build)
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)

            ' iTR flips between 0 and 1 for each section rendered.
            iTR = iTR Xor 1
        End If

        ' 132 (0x84) is the Z-Wave Wake Up command class.
        If zNet.NodeSupportsClass(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
            ' Check and set Wake-Up interval

            ok = True
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)

            If Rube Then
                data = 0
            Else
                data = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, -1)
            End If
            sb.Append(HTML_StartCell(, 1, , False))
            btn = New clsJQuery.jqButton("set_wakeup_interval_1E", "Set", PageName, True)
            sb.Append(btn.Build())
            sb.Append("</td>")
            sb.Append(HTML_StartCell(, 3, , False))


            Dim bV2 As Boolean = False
            ' V2 handling needs a nonzero maximum strictly above the minimum. Anything else is
            ' shown as the V1 minute list.
            If zd.ZWRoot.WakeUp_Support.Maximum_Time = 0 Then
                'not v2
            Else
                If zd.ZWRoot.WakeUp_Support.Maximum_Time > zd.ZWRoot.WakeUp_Support.Minimum_Time Then
                    bV2 = True
                End If
            End If


            Dim HR As Integer

            If Not bV2 Then
                'old version so reset from seconds to minutes for old V1
                If data > 0 Then
                    ' V1 reports seconds, but the list is in minutes. CInt rounds half to even, so
                    ' 90 s gives 2 and 150 s also gives 2. The failure value -1 is left untouched
                    ' by the > 0 test.
                    data = CInt(data / 60) 'convert to minutes only as this is for version one
                End If
            End If

            If bV2 Then
                Dim bTimeSpan As Boolean = False
                Dim bTimeSpanMinuts As Boolean = False
                Dim INTERval As Integer

                'tests for device support of smaller intervals (less than hour) and more numbers possible between the min an max, Zwave number 1-254 per time differential, so usually hours, but not always at least 4 hours as more is divisible by 4, all differential numbers in zwave are divisible by 4 as is max to say 14460, 60 is divisible by 4 so test for divisablity by 60 and evisably by 4 is all we have to check for the number to be smaller.

                If zd.ZWRoot.WakeUp_Support.Maximum_Time - zd.ZWRoot.WakeUp_Support.Minimum_Time > 40000 Then 'so basically seconds (step 4)
                    'Continue Old Code
                    bTimeSpan = True
                    bTimeSpanMinuts = True 'make it go to the next step, but not allow seconds anymore, so minutes only

                Else '(step 60)

                    ' HR is the list step in seconds. An Interval_Time below 1 falls back to 60.
                    If zd.ZWRoot.WakeUp_Support.Interval_Time < 1 Then
                        HR = 60 'so 60 seconds is the smallest time we can take as teh interval is step 60 (minimum) anyway
                    Else
                        HR = zd.ZWRoot.WakeUp_Support.Interval_Time 'so if its not step 4 or 60 then set it to 60 as one hour minimum unless we specify otherwise
                    End If

                    ' A maximum over 20000 s forces 60 s steps and overrides Interval_Time.
                    If zd.ZWRoot.WakeUp_Support.Maximum_Time > 20000 Then
                        'more than 5.5 hours thats as high as we can go with hours only as teh maximum number can not be more than 255 hours & minutes, so anything more these must be singular as the differnce has to be divisible by a single natural number 1-255 in this case.
                        HR = 60
                    End If

                    ' This counts the dropdown entries, floor((max - min) / HR) + 1. For example,
                    ' min 300, max 3600 and HR 60 give 56. data2 is still 0 here because nothing
                    ' assigned it earlier.
                    For I = zd.ZWRoot.WakeUp_Support.Minimum_Time To zd.ZWRoot.WakeUp_Support.Maximum_Time Step HR
                        data2 = data2 + 1
                    Next

                    Dim minimum As Integer = zd.ZWRoot.WakeUp_Support.Minimum_Time
                    Dim maximum As Integer = zd.ZWRoot.WakeUp_Support.Maximum_Time

                    INTERval = 0
                    Dim secondpage As Integer = 0

                    ' Paging applies only when there would be more than 254 entries at a 60 s
                    ' step.
                    If data2 > 254 And HR = 60 Then

                        ' Each pass counts the first hour separately and then the rest up to
                        ' Maximum_Time. From the second pass on, the step widens by 300 s. Example
                        ' for a later pass with the first hour in 1 s steps (60 entries), min 60
                        ' and max 86400: a 300 s step adds 288 entries (348, too many), while a
                        ' 600 s step adds 144 (204), so the loop stops with INTERval = 600.
                        Do '255 or less and alwys do at least one second time with a second page limit, 
                            data2 = 0
                            secondpage = secondpage + 1
                            If secondpage > 1 Then INTERval = INTERval + 300  'lets increase the starting point so in 10 step intervals so we can add hours if need be
                            HR = zd.ZWRoot.WakeUp_Support.Interval_Time
                            If HR < 1 Then HR = 1 ' At least do hour steps, but could be more like 2 hours as long as minimim and maximum are only 254 numbers apart.
                            For I = zd.ZWRoot.WakeUp_Support.Minimum_Time To zd.ZWRoot.WakeUp_Support.Minimum_Time + 59 Step HR
                                data2 = data2 + 1 ' one hour has to be in this sencondpage so lets just do the first hour for all the numbers.
                            Next

                            HR = zd.ZWRoot.WakeUp_Support.Interval_Time
                            If secondpage < 2 Then 'first page if more than 1 set as above if nonly one then set it to something, so first page allways set
                                If HR < 1 Then HR = 60
                            Else
                                HR = INTERval
                            End If
                            For I = zd.ZWRoot.WakeUp_Support.Minimum_Time + 60 To zd.ZWRoot.WakeUp_Support.Maximum_Time Step HR
                                data2 = data2 + 1
                            Next
                            ' This gives up after five passes and switches to the picker, so the
                            ' loop has a bound even when no step fits.
                            If data2 > 255 And secondpage > 4 Then
                                'Something wrong or the numbers inputed are too large for us to handle.
                                bTimeSpanMinuts = True
                            End If
                        Loop Until data2 < 256 Or bTimeSpanMinuts

                        bTimeSpan = True


                    End If

                End If

                Dim tstr As String = ""
                Dim tstr2 As String = ""

                dl = New clsJQuery.jqDropList("wakeup_interval_V2_1E", PageName, False)

                dl.AddItem(" ", " ", True)

                ' The list is built only when the paging loop above found a step that fits under
                ' 256 entries. Every other V2 case, including small step-60 ranges and spans over
                ' 40000 s, falls to the time-span picker below.
                If bTimeSpan And Not bTimeSpanMinuts Then

                    o = 0
                    'hours takes precedence over minutes and seconds 

                    HR = zd.ZWRoot.WakeUp_Support.Interval_Time
                    If HR < 1 Then HR = 1 'do hous at least if interval_time is not more than 1 hour, could be more as long as both minimim and maximum are only 254 numbers apart

                    For I = zd.ZWRoot.WakeUp_Support.Minimum_Time To zd.ZWRoot.WakeUp_Support.Minimum_Time + 59 Step HR

                        Dim ts As New TimeSpan(0, 0, i)

                        tstr = ts.Hours.ToString & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")

                        Dim sel As Boolean = False
                        If i <= data Then
                            sel = True
                        End If

                        dl.AddItem(tstr, i.ToString, sel)
                        o = o + 1

                    Next

                    HR = zd.ZWRoot.WakeUp_Support.Interval_Time
                    ' This reuses the step chosen by the paging loop, so the listed entries match
                    ' the count made there.
                    If HR < 1 Or INTERval > 0 Then HR = INTERval

                    For I = zd.ZWRoot.WakeUp_Support.Minimum_Time + 60 To zd.ZWRoot.WakeUp_Support.Maximum_Time Step HR

                        Dim ts As New TimeSpan(0, 0, I)

                        tstr2 = ts.Hours.ToString & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")

                        Dim sel As Boolean = False
                        If i <= data Then
                            sel = True
                        End If

                        dl.AddItem(tstr2, i.ToString, sel)
                        o = o + 1
                    Next

                    o = o - 1

                    sb.Append("Wake Up Interval(H:MM:SS):")
                    sb.Append(dl.Build)
                Else 'use old version

                    tstr = ""
                    tstr2 = ""

                    Dim ts2 As New TimeSpan(0, 0, data)

                    ' If the minimum is negative, neither the label nor the picker is written.
                    If zd.ZWRoot.WakeUp_Support.Minimum_Time >= 0 Then
                        Dim ts As New TimeSpan(0, 0, zd.ZWRoot.WakeUp_Support.Minimum_Time)
                        tstr = FormatTimeSpanMin(ts, True)
                        ts = New TimeSpan(0, 0, zd.ZWRoot.WakeUp_Support.Maximum_Time)
                        tstr2 = FormatTimeSpanMin(ts, True)
                        ' When the formatted minimum is empty, only the maximum is shown in the
                        ' label.
                        If tstr = "" Then
                            sb.Append("Set wake-up interval (max=" & tstr2 & "):")
                        Else
                            sb.Append("Set wake-up interval (min=" & tstr & " max=" & tstr2 & "):")
                        End If

                        Dim tsp As New clsJQuery.jqTimeSpanPicker("wakeup_interval_V2_TIMESPAN", "", PageName, False)
                        tsp.defaultTimeSpan = ts2
                        tsp.showDays = True
                        tsp.showSeconds = True
                        sb.Append(tsp.Build)

                    End If
                End If


            Else

                ' V1 lists every minute from 0 to 254. The preselected entry is the one equal to
                ' the current minutes, and -1 or values above 254 select nothing.
                dl = New clsJQuery.jqDropList("wakeup_interval_1E", PageName, False)

                o = 0
                'minutes for version one it goes from every minute for 254 minutes, but version two can go up to 15 degrees seconds basically half a minute, but no reason to use anything less than 1 minute, same as above for hours etc.. which goes from 0-254 inc step2
                For I = 0 To 254 '0 is for minutes for version one

                    Dim sel As Boolean = False
                    If o = data Then
                        data = i
                        sel = True 'added to seperate labels from values
                    End If

                    dl.AddItem(o.ToString, o.ToString, sel)
                    o = o + 1

                Next
                sb.Append("Wake Up Interval(minutes):")
                sb.Append(dl.Build)

            End If


            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)

            ' -1 from the wake-up GET is the failure value, and neither the V1 nor the V2 path
            ' changes it. Rube mode sets 0, so it never shows this message.
            If data = -1 Or ZWCONFIG Then
                sb.Append(HTML_StartRow())
                sb.Append(HTML_StartCell())
                sb.Append(HTML_StartFont("#FF0000") & "Command failed. Wake the device and try again.</font>")
                sb.Append("</td>")
                sb.Append("</tr>" & vbCrLf)
            End If
            iTR = iTR Xor 1
        End If

        ' 99 (0x63) is the Z-Wave User Code command class.
        If zNet.NodeSupportsClass(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE) Then
            'User Code
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)
            sb.Append(ZWave_User_Codes(zd, zNet, PageName))

        End If

        If zNet.NodeSupportsClass(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
            vers = zNet.CCVersion(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL)
            ' The Switch Multilevel page is shown only for class versions 2 to 254, so version 1
            ' and 255 are skipped.
            If vers > 1 And vers < 255 Then
                sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
                sb.Append("</td></tr>" & vbCrLf & vbCrLf)
                sb.Append(ZWave_SWITCH_MULTILEVEL(zd, zNet, PageName))
            End If
        End If

        ' 53 (0x35) is the Z-Wave Meter Pulse command class.
        If zNet.NodeSupportsClass(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER_PULSE) Then
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)
            sb.Append(ZWave_METER_PULSE(zd, zNet, PageName))
        End If

        ' Naming is offered only on the parent device, and it is tested with CheckClass instead of
        ' NodeSupportsClass.
        If zd.PARENT AndAlso zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.NODE_NAMING) Then
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)
            sb.Append(ZWave_Node_Naming(zd, zNet, PageName))
        End If


        ' 112 (0x70) is the Z-Wave Configuration command class. The ST814 block is added ahead of
        ' the generic configuration section.
        If zNet.NodeSupportsClass(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CONFIGURATION) Then
            sb.Append(HTML_StartRow() & HTML_StartCell() & vbCrLf)
            sb.Append("</td></tr>" & vbCrLf & vbCrLf)
            If zd.ZWRoot.Manufacturer_ID = 96 And zd.ZWRoot.Manufacturer_Prod_Type = 6 Then
                ModDevice_ZWave_HomeManageables_ST814_2(sb)
            End If
            ModDevice_ZWave_CONFIGURATION(zd, zNet, sb, data, ZWCONFIG, PageName, Rube)
            ok = True
        End If

AllDone:

        ' The hidden ZWCONFIG field is written only if at least one section set ok.
        If ok Then
            sb.Append(AddHidden("ZWCONFIG", "TRUE"))
        End If
        sb.Append(HTML_StartRow())
        sb.Append(HTML_StartCell)
        sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf)
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf & vbCrLf)
        sb.Append("</table>" & vbCrLf)

        Return sb.ToString

    End Function

#End Region



End Class
End Namespace
