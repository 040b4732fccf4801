' Applies multilevel-switch dimming settings posted from the settings page, and builds and handles
' the node name and location section of that page. The multilevel handler reads the whole post
' first and acts only if an apply key is present. It then works out which devices to change,
' writes the same values to each, saves them, and reports through the shared gLastConfigError and
' gLastConfigMessage strings. Those strings are appended to with "<br>" separators rather than
' overwritten. ZWave_Node_Naming renders controls whose IDs are the exact keys
' Handle_ZWave_Node_Naming_Post reads. That post handler fetches values from the node or writes
' them to it, and keeps the last known values on the device's root data so the next render shows
' them.
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Imports HomeSeerAPI
Imports Newtonsoft.Json

Imports CommandClasses = Zensys.ZWave.CommandClasses.Types

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits clsPageBuilder

    ''' <summary>
    ''' Reads every posted key in one pass: the target device reference, checked child references, a
    ''' duration, and two start-level flags. It applies them only if some key starting with "SM_Set"
    ''' was present. The target list is the checked children plus either the device itself or its
    ''' multilevel siblings. Each valid target gets the same three values and is saved.
    ''' </summary>
    Private Sub Handle_ZWave_SWITCH_MULTILEVEL_Post(ByRef parts As Specialized.NameValueCollection)
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        ' Stays -1 when no sm_dvref key arrives, and that value then appears in the exception
        ' message below.
        Dim lRef As Integer = -1
        Dim lDevice As clsZWaveDevice = Nothing
        Dim lItemKey As String = ""
        Dim lItemVal As String = ""

        Dim lDurationTS As TimeSpan


        ' Defaults to &HFF, so a post with no duration, or one that fails to parse, stores the
        ' value the remark calls the factory default.
        Dim lDurationValue As Byte = &HFF
        Dim lDurationChanged As Boolean = False
        Dim lLevelStartChanged As Boolean = False
        Dim lLevelOption As Boolean = False
        Dim lStartChangeByte As Boolean = False
        Dim gSwitchDevice As clsZWaveDevice = Nothing
        Dim gChildDevice As clsZWaveDevice = Nothing
        Dim lChildren As New List(Of Integer)
        Dim lChildDVRef As Integer
        Dim lChildrenSelected As Boolean = False
        Try

            Dim lParmCount As Integer = parts.Count() - 1
            For i As Integer = 0 To lParmCount
                lItemKey = parts.GetKey(i)
                lItemVal = parts.Item(lItemKey).Trim

                If lItemKey Is Nothing Then Continue For
                If String.IsNullOrEmpty(lItemKey.Trim) Then Continue For

                ' This key is matched case-insensitively, unlike the others, which compare
                ' exactly. A reference of zero or less leaves gSwitchDevice Nothing, which later
                ' stops the whole apply with an error.
                If lItemKey.Trim.ToLower = "sm_dvref" Then
                    lRef = Convert.ToInt32(lItemVal.Trim)
                    Try
                        gSwitchDevice = Nothing
                        If lRef > 0 Then gSwitchDevice = DM.Device_Get(lRef)
                    Catch ex As Exception
                        gSwitchDevice = Nothing
                    End Try
                    Continue For
                End If

                ' The device reference follows the nine-character "SM_Child_" prefix, e.g.
                ' "SM_Child_345" gives 345. Values other than "checked" or "on" are ignored.
                If lItemKey.Trim.StartsWith("SM_Child_") Then
                    If lItemVal.Trim.ToLower = "checked" Or lItemVal.Trim.ToLower = "on" Then
                        Try
                            lChildDVRef = Convert.ToInt32(lItemKey.Trim.Substring(9))
                        Catch ex As Exception
                            lChildDVRef = 0
                        End Try
                        ' A suffix that fails to parse becomes 0 and is dropped here along with 1.
                        ' Duplicates are dropped so each device is written only once.
                        If lChildDVRef = 0 Or lChildDVRef = 1 Then Continue For
                        If lChildren.Contains(lChildDVRef) Then Continue For
                        lChildren.Add(lChildDVRef)
                        Continue For
                    End If
                    Continue For
                End If

                ' Encodes the duration into one byte. Under one second gives 0, under 128 seconds
                ' gives the rounded seconds, under 128 minutes gives the rounded minutes plus 127,
                ' and anything longer gives &HFF. For example, "00:00:30" gives 30, "00:05:00"
                ' gives 5 + 127 = 132, and "03:00:00" (180 minutes) gives &HFF.
                If lItemKey.Trim = "SM_DDuration" Then
                    Try
                        If TimeSpan.TryParse(lItemVal, lDurationTS) Then
                            lDurationChanged = True
                            If lDurationTS.TotalSeconds < 1 Then
                                lDurationValue = 0
                            ElseIf lDurationTS.TotalSeconds < 128 Then
                                lDurationValue = Convert.ToByte(lDurationTS.TotalSeconds)
                            Else
                                If lDurationTS.TotalMinutes < 128 Then
                                    ' Convert.ToInt16 rounds to the nearest whole number with ties
                                    ' going to even, so 2.5 minutes becomes 2 and is stored as
                                    ' 129.
                                    Dim lDv As Short = Convert.ToInt16(lDurationTS.TotalMinutes)
                                    lDv += 127
                                    If lDv > 255 Then
                                        lDurationValue = &HFF
                                    Else
                                        Try
                                            lDurationValue = Convert.ToByte(lDv And 255)
                                        Catch ex As Exception
                                            lDurationChanged = False
                                            lDurationValue = &H80
                                        End Try
                                    End If
                                Else
                                    lDurationValue = &HFF
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    Continue For
                End If

                ' Both flags accept "checked" or "on" as true and "unchecked" or "off" as false.
                ' Any other value leaves the flag at its starting False.
                If lItemKey.Trim = "SM_Start" Then
                    If lItemVal.Trim.ToLower = "checked" Or lItemVal.Trim.ToLower = "on" Then
                        lStartChangeByte = True
                    ElseIf lItemVal.Trim.ToLower = "unchecked" Or lItemVal.Trim.ToLower = "off" Then
                        lStartChangeByte = False
                    End If
                    Continue For
                End If

                If lItemKey.Trim = "SM_LevelOption" Then
                    If lItemVal.Trim.ToLower = "checked" Or lItemVal.Trim.ToLower = "on" Then
                        lLevelOption = True
                    ElseIf lItemVal.Trim.ToLower = "unchecked" Or lItemVal.Trim.ToLower = "off" Then
                        lLevelOption = False
                    End If
                    Continue For
                End If

                ' The presence of any key with this prefix marks the post as an apply request.
                ' Without one, the method returns just after the loop having changed nothing.
                If lItemKey.Trim.StartsWith("SM_Set") Then
                    lLevelStartChanged = True
                End If
            Next
            If Not lLevelStartChanged Then
                Exit Sub
            End If

            ' Both the device and its Z-Wave data are required, because the branch below reads the
            ' command class and node ID.
            If gSwitchDevice Is Nothing OrElse gSwitchDevice.ZWData Is Nothing Then
                Util.LogError("An attempt to process SWITCH_MULTILEVEL settings could not be carried out because the device to work with could not be found.", Nothing, "")
                If gLastConfigError Is Nothing Then gLastConfigError = ""
                If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                    gLastConfigError = "An attempt to process SWITCH_MULTILEVEL settings could not be carried out because the device to work with could not be found."
                Else
                    gLastConfigError &= "<br>" & vbCrLf & "An attempt to process SWITCH_MULTILEVEL settings could not be carried out because the device to work with could not be found."
                End If
                Exit Sub
            End If

            ' A standalone multilevel device is itself a target. For a root device, every
            ' associated device of the same node whose command class is SWITCH_MULTILEVEL is
            ' added, so all its multilevel children get the settings even when none were checked.
            ' For other relationships, only the checked children are targets.
            If gSwitchDevice.HSDV.Relationship(Nothing) = Enums.eRelationship.Standalone AndAlso gSwitchDevice.ZWData.CommandClass = CommandClasses.SWITCH_MULTILEVEL Then
                If Not lChildren.Contains(gSwitchDevice.dvRef) Then
                    lChildren.Add(gSwitchDevice.dvRef)
                End If
            ElseIf gSwitchDevice.HSDV.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then
                Dim lNodeCh() As clsZWaveDevice = Nothing
                lNodeCh = ZWave_Utils.Find_Associated_Devices_Device(gSwitchDevice.Node_ID, gSwitchDevice)
                If Not lNodeCh Is Nothing AndAlso lNodeCh.Count > 0 Then
                    For Each zd As clsZWaveDevice In lNodeCh
                        If zd Is Nothing Then Continue For
                        If zd.ZWData Is Nothing Then Continue For
                        If zd.ZWData.CommandClass = CommandClasses.SWITCH_MULTILEVEL Then
                            If Not lChildren.Contains(zd.dvRef) Then lChildren.Add(zd.dvRef)
                        End If
                    Next
                End If
            End If

            ' With no targets there is nothing to save. The reason is appended to any earlier
            ' error after a "<br>" break, the same joining used throughout.
            If lChildren.Count < 1 Then
                If gLastConfigError Is Nothing Then gLastConfigError = ""
                If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                    gLastConfigError = "The SWITCH MULTILEVEL settings could not be applied because there were no devices selected for them to be applied to."
                Else
                    gLastConfigError &= "<br>" & vbCrLf & "The SWITCH MULTILEVEL settings could not be applied because there were no devices selected for them to be applied to."
                End If
                Exit Sub
            End If

            Dim lRemark As String = ""
            Dim lError As String = ""
            Dim lDim As String = ""
            Dim lVersion As Byte = 0
            Try
                ' The command class version only decides whether start-level wording is added to
                ' the remark. If the lookup throws, 2 is used, which leaves that wording out.
                lVersion = gSwitchDevice.API(Nothing).MyNetwork.CCVersion(gSwitchDevice.Node_ID, CommandClasses.SWITCH_MULTILEVEL)
            Catch ex As Exception
                lVersion = 2
            End Try

            ' Rebuilds lDurationTS from the encoded byte so the remark shows the value actually
            ' stored, not what was typed. For example, 132 gives 5 minutes and 45 gives 45
            ' seconds. At &HFF the parsed TimeSpan is left alone, but the remark then prints the
            ' factory-default wording instead.
            If lDurationValue < &H80 Then
                lDurationTS = New TimeSpan(0, 0, lDurationValue)
            ElseIf lDurationValue < &HFF Then
                Dim lMinutes As Integer = lDurationValue - 127
                lDurationTS = New TimeSpan(0, lMinutes, 0)
            End If

            ' Each target is checked for existence, Z-Wave data and command class. Failures are
            ' collected in lError and the loop moves on, so one bad reference does not block the
            ' rest.
            For Each ch As Integer In lChildren
                gChildDevice = Nothing
                Try
                    gChildDevice = DM.Device_Get(ch)
                Catch ex As Exception
                    gChildDevice = Nothing
                End Try
                If gChildDevice Is Nothing Then
                    If Not String.IsNullOrEmpty(lError.Trim) Then lError &= "<br>" & vbCrLf
                    lError &= "Could not find a device with reference ID " & ch.ToString
                    Continue For
                End If
                If gChildDevice.ZWData Is Nothing Then
                    If Not String.IsNullOrEmpty(lError.Trim) Then lError &= "<br>" & vbCrLf
                    lError &= Util.DeviceName(gChildDevice) & " is missing a Z-Wave data object."
                    Continue For
                End If

                If gChildDevice.ZWData.CommandClass <> CommandClasses.SWITCH_MULTILEVEL Then
                    If Not String.IsNullOrEmpty(lError.Trim) Then lError &= "<br>" & vbCrLf
                    lError &= Util.DeviceName(gChildDevice) & " is not a Switch Multilevel device or child device."
                    Continue For
                End If
                ' Every valid target receives the same duration byte and both start-level flags.
                gChildDevice.ZWData.DimmingDuration = lDurationValue
                gChildDevice.ZWData.LevelChangeIgnoreStart = lStartChangeByte
                gChildDevice.ZWData.LevelChangeStartLevelOption50 = lLevelOption
                If Not String.IsNullOrEmpty(lRemark.Trim) Then lRemark &= "<br>" & vbCrLf
                If lDurationValue = 0 Then
                    lDim = "an INSTANT dimming duration"
                ElseIf lDurationValue = &HFF Then
                    lDim = "the FACTORY DEFAULT dimming duration"
                Else
                    ' Minute-based values (128 to 254) are formatted with the first flag False,
                    ' and second-based values (1 to 127) with it True.
                    If lDurationValue > 127 Then
                        lDim = "a dimming duration of " & Util.FormatTimeSpan(lDurationTS, False, True, False)
                    Else
                        lDim = "a dimming duration of " & Util.FormatTimeSpan(lDurationTS, True, True, False)
                    End If
                End If
                lRemark &= Util.DeviceName(gChildDevice) & " was set to use " & lDim

                ' Start-level wording is added only for versions 3 through 254. When both flags
                ' are set, lStartChangeByte takes precedence over lLevelOption.
                If lVersion > 2 AndAlso lVersion < &HFF Then
                    If lStartChangeByte Then
                        lRemark &= ", and to use the device's current level as a starting point."
                    Else
                        If lLevelOption Then
                            lRemark &= ", and to start from level 50."
                        Else
                            lRemark &= ", and to start at 0 or 99 depending upon the device's current level."
                        End If
                    End If
                End If

                ' Each device is saved as soon as its fields are set. Devices handled before a
                ' later exception therefore keep their changes.
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, gChildDevice, gChildDevice.dvRef)
            Next

            ' Errors and remarks are appended to the global strings rather than replacing them, so
            ' earlier messages in the same request survive. The remark is wrapped in a bold white
            ' font.
            If gLastConfigError Is Nothing Then gLastConfigError = ""
            If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""

            If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                gLastConfigError = lError
            Else
                gLastConfigError &= "<br>" & vbCrLf & lError
            End If

            If String.IsNullOrEmpty(gLastConfigMessage.Trim) Then
                gLastConfigMessage = Web_UI_Util.HTML_StartFont("#FFFFFF") & "<b>" & lRemark & "</b></font>"
            Else
                gLastConfigMessage &= "<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FFFFFF") & "<b>" & lRemark & "</b></font>"
            End If
        Catch ex As Exception
            ' Exceptions from anywhere above, such as a non-numeric sm_dvref, end up here. They
            ' are reported to both the page error string and the log, with lRef as far as it was
            ' parsed.
            If gLastConfigError Is Nothing Then gLastConfigError = ""
            If String.IsNullOrEmpty(gLastConfigError.Trim) Then
                gLastConfigError = "Exception applying (POST) SWITCH MULTILEVEL settings, Ref=" & lRef.ToString & ", Ex=" & ex.Message
            Else
                gLastConfigError &= "<br>" & vbCrLf & "Exception applying (POST) SWITCH MULTILEVEL settings, Ref=" & lRef.ToString & ", Ex=" & ex.Message
            End If
            Util.LogError("Exception applying (POST) SWITCH MULTILEVEL settings, Ref=" & lRef.ToString & ", Ex=" & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns HTML table rows for the node's name and location. For each, one row shows the value
    ''' last read from the node, and a second row holds Set and Get buttons, a text box, and a
    ''' checkbox for using the HomeSeer value. A missing device, or one whose root lacks
    ''' NODE_NAMING_AND_LOCATION, returns a single bold message instead.
    ''' </summary>
    Private Function ZWave_Node_Naming(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal PageName As String) As String
        Dim stb As New StringBuilder
        If zd Is Nothing Then
            stb.Append("<b>Bad node object passed to Node Naming Settings</b>")
            Return stb.ToString
        End If
        If Not zd.ZWRoot.CheckClass(CommandClasses.NODE_NAMING_AND_LOCATION) Then
            stb.Append("<b>" & Util.DeviceName(zd) & " does not support Node Naming but the Node Naming settings function was called.</b>")
            Return stb.ToString
        End If

        ' Null stored values become empty strings so the encoding and text-box calls below always
        ' receive a string.
        If zd.ZWRoot.Node_Name_Retrieved Is Nothing Then zd.ZWRoot.Node_Name_Retrieved = ""
        If zd.ZWRoot.Node_Location_Retrieved Is Nothing Then zd.ZWRoot.Node_Location_Retrieved = ""


        Dim jButt As clsJQuery.jqButton = Nothing
        Dim jText As clsJQuery.jqTextBox = Nothing
        Dim jChk As clsJQuery.jqCheckBox = Nothing

        stb.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NOTSET, "", Web_UI_Util.HTML_VertAlign.NOTSET))
        ' Column spans total 8 in every row: the display rows use one cell of 8, and the control
        ' rows use 1 + 2 + 5.
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NOTSET, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        ' The stored name comes from the node, so it is HTML-encoded before being placed in the
        ' page.
        stb.Append("<b>Name in Node: </b>" & HttpUtility.HtmlEncode(zd.ZWRoot.Node_Name_Retrieved))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NOTSET, "", Web_UI_Util.HTML_VertAlign.NOTSET))
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NOTSET, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        ' The IDs buttSetName, buttGetName, txtNodeName and cbNameFromDevice are the form keys the
        ' post handler matches exactly. Renaming one here needs the same change there.
        jButt = New clsJQuery.jqButton("buttSetName", "Set", PageName, True)
        stb.Append(jButt.Build)
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.NOTSET, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        jButt = New clsJQuery.jqButton("buttGetName", "Get Name from Node", PageName, True)
        stb.Append(jButt.Build)
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 5, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        ' The text box is prefilled with the last retrieved name, so pressing Set without editing
        ' writes that same name back to the node.
        jText = New clsJQuery.jqTextBox("txtNodeName", "text", zd.ZWRoot.Node_Name_Retrieved, PageName, 12, False)
        jChk = New clsJQuery.jqCheckBox("cbNameFromDevice", "", PageName, False, False)
        stb.Append("Name to Set: " & jText.Build & " or " & jChk.Build & " Use HomeSeer name.")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)


        ' Location rows use the "tablecelleven" style, and their IDs pair with the post handler in
        ' the same way as the name rows.
        stb.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NOTSET, "", Web_UI_Util.HTML_VertAlign.NOTSET))
        stb.Append(Web_UI_Util.HTML_StartCell("tablecelleven", 8, Web_UI_Util.HTML_Align.NOTSET, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        stb.Append("<b>Location in Node: </b>" & HttpUtility.HtmlEncode(zd.ZWRoot.Node_Location_Retrieved))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NOTSET, "", Web_UI_Util.HTML_VertAlign.NOTSET))
        stb.Append(Web_UI_Util.HTML_StartCell("tablecelleven", 1, Web_UI_Util.HTML_Align.NOTSET, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        jButt = New clsJQuery.jqButton("buttSetLocation", "Set", PageName, True)
        stb.Append(jButt.Build)
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecelleven", 2, Web_UI_Util.HTML_Align.NOTSET, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        jButt = New clsJQuery.jqButton("buttGetLocation", "Get Location from Node", PageName, True)
        stb.Append(jButt.Build)
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecelleven", 5, Web_UI_Util.HTML_Align.LEFT, False, 0, "", Web_UI_Util.HTML_VertAlign.NOTSET, 0))
        jText = New clsJQuery.jqTextBox("txtNodeLocation", "text", zd.ZWRoot.Node_Location_Retrieved, PageName, 12, False)
        jChk = New clsJQuery.jqCheckBox("cbLocationFromDevice", "", PageName, False, False)
        stb.Append("Location to Set: " & jText.Build & " or " & jChk.Build & " Use HomeSeer location.")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)


        Return stb.ToString
    End Function

    ''' <summary>
    ''' Reads the naming form, resolves the device and its network, then runs any requested gets
    ''' before any sets. A get stores into the same field that a successful set overwrites, so a
    ''' post containing both ends with the set value. Failures are only logged; nothing is added to
    ''' gLastConfigError.
    ''' </summary>
    Private Sub Handle_ZWave_Node_Naming_Post(ByRef parts As Specialized.NameValueCollection)
        If parts Is Nothing Then Exit Sub
        If parts.Count < 1 Then Exit Sub

        Dim lRef As Integer = -1
        Dim lDevice As clsZWaveDevice = Nothing
        Dim lItemKey As String = ""
        Dim lItemVal As String = ""
        Dim lGetNodeName As Boolean = False
        Dim lGetNodeLocation As Boolean = False
        Dim lNameToSet As String = ""
        Dim lLocationToSet As String = ""
        Dim lNameFromDevice As Boolean = False
        Dim lLocationFromDevice As Boolean = False
        Dim lSetNodeName As Boolean = False
        Dim lSetNodeLocation As Boolean = False
        Dim lParmCount As Integer = parts.Count() - 1
        For i As Integer = 0 To lParmCount
            lItemKey = parts.GetKey(i)
            lItemVal = parts.Item(lItemKey).Trim

            If lItemKey Is Nothing Then Continue For
            If String.IsNullOrEmpty(lItemKey.Trim) Then Continue For

            ' Either "dvref" or "ref" supplies the device reference, matched case-insensitively.
            If lItemKey.Trim.ToLower = "dvref" Or lItemKey.Trim.ToLower = "ref" Then
                lRef = Convert.ToInt32(lItemVal.Trim)
                Continue For
            End If

            ' Buttons are detected only by their key being present, whatever value they post.
            If lItemKey.Trim = "buttGetName" Then
                lGetNodeName = True
                Continue For
            End If
            If lItemKey.Trim = "buttGetLocation" Then
                lGetNodeLocation = True
                Continue For
            End If
            If lItemKey.Trim = "txtNodeName" Then
                lNameToSet = lItemVal.Trim
                Continue For
            End If
            If lItemKey.Trim = "txtNodeLocation" Then
                lLocationToSet = lItemVal.Trim
                Continue For
            End If

            ' A checkbox counts as checked for "checked" or "on". Any other value leaves the flag
            ' False, so the text box is used.
            If lItemKey.Trim = "cbNameFromDevice" Then
                If lItemVal.Trim.ToLower = "checked" Then lNameFromDevice = True
                If lItemVal.Trim.ToLower = "on" Then lNameFromDevice = True
                Continue For
            End If
            If lItemKey.Trim = "cbLocationFromDevice" Then
                If lItemVal.Trim.ToLower = "checked" Then lLocationFromDevice = True
                If lItemVal.Trim.ToLower = "on" Then lLocationFromDevice = True
                Continue For
            End If

            If lItemKey.Trim = "buttSetName" Then
                lSetNodeName = True
                Continue For
            End If
            If lItemKey.Trim = "buttSetLocation" Then
                lSetNodeLocation = True
                Continue For
            End If

        Next

        ' A missing or non-positive reference leaves lDevice Nothing, and the method ends with a
        ' logged error.
        If lRef > 0 Then
            Try
                lDevice = DM.Device_Get(lRef)
            Catch ex As Exception
                lDevice = Nothing
            End Try
        End If
        If lDevice Is Nothing Then
            Util.LogError("An attempt was made to modify node naming for a Z-Wave device that could not be found.", Nothing, "")
            Util.LogDebug("Handle_ZWave_Node_Naming could not find the device for device reference " & lRef.ToString, Nothing, "")
            Exit Sub
        End If

        ' The network is looked up by the device's home ID and must exist, although the get and
        ' set calls below go through the device's own API.
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Try
            zNet = DM.Network_Get(lDevice.HomeIDRaw)
        Catch ex As Exception
            zNet = Nothing
        End Try

        If zNet Is Nothing Then
            Util.LogError("An attempt was made to modify node naming for a Z-Wave network that could not be found.", Nothing, "")
            Util.LogDebug("Handle_ZWave_Node_Naming could not find the network for device reference " & lRef.ToString, Nothing, "")
            Exit Sub
        End If

        Try
            ' Retrieved values replace the stored ones that ZWave_Node_Naming displays. Both gets
            ' share one Try, so an exception on the name get also skips the location get.
            If lGetNodeName Then lDevice.ZWRoot.Node_Name_Retrieved = lDevice.API(Nothing).App.NODE_NAMING_NODE_NAME_GET(lDevice.Node_ID)
            If lGetNodeLocation Then lDevice.ZWRoot.Node_Location_Retrieved = lDevice.API(Nothing).App.NODE_NAMING_NODE_LOCATION_GET(lDevice.Node_ID)
        Catch ex As Exception
            Util.LogError("Exception retrieving node naming information from " & Util.DeviceName(lDevice) & ":=" & ex.Message, Nothing, "")
        End Try

        Dim lValue As String = ""
        Try
            ' The name comes from the HomeSeer device when the checkbox is set, and from the text
            ' box otherwise. Either way it is cut to 16 characters, so a 20-character name keeps
            ' its first 16. The stored name changes only when the set call returns True.
            If lSetNodeName Then
                If lNameFromDevice Then
                    lValue = lDevice.HSDV.Name(hs)
                    If lValue IsNot Nothing Then
                        If lValue.Length > 16 Then lValue = lValue.Substring(0, 16)
                        If lDevice.API(Nothing).App.NODE_NAMING_NODE_NAME_SET(lDevice.Node_ID, lValue, True) Then
                            lDevice.ZWRoot.Node_Name_Retrieved = lValue
                        End If
                    End If
                Else
                    lValue = lNameToSet
                    If lValue IsNot Nothing Then
                        If lValue.Length > 16 Then lValue = lValue.Substring(0, 16)
                        If lDevice.API(Nothing).App.NODE_NAMING_NODE_NAME_SET(lDevice.Node_ID, lValue, True) Then
                            lDevice.ZWRoot.Node_Name_Retrieved = lValue
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError("Exception setting the node name on " & Util.DeviceName(lDevice) & ":=" & ex.Message, Nothing, "")
        End Try

        Try
            ' Location follows the same rules as the name: HomeSeer location or text box, cut to
            ' 16 characters, and stored only on a True result. It has its own Try, so a failed
            ' name set does not prevent the location set.
            If lSetNodeLocation Then
                If lLocationFromDevice Then
                    lValue = lDevice.HSDV.Location(hs)
                    If lValue IsNot Nothing Then
                        If lValue.Length > 16 Then lValue = lValue.Substring(0, 16)
                        If lDevice.API(Nothing).App.NODE_NAMING_NODE_LOCATION_SET(lDevice.Node_ID, lValue, True) Then
                            lDevice.ZWRoot.Node_Location_Retrieved = lValue
                        End If
                    End If
                Else
                    lValue = lLocationToSet
                    If lValue IsNot Nothing Then
                        If lValue.Length > 16 Then lValue = lValue.Substring(0, 16)
                        If lDevice.API(Nothing).App.NODE_NAMING_NODE_LOCATION_SET(lDevice.Node_ID, lValue, True) Then
                            lDevice.ZWRoot.Node_Location_Retrieved = lValue
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Util.LogError("Exception setting the node location on " & Util.DeviceName(lDevice) & ":=" & ex.Message, Nothing, "")
        End Try

    End Sub

End Class
End Namespace
