Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace HSPI_ZWave
''' <summary>
''' The "Who Am I" page (ZWaveWho): what the plug-in knows of each node of a network. The same
''' facts go to the "nodeinfo" ZwaveFunction as JSON.
''' </summary>
Public Class ZWhoWebPage
    Inherits clsPageBuilder

    ''' <summary>The network each user last picked.</summary>
    Dim UserHomeIDs As New SortedList

    ''' <summary>
    ''' One node's row on the page: NodeID and the manufacturer fields come from the node's root,
    ''' while DeviceRef, DeviceName and Listening are filled only when a root device is found for
    ''' the node, so DeviceRef stays 0 otherwise.
    ''' </summary>
    Friend Class NodeDetails
        Public NodeID As Integer
        Public DeviceRef As Integer
        Public DeviceName As String = ""
        Public Manufacturer As String = ""
        Public ProductType As Integer
        Public ProductID As Integer
        Public GenericType As String = ""
        Public Listening As Boolean
        Public NodeName As String = ""
        Public NodeLocation As String = ""
    End Class

    ''' <summary>
    ''' Details of one network as gathered by GetPagePlugin_NetDetails_Raw; NodeCount equals
    ''' Nodes.Count once that function finishes.
    ''' </summary>
    Friend Class NetworkDetails
        Public HomeID As String = ""
        Public NodeCount As Integer
        Public Nodes As New List(Of NodeDetails)
    End Class

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Builds the details of a network from its node list, one NodeDetails per non-Nothing root; a
    ''' Nothing network gives an empty result with HomeID "".
    ''' </summary>
    Friend Function GetPagePlugin_NetDetails_Raw(ByVal zNet As clsZWNetwork_V3dot0) As NetworkDetails
        Dim nd As New NetworkDetails
        If zNet Is Nothing Then Return nd
        nd.HomeID = zNet.HomeID
        ' The node list is refreshed first so that GetNodeList returns the network's current
        ' roots.
        zNet.UpdateNodeList()
        Dim roots() As clsZWaveRoot_3dot0 = zNet.GetNodeList
        If roots Is Nothing Then Return nd
        For Each root As clsZWaveRoot_3dot0 In roots
            If root Is Nothing Then Continue For
            Dim n As New NodeDetails
            n.NodeID = root.NodeID
            n.Manufacturer = ZWave_Company.ZW_Company.NameLong(root.Manufacturer_ID, root.Manufacturer_Prod_Type, root.Manufacturer_Prod_ID)
            n.ProductType = root.Manufacturer_Prod_Type
            n.ProductID = root.Manufacturer_Prod_ID
            n.GenericType = ZWave_Utils.GenericTypeName(root.GenericType)
            ' Name and location the node reported, or "" where none was retrieved.
            n.NodeName = If(root.Node_Name_Retrieved, "")
            n.NodeLocation = If(root.Node_Location_Retrieved, "")
            Dim zd As clsZWaveDevice = Nothing
            ' A failed device lookup is treated as no device, so one bad node still leaves a row
            ' for every other node.
            Try
                zd = zNet.gZWave.Find_Root_Device_Using_ZWave_NodeID(root.NodeID)
            Catch ex As Exception
                zd = Nothing
            End Try
            If zd IsNot Nothing Then
                n.DeviceRef = zd.dvRef
                n.DeviceName = Util.DeviceName(zd)
                n.Listening = ZWave_Utils.IsListener(zd)
            End If
            nd.Nodes.Add(n)
        Next
        ' Counts only the roots that were added, so Nothing entries in the list are not counted.
        nd.NodeCount = nd.Nodes.Count
        Return nd
    End Function

    ''' <summary>
    ''' Stores the network a user picks from the drop list, then lets the base class finish the
    ''' postback.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Try
            Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(data)
            ' The base class's periodic time update goes straight through without touching the
            ' stored choice.
            If parts("action") = "updatetime" Then Return MyBase.postBackProc(page, data, user, userRights)
            Dim homeID As String = parts("network")
            ' Only a value of exactly eight characters after trimming is kept; anything else
            ' leaves the user's earlier choice in place.
            If homeID IsNot Nothing AndAlso homeID.Trim.Length = 8 Then
                ' Drops the earlier entry first, because SortedList.Add throws on a key already
                ' present.
                Try : UserHomeIDs.Remove(user) : Catch : End Try
                UserHomeIDs.Add(user, homeID.Trim.ToUpper)
                ' Has the page redraw so the table shows the newly picked network.
                pageCommands.Add("REFRESH", "TRUE")
            End If
        Catch ex As Exception
            LogError("Exception in the Z-Wave node information page postback: " & ex.Message, Nothing, "")
        End Try
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Builds the page: a drop list of every network, then one table row per node of the chosen
    ''' network and a node count.
    ''' </summary>
    Public Overloads Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New StringBuilder
        Try
            reset()
            Me.AddHeader(Globals.hs.GetPageHeader(pageName, "Z-Wave 'Who Am I' Node Information", "", "", False, False, False, False, False))

            Dim nets() As clsZWNetwork_V3dot0 = Nothing
            If DM.Network_Count() > 0 Then nets = DM.Network_Get_All()
            If nets Is Nothing OrElse nets.Length = 0 Then
                stb.Append("There are no Z-Wave networks currently in the system.")
            Else
                ' The network picked on this page, or from the query string, or else the first.
                Dim homeID As String = ""
                Dim q As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(If(queryString, ""))
                ' A "network" value in the query string takes precedence; the choice stored by
                ' postBackProc is used only when the query has none.
                If q("network") IsNot Nothing Then homeID = q("network").Trim.ToUpper
                If homeID = "" AndAlso UserHomeIDs.ContainsKey(user) Then homeID = CStr(UserHomeIDs(user))
                Dim zNet As clsZWNetwork_V3dot0 = Nothing
                Dim dl As New clsJQuery.jqDropList("network", pageName, True)
                For Each n As clsZWNetwork_V3dot0 In nets
                    If n Is Nothing Then Continue For
                    ' zNet starts as the first non-Nothing network and is replaced by any later
                    ' one whose HomeID equals homeID. With homeID "" or no match, the first
                    ' network is kept. The comparison is case-sensitive against the upper-cased
                    ' homeID.
                    If zNet Is Nothing OrElse n.HomeID = homeID Then zNet = n
                Next
                For Each n As clsZWNetwork_V3dot0 In nets
                    If n Is Nothing Then Continue For
                    ' Marks the network being shown as the drop list's selected item.
                    dl.AddItem(n.HomeID, n.HomeID, n Is zNet)
                Next
                stb.Append(clsPageBuilder.FormStart("ZWWho", "ZWWhoForm", "post", ""))
                stb.Append("Network: " & dl.Build & "<br>" & vbCrLf)
                stb.Append(clsPageBuilder.FormEnd())

                ' If every entry of nets is Nothing, zNet is Nothing here and the table has no
                ' rows.
                Dim nd As NetworkDetails = GetPagePlugin_NetDetails_Raw(zNet)
                stb.Append(Web_UI_Util.HTML_StartTable(1, -1, -1, "", "full_width_table") & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow)
                For Each h As String In {"Node", "Device", "Manufacturer", "Type/ID", "Generic Type", "Listening", "Name / Location from Node"}
                    stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1) & h & "</td>")
                Next
                stb.Append("</tr>" & vbCrLf)
                For Each n As NodeDetails In nd.Nodes
                    stb.Append(Web_UI_Util.HTML_StartRow)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & n.NodeID.ToString & "</td>")
                    ' A DeviceRef above 0 means a device was matched for the node; the name is
                    ' HTML-encoded because it comes from the device.
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) &
                               If(n.DeviceRef > 0, HttpUtility.HtmlEncode(n.DeviceName) & " (" & n.DeviceRef.ToString & ")", "(no device)") & "</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & HttpUtility.HtmlEncode(n.Manufacturer) & "</td>")
                    ' Product type and ID are shown in hexadecimal, for example 3 and 16 give
                    ' "0x3/0x10".
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & "0x" & Hex(n.ProductType) & "/0x" & Hex(n.ProductID) & "</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & HttpUtility.HtmlEncode(n.GenericType) & "</td>")
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & If(n.Listening, "Yes", "No") & "</td>")
                    ' Name and location share one cell, separated by non-breaking spaces.
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) &
                               HttpUtility.HtmlEncode(n.NodeName) & Web_UI_Util.AddNBSP(2) & HttpUtility.HtmlEncode(n.NodeLocation) & "</td>")
                    stb.Append("</tr>" & vbCrLf)
                Next
                stb.Append("</table>" & vbCrLf)
                stb.Append("<br>Network " & nd.HomeID & ": " & nd.NodeCount.ToString & " nodes" & vbCrLf)
            End If

            MyBase.AddBody(stb.ToString)
            Me.AddFooter(Globals.hs.GetPageFooter(False))
            ' The page footer was already added above, so the base class's default footer is
            ' turned off.
            Me.suppressDefaultFooter = True
            Return MyBase.BuildPage()
        Catch ex As Exception
            ' On any exception the message is returned as plain text in place of the page.
            Return "Error building the Z-Wave node information page: " & ex.Message
        End Try
    End Function

End Class
End Namespace
