Imports System.Text
Imports System.Web
Imports Zensys.ZWave
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace HSPI_ZWave
''' <summary>
''' Renders the lock management page, which lists every lock node on each Z-Wave network with its
''' stored PIN codes. It also handles the postbacks from that page's add and delete buttons and from
''' the add-code dialog.
''' </summary>
Public Class LockPinCodesPage
    Inherits clsPageBuilder

    Dim reset_in_progress As Boolean
    Friend Shared reset_delete_devices As Boolean
    Friend Shared reset_complete As Boolean

    Dim loc_to_edit As String = ""
    Dim nodeid_to_edit As String = ""
    Dim homeid_to_edit As String = ""

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub
    ''' <summary>
    ''' Parses the posted form and takes one branch: confirm the add-code dialog, open that dialog,
    ''' or delete a code. Every branch, including one that fails or throws, ends in the base
    ''' handler.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        Dim parts As Collections.Specialized.NameValueCollection
        Dim id As String = ""
        Dim value As String = ""

        Try

            parts = HttpUtility.ParseQueryString(data)
            ' Periodic time updates go straight to the base class and skip the lock logic.
            If parts("action") = "updatetime" Then Return MyBase.postBackProc(page, data, user, userRights)

            ' A cancelled dialog does nothing here and falls through to the base handler.
            If parts("Cancel") = "True" Then

            ElseIf parts("ConfirmAddCode") = "Yes" Then
                Dim homeid As String = parts("ConfirmAddCodeHomeID")
                Dim nodeid As String = parts("ConfirmAddCodeNodeID")
                Dim user_id As String = parts("lockuser")
                Dim new_pin As String = parts("lockpin")

                ' An empty user or PIN only shows a popup. Nothing is sent to the lock and no
                ' refresh is queued.
                If new_pin = "" Or user_id = "" Then
                    pageCommands.Add("popmessage", "Bad user or lock pin, code not saved")
                Else
                    Dim zdp As clsZWaveDevice = Nothing
                    Dim locationIDX As Integer
                    ' The PIN is sent as its ASCII bytes, so "1234" becomes 49,50,51,52.
                    ' MainContent decodes it back the same way.
                    Dim ByteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(new_pin)

                    zdp = GetZDP(homeid, nodeid)
                    Dim max_users As Integer = zdp.ZWData.User_Codes_Count
                    ' A device that reports zero user-code slots is treated as having 32.
                    If max_users = 0 Then max_users = 32
                    ' A negative result means every slot up to max_users is taken.
                    locationIDX = Client.plugin.SettingsPage.LockGetFreePinLocation(homeid, nodeid, max_users)
                    If locationIDX < 0 Then
                        pageCommands.Add("popmessage", "No more user codes, max is " + max_users.ToString)
                    Else
                        ' The free slot index goes to the lock as a byte and is marked Occupied.
                        ' The typed user name is sent with it as the user id.
                        If Not zdp.API.App.USER_CODE_USER_CODE_SET(nodeid, CByte(locationIDX), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied, ByteArray, -1, user_id, homeid) Then
                            pageCommands.Add("popmessage", "Error saving lock pin code")
                        End If
                    End If
                    ' The refresh is queued after every attempt, including a failed or rejected
                    ' one, so the table shows what is stored.
                    pageCommands.Add("REFRESH", "TRUE")
                End If

            ElseIf parts("id") IsNot Nothing Then
                id = parts("id")

                ' Button ids have the form AddPinCode_homeid_nodeid and are built in MainContent.
                If id.StartsWith("AddPinCode") Then

                    Dim home_id, node_id As String
                    ' For "AddPinCode_H1_7", sid(1) is "H1" and sid(2) is "7". A home id that
                    ' contains an underscore would shift these positions.
                    Dim sid() As String = id.Split(CChar("_"))    'home id and node id
                    home_id = sid(1)
                    node_id = sid(2)

                    Dim st As New System.Text.StringBuilder

                    ' The hidden fields carry the home and node ids into the ConfirmAddCode
                    ' postback, because that branch has no other way to find the device.
                    st.Append(clsPageBuilder.FormStart("addcode", "controlform", "post", ""))
                    st.Append("<input  name='ConfirmAddCode' value='Yes' type='hidden'>")
                    st.Append("<input  name='ConfirmAddCodeHomeID' value='" & home_id & "' type='hidden'>")
                    st.Append("<input  name='ConfirmAddCodeNodeID' value='" & node_id & "' type='hidden'>")
                    st.Append("<br><br>User:<br>")
                    st.Append("<input type='text' size='10' name='lockuser' value=''>")
                    st.Append("<br>PIN:<br>")
                    st.Append("<input type='text' size='10' name='lockpin' value=''>")
                    st.Append("<br><br>")

                    st.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Add a New Pin Code", "Ok", -1, -1, True, True, True))

                    st.Append(clsPageBuilder.FormEnd())
                    ' Fills the empty dyndialog div that MainContent places at the top of the
                    ' page, then asks the client to open it.
                    divToUpdate.Add("dyndialog", st.ToString)
                    pageCommands.Add("opendialog", "dyndialog")
                End If

                ' Delete ids have the form DeletePinCode_homeid_nodeid_slot. For
                ' "DeletePinCode_H1_7_3", the code in slot 3 of node 7 is cleared.
                If id.StartsWith("DeletePinCode_") Then

                    Dim home_id, node_id, array_pos As String
                    Dim sid() As String = id.Split(CChar("_"))
                    home_id = sid(1)
                    node_id = sid(2)
                    array_pos = sid(3)

                    Dim zdp As clsZWaveDevice = Nothing
                    ' The node id string is converted to an integer here, while the add branch
                    ' passes the string and relies on implicit conversion.
                    zdp = GetZDP(home_id, CInt(node_id))

                    ' Clearing a slot sends status Available_not_set with no code bytes. The slot
                    ' string is also passed in the user id position.
                    If Not zdp.API.App.USER_CODE_USER_CODE_SET(node_id, CByte(array_pos), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set, Nothing, -1, array_pos, home_id) Then
                        pageCommands.Add("popmessage", "Error saving lock pin code")
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                End If


            End If
        Catch ex As Exception
            ' Errors are only written to the console. The user gets no popup, and the base handler
            ' still runs.
            Console.WriteLine("Exception in lock codes page postback: " & ex.Message)
        End Try
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Finds the network whose HomeID equals homeid, then looks up the root device for the node on
    ''' that network. It returns Nothing when there are no networks, no home id matches, or any step
    ''' throws. A node id above 255 fails the byte conversion, which is caught. Callers use the
    ''' result without a Nothing check.
    ''' </summary>
    Private Function GetZDP(homeid As String, nodeid As Integer) As clsZWaveDevice
        Try

            Dim n As clsZWNetwork_V3dot0 = Nothing

            If Globals.DM.Network_Count() < 1 Then
                Return Nothing
            End If

            If Globals.DM.Network_Get_All Is Nothing Then
                Return Nothing
            End If

            ' The first network whose home id matches decides the result. Later networks are never
            ' searched.
            For Each n In Globals.DM.Network_Get_All

                If n Is Nothing Then Continue For
                If homeid = n.HomeID Then

                    Dim zdp As clsZWaveDevice = Nothing

                    zdp = n.gZWave.Find_Root_Device_Using_ZWave_NodeID(CByte(nodeid))

                    Return zdp
                End If
            Next

        Catch ex As Exception
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Wraps the text in a navy bold font. A Nothing input is treated as an empty string.
    ''' </summary>
    Private Function NavyWrap(Input As String) As String
        If Input Is Nothing Then Input = ""
        Return Web_UI_Util.HTML_StartFont("#000080") & "<b>" & Input & "</b></font>"

    End Function

    ''' <summary>
    ''' Builds the whole page: it resets the builder, adds the host header, adds either the lock
    ''' table or an access message, adds the host footer, and then renders.
    ''' </summary>
    Public Overloads Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New StringBuilder

        Try
            reset()
            Me.AddHeader(Globals.hs.GetPageHeader(pageName, "Z-Wave Lock Management", "", "", False, False, False, False, False))

            ' And binds tighter than Or, so this tests whether bit 1 or bit 8 of userRights is
            ' set. Rights 2 give 0 and show the table, while rights 9 give 9 and show only the
            ' message.
            If ((userRights And 1 Or userRights And 8)) <> 0 Then
                stb.Append("<b>Only Admin users have access to this page</b>")
            Else
                stb.Append(clsPageBuilder.DivStart("maincontent", ""))
                stb.Append(MainContent())
                stb.Append(clsPageBuilder.DivEnd())
                stb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)

            End If

            MyBase.AddBody(stb.ToString)

            Me.AddFooter(Globals.hs.GetPageFooter(False))

            ' The host footer is already added above, so the builder's own footer is turned off.
            Me.suppressDefaultFooter = True

            Return MyBase.BuildPage()

        Catch ex As Exception
            ' On any failure the error text is returned in place of the page.
            Return "Error building Lock Maintenace Page() :=" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Produces one table. Each network with more than one node gets a header row, then each
    ''' matching lock gets a header row with an add button and one row per stored code with a delete
    ''' button.
    ''' </summary>
    Private Function MainContent() As String
        Dim stb As New StringBuilder
        Dim n As clsZWNetwork_V3dot0 = Nothing

        ' This div starts empty. postBackProc fills it with the add-code form.
        stb.Append(clsPageBuilder.DivStart("dyndialog", ""))
        stb.Append(clsPageBuilder.DivEnd())

        stb.Append(clsPageBuilder.FormStart("LockCodes", "LockCodesForm", "post", "") & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartTable(1, -1, -1, "", "", , -1, 1000) & vbCrLf)

        If Globals.DM.Network_Count() >= 1 Then

            If Globals.DM.Network_Get_All IsNot Nothing Then

                For Each n In Globals.DM.Network_Get_All

                    If n Is Nothing Then Continue For

                    ' display_it is set here but not read anywhere below.
                    Dim display_it As Boolean

                    If homeid_to_edit = n.HomeID Then display_it = True

                    Dim ZNodes() As clsZWaveRoot_3dot0 = Nothing

                    ZNodes = n.GetNodeList

                    If ZNodes IsNot Nothing Then
                        ' A network whose node list has only one entry gets no rows at all.
                        If ZNodes.Count > 1 Then   '1 is the controller
                            stb.Append(Web_UI_Util.HTML_StartRow("", "", , "") & vbCrLf)
                            stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 4, , False, 0, "", , 0) & vbCrLf)
                            stb.Append("Network " & n.HomeID)
                            stb.Append("</td>" & vbCrLf)
                            stb.Append("</tr>" & vbCrLf)

                            Dim znd As clsZWaveRoot_3dot0 = Nothing

                            Dim dv As clsZWaveDevice = Nothing

                            For Each znd In ZNodes

                                If znd Is Nothing Then Continue For

                                ' Only nodes with GenericType 64 are listed. Every other node is
                                ' skipped without output.
                                If znd.GenericType = 64 Then
                                    dv = Nothing
                                    Try
                                        ' Invalid node ids and lookup exceptions both leave dv as
                                        ' Nothing, so the node is left off the page without any
                                        ' message.
                                        If Not ZWave_Utils.InvalidNode(znd.NodeID) Then
                                            dv = n.gZWave.Find_Root_Device_Using_ZWave_NodeID(znd.NodeID)
                                        End If
                                    Catch ex As Exception
                                        dv = Nothing
                                    End Try

                                    If dv IsNot Nothing Then

                                        stb.Append(Web_UI_Util.HTML_StartRow("", "", , "") & vbCrLf)
                                        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 4, , False, 0, "", , 0) & vbCrLf)
                                        stb.Append("Lock " & Util.DeviceName(dv) & " (Node " & znd.NodeID.ToString & ")")

                                        ' The button id carries the home id and node id that
                                        ' postBackProc splits on underscores.
                                        Dim bt As New clsJQuery.jqButton("AddPinCode_" & n.HomeID & "_" & znd.NodeID.ToString, "", PageName, False)
                                        bt.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
                                        bt.toolTip = "Add New Pin Code"

                                        stb.Append(bt.Build())

                                        stb.Append("</td>" & vbCrLf)
                                        stb.Append("</tr>" & vbCrLf)

                                        stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, , False, 0, "", , 0) & vbCrLf)
                                        stb.Append("User")
                                        stb.Append("</td>" & vbCrLf)
                                        stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, , False, 0, "", , 0) & vbCrLf)
                                        stb.Append("Code")
                                        stb.Append("</td>" & vbCrLf)
                                        stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, , False, 0, "", , 0) & vbCrLf)
                                        stb.Append("</td>" & vbCrLf)
                                        stb.Append("</tr>" & vbCrLf)

                                        ' Codes may be stored under the node id alone or under the
                                        ' key homeid_nodeid. Either key makes the node's code rows
                                        ' appear.
                                        If Client.plugin.SettingsPage.LockPinCodesAll.pin_nodes.ContainsKey(znd.NodeID.ToString) Or Client.plugin.SettingsPage.LockPinCodesAll.pin_nodes.ContainsKey(znd.HomeID & "_" & znd.NodeID.ToString) Then
                                            Dim pin_code As LockPinCodes = Nothing

                                            Try
                                                ' The combined key is tried first. A missing key
                                                ' throws, which is caught and leaves pin_code as
                                                ' Nothing so the node-only key is tried next.
                                                pin_code = Client.plugin.SettingsPage.LockPinCodesAll.pin_nodes.Item(znd.HomeID & "_" & znd.NodeID.ToString)
                                            Catch ex As Exception

                                            End Try

                                            If pin_code Is Nothing Then
                                                Try
                                                    pin_code = Client.plugin.SettingsPage.LockPinCodesAll.pin_nodes.Item(znd.NodeID.ToString)
                                                Catch ex As Exception

                                                End Try
                                            End If

                                            ' Entries are walked by position. Each key is the slot
                                            ' index that the delete button sends back.
                                            For ctr As Integer = 0 To pin_code.pin_values.Count - 1
                                                Dim idx As String = pin_code.pin_values.Keys.ElementAt(ctr)
                                                Dim user_pin As LockPinEntry = pin_code.pin_values.Values.ElementAt(ctr)

                                                stb.Append(Web_UI_Util.HTML_StartRow("", "", , "") & vbCrLf)
                                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , False, 0, "", , 0) & vbCrLf)
                                                stb.Append(user_pin.pin_user)
                                                stb.Append("</td>" & vbCrLf)
                                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , False, 0, "", , 0) & vbCrLf)
                                                ' The stored bytes are decoded as ASCII, which
                                                ' mirrors the encoding in the add branch.
                                                stb.Append(System.Text.Encoding.ASCII.GetString(user_pin.pin_code))
                                                stb.Append("</td>" & vbCrLf)
                                                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , False, 0, "", , 0) & vbCrLf)
                                                Dim bu As New clsJQuery.jqButton("DeletePinCode_" & n.HomeID & "_" & znd.NodeID.ToString & "_" & idx.ToString, "", PageName, False)
                                                ' The block-UI message stays on screen while the
                                                ' delete postback runs, and the refresh that follows
                                                ' redraws the table.
                                                bu.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Please wait while code is removed from lock...")
                                                bu.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
                                                bu.toolTip = "Delete this Pin Code"
                                                stb.Append(bu.Build())
                                                stb.Append("</td>" & vbCrLf)
                                                stb.Append("</tr>" & vbCrLf)
                                            Next

                                        End If
                                    End If
                                End If

                            Next

                        End If


                    End If

                Next

            End If

        End If

        ' The table, its final break and the form are closed after all networks, even when none
        ' were listed.
        stb.Append("</table>" & vbCrLf)

        stb.Append("<br>" & vbCrLf)
        stb.Append(clsPageBuilder.FormEnd() & vbCrLf)

        Return stb.ToString
    End Function

End Class

End Namespace
