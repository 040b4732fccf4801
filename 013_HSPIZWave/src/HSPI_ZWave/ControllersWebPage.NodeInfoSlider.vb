' Builds two pieces of the controller web page for one Z-Wave interface: an HTML table of its
' identity, init state, capabilities, node list and frame counters, and the drop list of actions
' that may be run on it. Both take an Interface_INI_Data. When its API object is Nothing, the
' table shows only the stored Home ID and node, and the drop list comes back disabled and empty.
' The set of actions depends on a scan of the other interfaces that share this interface's Home
' ID, and on InstallerIFCount. InstallerIFCount counts Portable_Control interfaces with InitFull
' set across every network returned by Globals.DM.Network_Get_All.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu


Namespace HSPI_ZWave
Partial Public Class ControllersWebPage : Inherits clsPageBuilder


    ''' <summary>
    ''' Returns the table as one HTML string. Every row's cell column spans add up to 8 (2+6, 1+7,
    ''' 2+2+2+2 or a single 8), so all rows line up on the same eight-column grid. Cells are closed
    ''' with literal td and tr tags after HTML_StartCell and HTML_StartRow.
    ''' </summary>
    Private Function ZWAPIBox_Slider_NodeInfo(ByRef ISet As Interface_INI_Data) As String

        ' With no interface data the caller gets an empty string rather than an empty table.
        If ISet Is Nothing Then Return ""

        Dim Stuff As New StringBuilder

        Stuff.Append(HTML_StartTable(1, -1, -1) & vbCrLf)

        Stuff.Append(HTML_StartRow() & vbCrLf)
        Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
        ' Live values from the connected API are preferred. Without an API, the Home ID and node
        ' stored in the INI data are shown instead, and the raw Home ID is formatted through
        ' Util.HomeIDRawToString.
        If Not ISet.API Is Nothing Then
            Stuff.Append(bw("Home ID: ") & ISet.API.CTRL_HomeID)
            Stuff.Append(" (" & IIf(ISet.API.ValidHomeID(), "Valid", "Not Valid") & ")")
        Else
            Stuff.Append(bw("Home ID: ") & Util.HomeIDRawToString(ISet.HomeIDRaw))
            Stuff.Append(" (" & IIf(ISet.ValidHomeID(), "Valid", "Not Valid") & ")")
        End If
        Stuff.Append("</td>" & vbCrLf)
        Stuff.Append(HTML_StartCell("", 6) & vbCrLf)
        If Not ISet.API Is Nothing Then
            Stuff.Append(bw("Node: ") & ISet.API.CTRL_Node.ToString)
        Else
            Stuff.Append(bw("Node: ") & ISet.Node.ToString)
        End If
        Stuff.Append("</td>" & vbCrLf)
        Stuff.Append("</tr>" & vbCrLf & vbCrLf)

        ' Every row below the identity row needs a live API. Without one, the table holds only the
        ' Home ID and node row.
        If Not ISet.API Is Nothing Then

            ' If InitCOM is False, only PortInitStatus is shown, spread over seven columns.
            ' Otherwise a header row and a value row list the status, capability modes, library
            ' version and library type.
            If ISet.API.InitCOM = False Then

                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 1) & vbCrLf)
                Stuff.Append(bw("INIT Status"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 7) & vbCrLf)
                Stuff.Append(ISet.API.PortInitStatus)
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)

            Else
                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("INIT Status"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("Modes"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("Lib Version"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("Lib Type"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)

                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(ISet.API.PortInitStatus)
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Dim CA As List(Of Zensys.ZWave.Enums.ControllerCapabilities)
                ' The capability names are joined with ", ". SL is tested after Trim, so a blank
                ' name from CapName leaves SL empty and the next name replaces it without a
                ' leading comma. For example, caps A and B give "A, B".
                CA = ISet.API.m_ControllerCaps.AllCaps
                If Not CA Is Nothing AndAlso CA.Count > 0 Then
                    Dim SL As String = ""
                    For Each X As Zensys.ZWave.Enums.ControllerCapabilities In CA
                        If String.IsNullOrEmpty(SL.Trim) = True Then
                            SL = CapName(X)
                        Else
                            SL &= ", " & CapName(X)
                        End If
                    Next
                    Stuff.Append(SL)
                Else
                    ' An empty or missing capability list is reported two ways. CapsSet tells
                    ' apart capabilities that were never fetched from a fetch that returned none.
                    If ISet.API.m_ControllerCaps.CapsSet = False Then
                        Stuff.Append("(Capabilities Not Retrieved)")
                    Else
                        Stuff.Append("(No Controller Capabilities Found)")
                    End If
                End If
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(ISet.API.CTRL_ZWLibrary)
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(LibraryName(ISet.API.m_LibType))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)

            End If

            ' The API version, IC, transmit queue and node list rows appear only when InitFull is
            ' True. The counters section further down does not depend on this flag.
            If ISet.API.InitFull = True Then

                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("API Version"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(AddNBSP(1))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("Z-Wave IC"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(bw("Transmit Queue"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)

                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                If Not ISet.API Is Nothing Then
                    Stuff.Append(ISet.API.CTRL_SerialAPIVersion.ToString)
                Else
                    Stuff.Append(AddNBSP(1))
                End If
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                Stuff.Append(AddNBSP(1))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                If Not ISet.API Is Nothing Then
                    Stuff.Append(ISet.API.ZWave_Chip)
                Else
                    Stuff.Append(AddNBSP(1))
                End If
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
                If Not ISet.API Is Nothing Then
                    Stuff.Append(ISet.API.TransmitQCount.ToString)
                Else
                    Stuff.Append(AddNBSP(1))
                End If
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)

                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 8) & vbCrLf)
                Stuff.Append(bw("Nodes in the Controller"))
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)

                Stuff.Append(HTML_StartRow() & vbCrLf)
                Stuff.Append(HTML_StartCell("", 8) & vbCrLf)
                ' Without MyNetwork, no node list can be built, so a placeholder text is written
                ' instead.
                If ISet.API.MyNetwork Is Nothing Then
                    Stuff.Append("(Cannot list at this time)")
                Else
                    ' The network's node list is refreshed through UpdateNodeList before
                    ' LocalNodeList is read for display.
                    ISet.API.MyNetwork.UpdateNodeList()

                    Dim nn As Integer

                    nn = ISet.API.MyNetwork.NodeCount
                    Dim MyNodes() As clsZWaveRoot_3dot0

                    MyNodes = ISet.API.LocalNodeList
                    If Not MyNodes Is Nothing AndAlso MyNodes.Count > 0 Then
                        Dim NL As New List(Of String)
                        ' Nothing entries are skipped, and each node ID is left-padded with spaces
                        ' to width 3. The buffer is flushed with a line break once it holds more
                        ' than 25 IDs, so each full line carries 26 IDs. For example, 30 nodes
                        ' give one line of 26 IDs, then a line of 4.
                        For zz As Integer = 0 To MyNodes.Length - 1
                            If MyNodes(zz) Is Nothing Then Continue For
                            NL.Add(MyNodes(zz).NodeID.ToString.PadLeft(3, " "))
                            If NL.Count > 25 Then
                                Stuff.Append(String.Join(", ", NL.ToArray))
                                Stuff.Append("<br>" & vbCrLf)
                                NL.Clear()
                            End If
                        Next
                        ' Writes whatever is left over after the last full line, so no trailing
                        ' line break follows it.
                        If NL.Count > 0 Then
                            Stuff.Append(String.Join(", ", NL.ToArray))
                        End If

                    Else
                        Stuff.Append("(List is Empty)")
                    End If

                End If
                Stuff.Append("</td>" & vbCrLf)
                Stuff.Append("</tr>" & vbCrLf & vbCrLf)
            End If


            ' The counters are shown whenever an API exists, even if InitCOM or InitFull is False.
            Stuff.Append(HTML_StartRow() & vbCrLf)
            Stuff.Append(HTML_StartCell("tablecolumn", 8, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            Stuff.Append("Counters Since Startup")
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append("</tr>" & vbCrLf & vbCrLf)

            Stuff.Append(HTML_StartRow() & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            Stuff.Append(bw("Request Frames"))
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            Stuff.Append(bw("Response Frames"))
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            Stuff.Append(bw("App Frames Waiting"))
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            Stuff.Append(AddNBSP(1))
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append("</tr>" & vbCrLf & vbCrLf)

            Stuff.Append(HTML_StartRow() & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            If Not ISet.API Is Nothing Then
                Stuff.Append(ISet.API.Frame_Request_Count.ToString)
            Else
                Stuff.Append(AddNBSP(1))
            End If
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            If Not ISet.API Is Nothing Then
                Stuff.Append(ISet.API.Frame_Response_Count.ToString)
            Else
                Stuff.Append(AddNBSP(1))
            End If
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            ' The "App Frames Waiting" cell shows gZWave.ReportBufSize, or a blank cell when
            ' gZWave is Nothing.
            If Not ISet.API.gZWave Is Nothing Then
                Stuff.Append(ISet.API.gZWave.ReportBufSize.ToString)
            Else
                Stuff.Append(AddNBSP(1))
            End If
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append(HTML_StartCell("", 2) & vbCrLf)
            If Not ISet.API Is Nothing AndAlso Not ISet.API.gZWave Is Nothing Then
                Stuff.Append(AddNBSP(1))
            Else
                Stuff.Append(AddNBSP(1))
            End If
            Stuff.Append("</td>" & vbCrLf)
            Stuff.Append("</tr>" & vbCrLf & vbCrLf)

        End If

        ' The table is closed on every path, including when there is no API.
        Stuff.Append("</table>" & vbCrLf & vbCrLf)

        Return Stuff.ToString

    End Function

    ''' <summary>
    ''' Builds the action drop list for one interface. Its control name is "OpSelect_" followed by
    ''' the interface's Unique value, so each interface on the page gets its own list. Each option's
    ''' value is the integer of an enumMM member as text. The option that matches MyManageMode is
    ''' marked selected, so the chosen action stays selected when the page is redrawn.
    ''' </summary>
    Private Function GenOpList(ByRef ISet As Interface_INI_Data, ByRef Found As Boolean) As clsJQuery.jqDropList
        Dim DDL As New clsJQuery.jqDropList("OpSelect_" & ISet.Unique, Me.PageName, False)
        DDL.style = "width: 300px;"
        DDL.label = "Actions:"
        ' The list is disabled when there is no API, or when InitCOM and InitFull are both False.
        If ISet.API IsNot Nothing Then
            If ISet.API.InitCOM = False And ISet.API.InitFull = False Then
                DDL.enabled = False
            End If
        Else
            DDL.enabled = False
        End If

        Dim IsSel As Boolean = False
        Dim api As ZWaveAPI = ISet.API
        Dim tAPI As ZWaveAPI = Nothing

        ' Without an API the list is returned with no items at all, not even the blank entry.
        If api Is Nothing Then Return DDL

        ' The blank first entry has value "0". It is the only item when InitFull is False.
        DDL.AddItem("", "0", False)

        If api.InitFull = True Then

            ' bImport_Scan controls the "Synchronize All Interfaces" item and bSync controls the
            ' "Synchronize this interface with the Main Interface" item. Both stay False unless at
            ' least two interfaces share this Home ID.
            Dim bImport_Scan As Boolean = False
            Dim bSync As Boolean = False

            Dim MyIFCount As Integer = 0
            Dim InstallerIFCount As Integer = 0
            Dim InclusionIFCount As Integer = 0
            Dim CurrentIfIF As Boolean = False
            Dim CNStuff As clsZWDataManager.clsZWStuff = Nothing

            ' For an installer interface, every interface sharing this Home ID is scanned. The
            ' interface at index 0 counts as the main one, and CurrentIfIF records whether this
            ' interface is that one. Installer interfaces that are SUC, SIS or primary, and
            ' ZW_0500 inclusion interfaces, are counted only when their InitFull is True.
            If api.CTRL_IsInstaller Then
                InstallerIFCount = 0
                InclusionIFCount = 0
                MyIFCount = 0
                CNStuff = Globals.DM.IFStuff_Get(api.CTRL_HomeIDRaw)
                If CNStuff Is Nothing Then
                ElseIf CNStuff.IFace_Count < 2 Then
                Else
                    For x As Integer = 0 To CNStuff.IFace_Count_MinusOne
                        tAPI = CNStuff.IFace_Get_ByIndex(x)
                        If tAPI Is Nothing Then Continue For
                        If x = 0 Then
                            If tAPI.Unique.Trim.ToUpper = api.Unique.Trim.ToUpper Then
                                'this first one in the list is the Main Interface
                                CurrentIfIF = True
                            End If
                        End If
                        If tAPI.InitFull = True Then
                            If tAPI.CTRL_IsInstaller = True Then
                                If tAPI.CTRL_IsSUCorSISorPrimary Then InstallerIFCount += 1
                            End If
                        End If
                        If tAPI.CTRL_ChipType = enumZWChipType.ZW_0500 Then
                            If tAPI.InitFull = True Then
                                If tAPI.CTRL_IsInclusion = True Then InclusionIFCount += 1
                            End If
                        End If
                    Next
                    ' Both sync items need more than one qualifying interface in total. A non-main
                    ' interface gets single sync, and also sync-all if there is more than one
                    ' installer. The main interface gets sync-all only. Example: a main installer
                    ' plus one 500-series inclusion interface makes 1+1=2. The main interface then
                    ' gets sync-all, and the other gets single sync but not sync-all, because only
                    ' one installer was counted.
                    If InstallerIFCount + InclusionIFCount > 1 Then
                        If Not CurrentIfIF Then
                            bSync = True
                        End If
                        If Not CurrentIfIF And InstallerIFCount > 1 Then
                            bImport_Scan = True
                        End If
                        If CurrentIfIF Then bImport_Scan = True
                    End If
                End If
            Else
                ' A non-installer interface is scanned only if it is ZW_0500 and is SUC, SIS or an
                ' inclusion controller. Here only ZW_0500 interfaces are counted. CurrentIfIF
                ' means this interface is itself the SUC or SIS, not that it sits at index 0.
                If api.CTRL_ChipType = enumZWChipType.ZW_0500 Then
                    If (api.CTRL_IsSUCorSIS = True Or api.CTRL_IsInclusion) Then
                        InclusionIFCount = 0
                        CNStuff = Globals.DM.IFStuff_Get(api.CTRL_HomeIDRaw)
                        If CNStuff Is Nothing Then
                        ElseIf CNStuff.IFace_Count < 2 Then
                        Else
                            For x As Integer = 0 To CNStuff.IFace_Count_MinusOne
                                tAPI = CNStuff.IFace_Get_ByIndex(x)
                                If tAPI Is Nothing Then Continue For
                                If tAPI.CTRL_ChipType <> enumZWChipType.ZW_0500 Then Continue For
                                If tAPI.Unique.Trim.ToUpper = api.Unique.Trim.ToUpper And tAPI.CTRL_IsSUCorSIS = True Then CurrentIfIF = True
                                If tAPI.InitFull = True Then
                                    If tAPI.CTRL_IsInclusion = True Then InclusionIFCount += 1
                                End If
                                If tAPI.InitFull Then
                                    MyIFCount += 1
                                End If
                            Next
                            ' Nothing is offered unless some ZW_0500 inclusion interface with
                            ' InitFull set exists. If this interface is the SUC or SIS, it gets
                            ' sync-all. Otherwise it gets single sync, and also sync-all once more
                            ' than one ZW_0500 interface has InitFull set.
                            If InclusionIFCount > 0 Then
                                If Not CurrentIfIF Then
                                    bSync = True
                                    If MyIFCount > 1 Then
                                        bImport_Scan = True
                                    End If
                                Else
                                    bImport_Scan = True
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            ' Walks every enumMM member in the order Enum.GetValues returns them, sorted by
            ' numeric value, so the list follows the enum's numbering. Members with no Case below
            ' add no item.
            For Each SM As ZW_ControllerConst.enumMM In [Enum].GetValues(GetType(ZW_ControllerConst.enumMM))
                IsSel = False
                If Me.MyManageMode = SM Then IsSel = True

                Select Case SM

                    ' These four members are plain separator lines. They can still be selected,
                    ' because they carry their own enum value.
                    Case ZW_ControllerConst.enumMM.xx_line, ZW_ControllerConst.enumMM.xx_line1, ZW_ControllerConst.enumMM.xx_line3, ZW_ControllerConst.enumMM.xx_line4 'line
                        DDL.AddItem("---------------", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Import_Scan 'Import_Scan
                        DDL.AddItem("Import Node Info from Controller and Scan Devices", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Rescan_Light 'Light Scan
                        DDL.AddItem("Scan Existing Devices (Light Scan)", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Rescan_Full 'Rescan
                        DDL.AddItem("Scan Existing Devices (Full Scan)", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Include_Button 'Inclusion Button
                        DDL.AddItem("HomeSeer 'Include' Button", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Add_Node 'Add a Node - Include
                        ' Include, non-secure include and exclude all depend on
                        ' CTRL_IsAbleToAddNode.
                        If api.CTRL_IsAbleToAddNode Then DDL.AddItem("Add/Include a Node", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure 'Add a Node - Include
                        If api.CTRL_IsAbleToAddNode Then DDL.AddItem("Add/Include a Node Non Secure", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.bb_Remove_Node 'Remove a Node - Exclude
                        If api.CTRL_IsAbleToAddNode Then DDL.AddItem("Remove/Exclude a Node", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.cc_Test_Connectivity 'PingDevice
                        DDL.AddItem("Test Node Connectivity on a Network", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.cc_Optimize_Network 'Optimize Network
                        ' Both optimize options need the interface to be SUC, SIS or primary, or
                        ' an inclusion controller.
                        If api.CTRL_IsSUCorSISorPrimary Or api.CTRL_IsInclusion Then DDL.AddItem("Optimize a Network, No Return Route Changes", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.cc_Optimize_Network_Full 'Optimize Network
                        If api.CTRL_IsSUCorSISorPrimary Or api.CTRL_IsInclusion Then DDL.AddItem("Fully Optimize a Network", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.dd_Replicate_Receive 'ReplicationRx
                        DDL.AddItem("Receive Network from another Controller", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.dd_Replicate_Send 'ReplicationTx
                        ' Sending the network, and shifting the primary role, both need the
                        ' interface to be SUC, SIS or primary.
                        If api.CTRL_IsSUCorSISorPrimary Then DDL.AddItem("Send Network Information to another Controller", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary 'ShiftPrimary
                        If api.CTRL_IsSUCorSISorPrimary Then DDL.AddItem("Send Network Information to another Controller and make it Primary", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.ee_Sync_All 'SyncControllers
                        ' This item uses bImport_Scan, not bSync. The next item uses bSync.
                        If bImport_Scan Then DDL.AddItem("Synchronize All Interfaces in this Network", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.ee_Sync_Single_IFace 'SyncControllers
                        If bSync Then DDL.AddItem("Synchronize this interface with the Main Interface", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.ff_Network_Backup
                        DDL.AddItem("Back Up this interface", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.ff_Network_Restore
                        ' Restore needs BackupRestoreNodes.DestinationInterfaceOkForRestore to
                        ' accept this interface and the interface to be SUC, SIS or primary.
                        If BackupRestoreNodes.DestinationInterfaceOkForRestore(api) Then
                            If api.CTRL_IsSUCorSISorPrimary Then DDL.AddItem("Restore a Network to this Interface", Convert.ToInt32(SM).ToString, IsSel)
                        End If

                    Case ZW_ControllerConst.enumMM.ff_Network_MoveNet 'MoveNetwork
                        ' Move is never offered for ZW_0500 interfaces. Me.InstallerIFCount calls
                        ' the method below, which counts across all networks, not the local
                        ' InstallerIFCount variable for this Home ID. So moving needs more than
                        ' one such interface overall, more than one network, and this interface to
                        ' be an installer.
                        If api.CTRL_ChipType = enumZWChipType.ZW_0500 Then
                            Continue For
                        Else
                            If Me.InstallerIFCount > 1 AndAlso Globals.DM.Network_Count > 1 Then
                                If api.CTRL_IsInstaller Then
                                    DDL.AddItem("Move this interface to another Network", Convert.ToInt32(SM).ToString, IsSel)
                                End If
                            End If
                        End If

                    Case ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion
                        Dim SRC_IFace As String = api.gFriendlyName
                        ' Making this interface an inclusion controller on another network is
                        ' offered only for ZW_0500 interfaces that
                        ' Globals.DM.Interface_Can_Be_Inclusion accepts.
                        If api.CTRL_ChipType = enumZWChipType.ZW_0500 Then
                            If Globals.DM.Interface_Can_Be_Inclusion(api) Then
                                DDL.AddItem("Make this interface an Inclusion Controller (Secondary) on another Network", Convert.ToInt32(SM).ToString, IsSel)
                            End If
                        End If

                    Case ZW_ControllerConst.enumMM.ff_Network_Erase 'RestoreDefault
                        ' Erase, backup and the three restart options are added with no capability
                        ' check whenever InitFull is True.
                        DDL.AddItem("ERASE this Interface and Create a New Network", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network
                        DDL.AddItem("Restart All Interfaces on this Network", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_All
                        DDL.AddItem("Restart All Interfaces connected to HomeSeer", Convert.ToInt32(SM).ToString, IsSel)

                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_Single
                        DDL.AddItem("Restart THIS Interface", Convert.ToInt32(SM).ToString, IsSel)

                End Select
            Next

        End If

        Return DDL
    End Function

    ''' <summary>
    ''' Counts interfaces across all networks that have InitFull set and whose library type is
    ''' Portable_Control. Returns 0 when Globals.DM is Nothing, when there are no networks, or when
    ''' Network_Get_All returns Nothing.
    ''' </summary>
    Friend Function InstallerIFCount() As Integer
        'returns number of active or ready PC Interfaces
        If Globals.DM Is Nothing Then Return 0
        If Globals.DM.Network_Count < 1 Then Return 0

        Dim MyNet As clsZWNetwork_V3dot0 = Nothing
        Dim tAPI As ZWaveAPI = Nothing
        Dim IFCount As Integer = 0

        If Globals.DM.Network_Get_All Is Nothing Then Return 0
        For Each MyNet In Globals.DM.Network_Get_All
            If MyNet Is Nothing Then
                Continue For
            Else
                If MyNet.gZWave Is Nothing Then Continue For
                ' Networks without gZWave or with no interfaces are skipped. IFace_Count_MinusOne
                ' is the last valid index for IFace_Get_ByIndex.
                If MyNet.gZWave.IFace_Count < 1 Then Continue For
                For iface As Integer = 0 To MyNet.gZWave.IFace_Count_MinusOne
                    tAPI = MyNet.gZWave.IFace_Get_ByIndex(iface)
                    If tAPI Is Nothing Then Continue For
                    ' Interfaces that are Nothing, or whose InitFull is False, are not counted,
                    ' whatever their library type.
                    If tAPI.InitFull = False Then Continue For
                    If tAPI.m_LibType = Zensys.ZWave.Enums.Libraries.Portable_Control Then IFCount += 1
                Next
            End If
        Next
        Return IFCount
    End Function

End Class
End Namespace
