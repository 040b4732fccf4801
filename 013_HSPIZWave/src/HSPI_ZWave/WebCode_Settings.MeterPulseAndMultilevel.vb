' Handles the Z-Wave settings page's meter pulse scale post and builds the settings rows for
' multilevel switch options. The post handler collects the MP_ form fields and acts only when the
' Set button was posted. It then resolves the device and its network and picks the single
' METER_PULSE device to configure, either the page's own child or the one child found under the
' parent. Scale and divisor are handed to the network's Z-Wave object. The page builder returns
' bare table rows for an eight-column table, with SM_ field ids, a hidden device reference and one
' checkbox per multilevel child.
Imports Scheduler
Imports System.Text
Imports HomeSeerAPI
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Reads every posted key first and only then decides whether to act. dvRef stays -1 when no
    ''' mp_dvref key is posted, which leads to the device-not-found log below.
    ''' </summary>
    Private Sub Handle_ZWave_METER_PULSE_Post(ByRef parts As Specialized.NameValueCollection)

        ' An absent or empty collection means there is nothing to apply.
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        Dim dvRef As Integer = -1
        Dim ddev As clsZWaveDevice = Nothing
        Dim pKey As String = ""
        Dim pVal As String = ""
        Dim sScale As String = ""
        Dim dDivisor As Double = 0.0
        Dim Btn_Set As Boolean = False
        Dim aNet As clsZWNetwork_V3dot0
        Dim meterPeerDev As clsZWaveDevice

        For i As Integer = 0 To parts.Count - 1

            pKey = parts.GetKey(i)
            pVal = parts(pKey).Trim
            If (pKey Is Nothing) Then Continue For
            If String.IsNullOrEmpty(pKey.Trim) Then Continue For

            ' Only the device reference key is matched in any letter case. The other MP_ keys must
            ' match their case exactly.
            If pKey.Trim.ToLower = "mp_dvref" Then
                dvRef = Convert.ToInt32(pVal.Trim)
            ElseIf pKey.Trim = "MP_scale" Then
                sScale = pVal
            ElseIf pKey.Trim = "MP_divisor" Then
                Try
                    ' A divisor that is not a number, such as "abc", becomes 0.0, and that zero is
                    ' still passed on to the meter pulse call.
                    dDivisor = Convert.ToDouble(pVal.Trim)
                Catch ex As Exception
                    dDivisor = 0.0
                End Try
            ElseIf pKey.Trim.StartsWith("MP_Set") Then
                Btn_Set = True
            End If

        Next

        ' Without the Set button nothing is changed, even if scale and divisor were posted.
        If Not Btn_Set Then Exit Sub
        ' A reference of zero or below skips the lookup, so ddev stays Nothing and the not-found
        ' path logs and exits.
        If dvRef > 0 Then
            Try
                ddev = DM.Device_Get(dvRef)
            Catch ex As Exception
                ddev = Nothing
            End Try
        End If

        If ddev Is Nothing Then
            Util.LogError("An attempt was made to modify the meter pulse settings for a Z-Wave device that could not be found.", Nothing, "")
            Util.LogDebug("Handle_ZWave_METER_PULSE_Post could not find the device for device reference " & dvRef.ToString, Nothing, "")
            Exit Sub
        End If

        ' ZWData is required because the child selection below reads its CommandClass.
        If (ddev.ZWData Is Nothing) Then
            Util.LogError("An attempt was made to modify the meter pulse settings for a Z-Wave device with a bad data object.", Nothing, "")
            Util.LogDebug("Handle_ZWave_METER_PULSE_Post could not find the device data object for " & dvRef.ToString, Nothing, "")
            Exit Sub
        End If

        aNet = Nothing
        Try
            ' The network is looked up by the device's raw home id, and its gZWave object performs
            ' the final update.
            aNet = DM.Network_Get(ddev.HomeIDRaw)
        Catch ex As Exception
            aNet = Nothing
        End Try
        If aNet Is Nothing Then
            Util.LogError("An attempt was made to modify meter pulse settings for a Z-Wave network that could not be found.", Nothing, "")
            Util.LogDebug("Handle_ZWave_METER_PULSE_Post could not find the network for device reference " & dvRef.ToString, Nothing, "")
            Exit Sub
        End If

        ' we will need a device to set the values on, but if we had a child the page was already the child, so we just use that, otherwise we need to find a child
        meterPeerDev = Nothing
        ' When the page was opened from a child whose own command class is METER_PULSE, that child
        ' is the target and no search is needed.
        If ddev.CHILD Then
            If ddev.ZWData.CommandClass = CommandClasses.Types.METER_PULSE Then
                meterPeerDev = ddev
            End If
        End If
        If meterPeerDev Is Nothing Then
            ' we need to find the device that supports meter pulses
            ' go down the chain until we find a parent that has a child supporting meter pulse, then go back up to the parent of the child, that should be the control point
            Dim bparent As clsZWaveDevice = Nothing
            Dim cArray() As clsZWaveDevice = Nothing
            ' A device flagged as PARENT is its own root; otherwise its parent is fetched to
            ' search from.
            If ddev.PARENT Then
                bparent = ddev
            Else
                bparent = ddev.GetParent()
            End If
            If (bparent Is Nothing) Then
                Util.LogError("Setting the Meter Pulse scale on " & Util.DeviceName(ddev) & " was not successful because the parent device could not be found.", Nothing, "")
                Exit Sub
            End If
            ' The parent's associated devices are the candidates that may carry the METER_PULSE
            ' class.
            cArray = ZWave_Utils.Find_Associated_Devices_Device(bparent.Node_ID, bparent)
            ' A Nothing result and an empty array are both treated as having no children.
            If cArray Is Nothing Then
                Util.LogError("Setting the Meter Pulse scale on " & Util.DeviceName(ddev) & " was not successful because no child devices could be found.", Nothing, "")
                Exit Sub
            ElseIf Not cArray.Count > 0 Then
                Util.LogError("Setting the Meter Pulse scale on " & Util.DeviceName(ddev) & " was not successful because no child devices could be found.", Nothing, "")
                Exit Sub
            End If
            ' Counting first lets an ambiguous setup be refused: with two METER_PULSE children,
            ' for example, the user must open the page from the one to configure.
            Dim cArrayMPCount As Integer = 0
            For Each p As clsZWaveDevice In cArray
                If p Is Nothing Then Continue For
                If p.ZWData Is Nothing Then Continue For
                If p.ZWData.CommandClass = CommandClasses.Types.METER_PULSE Then
                    cArrayMPCount += 1
                End If
            Next
            If cArrayMPCount = 0 Then
                Util.LogError("Setting the Meter Pulse scale on " & Util.DeviceName(ddev) & " was not successful because no child devices supporting METER PULSE could be found.", Nothing, "")
                Exit Sub
            End If
            If cArrayMPCount > 1 Then
                Util.LogError("Setting the Meter Pulse scale on " & Util.DeviceName(ddev) & " was not successful because more than one child device supporting METER PULSE was found - please use this page from the specific child device you wish to configure.", Nothing, "")
                Exit Sub
            End If
            ' find the child supporting meter pulse
            For Each p As clsZWaveDevice In cArray
                ' This second pass returns the single match the count above guaranteed; the
                ' Nothing check after it is only a guard.
                If p Is Nothing Then Continue For
                If p.ZWData Is Nothing Then Continue For
                If p.ZWData.CommandClass = CommandClasses.Types.METER_PULSE Then
                    meterPeerDev = p
                    Exit For
                End If
            Next
            If meterPeerDev Is Nothing Then Exit Sub
        End If

        Try
            ' Failures are logged and not rethrown, so the post returns normally either way.
            aNet.gZWave.Friend_VSVG_Pairs_METER_PULSE(meterPeerDev, sScale, dDivisor)
        Catch ex As Exception
            Util.LogError("Could not set the METER PULSE scale information on " & Util.DeviceName(meterPeerDev) & " as there was an exception: " & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns table-row HTML for insertion into the settings table, or a bold error message in
    ''' place of rows when the device is missing or lacks the class.
    ''' </summary>
    Private Function ZWave_SWITCH_MULTILEVEL(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal PageName As String) As String

        ' this code injects the basic ZWave Settings page with Multilevel-Switch specific configuration
        ' otherwise it returns what is inside the TD+TR for the settings at the current settings page.
        ' The TD+TR sets are at the top level of the table, so don't start a row until you need a new row.

        Dim oStr As New StringBuilder

        If zd Is Nothing Then
            oStr.Append("<b>Z-Wave Settings Page (Switch Multilevel) was called without a device reference.</b>")
            Return oStr.ToString
        End If

        ' The class check is made on the root node, so a child whose root supports
        ' SWITCH_MULTILEVEL passes.
        If Not zd.ZWRoot.CheckClass(CommandClasses.Types.SWITCH_MULTILEVEL) Then
            oStr.Append("<b>Z-Wave Settings Page (Switch Multilevel) was called with " & Util.DeviceName(zd) & "but it does not support the SWITCH MULTILEVEL class - cannot continue.</b>")
            Return oStr.ToString
        End If

        Dim oVer As Byte
        Try
            ' The command class version decides which options are offered.
            oVer = zNet.CCVersion(zd.Node_ID, CommandClasses.Types.SWITCH_MULTILEVEL)
        Catch ex As Exception
            ' if all else fails, can we use the zwData version - very unlikely with this code checking for it
            Try
                ' On the fallback path, a version outside 1 to 250 is replaced by the version
                ' stored in ZWData. If that also throws, 0 is used, which offers only the duration
                ' option.
                oVer = zd.API(Nothing).MyNetwork.CCVersion(zd.Node_ID, CommandClasses.Types.SWITCH_MULTILEVEL)
                If (oVer < 1) Or (oVer > 250) Then oVer = zd.ZWData.CommandClass_Version
            Catch ex2 As Exception
                oVer = 0
            End Try
        End Try

        oStr.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NONE, "", Web_UI_Util.HTML_VertAlign.NONE) & vbCrLf)
        oStr.Append(Web_UI_Util.HTML_StartCell("tableheader", 8, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0) & vbCrLf)
        oStr.Append("<b>" & vbCrLf)
        oStr.Append("Multilevel Switch Options" & vbCrLf)
        oStr.Append("</b>" & vbCrLf)
        oStr.Append("</td>" & vbCrLf)
        oStr.Append("</tr>" & vbCrLf & vbCrLf)

        oStr.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NONE, "", Web_UI_Util.HTML_VertAlign.NONE) & vbCrLf)
        oStr.Append(Web_UI_Util.HTML_StartCell("", 8, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0) & vbCrLf)
        oStr.Append("<hr>" & vbCrLf)
        oStr.Append(Web_UI_Util.HTML_StartFont("#000080") & vbCrLf)
        ' Versions 3 through 254 get the start-level text and controls. Version 2, for example,
        ' shows only the dimming duration.
        If (oVer > 2) And (oVer < 255) Then
            oStr.Append("The multilevel switch device can be configured to operate with some options.  It may have a dimming duration, which " & vbCrLf)
            oStr.Append("is the amount of time it should take to reach the desired level, and it may also support being told to start changing " & vbCrLf)
            oStr.Append("its level up or down from either the current level of the device or from a level provided in the command to the device." & vbCrLf)
        Else
            oStr.Append("The multilevel switch device can be configured to operate with an option for a dimming duration, which is the amount" & vbCrLf)
            oStr.Append("of time it should take to reach the desired level." & vbCrLf)
        End If
        oStr.Append("</font>" & vbCrLf)
        oStr.Append("<br>" & vbCrLf & vbCrLf)
        oStr.Append(Web_UI_Util.HTML_StartFont("#D58000") & "<b>")
        oStr.Append("Note: It is possible for a device to IGNORE options as they may not be supported in your device.")
        oStr.Append("</b></font>" & vbCrLf)
        oStr.Append("<hr>" & vbCrLf)
        oStr.Append("</td>" & vbCrLf)
        oStr.Append("</tr>" & vbCrLf & vbCrLf)

        Dim jSetApply As Scheduler.clsJQuery.jqButton = Nothing
        Dim dimmer As Scheduler.clsJQuery.jqTimeSpanPicker
        Dim ts As TimeSpan
        Dim ttip As Scheduler.clsJQuery.jqToolTip
        ' savedopts True means the controls show default values instead of the device's stored
        ' ones.
        Dim savedopts As Boolean = True

        ' Stored values are shown only when this device is itself the SWITCH_MULTILEVEL device and
        ' is standalone. An exception from Relationship leaves the defaults in place.
        If zd.ZWData.CommandClass = CommandClasses.Types.SWITCH_MULTILEVEL Then
            Try
                If zd.HSDV.Relationship(Nothing) = Enums.eRelationship.Standalone Then savedopts = False
            Catch
            End Try
        End If
        dimmer = New Scheduler.clsJQuery.jqTimeSpanPicker("SM_DDuration", "", PageName, False)
        If savedopts Then
            ts = New TimeSpan(0, 0, 0)
        Else
            ' Stored durations map as follows: 0 to 127 are seconds, 128 to 254 are minutes after
            ' subtracting 127, and 255 becomes 180 minutes. For example, 60 gives 0:01:00, 130
            ' gives 0:03:00 and 128 gives 0:01:00.
            If zd.ZWData.DimmingDuration < 128 Then
                ts = New TimeSpan(0, 0, zd.ZWData.DimmingDuration)
            ElseIf zd.ZWData.DimmingDuration < 255 Then
                ts = New TimeSpan(0, zd.ZWData.DimmingDuration - 127, 0)
            Else
                ts = New TimeSpan(0, 180, 0)
            End If
        End If
        dimmer.defaultTimeSpan = ts
        dimmer.showDays = False
        dimmer.showSeconds = True
        dimmer.toolTip = "Enter a dimming duration from instantly up to two hours and 7 minutes. Anything greater than 2:07:00 will use the manufacturer default dimming duration if it is supported. Times above 0:02:07 will be rounded to minutes."

        oStr.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NONE, "", Web_UI_Util.HTML_VertAlign.NONE) & vbCrLf)
        oStr.Append(Web_UI_Util.HTML_StartCell("", 1, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0))
        ' The hidden SM_dvref field sends the device reference back with the form posted by the
        ' SM_Set button.
        oStr.Append(Web_UI_Util.AddHidden("SM_dvref", zd.dvRef.ToString))
        jSetApply = New Scheduler.clsJQuery.jqButton("SM_Set", "Set Options", PageName, True)
        oStr.Append(jSetApply.Build)
        oStr.Append("</td>")
        oStr.Append(Web_UI_Util.HTML_StartCell("", 2, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0))
        oStr.Append("Dimming Duration, 0 (instant) to 2:07:00 ")
        oStr.Append(dimmer.Build & vbCrLf)
        ttip = New Scheduler.clsJQuery.jqToolTip("Enter a dimming duration from instantly up to two hours and 7 minutes. Anything greater than 2:07:00 will use the manufacturer default dimming duration if it is supported. Times above 2 min 7 seconds will have the seconds truncated.")
        oStr.Append(ttip.build)
        oStr.Append("</td>")
        If (oVer > 2) And (oVer < 255) Then
            oStr.Append(Web_UI_Util.HTML_StartCell("", 2, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0))
            ' SM_Start defaults to checked; otherwise it mirrors LevelChangeIgnoreStart.
            Dim jLamp As New Scheduler.clsJQuery.jqCheckBox("SM_Start", "", PageName, False, False)
            If savedopts Then
                jLamp.checked = True
            Else
                jLamp.checked = zd.ZWData.LevelChangeIgnoreStart
            End If
            oStr.Append(jLamp.Build)
            oStr.Append(" Starts from Device Level (checked) or Command Set Level (unchecked)")
            oStr.Append("</td>")
            oStr.Append(Web_UI_Util.HTML_StartCell("", 3, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0))
            ' SM_LevelOption defaults to unchecked; otherwise it mirrors
            ' LevelChangeStartLevelOption50.
            jLamp = New Scheduler.clsJQuery.jqCheckBox("SM_LevelOption", "", PageName, False, False)
            If savedopts Then
                jLamp.checked = False
            Else
                jLamp.checked = zd.ZWData.LevelChangeStartLevelOption50
            End If
            oStr.Append(jLamp.Build & vbCrLf)
            oStr.Append(" If Start is NOT the Device Level, Level will start from 50 (checked) or Levels 0 or 99 (unchecked) ")
            ttip = New Scheduler.clsJQuery.jqToolTip("If the device level is below 50, it will start from zero.  If it is 50 or greater, it will start from 99.")
            oStr.Append(ttip.build)
            oStr.Append("</td>")
        Else
            ' A five-column spacer keeps the row at eight columns (1 + 2 + 5), matching 1 + 2 + 2
            ' + 3 when the start options are shown.
            oStr.Append(Web_UI_Util.HTML_StartCell("", 5, Web_UI_Util.HTML_Align.NONE, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0))
            oStr.Append(Web_UI_Util.AddNBSP(1) & vbCrLf)
            oStr.Append("</td>")
        End If
        oStr.Append("</tr>" & vbCrLf & vbCrLf)
        ' next line if since the child does not support SM V1 or V2 but may have been added to this device through a recent interview - until we rebuild the device, it no longer shows up
        ' but this code would trigger for it since it can be read from the device in the interview, we will not trigger this code
        If zd.ZWData.CommandClass = CommandClasses.Types.SWITCH_MULTILEVEL AndAlso zd.HSDV.AssociatedDevices_Count(hs) < 1 Then Return oStr.ToString

        Dim cArray() As clsZWaveDevice = Nothing
        ' Associated devices of this node are searched for multilevel children that can receive
        ' the same settings.
        cArray = ZWave_Utils.Find_Associated_Devices_Device(zd.Node_ID, zd)

        If cArray IsNot Nothing AndAlso cArray.Length > 0 Then
            Dim MS_ChildList As New List(Of clsZWaveDevice)
            For Each z As clsZWaveDevice In cArray
                If z Is Nothing Then Continue For
                If z.ZWData Is Nothing Then Continue For
                ' Only children whose own command class is SWITCH_MULTILEVEL are listed. Others
                ' are skipped silently, and with none the heading row is not emitted.
                If z.ZWData.CommandClass = CommandClasses.Types.SWITCH_MULTILEVEL Then
                    MS_ChildList.Add(z)
                End If
            Next
            Dim cz As clsZWaveDevice = Nothing
            Dim chkBox As Scheduler.clsJQuery.jqCheckBox = Nothing
            Dim displayName As String = ""
            If MS_ChildList.Count > 0 Then
                oStr.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NONE, "", Web_UI_Util.HTML_VertAlign.NONE) & vbCrLf)
                oStr.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 8, Web_UI_Util.HTML_Align.CENTER, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0) & vbCrLf)
                oStr.Append("Child Devices to Apply These Settings To")
                oStr.Append("</td>" & vbCrLf)
                oStr.Append("</tr>" & vbCrLf & vbCrLf)
                For i As Integer = 0 To MS_ChildList.Count - 1
                    cz = MS_ChildList.Item(i)
                    If Not cz Is Nothing Then
                        oStr.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NONE, "", Web_UI_Util.HTML_VertAlign.NONE) & vbCrLf)
                        oStr.Append(Web_UI_Util.HTML_StartCell("", 4, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NONE, 0) & vbCrLf)
                        ' This mapping differs from the one above: anything over 127 is taken as
                        ' minutes minus 127. So 255 gives 128 minutes, which is labelled Factory
                        ' Default, 0 gives Instant and 90 gives 00:01:30.
                        If cz.ZWData.DimmingDuration > 127 Then
                            ts = New TimeSpan(0, (cz.ZWData.DimmingDuration - 127), 0)
                        Else
                            ts = New TimeSpan(0, 0, cz.ZWData.DimmingDuration)
                        End If
                        displayName = " " & Util.DeviceName(cz) & " ("
                        If ts.TotalSeconds = 0 Then
                            displayName = displayName & "Instant"
                        ElseIf ts.TotalMinutes > 127 Then
                            displayName = displayName & "Factory Default"
                        Else
                            displayName = displayName & ts.ToString()
                        End If
                        If (oVer > 2) And (oVer < 255) Then
                            ' LevelChangeIgnoreStart takes precedence, so the 50 versus 0/99
                            ' choice is shown only when the start is not the device level.
                            If cz.ZWData.LevelChangeIgnoreStart Then
                                displayName = displayName & ", Start=Device Level)"
                            Else
                                If cz.ZWData.LevelChangeStartLevelOption50 Then
                                    displayName = displayName & ", Start=50)"
                                Else
                                    displayName = displayName & ", Start=0/99)"
                                End If
                            End If
                        Else
                            displayName = displayName & ")"
                        End If
                        ' Each child gets an unchecked checkbox named SM_Child_ plus its
                        ' reference; for example, reference 512 gives SM_Child_512.
                        chkBox = New Scheduler.clsJQuery.jqCheckBox("SM_Child_" & cz.dvRef.ToString, displayName, PageName, False, False)
                        oStr.Append(chkBox.Build())
                        oStr.Append("</td>" & vbCrLf)
                        oStr.Append("</tr>" & vbCrLf & vbCrLf)
                    End If
                Next
            End If
        End If

        ' When no associated children exist, only the option rows built above are returned.
        Return oStr.ToString

    End Function

End Class
End Namespace
