' Builds the HTML for one Z-Wave interface's configuration panel on the controllers page and
' returns it as a single table string. ZWAPIBox_Slider reads an Interface_INI_Data record, its
' live API object (which may be Nothing), its IFace model, and the data manager's grouping of
' interfaces by home ID. From these it decides which controls to show and whether they are
' editable. Each control's ID joins a prefix with ISet.Unique, so the panels of several interfaces
' on one page stay distinct. Most fields are disabled once the API reports InitCOM. bw is a small
' helper that wraps text in bold tags.
Imports System.Web
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Newtonsoft
Imports Newtonsoft.Json
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports HSPI_ZWave.clsZWDataManager

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits clsPageBuilder


    ''' <summary>
    ''' Emits rows in a fixed order: the delete cell, the main-interface notice or checkbox, name
    ''' and model, connection fields, op list and region, manage HTML, add/cancel, the ID, and the
    ''' node-info sliding tab. The record whose Unique trims and uppercases to "NEWINTERFACE" is the
    ''' blank add form; it skips delete, op list, manage and node info, and gets Add/Cancel buttons
    ''' instead.
    ''' </summary>
    Private Function ZWAPIBox_Slider(ByRef ISet As Interface_INI_Data) As String
        ' A missing record yields an empty string rather than an empty table, so callers can
        ' concatenate the result unconditionally.
        If ISet Is Nothing Then Return ""

        Dim stb As New System.Text.StringBuilder
        Dim tstr As String
        Dim tIFace As clsZW_IFace
        Dim TB As clsJQuery.jqTextBox
        Dim BTN As clsJQuery.jqButton
        Dim success As Boolean = False


        tIFace = Nothing

        ' Opened here and closed just before the return; every branch below must balance its own
        ' rows and cells inside it.
        stb.Append(clsPageBuilder.HTML_StartTable(0, 0, 100, "", "", Web_UI_Util.HTML_TableAlign.None) & vbCrLf)

        'now show all controllers, except the new interface one
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then
            'DO NOTHING WITH THIS ONE
        Else
            ' This delete row is built only for existing interfaces. A new interface has nothing
            ' to remove yet.
            stb.Append(clsPageBuilder.HTML_StartRow("", "") & vbCrLf)

            '---------------------------
            ' DELETE THIS ZWAVE INTERFACE
            '---------------------------
            If ISet.API Is Nothing Then
                ' With no API object there is no connection to protect, so deletion is always
                ' offered. This branch uses a one-column cell, while the API branch below spans
                ' four.
                BTN = New clsJQuery.jqButton("DELETE_" & ISet.Unique, "Delete", Me.PageName, True)
                BTN.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                BTN.imagePathPressed = BTN.imagePathNormal
                BTN.toolTip = "Click to remove this configuration from the list of configured interfaces/controllers."

                stb.Append(clsPageBuilder.HTML_StartCell("GroupSelectCell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
                stb.Append(BTN.Build)
                stb.Append(Web_UI_Util.AddNBSP(4))
                stb.Append("</td>" & vbCrLf)
            Else

                '---------------------------
                ' DELETE THIS ZWAVE INTERFACE
                '---------------------------
                If ISet.API.InitCOM Then
                    ' While the port is open (InitCOM), the delete button is withheld and only
                    ' padding is emitted. The interface must be disconnected before it can be
                    ' removed.
                    stb.Append(clsPageBuilder.HTML_StartCell("GroupSelectCell", 4, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
                    stb.Append(Web_UI_Util.AddNBSP(2))
                    stb.Append("</td>" & vbCrLf)
                Else
                    BTN = New clsJQuery.jqButton("DELETE_" & ISet.Unique, "Delete", Me.PageName, True)
                    BTN.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                    BTN.imagePathPressed = BTN.imagePathNormal
                    BTN.toolTip = "Click to remove this configuration from the list of configured interfaces/controllers."

                    stb.Append(clsPageBuilder.HTML_StartCell("GroupSelectCell", 4, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
                    stb.Append(BTN.Build)
                    stb.Append(Web_UI_Util.AddNBSP(4))
                    stb.Append("</td>" & vbCrLf)
                End If
            End If

            ' Closes the delete row in both branches.
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        ''================================


        stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString))
        ' This four-column, right-aligned cell holds either the main-interface text or the
        ' make-main checkbox.
        stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.Right, False, 0, "", Web_UI_Util.HTML_VertAlign.None, 0))

        '---------------------------
        ' SET MAIN INTERFACE OPTION
        '---------------------------
        Dim iFound As Boolean = False
        ' Default checked state for the make-main checkbox. It is set when this interface has no
        ' group or is alone in its group.
        Dim EditOrNewIface_is_main As Boolean = False

        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing
        If Not ISet.API Is Nothing Then
            Try
                ' Interfaces are grouped by the controller's home ID. Any exception is treated the
                ' same as "no group found".
                IFStuff = DM.IFStuff_Get(ISet.API.CTRL_HomeID)
            Catch ex As Exception
                IFStuff = Nothing
            End Try

            If IFStuff Is Nothing Then
                ' With no group for this home ID, nothing else can be main, so the checkbox
                ' defaults to checked.
                EditOrNewIface_is_main = True
            Else
                'is this the main interface?  make sure it isn't the only one first though
                If IFStuff.IFace_Count < 2 Then
                    ' A group with fewer than two interfaces also defaults to checked. The index-0
                    ' check below can still override this by showing the main notice instead of a
                    ' checkbox.
                    EditOrNewIface_is_main = True
                End If

                Dim curMainIFace As ZWaveAPI = Nothing
                Try
                    ' The interface at index 0 of the group counts as main. Example: group [A, B]
                    ' with A first renders A with the main notice, and B with an unchecked
                    ' checkbox because the count is 2.
                    curMainIFace = IFStuff.IFace_Get_ByIndex(0)
                Catch ex As Exception
                    curMainIFace = Nothing
                End Try

                'is this the main iface?
                If Not curMainIFace Is Nothing Then
                    ' The comparison trims and ignores case, so " ab " and "AB" count as the same
                    ' interface.
                    If curMainIFace.Unique.Trim.ToUpper = ISet.API.Unique.Trim.ToUpper Then
                        iFound = True
                    End If
                End If
            End If
        End If

        ' iFound can only be true when an API object existed and matched index 0.
        If iFound = True Then
            'this is the main interface
            If ISet.ValidHomeID AndAlso Not ISet.API Is Nothing Then
                ' The home ID is appended only when the record reports a valid home ID; otherwise
                ' a generic sentence is shown.
                stb.Append("This is the MAIN interface for this Home ID of " & ISet.API.CTRL_HomeID)
            Else
                stb.Append("This is the MAIN interface for this Home ID.")
            End If
        Else
            '---------------------------
            'configure the checkboxes
            '---------------------------
            If Not ISet.API Is Nothing Then
                ' The checkbox appears only after full initialization. Before that, the cell is
                ' left empty.
                If ISet.API.InitFull Then
                    Dim c As clsJQuery.jqCheckBox = New clsJQuery.jqCheckBox("MakeMain_" & ISet.Unique, "", Me.PageName, True, False)

                    If EditOrNewIface_is_main Then
                        c.checked = True
                    Else
                        c.checked = False
                    End If

                    'only let the installer use this checkbox
                    If ISet.API.CTRL_IsInstaller Then
                        ' Only an installer controller may change which interface is main; for
                        ' others the box is visible but disabled.
                        c.enabled = True
                    Else
                        c.enabled = False
                    End If

                    stb.Append(c.Build)

                    'now second part of text
                    If Not ISet.API Is Nothing AndAlso ISet.API.ValidHomeID Then
                        stb.Append(" Make this the MAIN Interface for this Home ID of " & ISet.API.CTRL_HomeID)
                    Else
                        stb.Append(" Make this the MAIN Interface for this Home ID")
                    End If
                End If
            End If
        End If


        ' Closes the cell and row opened before the main-interface section, whichever branch ran.
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        ''================================

        ''================================
        'Interface name and type
        ''================================

        stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString) & vbCrLf)
        stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, True) & vbCrLf)

        ' The friendly-name box is 40 characters wide and locked while the port is open.
        TB = New clsJQuery.jqTextBox("NewName_" & ISet.Unique, "text", ISet.FriendlyName, Me.PageName, 40, True)
        TB.label = "Name:"
        If Not ISet.API Is Nothing Then
            If ISet.API.InitCOM Then
                TB.enabled = False
            End If
        End If

        stb.Append(TB.Build)


        stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, True, 0, "", Web_UI_Util.HTML_VertAlign.Top) & vbCrLf)

        Dim DDL As clsJQuery.jqDropList
        ' The model list posts back under the IFModel_ prefix and is locked while the port is
        ' open.
        DDL = New clsJQuery.jqDropList("IFModel_" & ISet.Unique, Me.PageName, True)
        If Not ISet.API Is Nothing Then
            If ISet.API.InitCOM Then
                DDL.enabled = False
            End If
        End If
        DDL.label = "Interface Model:"

        ' The NONE entry is always added first. Any missing IFace on the record is replaced with a
        ' NONE model, so the ZModel and ZType reads below never see Nothing; note this changes the
        ' caller's record.
        tIFace = New clsZW_IFace(ZwaveInterfaceModel.a_NONE)
        If ISet.IFace Is Nothing Then ISet.IFace = New clsZW_IFace(ZwaveInterfaceModel.a_NONE)

        ' The first entry is selected only when the record's model is NONE.
        If ISet.IFace.ZModel = tIFace.ZModel Then
            success = True
        End If
        DDL.AddItem(tIFace.ZModelName, CType(tIFace.ZModel, Integer).ToString, success)

        ' NONE is skipped here because it was already added above. Each option's value is the
        ' enum's integer as a string.
        For Each EachModelEnum As ZwaveInterfaceModel In Util.GetIFModelList
            If EachModelEnum = ZwaveInterfaceModel.a_NONE Then Continue For
            success = False
            tIFace = New clsZW_IFace(EachModelEnum)
            If ISet.IFace.ZModel = tIFace.ZModel Then
                success = True
            End If
            DDL.AddItem(tIFace.ZModelName, CType(tIFace.ZModel, Integer).ToString, success)
        Next

        stb.Append(DDL.Build & vbCrLf)
        stb.Append("</td>" & vbCrLf)

        ' ZNET devices are chosen by name from a remote system list. The response is expected to
        ' be tab-separated entries, each shaped like name=something.
        If ISet.IFace.ZModel = ZwaveInterfaceModel.ZNET Then
            tstr = hs.GetURL("find.homeseer.com", "/findhomeseer/iplist.aspx", True, 80, False)
            If Not tstr Is Nothing Then
                Dim ips() As String, cnt As Integer, tmpip As String
                ips = tstr.Split(vbTab)
                DDL = New clsJQuery.jqDropList("IPAddressZNET_" & ISet.Unique, Me.PageName, True)
                Dim selected As Boolean = False
                'adds a "null" option to the select list of interfaces
                If ISet.ZNETName = "Auto" Then selected = True
                ' Auto is offered only when the split gives at most one entry. Example: an empty
                ' response splits into one empty entry, which has no "=", so Auto is the only
                ' option.
                If ips.Count <= 1 Then
                    Call DDL.AddItem("Auto", "Auto", selected)
                End If

                For cnt = 0 To ips.Count - 1
                    selected = False
                    tmpip = ""
                    ' Entries without "=" are ignored. The text before the first "=" is used as
                    ' both label and value.
                    If ips(cnt).Contains("=") Then
                        tmpip = ips(cnt).Split("=")(0)
                        ' This match is exact and case-sensitive, unlike the serial-port match
                        ' below.
                        If ISet.ZNETName = tmpip Then selected = True
                        Call DDL.AddItem(tmpip, tmpip, selected)
                    End If
                Next
                stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
                stb.Append("Choose Interface:" & "<br>")
                If Not ISet.API Is Nothing Then
                    If ISet.API.InitCOM Then
                        DDL.enabled = False
                    End If
                End If
                stb.Append(DDL.Build)
                If Not ISet.API Is Nothing Then
                    If ISet.API.InitCOM Then
                        ' Once connected, the resolved IP address is shown under the list.
                        stb.Append("<br>(" & ISet.API.gIPAddress & ")")
                    End If
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</td>" & vbCrLf)
            Else
                ' Shown when the remote lookup returns Nothing.
                stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
                stb.Append("Unable to access find.homeseer.com to get system list")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</td>" & vbCrLf)
            End If
        ElseIf ISet.IFace.ZType = ZwaveInterfaceType.ETHERNET Then

            '=============================================
            'IP ADDRESS FOR ETHERNET AND BRIDGES
            '=============================================
            stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)

            ' Used by every Ethernet-type interface; the box is 14 characters wide.
            TB = New clsJQuery.jqTextBox("IPAddress_" & ISet.Unique, "text", ISet.IPAddress, Me.PageName, 14, True)
            If Not ISet.API Is Nothing Then
                If ISet.API.InitCOM Then
                    TB.enabled = False
                End If
            End If
            TB.label = "IP Address:"
            stb.Append(TB.Build)

            stb.Append("</td>" & vbCrLf)


            '=============================================
            'PORT NUMBER FOR ETHERNET AND BRIDGES
            '=============================================
            stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
            ' The port is shown as text, so the posted value comes back as a string.
            TB = New clsJQuery.jqTextBox("IPPort_" & ISet.Unique, "text", ISet.Port.ToString, Me.PageName, 4, True)
            If Not ISet.API Is Nothing Then
                If ISet.API.InitCOM Then
                    TB.enabled = False
                End If
            End If
            TB.label = "Port Number:"

            ' The tooltip lists common default ports for several devices.
            TB.toolTip = "Z-Net=2001, iTach IP2SL=4999, LS100=6001"
            stb.Append(TB.Build)
            stb.Append("</td>" & vbCrLf)

        ElseIf (ISet.IFace.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.USB_HID) Or (ISet.IFace.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.USB_FTDI_Cooper) Then
            'nothing to set here
            stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)

            ' USB HID and FTDI types have no connection settings to edit.
            stb.Append("There are no settings for this as it is a USB device.")

            stb.Append("</td>" & vbCrLf)
        Else

            ' Every remaining type is treated as serial.
            stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)

            '=============================================
            'COM PORT DROPDOWN FOR Y_SERIAL (BOARD DIFF)
            '=============================================
            If ISet.IFace.ZModel = ZwaveInterfaceModel.INTERNAL Then
                'display the board if internal
                If Util.IsBPIBoard Then
                    ' The internal model uses a fixed device path chosen by board type. It is
                    ' shown as text only, so there is nothing to edit.
                    stb.Append("Serial Port:<br>" & "/dev/ttyS2")
                Else
                    stb.Append("Serial Port:<br>" & "/dev/ttyAMA0")
                End If
            Else
                'y-serial or any other
                DDL = New clsJQuery.jqDropList("COMPort_" & ISet.Unique, Me.PageName, True)
                If Not ISet.API Is Nothing Then
                    If ISet.API.InitCOM Then
                        DDL.enabled = False
                    End If
                End If
                ' The serial list is locked while the port is open.
                DDL.label = "Serial Port:"

                'adds a "null" option to the select list of interfaces
                DDL.AddItem(" ", "", CType(Util.IIf(String.IsNullOrEmpty(ISet.COMPort.Trim), True, False), Boolean))
                ' The leading blank option is selected when the stored port is empty or
                ' whitespace. Null and blank port names are skipped; the rest are matched trimmed
                ' and case-insensitively, so "com3" selects COM3.
                For Each tstr In Util.GetPortNamesWrapper()
                    If tstr Is Nothing Then Continue For
                    If String.IsNullOrEmpty(tstr.Trim) Then Continue For

                    success = False
                    If tstr.Trim.ToUpper = ISet.COMPort.Trim.ToUpper Then
                        success = True
                    End If
                    DDL.AddItem(tstr, tstr, success)
                Next
                stb.Append(DDL.Build)
            End If

            stb.Append("</td>" & vbCrLf)
        End If


        stb.Append("</tr>" & vbCrLf & vbCrLf)
        ''================================


        '==========================================
        '		EDIT API SELECT FOR EACH INTERFACE
        '==========================================
        If Not ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then
            ' The op list sits in a div whose ID carries Unique, letting each interface's block be
            ' targeted on its own.
            stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString) & vbCrLf)
            stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.None, False))
            stb.Append(DivStart("oplist_select_" & ISet.Unique, ""))
            stb.Append(GenOpList(ISet, True).Build)
            stb.Append(DivEnd)
            stb.Append("</td>")


            If Not ISet.API Is Nothing Then
                If Not ISet.API Is Nothing Then
                    ' Region is read only from controllers whose firmware version string starts
                    ' with "7". This adds a cell to the same row as the op list.
                    If Not ISet.API.CTRL_FWVersion Is Nothing AndAlso ISet.API.CTRL_FWVersion.StartsWith("7") Then
                        ' The returned key ties this request to its response. WaitForFinish blocks
                        ' page building until that request completes.
                        Dim key = ISet.API.FUNC_ID_ZW_RFRegionGet(False)
                        ISet.API.WaitForFinish(key, "RFGetRegion", True, False)
                        Dim response = ISet.API.Response(key)
                        ' The region byte from the response decides which option is preselected.
                        Dim regionSet As Byte = response.StatusReturn.RF_REGION_GET_Return

                        stb.Append(clsPageBuilder.HTML_StartCell("", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
                        Dim dd2 = New clsJQuery.jqDropList("regionset_" & ISet.Unique, Me.PageName, False)
                        dd2.label = "Region:"

                        ' Option values are the raw region numbers. Example: a byte of 32 selects
                        ' Japan; a value not listed leaves no option selected.
                        dd2.AddItem("Europe", "0", Util.IIf(regionSet = 0, True, False))
                        dd2.AddItem("USA", "1", Util.IIf(regionSet = 1, True, False))
                        dd2.AddItem("Australia", "2", Util.IIf(regionSet = 2, True, False))
                        dd2.AddItem("Hong Kong", "3", Util.IIf(regionSet = 3, True, False))
                        dd2.AddItem("Malaysia", "4", Util.IIf(regionSet = 4, True, False))
                        dd2.AddItem("India", "5", Util.IIf(regionSet = 5, True, False))
                        dd2.AddItem("Israel", "6", Util.IIf(regionSet = 6, True, False))
                        dd2.AddItem("Russia", "7", Util.IIf(regionSet = 7, True, False))
                        dd2.AddItem("China", "8", Util.IIf(regionSet = 8, True, False))
                        dd2.AddItem("Japan", "32", Util.IIf(regionSet = 32, True, False))
                        dd2.AddItem("South Korea", "33", Util.IIf(regionSet = 33, True, False))

                        stb.Append(dd2.Build())
                        stb.Append("</td>")
                    End If
                End If
            End If

            ' Closes the op-list row, whether or not a region cell was added.
            stb.Append("</tr>" & vbCrLf)
            ''===========================================================

            '==========================================
            '		GET ALL STARTUP STUFF FOR EACH INTERFACE
            '==========================================
            stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString))
            ' GetManageHTML receives the page user name, so its output can vary by user. It sits
            ' in a div keyed by Unique.
            stb.Append(clsPageBuilder.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.None))
            stb.Append(DivStart("manage_result_" & ISet.Unique, ""))
            stb.Append(GetManageHTML(ISet, PageUserName))
            stb.Append(DivEnd)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

        End If

        ' Only the blank add form gets Add and Cancel. Cancel's ID carries no Unique because there
        ' is only one add form.
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then

            stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString) & vbCrLf)
            '---------------------------
            ' ADD/CANCEL NEW INTERFACE
            '---------------------------
            BTN = New clsJQuery.jqButton("ADD_" & ISet.Unique, "Add", Me.PageName, True)
            BTN.toolTip = "Click to add this configuration to the list of configured interfaces/controllers."

            stb.Append(clsPageBuilder.HTML_StartCell("", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
            stb.Append(BTN.Build)
            '--------
            BTN = New clsJQuery.jqButton("CANCELADD", "Cancel", Me.PageName, False)
            BTN.toolTip = "Cancel adding new interface."
            stb.Append(BTN.Build)
            stb.Append("</td>" & vbCrLf)
            ' A 12-column filler cell pads the row after the buttons.
            stb.Append(clsPageBuilder.HTML_StartCell("", 12, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
            stb.Append(Web_UI_Util.AddNBSP(1))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

        End If


        '==========================================
        '		SHOW ID
        '==========================================
        stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString) & vbCrLf)
        ' The ID row is built for every record, including the add form, in small grey text.
        stb.Append(clsPageBuilder.HTML_StartCell("", 1, clsPageBuilder.HTML_Align.LEFT, False) & vbCrLf)
        stb.Append(clsPageBuilder.HTML_Font("#BDBDBD", "font-size:x-small;"))
        stb.Append("ID: " & ISet.Unique)
        stb.Append("</font>" & vbCrLf)
        stb.Append("</td>" & vbCrLf)
        stb.Append("</tr>" & vbCrLf & vbCrLf)
        ''===========================================================

        If Not ISet.Unique = "NEWINTERFACE" Then
            ' Unlike the checks above, this comparison is exact and case-sensitive, with no
            ' trimming.
            Dim tSliderTab As clsJQuery.jqSlidingTab
            tSliderTab = New clsJQuery.jqSlidingTab("IFINFO_" & ISet.Unique, Me.PageName, False)
            With tSliderTab.tab
                .tabName.Selected = Web_UI_Util.AddNBSP(2) & "Controller Node Information"
                .tabName.Unselected = "+ Controller Node Information:"
                ' The node-info content is built in full now, even while the tab starts collapsed.
                .tabContent = ZWAPIBox_Slider_NodeInfo(ISet)

            End With

            stb.Append(clsPageBuilder.HTML_StartRow("", "", Web_UI_Util.HTML_Align.None, "", vbNullString) & vbCrLf)
            stb.Append(clsPageBuilder.HTML_StartCell("", 4, clsPageBuilder.HTML_Align.LEFT, True) & vbCrLf)
            stb.Append(tSliderTab.Build)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If


        ' Closes the table opened at the start of the method.
        stb.Append("</table>" & vbCrLf & vbCrLf)

        Return stb.ToString

    End Function



    ''' <summary>
    ''' Wraps text in bold tags without encoding it. Nothing becomes an empty string, giving
    ''' "&lt;b&gt;&lt;/b&gt;".
    ''' </summary>
    Private Function bw(ByVal s As String) As String
        If s Is Nothing Then s = ""
        Return "<b>" & s & "</b>"
    End Function


End Class
End Namespace
