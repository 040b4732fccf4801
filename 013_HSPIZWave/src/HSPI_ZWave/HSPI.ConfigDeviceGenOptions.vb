' Builds the HTML for the Options section of a Z-Wave device's configuration page and returns it
' as one table string. It first tries to resolve the network from NetID, and the result picks one
' of three paths: an error row when the device has no data object, a network picker when no
' network was resolved, or the full option set. The full set covers a node number dropdown, a
' remote interface dropdown when the device's home ID has more than one interface, and the polling
' controls. It reads the class fields OptionsSpinnerSpinning and ShowAddNewPollRate and clears
' ShowAddNewPollRate after using it. Control IDs end in the device reference so each posted value
' can be tied back to its device.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeerAPI
Imports System.Web
#Region "ZWave Imports"
#End Region

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IPlugInAPI

#Region "Globals and fields which will later go in another module"

#Region "Timers"
#End Region

#Region "Web Page Variables"
#End Region
#End Region

#Region "Build a config device page for a HomeSeer device"
    ''' <summary>
    ''' Configures the Options area of the configuration web page for the specified device.
    ''' </summary>
    ''' <param name="NetID">A string which contains the network which should be selected (if requested)</param>
    ''' <remarks>An underscore is added to the control IDs to prevent IDs from duplicating.</remarks>
    Private Function ConfigDevice_GenOptions(ByRef zd As clsZWaveDevice, ByRef NetID As String) As String
        ' A missing device returns only a red error fragment, with no table, so the caller gets no
        ' Options header in that case.
        If zd Is Nothing Then
            Dim s As String = ""
            s = Web_UI_Util.HTML_StartFont("#FF0000") & "ERROR - device passed to GenOptions is NOTHING</font>"
            Return s
        End If
        Dim ret As New System.Text.StringBuilder
        Dim Z As clsZWNetwork_V3dot0 = Nothing
        ' NetID is ByRef, so a Nothing passed in also becomes an empty string in the caller's
        ' variable; every later Trim call relies on this.
        If NetID Is Nothing Then NetID = ""
        If Not String.IsNullOrEmpty(NetID.Trim) Then
            ' The lookup uses the trimmed, upper-cased ID; if it returns Nothing, Z stays Nothing
            ' and the device falls into the network picker branch below.
            Z = Globals.DM.Network_Get_30(NetID.ToUpper.Trim)
        End If
        Dim DoAlternate As Byte

        ' Every branch appends rows to this one table and falls through to the closing tag at the
        ' end; rows are laid out on eight columns, such as a one-column label plus a seven-column
        ' control.
        ret.Append(Web_UI_Util.HTML_StartTable(, , 100))

        ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
        ret.Append(Web_UI_Util.HTML_StartCell("tableheader", ColSpan:=8))
        ret.Append("Options")
        ret.Append("</td></tr>" & vbNewLine & vbNewLine)

        ' This check comes before the network checks, so a device with no data object shows only
        ' this error, even when its network is known.
        If zd.ZWData Is Nothing Then
            ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=8, TextLeft:=True))
            ret.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbNewLine)
            ret.Append("Error: The device " & Util.DeviceName(zd) & " has a data object which is NOTHING.  Options cannot be displayed.")
            ret.Append("</font>" & vbNewLine)

            ret.Append("</td>" & vbNewLine)
            ret.Append("</tr>" & vbNewLine & vbNewLine)

            DoAlternate = 1 Xor DoAlternate

        ElseIf Z Is Nothing Then
            'Used to pick which network the device belongs to
            If zd.PARENT Then
                'Build a select list of all the available networks.
                Dim n1 As New clsJQuery.jqDropList("Opt_Network_" & zd.dvRef.ToString, "deviceutility", True)
                Dim zz As clsZWNetwork_V3dot0 = Nothing

                ' The blank first item, valued "00000000", starts selected, so nothing is chosen
                ' unless the stored NetID matches an entry added below.
                n1.AddItem(" ", "00000000", True)
                Dim FoundNet As Boolean = False
                If Globals.DM.Network_Count > 0 Then
                    Dim z1() As clsZWNetwork_V3dot0 = Nothing
                    z1 = Globals.DM.Network_Get_All()
                    If z1 IsNot Nothing AndAlso z1.Count > 0 Then
                        For Each zz In z1
                            If zz Is Nothing Then Continue For
                            ' Only NetID is trimmed and upper-cased before the comparison; HomeID
                            ' is compared as returned, so a match needs HomeID to already be upper
                            ' case with no surrounding spaces.
                            If Not String.IsNullOrEmpty(NetID.Trim) AndAlso NetID.Trim.ToUpper = zz.HomeID Then FoundNet = True
                            n1.AddItem(zz.HomeID, zz.HomeID, False)
                        Next
                    End If
                End If
                ' When the list is empty or no entry matched, FoundNet stays False, and a
                ' non-blank NetID is then added as an extra selected entry.
                If Not FoundNet Then
                    'The network ID was blank or is not found.  The NetID should be found in the zwdetail class - but at this time the network may not be registered with HS if a controller is not running.  We will make an entry manually so that it is at least possible to select the proper ID

                    If Not String.IsNullOrEmpty(NetID.Trim) Then n1.AddItem(NetID.Trim.ToUpper, NetID.Trim.ToUpper, True)
                End If
                ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                ret.Append(Web_UI_Util.HTML_StartCell("tablecell", TextLeft:=True))
                ret.Append("Choose a Network:")
                ret.Append("</td>" & vbNewLine)
                ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=7, TextLeft:=True))
                ret.Append(n1.Build)
                ret.Append("</td>" & vbNewLine)

                ret.Append("</tr>" & vbNewLine & vbNewLine)

                DoAlternate = 1 Xor DoAlternate
            End If
        Else
            'This device includes a valid network.
            Dim Z1() As clsZWaveRoot_3dot0 = Nothing
            If Z IsNot Nothing Then
                ' The node list is refreshed before NodeCount and GetNodeList are read, so the
                ' dropdowns reflect the current network state.
                Z.UpdateNodeList()
                Dim ZWaveDevCount As Integer = Z.NodeCount
                Z1 = Z.GetNodeList
            End If

            ' With no nodes, neither the node number options nor the polling section (which sits
            ' in the Else branch) is rendered.
            If Z1 Is Nothing OrElse Z1.Length = 0 Then
                'We can not build these IDs since we don't have a list of nodes!
                ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=8, TextLeft:=True))
                ret.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbNewLine)
                If Z Is Nothing Then
                    ret.Append("Error: Failed to get the node list for network " & NetID & ". Node Number options cannot be displayed.")
                Else
                    ret.Append("Error: Failed to get the node list for network " & Z.HomeID & ". Node Number options cannot be displayed.")
                End If
                ret.Append("</font>" & vbNewLine)
                ret.Append("</td>" & vbNewLine)
                ret.Append("</tr>" & vbNewLine & vbNewLine)

                DoAlternate = 1 Xor DoAlternate
            Else
                Dim iscntrlIF As Boolean = False
                If Z IsNot Nothing Then
                    ' For the controller interface itself, iscntrlIF later suppresses both the
                    ' node number dropdown and the polling section.
                    iscntrlIF = Z.gZWave.IsControllerInterface(zd.Node_ID)
                End If

                If iscntrlIF Then
                    'Don't allow changes to the interface card node number.
                ElseIf zd.PARENT Then
                    'Not the interface card - add an option for the node
                    Dim FoundRadio As Boolean = False
                    ' Bounds of 0 to 232 give 233 slots, so a node ID is used directly as an
                    ' index; the loop that follows clears every slot.
                    Dim _NodeExists(232) As Boolean
                    Dim kk As Integer
                    For kk = 0 To 232
                        _NodeExists(kk) = False
                    Next
                    ' Only nodes that pass InvalidNode and have Exists set mark their slot, so
                    ' missing or invalid entries never appear as choices.
                    For Each zz As clsZWaveRoot_3dot0 In Z1
                        If zz Is Nothing Then Continue For
                        If ZWave_Utils.InvalidNode(zz.NodeID) Then Continue For
                        If Not zz.Exists Then Continue For
                        _NodeExists(zz.NodeID) = True
                    Next
                    ' The control ID includes dvRef, for example "Opt_NodeID_123" for device
                    ' reference 123, so several devices on one page post distinct values.
                    Dim n1 As New clsJQuery.jqDropList("Opt_NodeID_" & zd.dvRef.ToString, "deviceutility", True)
                    n1.AddItem("No Node ID", "0", True)
                    n1.toolTip = "WARNING, Use this to assign a new Z-Wave device to this one, this will NOT change the node number in the device!"
                    ' Slot 0 is skipped here because "No Node ID" already carries the value "0";
                    ' an existing node equal to zd.Node_ID is passed as selected.
                    For cnt As Integer = 1 To 232
                        If _NodeExists(cnt) Then n1.AddItem(cnt.ToString, cnt.ToString, CBool(Util.IIf(zd.Node_ID = cnt, True, False)))
                    Next

                    ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                    ret.Append(Web_UI_Util.HTML_StartCell("tablecell", TextLeft:=True))
                    ret.Append("Node Number:")
                    ret.Append("</td>" & vbNewLine)
                    ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=7, TextLeft:=True))
                    ret.Append(n1.Build)
                    ret.Append("</td>" & vbNewLine)

                    ret.Append("</tr>" & vbNewLine & vbNewLine)

                    DoAlternate = 1 Xor DoAlternate

#Region "Add a dropdown to determine/configure which interface card to use for this node"

                    Try
                        ' Exit Try leaves the whole remote interface block without adding a row.
                        If Z Is Nothing OrElse zd Is Nothing OrElse Z.gZWave Is Nothing Then Exit Try
                        Dim ifs As clsZWDataManager.clsZWStuff = Nothing
                        Try
                            ' The interface set is looked up by the device's own HomeID rather
                            ' than NetID; any failure is treated as having no interface set, which
                            ' also hides this row.
                            ifs = Globals.DM.IFStuff_Get(zd.HomeID)
                        Catch ex As Exception
                            ifs = Nothing
                        End Try

                        Dim SelectedRemote As Byte = 0
                        Dim FoundSelectedRemote As Boolean = False
                        Dim znstr As String = "(Main Interface) "

                        ' The remote interface row is only built when more than one interface is
                        ' registered for the home ID.
                        If ifs IsNot Nothing AndAlso ifs.IFace_Count > 1 Then
                            'This future device has multiple interfaces plugged in.  Use this setting to determine which one to use for the connection.
                            Util.LogDebug("Remote Interface for " & Util.DeviceName(zd) & " is " & Z(zd.Node_ID).ToString, Nothing)
                            Dim IFChoice As New clsJQuery.jqDropList("RemoteInterface_" & zd.dvRef.ToString, "deviceutility", True)
                            ' The blank item and the later "(Auto Set with Optimize)" item both
                            ' use the value "-1".
                            IFChoice.AddItem(" ", "-1", True)
                            Try
                                ' SelectedRemote holds the main interface's controller node, and 0
                                ' if reading it throws; it only decides which of the two branches
                                ' below runs.
                                SelectedRemote = Z.gZWave.ZWMain.CTRL_Node
                            Catch ex As Exception
                                SelectedRemote = 0
                            End Try

                            Try
                                ' The label is marked as not initialized when InitFull is False or
                                ' when reading it throws.
                                If Not Z.gZWave.ZWMain.InitFull Then
                                    znstr = "(Main Interface - Not Currently Initialized)"
                                End If
                            Catch ex As Exception
                                znstr = "(Main Interface - Not Currently Initialized)"
                            End Try

                            ' Both branches add the main interface with the value "0". Only the
                            ' Else branch also marks it selected when the stored setting equals
                            ' the main controller node: with CTRL_Node 1 and a stored setting of
                            ' 1, the main entry is selected.
                            If SelectedRemote = 0 Then
                                'The remote interface is set to something which does not (yet) exist, or is set to 0/auto choose.
                                Try
                                    If Z(zd.Node_ID) = 0 Then FoundSelectedRemote = True
                                    IFChoice.AddItem(znstr & " " & Z.gZWave.ZWMain.gFriendlyName, "0", FoundSelectedRemote)
                                Catch ex As Exception
                                    ' This fallback label uses the node number when the friendly
                                    ' name cannot be read; if CTRL_Node throws as well, the outer
                                    ' handler catches it and renders an error row.
                                    IFChoice.AddItem(znstr & " Node " & Z.gZWave.ZWMain.CTRL_Node.ToString, "0", FoundSelectedRemote)
                                End Try
                            Else
                                Try
                                    If Z(zd.Node_ID) = Z.gZWave.ZWMain.CTRL_Node Then FoundSelectedRemote = True
                                    If Z(zd.Node_ID) = 0 Then FoundSelectedRemote = True
                                    IFChoice.AddItem(znstr & " " & Z.gZWave.ZWMain.gFriendlyName, "0", FoundSelectedRemote)
                                Catch ex As Exception
                                    IFChoice.AddItem(znstr & " Node " & Z.gZWave.ZWMain.CTRL_Node.ToString, "0", FoundSelectedRemote)
                                End Try
                            End If

                            ' The flag is reset so the main interface's selection does not carry
                            ' over to the Auto item.
                            FoundSelectedRemote = False
                            If Z(zd.Node_ID) = &HFE Then FoundSelectedRemote = True
                            ' The Auto item is selected when the stored setting is &HFE or the
                            ' root's Set_Remote_Interface flag is set.
                            If zd.ZWRoot.Set_Remote_Interface Then FoundSelectedRemote = True
                            IFChoice.AddItem("(Auto Set with Optimize)", "-1", FoundSelectedRemote)
                            ' IFace_Count_MinusOne is the last index, so the loop visits every
                            ' interface from index 0 through that bound.
                            Dim IFCnt As Integer = ifs.IFace_Count_MinusOne
                            Dim _zwCnt As ZWaveAPI = Nothing
                            For w As Integer = 0 To IFCnt
                                _zwCnt = ifs.IFace_Get_ByIndex(w)
                                If _zwCnt Is Nothing Then Continue For
                                ' The main interface is skipped because it is already listed with
                                ' the value "0".
                                If _zwCnt.Equals(Z.gZWave.ZWMain) Then Continue For
                                ' Only interfaces that hold a local root for this node, and where
                                ' that node exists, are offered as a route.
                                If _zwCnt.LocalRoot(zd.Node_ID) Is Nothing Then Continue For
                                If Not _zwCnt.LocalRoot(zd.Node_ID).Exists Then Continue For
                                FoundSelectedRemote = False
                                ' When Set_Remote_Interface is set, no secondary interface is
                                ' marked selected, leaving the Auto item as the selection.
                                If Not zd.ZWRoot.Set_Remote_Interface Then
                                    If Z(zd.Node_ID) = _zwCnt.CTRL_Node Then FoundSelectedRemote = True
                                End If
                                znstr = ""
                                If Not _zwCnt.InitFull Then
                                    znstr = ", Not Currently Initialized"
                                End If
                                ' The posted value is the interface's controller node; for
                                ' example, a friendly name "Hub", node 5, not initialized gives
                                ' "Hub (Node 5, Not Currently Initialized)".
                                IFChoice.AddItem(_zwCnt.gFriendlyName & " (Node " & _zwCnt.CTRL_Node.ToString & znstr & ")", _zwCnt.CTRL_Node.ToString, FoundSelectedRemote)
                            Next

                            ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", TextLeft:=True))
                            ret.Append("Remote Interface to Use:")
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=4, TextLeft:=True))
                            ret.Append(IFChoice.Build)
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                            ' The third cell holds a div keyed by dvRef, which contains either a
                            ' spinner, while OptionsSpinnerSpinning is set, or a non-breaking
                            ' space.
                            ret.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("OptionsSpin_" & zd.dvRef.ToString, "") & vbNewLine)
                            If OptionsSpinnerSpinning Then
                                Dim spin1 As New clsJQuery.jqSpinner("options_spinner", "Please wait...")
                                ret.Append(spin1.Build)
                            Else
                                ret.Append(Web_UI_Util.AddNBSP)
                            End If
                            ret.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd() & vbNewLine)
                            ret.Append("</td>" & vbNewLine)
                            ret.Append("</tr>" & vbNewLine & vbNewLine)

                            DoAlternate = 1 Xor DoAlternate
                        End If
                    Catch ex As Exception
                        ' A failure anywhere in the interface block becomes one message row, and
                        ' the page then continues with the polling section.
                        ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                        ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=8, TextLeft:=True))
                        ret.Append("Exception building the selection/option for multiple Z-Wave interfaces: " & ex.Message)
                        ret.Append("</td>" & vbNewLine)
                        ret.Append("</tr>" & vbNewLine & vbNewLine)
                    End Try

#End Region

                End If

#Region "Add forced polling rate"
                ' Polling options are offered for any node other than the controller interface,
                ' whether or not the device is a parent.
                If Not iscntrlIF Then
                    ' This creates and stores an empty list on the device's data object, so
                    ' rendering the page changes the device data when the list was Nothing.
                    If zd.ZWData.PollChanges Is Nothing Then zd.ZWData.PollChanges = New List(Of Class_NoObfuscation.PollChange)
                    ' The single interval picker is only offered while no timed changes exist;
                    ' once changes exist, the rates are shown in the table below instead.
                    If zd.ZWData.PollChanges.Count < 1 Then
                        'Asq user to select the default poll rate only if this is the first setting used for polling.
                        'The original polling options were pretty limited (every X or never)
                        'This new polling only allows one forced polling rate, but multiple changes.
                        'This is used to build the interface for this
                        ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                        ret.Append(Web_UI_Util.HTML_StartCell("tablecell", TextLeft:=True))
                        ret.Append("Polling Interval:")
                        ret.Append("</td>" & vbNewLine)
                        ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=7, TextLeft:=True))
                        Dim RateChoice As New clsJQuery.jqTimeSpanPicker("Opt_PollRate_" & zd.dvRef.ToString, "", "deviceutility", True)
                        RateChoice.toolTip = "Set to 0 to disable polling."
                        ' PollRate is taken as seconds: a PollRate of 90 gives a default of 1
                        ' minute 30 seconds, and 0 gives an empty span.
                        RateChoice.defaultTimeSpan = New TimeSpan(0, 0, zd.ZWData.PollRate)
                        RateChoice.showDays = False
                        RateChoice.showSeconds = True
                        ret.Append(RateChoice.Build)
                        ret.Append("</td>" & vbNewLine)

                        ret.Append("</tr>" & vbNewLine & vbNewLine)

                        DoAlternate = 1 Xor DoAlternate
                    End If
                    ' The summary block appears when either a base rate or at least one change
                    ' exists; the non-short-circuit Or is harmless here because both operands are
                    ' plain reads.
                    If zd.ZWData.PollRate > 0 Or zd.ZWData.PollChanges.Count > 0 Then
                        Dim butt As clsJQuery.jqButton = Nothing
                        'A polling rate is set - show the current rate, plus any changes to the poll rate
                        ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                        ret.Append(Web_UI_Util.HTML_StartCell("tablecolumn", ColSpan:=8, TextLeft:=True))
                        ret.Append("Current Polling Rates")
                        ret.Append("</td>" & vbNewLine)
                        ret.Append("</tr>" & vbNewLine & vbNewLine)
                        If zd.ZWData.PollRate > 0 Then
                            ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                            ret.Append("Current Interval:")
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                            Dim s As New TimeSpan(0, 0, zd.ZWData.PollRate)
                            ret.Append(Util.FormatTimeSpan(s, True, True, True))
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", TextLeft:=True))
                            ' The add button sits on the interval row, so it only appears when
                            ' PollRate is above zero.
                            butt = New clsJQuery.jqButton("PCAddNew", "", "DeviceUtility", True)
                            butt.imagePathNormal = "/images/HomeSeer/ui/Add_Below.png"
                            butt.toolTip = "Add a new polling interval."
                            ret.Append(butt.Build)
                            ret.Append("</td>" & vbNewLine)


                            ret.Append("</tr>" & vbNewLine & vbNewLine)

                            DoAlternate = 1 Xor DoAlternate
                        End If
                        If zd.ZWData.PollChanges.Count > 0 Then
                            ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecolumn", ColSpan:=3, TextLeft:=Web_UI_Util.HTML_Align.CENTER))
                            ret.Append("Changes At")
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecolumn", ColSpan:=3, TextLeft:=Web_UI_Util.HTML_Align.CENTER))
                            ret.Append("Changes To")
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecolumn", ColSpan:=2, TextLeft:=Web_UI_Util.HTML_Align.CENTER))
                            ret.Append("Function")
                            ret.Append("</td>" & vbNewLine)

                            ret.Append("</tr>" & vbNewLine & vbNewLine)
                            Dim sl As SortedList = Nothing
                            Dim s As String = ""

#Disable Warning BC42016 ' Conversion from 'Integer' to 'Object' implicit.
                            ' The changes are shown in the order of the SortedList returned by the
                            ' helper rather than in the list's stored order.
                            sl = Class_NoObfuscation.PollChanges_GetListSorted(zd.ZWData.PollChanges)
#Enable Warning BC42016 ' Conversion from 'Integer' to 'Object' implicit.
                            If sl IsNot Nothing Then
                                If sl.Count > 0 Then
                                    For i = 0 To sl.Count - 1
                                        Dim pc As Class_NoObfuscation.PollChange
                                        ' GetByIndex returns Object; with Option Strict Off, it is
                                        ' converted to PollChange at run time.
                                        pc = sl.GetByIndex(i)
                                        ' The hidden fields and the remove button in the same row
                                        ' share the suffix i, the position in the sorted list, so
                                        ' ChangeAt_2, ChangeTo_2 and PCRemove_2 all describe the
                                        ' third row.
                                        ret.Append(Web_UI_Util.AddHidden("ChangeAt_" & i.ToString, pc.ChangeAt.ToShortTimeString))
                                        ret.Append(Web_UI_Util.AddHidden("ChangeTo_" & i.ToString, pc.ChangeTo.ToString))

                                        ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                                        ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                                        ' ToShortTimeString follows the server's culture, so the
                                        ' displayed and hidden time formats depend on it.
                                        ret.Append(pc.ChangeAt.ToShortTimeString)
                                        ret.Append("</td>" & vbNewLine)
                                        ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                                        ' ChangeTo is also in seconds; for example, 3600 is shown
                                        ' as one hour.
                                        Dim s1 As New TimeSpan(0, 0, pc.ChangeTo)
                                        ret.Append(Util.FormatTimeSpan(s1, True, True, True))
                                        ret.Append("</td>" & vbNewLine)
                                        ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=2, TextLeft:=True))
                                        butt = New clsJQuery.jqButton("PCRemove_" & i.ToString, "", "DeviceUtility", True)
                                        butt.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                        ret.Append(butt.Build)
                                        ret.Append("</td>" & vbNewLine)
                                        ret.Append("</tr>" & vbNewLine & vbNewLine)

                                        DoAlternate = 1 Xor DoAlternate
                                    Next
                                End If
                            End If

                        End If
                        ' The flag is cleared as soon as it is read, so the new change row is
                        ' rendered on this build only and disappears on the next unless the flag
                        ' is set again.
                        If ShowAddNewPollRate Then
                            ShowAddNewPollRate = False
                            ret.Append(Web_UI_Util.HTML_StartRow & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                            ' Times are picked as hours and minutes in AM/PM form, matching the
                            ' short time format used for existing rows.
                            Dim tp As New clsJQuery.jqTimePicker("New_ChangeAt", "Choose Time", "DeviceUtility", False)
                            tp.ampm = True
                            tp.editable = True
                            tp.showSeconds = False
                            ret.Append(tp.Build)
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=3, TextLeft:=True))
                            ' The new interval defaults to 600 seconds, which is 10 minutes.
                            Dim s As New TimeSpan(0, 0, 600)
                            Dim tp2 As New clsJQuery.jqTimeSpanPicker("New_ChangeTo", "Choose Interval", "DeviceUtility", False)

                            tp2.defaultTimeSpan = s
                            tp2.showDays = False
                            tp2.showSeconds = True
                            ret.Append(tp2.Build)
                            ret.Append("</td>" & vbNewLine)
                            ret.Append(Web_UI_Util.HTML_StartCell("tablecell", ColSpan:=2, TextLeft:=True))
                            butt = New clsJQuery.jqButton("PCAdd", "", "DeviceUtility", True)
                            butt.imagePathNormal = "/images/HomeSeer/ui/Expand.png"
                            ret.Append(butt.Build)
                            ret.Append("</td>" & vbNewLine)
                            ret.Append("</tr>" & vbNewLine & vbNewLine)

                        End If

                    End If
                End If

#End Region

            End If
        End If

        ' This closing tag is reached from every branch, so the returned string is always a
        ' complete table once the device is not Nothing.
        ret.Append("</table>" & vbNewLine & vbNewLine)

        Return ret.ToString
    End Function
#End Region

End Class
End Namespace
