' Builds the HTML for two Z-Wave event action editors: one sets the LED colours and LED mode of
' HomeSeer switches, and the other sets a device configuration parameter. Each Act_ function
' checks its inputs and first emits a device chooser. It then resolves the stored device reference
' in EVA to a clsZWaveDevice, reusing the one passed in only when its dvRef still matches. Next it
' appends jQuery controls whose ids end in sUnique, with their selected items taken from EVA's
' stored fields. Which controls appear depends on choices already stored in EVA, and failures come
' back as text rather than as exceptions.
Imports System.Math
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Text
Imports System.Data.SQLite

Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.ScsServices.Service
Imports Newtonsoft.Json
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits ScsService
    Implements HomeSeerAPI.IPlugInAPI

#Region "Z-Wave Config Parameters for HSWS200 (HSWX200)"
    ''' <summary>
    ''' Returns the LED action editor. A ZA_ref of -1 yields only the device chooser. A ZA_ref of 0
    ''' ("All") skips the device lookup and offers the widest set of LED options. Any other
    ''' reference must resolve to a device, and because zd is ByRef the caller receives that device.
    ''' </summary>
    Friend Function Act_HSWX200Setting(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE, ByVal sUnique As String) As String

        Dim bPreserve As Boolean = True
        Dim jb_force_grp As Scheduler.clsJQuery.jqButton = Nothing
        Dim sb As New Text.StringBuilder

        Try

            If (sb Is Nothing) Then Return "Error, string object is Nothing for Config Param Setting Action"
            If (zNet Is Nothing) Then Return "Error, Network has not been selected."
            If (EVA Is Nothing) Then Return "Error, Action object is Nothing"

            sb.Append(HSWX200DeviceList(sUnique, zNet, EVA))

            ' -1 is the value of the "(Select)" entry in the device chooser, so nothing beyond the
            ' chooser can be shown yet.
            If (EVA.ZA_ref = -1) Then Return sb.ToString

            ' 0 is the "All" entry, which has no single device to look up, so zd is left as passed
            ' in.
            If (EVA.ZA_ref <> 0) Then
                'Verify the device reference value

                If (Not DM.Device_Exists(EVA.ZA_ref)) Then Return sb.ToString

                If (zd IsNot Nothing) Then
                    ' The device passed in comes from an earlier build. It is dropped when the
                    ' chosen reference has changed, so that the LED options match the new device.
                    If (zd.dvRef <> EVA.ZA_ref) Then zd = Nothing
                End If

                If (zd Is Nothing) Then
                    'The device requested for control (e.g. turn on, dim, etc.) is different then the previous
                    'Note: This could be a re-visit to this function (Action) after changes to the device selection
                    zd = DM.Device_Get(EVA.ZA_ref)
                End If

                If (zd Is Nothing) Then
                    sb.Append("(Device " & EVA.ZA_ref.ToString & " not found.)")
                    sb.Append("<br>" & vbCrLf)
                    Return sb.ToString
                End If

            End If

            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<b>" & vbCrLf)
            sb.Append("Set HomeSeer Switch RGB LEDs" & vbCrLf)
            sb.Append("</b>" & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)

            sb.Append("Action Type:")

            Dim bSelectedOption As Boolean = False
            ' The values 0, 1 and 2 select the branches of the Select Case below.
            Dim ddlParameters As New Scheduler.clsJQuery.jqDropList("HSWX200ActionType" & sUnique, "Events", True)
            ddlParameters.AddItem("(Select)", "-1", True)
            ddlParameters.AddItem("Set Normal Mode LED Color", "0", (EVA.ZA_HSWX200_ActionType = 0))
            ddlParameters.AddItem("Set Status Mode LED Color", "1", (EVA.ZA_HSWX200_ActionType = 1))
            ddlParameters.AddItem("Set Device LED Mode", "2", (EVA.ZA_HSWX200_ActionType = 2))
            sb.Append(ddlParameters.Build)

            ' Any other action type, such as -1 from "(Select)", adds no further controls.
            Select Case EVA.ZA_HSWX200_ActionType
                Case 0 'Normal Mode
                    ' The normal mode colour list puts White at 0, while the status list below
                    ' uses 0 for Off and 7 for White. A stored ZA_HSWX200_Color of 0 therefore
                    ' shows White here but Off in status mode.
                    Dim jd_HSWX200Color As New Scheduler.clsJQuery.jqDropList("HSWX200DimmerColor" & sUnique, "Events", True)
                    jd_HSWX200Color.AddItem("(Select)", "-1", True)
                    jd_HSWX200Color.AddItem("White", "0", (EVA.ZA_HSWX200_Color = 0))
                    jd_HSWX200Color.AddItem("Red", "1", (EVA.ZA_HSWX200_Color = 1))
                    jd_HSWX200Color.AddItem("Green", "2", (EVA.ZA_HSWX200_Color = 2))
                    jd_HSWX200Color.AddItem("Blue", "3", (EVA.ZA_HSWX200_Color = 3))
                    jd_HSWX200Color.AddItem("Magenta", "4", (EVA.ZA_HSWX200_Color = 4))
                    jd_HSWX200Color.AddItem("Yellow", "5", (EVA.ZA_HSWX200_Color = 5))
                    jd_HSWX200Color.AddItem("Cyan", "6", (EVA.ZA_HSWX200_Color = 6))
                    sb.Append(jd_HSWX200Color.Build)

                Case 1 'Status Mode
                    ' A specific HSWS200 gets no LED number chooser, only a colour.
                    If ((EVA.ZA_ref > 0) AndAlso (clsZwave.IsHSWS200(zd))) Then
                        'HSWS200 as red, green and blue leds as present
                    Else
                        sb.Append(" LED Number: ")
                        Dim ddlHSWX200LedNumber As New Scheduler.clsJQuery.jqDropList("HSWX200LedNumber" & sUnique, "Events", True)
                        ddlHSWX200LedNumber.AddItem("(Select)", "-1", True)
                        ' 99 is the value used for all LEDs at once.
                        ddlHSWX200LedNumber.AddItem("All", "99", (EVA.ZA_HSWX200_LedNumber = 99))
                        ddlHSWX200LedNumber.AddItem("1", "1", (EVA.ZA_HSWX200_LedNumber = 1))
                        ddlHSWX200LedNumber.AddItem("2", "2", (EVA.ZA_HSWX200_LedNumber = 2))
                        ddlHSWX200LedNumber.AddItem("3", "3", (EVA.ZA_HSWX200_LedNumber = 3))
                        ddlHSWX200LedNumber.AddItem("4", "4", (EVA.ZA_HSWX200_LedNumber = 4))
                        ' With "All" (ref 0), or with a device that IsHSWD200orHSWX300 accepts,
                        ' the list runs 1 to 7 plus All. Any other device gets only 1 to 4 plus
                        ' All.
                        If ((EVA.ZA_ref = 0) Or ((EVA.ZA_ref > 0) AndAlso clsZwave.IsHSWD200orHSWX300(zd))) Then
                            'Treat it as HSWD200 with led no. 5, 6, 7
                            ddlHSWX200LedNumber.AddItem("5", "5", (EVA.ZA_HSWX200_LedNumber = 5)) '(HSWD200 Scene Icon 1)
                            ddlHSWX200LedNumber.AddItem("6", "6", (EVA.ZA_HSWX200_LedNumber = 6)) '(HSWD200 Scene Icon 2)
                            ddlHSWX200LedNumber.AddItem("7", "7", (EVA.ZA_HSWX200_LedNumber = 7)) '(HSWD200 Scene Icon 3)
                        Else
                        End If
                        sb.Append(ddlHSWX200LedNumber.Build)
                    End If

                    sb.Append(" LED Color: ")
                    Dim ddlHSWX200StatusColor As New Scheduler.clsJQuery.jqDropList("HSWX200StatusColor" & sUnique, "Events", True)
                    ddlHSWX200StatusColor.AddItem("(Select)", "-1", True)
                    ddlHSWX200StatusColor.AddItem("Off", "0", (EVA.ZA_HSWX200_Color = 0))
                    ddlHSWX200StatusColor.AddItem("Red", "1", (EVA.ZA_HSWX200_Color = 1))
                    ddlHSWX200StatusColor.AddItem("Green", "2", (EVA.ZA_HSWX200_Color = 2))
                    ddlHSWX200StatusColor.AddItem("Blue", "3", (EVA.ZA_HSWX200_Color = 3))
                    ddlHSWX200StatusColor.AddItem("Magenta", "4", (EVA.ZA_HSWX200_Color = 4))
                    ddlHSWX200StatusColor.AddItem("Yellow", "5", (EVA.ZA_HSWX200_Color = 5))
                    ddlHSWX200StatusColor.AddItem("Cyan", "6", (EVA.ZA_HSWX200_Color = 6))
                    ddlHSWX200StatusColor.AddItem("White", "7", (EVA.ZA_HSWX200_Color = 7))
                    sb.Append(ddlHSWX200StatusColor.Build)

                    ' Any colour value other than 0 shows the blink chooser, including the -1 of
                    ' "(Select)".
                    If (EVA.ZA_HSWX200_Color = 0) Then
                        'We are turning off the LED, there is no blink with "off"
                    Else
                        sb.Append(" Blink: ")
                        Dim ddlDimBySelectDuration As New Scheduler.clsJQuery.jqDropList("HSWX200StatusBlink" & sUnique, "Events", True)
                        ddlDimBySelectDuration.AddItem("(Select)", "-1", True)
                        ddlDimBySelectDuration.AddItem("Yes", "1", (EVA.ZA_HSWX200_BlinkEnable = 1))
                        ddlDimBySelectDuration.AddItem("No", "0", (EVA.ZA_HSWX200_BlinkEnable = 0))
                        sb.Append(ddlDimBySelectDuration.Build)
                    End If

                ' Mode 0 is Normal and 1 is Status. A stored value outside these leaves only
                ' "(Select)" marked.
                Case 2 'Device LED Mode
                    Dim jd_HSWX200DisplayMode As New Scheduler.clsJQuery.jqDropList("HSWX200DisplayMode" & sUnique, "Events", True)
                    jd_HSWX200DisplayMode.AddItem("(Select)", "-1", True)
                    jd_HSWX200DisplayMode.AddItem("Normal", "0", (EVA.ZA_HSWX200_Mode = 0))
                    jd_HSWX200DisplayMode.AddItem("Status", "1", (EVA.ZA_HSWX200_Mode = 1))
                    sb.Append(jd_HSWX200DisplayMode.Build)

            End Select

            Return sb.ToString

        Catch ex As Exception

            ' The exception message is returned as the editor's content, so the caller always gets
            ' a string.
            Return "Exception generating HomeSeer Switch set action: " & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Builds the "Choose A Device:" dropdown for the LED action. It returns an empty string for a
    ''' blank sUnique or a missing network or action. It returns an error message when no device
    ''' qualifies or when an exception occurs. A device qualifies only if it is a parent with a
    ''' root, has a node ID that ValidNode accepts, and passes IsHSWX200.
    ''' </summary>
    Private Function HSWX200DeviceList(sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If (sUnique Is Nothing) Then Return ""
        If (String.IsNullOrEmpty(sUnique.Trim)) Then Return ""
        If (zNet Is Nothing) Then Return ""
        If (EVA Is Nothing) Then Return ""

        Dim zd As clsZWaveDevice = Nothing
        Dim sb As New System.Text.StringBuilder
        Dim aryDevs As List(Of clsZWaveDevice) = Nothing

        Dim ddlParameters As New Scheduler.clsJQuery.jqDropList("HSWX200Device" & sUnique, "Events", True)
        ddlParameters.AddItem("(Select)", "-1", True)
        ' "All" carries the value 0, matching the ZA_ref = 0 case in Act_HSWX200Setting.
        ddlParameters.AddItem("All", "0", (EVA.ZA_ref = 0)) 'Default for HSWX200
        Dim bHasParams As Boolean = False
        ' The sorted list is keyed by device name, so the dropdown is alphabetical. A repeated
        ' name has the device reference appended so that each key stays unique.
        Dim sl As New Collections.SortedList
        Try
            ' With no devices at all, bHasParams stays False and the result is the "no devices"
            ' message rather than an empty list.
            If (DM.Device_Count < 1) Then Exit Try
            aryDevs = zNet.MyDevices
            If (aryDevs Is Nothing) Then Exit Try
            If (aryDevs.Count < 1) Then Exit Try
            For Each zd In aryDevs
                If (zd Is Nothing) Then Continue For
                Try
                    If (zd.ZWRoot Is Nothing) Then Continue For
                    If (Not zd.PARENT) Then Continue For
                    If (Not ValidNode(zd.Node_ID)) Then Continue For

                    If (clsZwave.IsHSWX200(zd)) Then
                        Dim sName As String = Util.DeviceName(zd.dvRef)
                        ' For example, if two devices are named "Kitchen" with refs 12 and 40, the
                        ' second key becomes "Kitchen (40)". If that longer key also exists,
                        ' SortedList.Add throws an ArgumentException, which the inner Catch
                        ' reports.
                        If (sl.ContainsKey(sName)) Then sName = sName & " (" & zd.dvRef.ToString & ")"
                        sl.Add(sName, zd.dvRef)
                        bHasParams = True
                    End If

                Catch ex As Exception
                    ' A failure on any one device abandons the whole list and returns this message
                    ' instead of a partial dropdown.
                    Return "Exception (B) generating the list of HSWX200 capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try
            Next
        Catch ex As Exception
            Return "Exception (A) generating the list of HSWX200 capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try
        ' The entry whose reference equals the stored ZA_ref is marked selected.
        For Each de As DictionaryEntry In sl
            ddlParameters.AddItem(de.Key, de.Value.ToString, (de.Value = EVA.ZA_ref))
        Next

        ' The items added above are discarded here when no switch qualified.
        If (Not bHasParams) Then Return Web_UI_Util.HTML_Font(, , "event_Txt_Error") & "There are no HomeSeer Switch Z-Wave devices.</font>"

        sb.Append("Choose A Device:")
        sb.Append(ddlParameters.Build)

        Return sb.ToString
    End Function
#End Region

#Region "Z-Wave Config Parameters Setting"
    ''' <summary>
    ''' Returns the configuration parameter editor. Its device chooser comes from ConfigParamList,
    ''' and a real device reference of at least 1 is required before the parameter number, value and
    ''' size controls appear. There is no "All" case here.
    ''' </summary>
    Friend Function Act_ConfigurationSetting(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE, ByVal sUnique As String) As String

        Dim bPreserve As Boolean = True
        Dim jb_force_grp As Scheduler.clsJQuery.jqButton = Nothing
        Dim sb As New Text.StringBuilder

        Try

            If (sb Is Nothing) Then Return "Error, string object is Nothing for Config Param Setting Action"
            If (zNet Is Nothing) Then Return "Error, Network has not been selected."
            If (EVA Is Nothing) Then Return "Error, Action object is Nothing"

            sb.Append(ConfigParamList(sUnique, zNet, EVA))

            ' Both 0 and -1 stop here, so this editor only ever targets a single device.
            If (EVA.ZA_ref < 1) Then Return sb.ToString

            If (Not DM.Device_Exists(EVA.ZA_ref)) Then Return sb.ToString

            If (zd IsNot Nothing) Then
                If (zd.dvRef <> EVA.ZA_ref) Then zd = Nothing
            End If

            If (zd Is Nothing) Then
                'The device requested for control (e.g. turn on, dim, etc.) is different then the previous
                'Note: This could be a re-visit to this function (Action) after changes to the device selection
                zd = DM.Device_Get(EVA.ZA_ref)
            End If

            If (zd Is Nothing) Then
                sb.Append("(Device " & EVA.ZA_ref.ToString & " not found.)")
                sb.Append("<br>" & vbCrLf)
                Return sb.ToString
            End If

            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<b>" & vbCrLf)
            sb.Append("Set Configuration Parameter" & vbCrLf)
            sb.Append("</b>" & vbCrLf)

            Dim sbP As New Text.StringBuilder
            ' The help tooltip text is read from the resource strings "parameters1" and
            ' "parameters2", one per line.
            sbP.Append(Globals.RM.GS("parameters1"))
            sbP.Append(vbCrLf & Globals.RM.GS("parameters2"))

            Dim tt_parms As New Scheduler.clsJQuery.jqToolTip(sbP.ToString)
            sb.Append(tt_parms.build)

            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("Parameter&nbsp;Number:")
            Dim found As Boolean = False

            Dim ddlParameters As New Scheduler.clsJQuery.jqDropList("ConfigSetParm" & sUnique, "Events", True)
            ddlParameters.AddItem("(Select)", "-1", True)
            Dim selected As Boolean
            ' There are 256 entries, 0 to 255. A stored parameter number in that range is marked
            ' selected, and any other leaves only "(Select)".
            For cnt As Integer = 0 To 255
                selected = False
                If (cnt = EVA.ZA_Config_Parm) Then selected = True : found = True
                ddlParameters.AddItem(cnt.ToString, cnt.ToString, selected)
            Next
            sb.Append(ddlParameters.Build)
            sb.Append(Web_UI_Util.AddNBSP(2))

            sb.Append("Value&nbsp;(Decimal):")
            Dim tParmValue As Scheduler.clsJQuery.jqTextBox = Nothing
            ' ZA_Config_Value_Set separates "never entered" from an entered 0, so an unset value
            ' shows an empty box rather than "0".
            If (EVA.ZA_Config_Value_Set = True) Then
                tParmValue = New Scheduler.clsJQuery.jqTextBox("ConfigSetVal" & sUnique, "text", EVA.ZA_Config_Value.ToString, "Events", 4, True)
            Else
                tParmValue = New Scheduler.clsJQuery.jqTextBox("ConfigSetVal" & sUnique, "text", "", "Events", 4, True)
            End If
            ' The hint gives signed ranges. For example, a one-byte 255 has to be entered as -1.
            tParmValue.toolTip = "Values entered as a decimal value MUST be properly signed." & vbCrLf & _
                                 "For example, a single byte value is in the range of -128 to 127, not 0 to 255." & vbCrLf & _
                                 "A two-byte value is in the range -32768 to 32767."
            sb.Append(tParmValue.Build)

            Dim ddlSize As New Scheduler.clsJQuery.jqDropList("ConfigSetSize" & sUnique, "Events", True)
            ' The size placeholder is selected whenever no size has been stored.
            ddlSize.AddItem("(Select Size)", "", (EVA.ZA_Config_Size_Set = False))
            ddlSize.AddItem("1 Byte", "1", (EVA.ZA_Config_Size = 1))
            ddlSize.AddItem("2 Bytes", "2", (EVA.ZA_Config_Size = 2))
            ddlSize.AddItem("4 Bytes", "4", (EVA.ZA_Config_Size = 4))

            ' This runs after the 1, 2 and 4 items are added, so it only affects the Auto item. A
            ' stored size of 3 becomes 0, and since EVA is an object, the change remains on the
            ' action itself.
            Select Case CInt(EVA.ZA_Config_Size)
                Case 1, 2, 4

                Case Else
                    EVA.ZA_Config_Size = 0
            End Select

            ' Auto is selected only when a size has been stored and is now 0. A stored 3 that was
            ' normalized above therefore shows as Auto.
            ddlSize.AddItem("Auto (Minimum Needed)", "0", (EVA.ZA_Config_Size_Set = True) And (EVA.ZA_Config_Size = 0))

            sb.Append(Web_UI_Util.AddNBSP(2))
            sb.Append("Value&nbsp;Size:")
            sb.Append(ddlSize.Build & vbCrLf)

            Return sb.ToString

        Catch ex As Exception

            ' As in the LED editor, an exception becomes the returned text.
            Return "Exception generating configuration set action: " & ex.Message

        End Try

    End Function
#End Region

End Class
End Namespace
