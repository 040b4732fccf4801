Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HSPI_ZWave.Class_NoObfuscation

Namespace HSPI_ZWave
''' <summary>
''' The node associations shown in the device config page: the groups of a node with their
''' associated nodes, and the posts that read them from the node, add one or remove one.
''' </summary>
Public Class WebCode_Associations
    Inherits clsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>"5" or "5.2" (node 5, endpoint 2).</summary>
    Private Shared Function ParseNodeEnd(ByVal s As String, ByRef ANE As AssNodeEnd) As Boolean
        ' A Nothing input returns False without touching ANE. Text with more than one dot, such as
        ' "5.2.1", is rejected. Both parts must fit in a Byte, so "300" fails. Endpoint is reset
        ' to 0 first, so "5" gives node 5 with endpoint 0 and "5.2" gives node 5 with endpoint 2.
        ' Node 0 fails at the end, so "0.3" returns False.
        If s Is Nothing Then Return False
        Dim p() As String = s.Trim.Split("."c)
        If p.Length > 2 Then Return False
        If Not Byte.TryParse(p(0), ANE.Node) Then Return False
        ANE.Endpoint = 0
        If p.Length = 2 AndAlso Not Byte.TryParse(p(1), ANE.Endpoint) Then Return False
        Return ANE.Node > 0
    End Function

    Private Shared Function NodeEndText(ByVal ANE As AssNodeEnd) As String
        ' This is the reverse of ParseNodeEnd: node 5 with endpoint 2 prints as "5.2", and node 5
        ' with endpoint 0 prints as just "5".
        If ANE.Endpoint > 0 Then Return ANE.Node.ToString & "." & ANE.Endpoint.ToString
        Return ANE.Node.ToString
    End Function

    Friend Function Manage_ZWave_Ass(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0) As String
        If zd Is Nothing OrElse zd.ZWRoot Is Nothing Then Return "No Z-Wave device provided."
        If zNet Is Nothing Then Return "Z-Wave Network is NOTHING"
        Dim stb As New StringBuilder
        Dim A As clsAssInformationV3 = zd.ZWRoot.Associations
        Dim node As String = zd.Node_ID.ToString

        ' Manage_ZWave_Ass_Post falls back to this hidden assoc_node value when no getassoc_ key
        ' brings a node number.
        stb.Append(Web_UI_Util.AddHidden("assoc_node", node))
        stb.Append(Web_UI_Util.HTML_StartTable(1, -1, 100) & vbCrLf)
        stb.Append(Web_UI_Util.HTML_StartRow)
        ' The four header cells match the four cells of each group row and the colspan of 4 in the
        ' no-groups row.
        For Each h As String In {"Group", "Name", "Max", "Associated Nodes"}
            stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1) & h & "</td>")
        Next
        stb.Append("</tr>" & vbCrLf)

        Dim groups() As Byte = Nothing
        If A IsNot Nothing Then groups = A.AssGroupList
        ' The group list is filled only from the known groups, so it stays empty when none are
        ' known.
        Dim dlGroup As New clsJQuery.jqDropList("assoc_group", PageName, False)
        If groups Is Nothing OrElse groups.Length = 0 Then
            stb.Append(Web_UI_Util.HTML_StartRow & Web_UI_Util.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.LEFT) &
                       "No association groups are known for node " & node & ", use 'Get Associations' to read them from the node.</td></tr>" & vbCrLf)
        Else
            For Each g As Byte In groups
                dlGroup.AddItem(g.ToString, g.ToString, False)
                ' The group name comes from the endpoint 0 table. A missing table leaves the name
                ' cell blank, and the name is HTML-encoded before output.
                Dim agi As clsAssInformationV3.clsAGITable = A.AGIEndPoint(0, g)
                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & g.ToString & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & If(agi Is Nothing, "", HttpUtility.HtmlEncode(agi.GroupName)) & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & A.Max_For_Group(g).ToString & "</td>")
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                Dim nodes() As AssNodeEnd = A.AssGroup_GetAssociations(g)
                If nodes IsNot Nothing Then
                    For Each ANE As AssNodeEnd In nodes
                        ' Nodes that fail this check get neither text nor a Remove button.
                        If ZWave_Utils.InvalidNode(ANE.Node) Then Continue For
                        stb.Append(NodeEndText(ANE) & " ")
                        ' The button id carries group, node and endpoint as del_G_N_E, for example
                        ' del_1_5_2 for node 5 endpoint 2 in group 1. The post handler splits it
                        ' on "_" and expects exactly four parts.
                        stb.Append(New clsJQuery.jqButton("del_" & g.ToString & "_" & ANE.Node.ToString & "_" & ANE.Endpoint.ToString, "Remove", PageName, True).Build)
                        stb.Append(Web_UI_Util.AddNBSP(2))
                    Next
                End If
                stb.Append("</td></tr>" & vbCrLf)
            Next
        End If
        stb.Append("</table>" & vbCrLf)

        ' The post handler reads back the names assoc_group, zwave_destination and
        ' add_association.
        stb.Append("Add to group " & dlGroup.Build & " the node (node or node.endpoint) ")
        stb.Append(New clsJQuery.jqTextBox("zwave_destination", "text", "", PageName, 6, False).Build)
        stb.Append(New clsJQuery.jqButton("add_association", "Submit", PageName, True).Build)
        stb.Append(Web_UI_Util.AddNBSP(4))
        ' The node number rides in the key itself, so a click on this button names the node even
        ' without assoc_node.
        stb.Append(New clsJQuery.jqButton("getassoc_" & node, "Get Associations", PageName, True).Build & vbCrLf)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Runs what the association controls posted for the node named by assoc_node or getassoc_NODE:
    ''' removals (del_GROUP_NODE_ENDPOINT), an addition (add_association=Submit with assoc_group and
    ''' zwave_destination), then reads the associations back from the node. Returns what happened.
    ''' </summary>
    Friend Function Manage_ZWave_Ass_Post(ByRef zNet As clsZWNetwork_V3dot0, ByVal data As String) As String
        If zNet Is Nothing Then Return "Z-Wave Network is NOTHING"
        ' If(data, "") keeps a Nothing body from reaching ParseQueryString.
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(If(data, ""))
        Dim node As Byte = 0
        Dim readBack As Boolean = False
        ' The last getassoc_ key wins. A suffix that is not a byte makes TryParse set node to 0,
        ' so the assoc_node fallback below is used instead. Only this prefix test ignores case.
        For Each key As String In parts.AllKeys
            If key IsNot Nothing AndAlso key.ToLower.StartsWith("getassoc_") Then
                Byte.TryParse(key.Substring(9), node)
                readBack = True
            End If
        Next
        If node = 0 Then Byte.TryParse(If(parts("assoc_node"), ""), node)
        If node = 0 Then Return "Error, no node was given for the association change."

        Dim zd As clsZWaveDevice = zNet.gZWave.Find_Root_Device_Using_ZWave_NodeID(node)
        ' Nothing is changed on the node until it is found here.
        If zd Is Nothing OrElse zd.API Is Nothing Then Return "Error, node " & node.ToString & " was not found in network " & zNet.HomeID & "."
        Dim App As ZWApplication = zd.API.App
        Dim res As New StringBuilder

        For Each key As String In parts.AllKeys
            ' Each del_ key is handled on its own, in the order AllKeys gives, so several removals
            ' can run in one post.
            If key Is Nothing OrElse Not key.StartsWith("del_") Then Continue For
            Dim p() As String = key.Split("_"c)
            Dim group As Byte
            Dim ANE As AssNodeEnd
            ' Malformed keys are skipped silently, such as del_1_5 (three parts) or del_1_300_0
            ' (node out of byte range).
            If p.Length <> 4 OrElse Not Byte.TryParse(p(1), group) OrElse Not Byte.TryParse(p(2), ANE.Node) OrElse Not Byte.TryParse(p(3), ANE.Endpoint) Then Continue For
            Dim r As String = ""
            Dim ok As Boolean
            ' Only the multi channel remove sends the endpoint. The plain remove sends just the
            ' node number.
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                ok = App.MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(zd, group, {ANE}, r)
            Else
                ok = App.ASSOCIATION_ASSOCIATION_REMOVE(zd, group, {ANE.Node}, r)
            End If
            ' The reply text r is preferred when it is not empty. Otherwise the text is built
            ' here, for example "Removed 5.2 from group 1."
            res.Append(If(r <> "", r, If(ok, "Removed ", "Failed to remove ") & NodeEndText(ANE) & " from group " & group.ToString & ".") & "<br>")
            readBack = True
        Next

        ' The addition runs only when the button's value is exactly "Submit".
        If parts("add_association") = "Submit" Then
            Dim group As Byte
            Dim ANE As AssNodeEnd
            ' Group 0 is treated the same as an unparsable group.
            If Not Byte.TryParse(If(parts("assoc_group"), ""), group) OrElse group = 0 Then
                res.Append("Error, no association group was chosen.<br>")
            ElseIf Not ParseNodeEnd(parts("zwave_destination"), ANE) Then
                res.Append("Error, the node to associate must be a node number or node.endpoint.<br>")
            Else
                ' The reply from the set call is appended as it is, with no success test of its
                ' own.
                res.Append(App.ASSOCIATION_ASSOCIATION_SET(zd, ANE, group) & "<br>")
                readBack = True
            End If
        End If

        ' A post that only carries assoc_node, with no valid removal, addition or getassoc_ key,
        ' reads nothing and returns an empty string.
        If readBack Then
            If App.ASSOCIATION_ASSOCIATION_GET_All_Associations(zd, True) Then
                res.Append("Association information was read from node " & node.ToString & ".")
            Else
                res.Append("Association information could not be read from node " & node.ToString & ".")
            End If
        End If
        Return res.ToString
    End Function

End Class
End Namespace
