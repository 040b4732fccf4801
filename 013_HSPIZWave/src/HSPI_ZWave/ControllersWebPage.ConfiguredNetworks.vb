' Builds the HTML for the collapsible "Z-Wave Networks and Options" panel on the controllers page.
' GetConfiguredNetworks works in three passes. First it sorts the stored networks and devices into
' SortedLists keyed by home ID, deleting any device whose raw home ID fails validation and logging
' the orphans it finds when debug logging is on. Next it writes one row per interface of each
' network, or a notice row for a network whose control class is not started. Last it adds rows for
' orphaned networks through helper methods. A pending removal message is shown once and then
' cleared. GetConfiguredNetworks_MissingInterface renders one row, with a two-step remove button,
' for a network that has no active interfaces.
Option Strict Off
Option Explicit On

Imports System.Text
Imports HomeSeerAPI


Imports Scheduler
Imports Scheduler.PageBuilderAndMenu


Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' stb_Page collects the table that becomes the sliding tab's content, and stb_FinalBuild holds
    ''' the outer div and the built tab. The returned string is the content of stb_FinalBuild.
    ''' </summary>
    Private Function GetConfiguredNetworks() As String
        Dim stb_Page As New StringBuilder
        Dim stb_FinalBuild As New StringBuilder

        stb_FinalBuild.Append(clsPageBuilder.DivStart("networks_div", "style=margin-bottom:4px"))

        Dim njs As New clsJQuery.jqSlidingTab("NetSlider", Me.PageName, False)
        ' The panel opens only when NetworkSlider is SliderState.Open, so its open or closed state
        ' carries over between page builds.
        njs.initiallyOpen = CBool(Util.IIf((Me.NetworkSlider = SliderState.Open), True, False))
        njs.tab.tabName.Selected = Web_UI_Util.AddNBSP(2) + "Z-Wave Networks and Options"
        njs.tab.tabName.Unselected = "+ Z-Wave Networks and Options"

        ' The header has six one-column cells plus a four-column options cell, ten columns in all,
        ' which is why the message rows below use a ten-column cell.
        stb_Page.Append(Web_UI_Util.HTML_StartTable(1) & vbCrLf)

        stb_Page.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn") & vbCrLf)
        stb_Page.Append("Network Friendly Name")
        stb_Page.Append("</td>" & vbCrLf)
        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn") & vbCrLf)
        stb_Page.Append("HomeID")
        stb_Page.Append("</td>" & vbCrLf)
        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn") & vbCrLf)
        stb_Page.Append("Number of Nodes")
        stb_Page.Append("</td>" & vbCrLf)
        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn") & vbCrLf)
        stb_Page.Append("Interface Name")
        stb_Page.Append("</td>" & vbCrLf)
        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn") & vbCrLf)
        stb_Page.Append("Interface Model")
        stb_Page.Append("</td>" & vbCrLf)
        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn") & vbCrLf)
        stb_Page.Append("Node ID")
        stb_Page.Append("</td>" & vbCrLf)

        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 4) & vbCrLf)
        stb_Page.Append("Network&nbsp;Option(s)")
        stb_Page.Append("</td>" & vbCrLf)

        stb_Page.Append("</tr>" & vbCrLf & vbCrLf)

        ' Setting Nothing to an empty string lets Trim run without a null reference. A non-blank
        ' message is written in red in a full-width row.
        If Me.NetRemoveMessage Is Nothing Then Me.NetRemoveMessage = ""
        If String.IsNullOrEmpty(Me.NetRemoveMessage.Trim()) = False Then
            stb_Page.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb_Page.Append(Web_UI_Util.HTML_StartCell("", 10, Web_UI_Util.HTML_Align.JUSTIFY) & vbCrLf)
            stb_Page.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
            stb_Page.Append(Me.NetRemoveMessage & vbCrLf)
            ' The message is cleared as soon as it is written, so it appears on one render only.
            Me.NetRemoveMessage = ""
            stb_Page.Append("</font>" & vbCrLf)
            stb_Page.Append("</td>" & vbCrLf)
            stb_Page.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        Dim z_Net As clsZWNetwork_V3dot0 = Nothing
        Dim z_Nets As clsZWNetwork_V3dot0() = Nothing
        Dim z_Stuff As clsZWDataManager.clsZWStuff = Nothing
        Dim tmp_ZW As ZWaveAPI = Nothing
        Dim tBool As Boolean = False
        ' Each list is keyed by home ID or by home ID plus device ref. Each Add is guarded by
        ' ContainsKey to avoid duplicate-key exceptions, and the empty Catch blocks swallow any
        ' other failure so the page still renders.
        Dim tList_ActiveInterfaces As New Collections.SortedList
        Dim tList_Devices As New Collections.SortedList
        Dim tList_OrphanNetworks As New Collections.SortedList
        Dim tList_OrphanDevices As New Collections.SortedList
        Dim tList_OrphanNetwork_ButDevicesExist As New Collections.SortedList

        '-------- For Sort of foreign networks first
        Try
            ' If fetching the networks fails, z_Nets stays Nothing and the whole first pass is
            ' skipped.
            z_Nets = Globals.DM.Network_Get_All()
        Catch ex As Exception
            z_Nets = Nothing
        End Try
        If Not z_Nets Is Nothing AndAlso z_Nets.Count > 0 Then
            For Each z_Net In z_Nets
                If z_Net Is Nothing Then Continue For

                ' A network with zero nodes is marked as orphaned here. It is also added to the
                ' active list below.
                If z_Net.NodeCount = 0 Then
                    If Not tList_OrphanNetworks.ContainsKey(z_Net.HomeID) Then
                        Try
                            tList_OrphanNetworks.Add(z_Net.HomeID, z_Net.HomeID)
                        Catch ex As Exception

                        End Try
                    End If
                End If

                ' Every non-null network, including one with zero nodes, counts as active, so
                ' devices on it are not treated as orphans in the device pass.
                If Not tList_ActiveInterfaces.ContainsKey(z_Net.HomeID) Then
                    Try
                        tList_ActiveInterfaces.Add(z_Net.HomeID, z_Net.HomeID)
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If

        '-------- For Sort of orphaned devices
        Dim all_devices_active As clsZWaveDevice()
        Dim current_torphan As clsZWaveDevice
        Dim tStr_Device As String = ""
        Dim tStr_TorphanKey As String = ""

        all_devices_active = Nothing
        Try
            ' Second pass over the stored devices. A failed fetch skips this pass, and with it the
            ' pruning of orphan networks below.
            all_devices_active = Globals.DM.Device_Get_All()
        Catch ex As Exception
            all_devices_active = Nothing
        End Try
        If Not all_devices_active Is Nothing AndAlso all_devices_active.Count > 0 Then
            For Each current_torphan In all_devices_active
                If current_torphan Is Nothing Then Continue For
                ' A device whose raw home ID is invalid is removed from the data manager and from
                ' the database. The loop still runs the orphan checks below on that same device
                ' object.
                If Not ZWave_Utils.ValidHomeID(current_torphan.HomeIDRaw) Then
                    Try
                        Globals.DM.Device_Delete(current_torphan)
                        Database_Utils.DoDBConfigItem(Util.DBDoWhat.DeleteZWDevice, current_torphan, current_torphan.dvRef)
                    Catch ex As Exception

                    End Try
                End If

                ' A device is orphaned when its home ID matches no known network. It is then split
                ' on whether HomeSeer still has a device with its ref.
                If tList_ActiveInterfaces.ContainsKey(current_torphan.HomeID) = False Then
                    'Is orphan
                    If Globals.hs.DeviceExistsRef(current_torphan.dvRef) Then
                        ' The network of a device that HomeSeer still holds is recorded in this
                        ' list, and the device goes into tList_Devices.
                        If tList_OrphanNetwork_ButDevicesExist.ContainsKey(current_torphan.HomeID) = False Then
                            Try
                                tList_OrphanNetwork_ButDevicesExist.Add(current_torphan.HomeID, current_torphan.HomeID)
                            Catch ex As Exception

                            End Try
                        End If
                        Try
                            ' The key is the home ID, an underscore and the device ref, so a ref
                            ' of 123 gives a key ending in "_123". A second entry with the same
                            ' key throws and is dropped, so the first one is kept.
                            tList_Devices.Add(current_torphan.HomeID & "_" & current_torphan.dvRef.ToString, current_torphan)
                        Catch ex As Exception

                        End Try
                    Else
                        ' A device missing from HomeSeer marks its network as orphaned and goes
                        ' into tList_OrphanDevices.
                        If tList_OrphanNetworks.ContainsKey(current_torphan.HomeID) = False Then
                            Try
                                tList_OrphanNetworks.Add(current_torphan.HomeID, current_torphan.HomeID)
                            Catch ex As Exception

                            End Try
                        End If
                        Try
                            tList_OrphanDevices.Add(current_torphan.HomeID & "_" & current_torphan.dvRef.ToString, current_torphan)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next

            ' A network that still has at least one device in HomeSeer is taken out of
            ' tList_OrphanNetworks. After this step such a network sits only in
            ' tList_OrphanNetwork_ButDevicesExist, so the two lists hold different networks.
            If Not tList_OrphanNetworks Is Nothing AndAlso tList_OrphanNetworks.Count > 0 Then
                tStr_Device = ""
                Dim tList_DeleteThese As New List(Of String)

                Dim i As Integer = 0
                For i = 0 To tList_OrphanNetworks.Count - 1
                    ' Keys and values in these lists are the same home ID string, so the value can
                    ' be used directly as a lookup key in the other list.
                    tStr_Device = tList_OrphanNetworks.GetByIndex(i).ToString
                    If tStr_Device Is Nothing Then Continue For
                    If String.IsNullOrEmpty(tStr_Device.Trim()) Then Continue For
                    If Not tList_OrphanNetwork_ButDevicesExist Is Nothing AndAlso tList_OrphanNetwork_ButDevicesExist.ContainsKey(tStr_Device) Then tList_DeleteThese.Add(tStr_Device)
                Next

                ' Removal happens after the scan because removing entries while indexing through
                ' the SortedList would shift the indexes and skip entries.
                If Not tList_DeleteThese Is Nothing AndAlso tList_DeleteThese.Count > 0 Then
                    For Each tStr_Device In tList_DeleteThese
                        Try
                            tList_OrphanNetworks.Remove(tStr_Device)
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If
        End If

        ' This only logs, and only when debug logging is on. The two counts can be added because
        ' the lists no longer share home IDs.
        If tList_OrphanNetworks.Count + tList_OrphanNetwork_ButDevicesExist.Count > 0 Then
            If Globals.gDebugLog = True Then
                Util.LogDebug("Found " & CStr(tList_OrphanNetworks.Count + tList_OrphanNetwork_ButDevicesExist.Count) & " orphaned networks.")
                tStr_Device = ""
                If tList_OrphanNetworks.Count > 0 Then
                    For i As Integer = 0 To tList_OrphanNetworks.Count - 1
                        tStr_Device = tList_OrphanNetworks.GetByIndex(i).ToString
                        Util.LogDebug("Orphan Network=" & tStr_Device)
                    Next
                End If
                If tList_OrphanNetwork_ButDevicesExist.Count > 0 Then
                    For i As Integer = 0 To tList_OrphanNetwork_ButDevicesExist.Count - 1
                        tStr_Device = tList_OrphanNetwork_ButDevicesExist.GetByIndex(i).ToString
                        Util.LogDebug("Orphan Network=" & tStr_Device & " (Devices exist in HomeSeer)")
                    Next
                End If
            End If
        End If

        ' Logs the orphaned devices, both those gone from HomeSeer and those still in it, again
        ' only under debug logging.
        If tList_OrphanDevices.Count + tList_Devices.Count > 0 Then
            If Globals.gDebugLog = True Then
                Util.LogDebug("Found " & CStr(tList_OrphanDevices.Count + tList_Devices.Count) & " orphaned devices.")
                current_torphan = Nothing
                If tList_OrphanDevices.Count > 0 Then
                    For i As Integer = 0 To tList_OrphanDevices.Count - 1
                        ' GetByIndex returns Object. With Option Strict Off it is converted to
                        ' clsZWaveDevice implicitly.
                        current_torphan = tList_OrphanDevices.GetByIndex(i)
                        If current_torphan Is Nothing Then Continue For
                        Util.LogDebug("Orphan: HID=" & current_torphan.HomeID & ", NID=" & current_torphan.Node_ID.ToString & ", Ref=" & current_torphan.dvRef.ToString)
                    Next
                End If
                If tList_Devices.Count > 0 Then
                    For i As Integer = 0 To tList_Devices.Count - 1
                        current_torphan = tList_Devices.GetByIndex(i)
                        If current_torphan Is Nothing Then Continue For
                        Util.LogDebug("Orphan (Exists in HomeSeer): " & Util.DeviceName(current_torphan) & ", HID=" & current_torphan.HomeID & ", NID=" & current_torphan.Node_ID.ToString & ", Ref=" & current_torphan.dvRef.ToString)
                    Next
                End If
            End If
        End If

        ' With no networks, a single ten-column row says so. Otherwise the networks are fetched
        ' again for rendering.
        If Globals.DM.Network_Count() < 1 Then
            stb_Page.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb_Page.Append(Web_UI_Util.HTML_StartCell("", 10, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
            stb_Page.Append("There are no networks operational at this time.")
            stb_Page.Append("</td>" & vbCrLf)
            stb_Page.Append("</tr>" & vbCrLf & vbCrLf)
        Else
            z_Nets = Globals.DM.Network_Get_All()
            If Not z_Nets Is Nothing AndAlso z_Nets.Count > 0 Then
                For Each z_Net In z_Nets
                    If z_Net Is Nothing Then Continue For

                    ' tBool records whether this network's home ID has been written yet, so only
                    ' its first interface row shows the ID and later rows get a blank cell.
                    tBool = False
                    z_Stuff = z_Net.GetStuff
                    ' Interface rows appear only when the network has a control class, data, and
                    ' at least one interface. For example, a network with two interfaces gets two
                    ' rows; only the first carries the name box, home ID and options.
                    If Not z_Net.gZWave Is Nothing AndAlso Not z_Stuff Is Nothing AndAlso z_Stuff.IFace_Count > 0 Then
                        For i As Integer = 0 To z_Stuff.IFace_Count_MinusOne
                            tmp_ZW = z_Stuff.IFace_Get_ByIndex(i)

                            stb_Page.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                            stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                            If tmp_ZW Is Nothing Then
                                stb_Page.Append(Web_UI_Util.AddNBSP())
                            Else
                                ' When the count is 1, i can only be 0, so this test is true only
                                ' on the first interface row.
                                If i = 0 Or z_Stuff.IFace_Count = 1 Then
                                    ' The textbox id is "Friendly_" followed by the controller's
                                    ' home ID, and the box is prefilled with the stored friendly
                                    ' name for that home ID.
                                    Dim tNetNameCtrl As New Scheduler.clsJQuery.jqTextBox("Friendly_" & tmp_ZW.CTRL_HomeID, "text", Globals.DM.GetFriendly(tmp_ZW.CTRL_HomeID), Me.PageName, 20, True)
                                    stb_Page.Append(tNetNameCtrl.Build())
                                End If
                            End If

                            stb_Page.Append("</td>" & vbCrLf)
                            stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                            If tBool = False Then
                                stb_Page.Append(z_Net.HomeID)
                            Else
                                stb_Page.Append(Web_UI_Util.AddNBSP())
                            End If
                            If tBool = False Then tBool = True
                            stb_Page.Append("</td>" & vbCrLf)
                            stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                            ' A null interface slot still produces a full row, with placeholders:
                            ' 0 nodes, "(Interface is not initialized)", a blank model and node ID
                            ' 0.
                            If tmp_ZW Is Nothing Then
                                stb_Page.Append("0")
                            Else
                                stb_Page.Append(tmp_ZW.CTRL_NodeCountLocal.ToString())
                            End If
                            stb_Page.Append("</td>" & vbCrLf)
                            stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                            If tmp_ZW Is Nothing Then
                                stb_Page.Append("(Interface is not initialized)")
                            Else
                                stb_Page.Append(tmp_ZW.gFriendlyName)
                            End If
                            stb_Page.Append("</td>" & vbCrLf)
                            stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                            If tmp_ZW Is Nothing Then
                                stb_Page.Append(Web_UI_Util.AddNBSP())
                            Else
                                stb_Page.Append(tmp_ZW.gInterface.ZModelName)
                            End If
                            stb_Page.Append("</td>" & vbCrLf)
                            stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                            If tmp_ZW Is Nothing Then
                                stb_Page.Append("0")
                            Else
                                stb_Page.Append(tmp_ZW.CTRL_Node.ToString)
                            End If
                            stb_Page.Append("</td>" & vbCrLf)

                            If Not z_Net Is Nothing Then
                                stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                                ' The options div, with id "NetOptions_" plus the home ID, is
                                ' written once per network. Later interface rows get an empty
                                ' four-column cell so each row keeps ten columns.
                                If i = 0 Or z_Stuff.IFace_Count = 1 Then
                                    stb_Page.Append(clsPageBuilder.DivStart("NetOptions_" & z_Net.HomeID, ""))
                                    stb_Page.Append(Me.GetOptionsDiv(z_Net))
                                    stb_Page.Append(clsPageBuilder.DivEnd())
                                End If
                                stb_Page.Append("</td>" & vbCrLf)
                            End If

                            stb_Page.Append("</tr>" & vbCrLf & vbCrLf)
                        Next
                    End If

                    ' The interface loop needs gZWave, so each network gets rows from one branch
                    ' or the other. This branch's cells span 1, 1 and 8 columns, ten in all.
                    If z_Net.gZWave Is Nothing Then
                        'This is an orphaned network 
                        stb_Page.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
                        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
                        stb_Page.Append(z_Net.HomeID)
                        stb_Page.Append("</td>" & vbCrLf)
                        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
                        stb_Page.Append(z_Net.NodeCount.ToString)
                        stb_Page.Append("</td>" & vbCrLf)
                        stb_Page.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
                        stb_Page.Append("The Z-Wave Control Class has not been started for this network.")
                        stb_Page.Append("</td>" & vbCrLf)
                        stb_Page.Append("</tr>" & vbCrLf & vbCrLf)
                    End If
                Next
            End If
        End If

        ' Every orphaned device's home ID was added to tList_OrphanNetworks, so the inner test on
        ' that list covers both conditions. Networks only in tList_OrphanNetwork_ButDevicesExist
        ' get no row here; they appear only in the debug log.
        If tList_OrphanNetworks.Count > 0 Or tList_OrphanDevices.Count > 0 Then
            'We have orphaned networks
            Dim thisDev As clsZWaveDevice = Nothing
            If tList_OrphanNetworks.Count > 0 Then
                Try
                    Dim bob As Boolean = False
                    Dim thisOrphanName As String = ""
                    Dim orphanDevCount As Integer

                    For i As Integer = 0 To tList_OrphanNetworks.Count - 1
                        thisOrphanName = tList_OrphanNetworks.GetByIndex(i).ToString
                        If String.IsNullOrEmpty(thisOrphanName.Trim) = True Then Continue For
                        bob = False
                        orphanDevCount = 0
                        ' Counts the orphaned devices on this network. For example, three devices
                        ' with this home ID that are gone from HomeSeer give a count of 3 and the
                        ' devices variant of the row.
                        For j As Integer = 0 To tList_OrphanDevices.Count - 1
                            thisDev = tList_OrphanDevices.GetByIndex(j)
                            If thisDev Is Nothing Then Continue For
                            If thisDev.HomeID = thisOrphanName Then
                                bob = True
                                orphanDevCount += 1
                            End If
                        Next

                        ' With no matching devices, the network gets the truly-orphaned row.
                        ' Otherwise it gets the devices row along with the count.
                        If bob = False Then
                            stb_Page.Append(Me.GetConfiguredNetworks_TrulyOrphanedNetwork(thisOrphanName))
                        Else
                            stb_Page.Append(Me.GetConfiguredNetworks_OrphanedNetworkDevices(thisOrphanName, orphanDevCount))
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        End If

        ' Closes the table, sets it as the sliding tab's content, and appends the built tab to the
        ' final output.
        stb_Page.Append("</table>" & vbCrLf & vbCrLf)
        stb_Page.Append(clsPageBuilder.DivEnd & vbCrLf)
        stb_Page.Append("<br>")
        njs.tab.tabContent = stb_Page.ToString & vbCrLf
        stb_FinalBuild.Append(njs.Build & vbCrLf)
        Return stb_FinalBuild.ToString
    End Function

    ''' <summary>
    ''' Returns an empty string for a Nothing network. The normal row spans 1+1+1+3+1 columns, seven
    ''' in all, which matches the seven-column error row in the Catch block.
    ''' </summary>
    Private Function GetConfiguredNetworks_MissingInterface(ByRef Net As clsZWNetwork_V3dot0) As String
        If Net Is Nothing Then Return ""
        Dim stb As New StringBuilder

        Try
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            stb.Append(Globals.DM.GetFriendly(Net.HomeID))
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            stb.Append(Net.HomeID)
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            stb.Append(Net.NodeCount.ToString)
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartFont("#FF0000"))
            stb.Append("This network has no active interfaces enabled for it.<br>" & vbCrLf)
            stb.Append(" If this network will not be used again, please use<br>" & vbCrLf)
            stb.Append(" the functions at the end to remove this network and<br>" & vbCrLf)
            stb.Append(" all associated Z-Wave node and object data.")

            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            ' The remove button id is "DeleteNet_" plus the home ID. When that home ID is already
            ' in NetRemoveConfirmed, the row shows a red confirm prompt and a "CancelNet_" button,
            ' giving a two-step removal.
            Dim delButt As New Scheduler.clsJQuery.jqButton("DeleteNet_" & Net.HomeID, "Remove Network", Me.PageName, True)
            If Not Me.NetRemoveConfirmed Is Nothing AndAlso Me.NetRemoveConfirmed.Contains(Net.HomeID) = True Then
                stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                stb.Append("Click Again to Confirm<br>" & vbCrLf & vbCrLf)
                stb.Append("</b></font>" & vbCrLf)
            End If
            stb.Append(delButt.Build())
            stb.Append(" ")
            If Not Me.NetRemoveConfirmed Is Nothing AndAlso Me.NetRemoveConfirmed.Contains(Net.HomeID) = True Then
                Dim nocancelButt As New Scheduler.clsJQuery.jqButton("CancelNet_" & Net.HomeID, "Cancel Remove", Me.PageName, True)
                stb.Append(nocancelButt.Build())
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            Return stb.ToString
        Catch ex As Exception
            Util.LogError("Exception rendering information on a Z-Wave network that has no active interfaces: " & ex.Message)
            stb = New StringBuilder
            stb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 7, Web_UI_Util.HTML_Align.CENTER) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & vbCrLf)
            stb.Append("Exception rendering information on a Z-Wave network that has no active interfaces: " & ex.Message)
            stb.Append("</font>" & vbCrLf)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            Return stb.ToString
        End Try
    End Function

End Class
End Namespace
