' Builds the HTML table rows for editing a Z-Wave scene controller's manual scene, working from
' the device's scene object and the network it belongs to. The rows hold a scene-number drop list,
' a ramp-rate drop list, one row per scene member with its level, delay and remove button, an
' add-device drop list, and a reload button with warnings. Every control is named with a fixed
' prefix, and member controls add the node ID, so the page's post handler can match them. Rows
' toggle the shared row-style flag Me.iTR as they are written. The scene is then stored back on
' the device and saved to the database before the markup is returned.
Imports System.Text
Imports Scheduler
Imports System.Collections.Generic
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Returns either the markup or a plain error message, and callers can tell them apart only by
    ''' the text. current_parm_val is read only to decide whether the dimmer 255 note is shown.
    ''' Because it is passed ByVal, changes made while looping over members are not seen by the
    ''' caller.
    ''' </summary>
    Private Function ModDevice_ZWave_SceneController_MANUAL(
                                                       ByRef zd As clsZWaveDevice,
                                                       ByRef zNet As clsZWNetwork_V3dot0,
                                                       ByVal current_parm_val As Integer,
                                                       ByVal PageName As String) As String
        Try
            ' Both null checks run before any markup is built, so a failure returns only the
            ' message and no partial HTML.
            If (zNet Is Nothing) Then Return "Error, cannot modify scene controller manual scene due to the Z-Wave Network passed being NOTHING."

            If (zd Is Nothing) Then Return "Error, cannot modify scene controller manual scene due to the Z-Wave Device passed being NOTHING."

            Dim stb As New StringBuilder

            Dim dl As clsJQuery.jqDropList = Nothing
            Dim btn As clsJQuery.jqButton = Nothing

            stb.Append(Web_UI_Util.HTML_StartRow())

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
            stb.Append(RM.GS("Scene_number"))
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
            Dim s_num As Integer
            Dim s As clsZWScene = zd.ZWData.Scene
            ' A device with no scene object gets an error string instead of a form.
            If (s Is Nothing) Then
                Return "Error, the scene could not be created - the device/node may be missing information needed to establish a scene object."
            End If
            ' The current number is the home scene if it is positive, otherwise the Aspire scene,
            ' otherwise 0. For example, HomeScene 0 and AspireScene 12 give 12. A failure while
            ' reading either property also gives 0.
            s_num = 0
            Try
                If (s.HomeScene > 0) Then
                    s_num = s.HomeScene
                ElseIf (s.AspireScene > 0) Then
                    s_num = s.AspireScene
                End If
            Catch ex As Exception
                s_num = 0
            End Try
            Dim freescn_arr() As Integer = zNet.gZWave.FreeSceneList
            dl = New clsJQuery.jqDropList("scene_number", PageName, False)
            Dim x, y As Integer
            ' With no free-scene list, the choices are 1 through 255 with 1 selected, and the
            ' current scene number is ignored.
            If (freescn_arr Is Nothing) Then
                dl.AddItem("1", "1", True)
                For x = 2 To 255
                    dl.AddItem(x.ToString, x.ToString, False)
                Next
                y = 0
            Else
                ' The current number comes first, marked "(Current)", and is skipped in the free
                ' list so it is not shown twice.
                If (s_num > 0) Then
                    dl.AddItem(s_num.ToString & " (Current)", s_num.ToString, True)
                    y = 0
                    For x = 0 To freescn_arr.Length - 1
                        If (Not (freescn_arr(x) = s_num)) Then
                            dl.AddItem(freescn_arr(x).ToString, freescn_arr(x).ToString, False)
                        End If
                    Next
                Else
                    ' With no current scene, the first free number is selected. An empty free
                    ' array makes index 0 throw, and the outer handler turns that into an error
                    ' string.
                    dl.AddItem(freescn_arr(0).ToString, freescn_arr(0).ToString, True)
                    For x = 1 To freescn_arr.Length - 1
                        dl.AddItem(freescn_arr(x).ToString, freescn_arr(x).ToString, False)
                    Next
                    y = 0
                End If
            End If
            stb.Append(dl.Build)
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.RIGHT))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            ' Flips the low bit of the shared row flag so that the next row gets the other style.
            Me.iTR = Me.iTR Xor 1

            stb.Append(Web_UI_Util.HTML_StartRow())

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
            stb.Append(RM.GS("ramp_rate"))
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
            dl = New clsJQuery.jqDropList("scene_ramp_rate", PageName, False)
            Dim rr_parm_val As Integer
            Try
                rr_parm_val = s.RampRate
            Catch ex As Exception
                ' -1 matches none of the values below, so a failed read leaves no ramp rate
                ' selected.
                rr_parm_val = -1
            End Try
            ' The encoding is 0 for instant, 1 to 127 for that many seconds, and 128 to 254 for
            ' (value - 127) minutes. For example, 130 shows "3 Minutes". 255 is the device
            ' default.
            dl.AddItem("Instant", "0", (rr_parm_val = 0))
            For x = 1 To 127
                dl.AddItem(x.ToString & " Seconds", x.ToString, (rr_parm_val = x))
            Next
            For x = 128 To 254
                dl.AddItem((x - 127).ToString & " Minutes", x.ToString, (rr_parm_val = x))
            Next
            dl.AddItem("Device Default", "255", (rr_parm_val = 255))

            stb.Append(dl.Build)
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            Me.iTR = Me.iTR Xor 1

            ' The threshold decides whether the member section appears. When gNoHSZWave is False,
            ' j is -1, so the section shows even with zero members and the add list is still
            ' offered. When it is True, at least one member is needed.
            Dim j As Integer = 0
            If Not zNet.gNoHSZWave Then
                j = -1
            End If

            If (s.Count > j) Then
                stb.Append(Web_UI_Util.HTML_StartRow())

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Device") & "&nbsp;Name : Node&nbsp;ID</b></i>")
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Command") & "</b></i>")
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Delay") & "</b></i>")
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
                stb.Append("<i><b>" & RM.GS("Remove_add") & "</b></i>")
                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)
                Me.iTR = Me.iTR Xor 1

                Dim data() As clsZWSceneData = Nothing
                Dim dv As clsZWSceneData = Nothing

                ' The same array is reused later to leave current members out of the add list.
                data = s.AllSceneData_Array()

                If (Not data Is Nothing) AndAlso (data.Count > 0) Then
                    For x = 0 To data.Count - 1
                        dv = data(x)
                        If (dv Is Nothing) Then Continue For
                        ' When gNoHSZWave is set, controller-interface members get no row at all.
                        If zNet.gZWave.IsControllerInterface(dv.NodeID) AndAlso zNet.gNoHSZWave Then Continue For

                        stb.Append(Web_UI_Util.HTML_StartRow())

                        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                        Dim d As clsZWaveDevice = Nothing
                        ' A controller-interface member is labelled "HomeSeer". Any other member
                        ' is labelled with its device name and node ID. If no device matches the
                        ' node, the loop moves on to the next member.
                        If zNet.gZWave.IsControllerInterface(dv.NodeID) Then
                            stb.Append("HomeSeer")
                        Else
                            d = zNet.gZWave.Find_First_Device_Using_ZWave_NodeID(dv.NodeID)
                            If Not d Is Nothing Then
                                stb.Append(Util.DeviceName(d) & ":" & dv.NodeID.ToString)
                                ' "(ns)" marks a member flagged as not scene-capable.
                                If dv.NonSceneCapable Then
                                    stb.Append(" (ns)")
                                End If
                            Else
                                Continue For
                            End If
                        End If
                        stb.Append("</td>")

                        If zNet.gZWave.IsControllerInterface(dv.NodeID) Then

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            ' The controller row has no editable level or delay, only the fixed
                            ' hidden values below and a remove button.
                            stb.Append("<i>" & RM.GS("Always_sendON") & "</i>&nbsp;&nbsp;")
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            ' The control and delay fields are both keyed by the member's node.
                            ' The controller
                            ' always sends 255, with a delay of 0.
                            stb.Append(Web_UI_Util.AddHidden("scene_control_" & dv.NodeID.ToString, "255"))
                            stb.Append(Web_UI_Util.AddHidden("scene_delay_" & dv.NodeID.ToString, "0"))
                            ' The remove button's name ends with the member's node ID, the same
                            ' suffix used by the control and delay fields.
                            btn = New clsJQuery.jqButton("remove_device_from_scene_" & dv.NodeID.ToString, RM.GS("Remove"), PageName, True)
                            stb.Append(btn.Build)
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)

                        ElseIf d.Can_Dim Then

                            ' Dimmer levels run 99 for On, 0 for Off, 1 to 98 as percentages, and
                            ' 255 as a special value. Off is selected for any level below 1, so a
                            ' negative level shows Off. A level of 50 selects "50%".
                            dl = New clsJQuery.jqDropList("scene_control_" & dv.NodeID.ToString, PageName, False)
                            dl.AddItem("On", "99", (dv.Level = 99))
                            dl.AddItem("Off", "0", (dv.Level < 1))
                            For x2 = 1 To 98
                                dl.AddItem(x2.ToString & "%", x2.ToString, (dv.Level = x2))
                            Next
                            dl.AddItem("255", "255", (dv.Level = 255))

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            stb.Append(dl.Build)
                            ' The 255 note appears only when the caller passed 100. After a
                            ' non-dimming member has been listed, later dimmer rows compare
                            ' against 0 or 1 instead, so they show no note.
                            If (current_parm_val = 100) Then
                                stb.Append("&nbsp;*&nbsp;255&nbsp;is&nbsp;a&nbsp;special value for dimmers not supported by all devices.")
                            End If
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            ' The delay box is four characters wide and starts with the member's
                            ' stored delay.
                            Dim tb As New clsJQuery.jqTextBox("scene_delay_" & dv.NodeID.ToString, "text", dv.Delay.ToString, PageName, 4, False)
                            stb.Append(tb.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            btn = New clsJQuery.jqButton("remove_device_from_scene_" & d.Node_ID.ToString, RM.GS("Remove"), PageName, True)
                            stb.Append(btn.Build)
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)

                        Else

                            ' This reassigns the local parameter, which changes the note test for
                            ' any dimmer rows that follow.
                            If (dv.Level = 255) Then
                                current_parm_val = 0
                            Else
                                current_parm_val = 1
                            End If

                            dl = New clsJQuery.jqDropList("scene_control_" & dv.NodeID.ToString, PageName, False)
                            ' A switch shows On only for a level of exactly 255. Any other stored
                            ' level, 99 for example, shows Off.
                            dl.AddItem("On", "255", (dv.Level = 255))
                            dl.AddItem("Off", "0", (dv.Level <> 255))

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            stb.Append(dl.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            Dim tb As New clsJQuery.jqTextBox("scene_delay_" & dv.NodeID.ToString, "text", dv.Delay.ToString, PageName, 4, False)
                            stb.Append(tb.Build)
                            stb.Append("</td>")

                            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                            btn = New clsJQuery.jqButton("remove_device_from_scene_" & d.Node_ID.ToString, RM.GS("Remove"), PageName, True)
                            stb.Append(btn.Build)
                            stb.Append("</td>")

                            stb.Append("</tr>" & vbCrLf)

                        End If

                    Next
                End If
                ' This toggles once after all member rows, not once per member.
                Me.iTR = Me.iTR Xor 1

                ' The extra delays row appears only when gNoHSZWave is set.
                If zNet.gNoHSZWave Then
                    'Add the delay stuff.
                    stb.Append(Web_UI_Util.HTML_StartRow())

                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.RIGHT))
                    stb.Append("&nbsp;")
                    stb.Append("</td>")


                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                    stb.Append(RM.GS("delays"))
                    stb.Append("</td>")

                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))
                    stb.Append("&nbsp;")
                    stb.Append("</td>")

                    stb.Append("</tr>" & vbCrLf)
                    Me.iTR = Me.iTR Xor 1

                End If

                'Add the line.
                stb.Append(Web_UI_Util.HTML_StartRow())

                ' The rule spans eight columns so that it crosses the whole table.
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                stb.Append("<hr>")
                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)

                'Add the add drop down.
                stb.Append(Web_UI_Util.HTML_StartRow())

                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                stb.Append(RM.GS("add_device2"))
                stb.Append("</td>")

                Dim ns As NodeStuff = Nothing
                Dim alp As New SortedList
                y = 1
                Dim pl As List(Of clsZWaveDevice) = Nothing
                ' Candidates for the add list come from the network's devices in name order.
                pl = zNet.MyDevicesSortedName(False)
                Dim zwd As clsZWaveDevice
                If Not pl Is Nothing Then
                    If (pl.Count > 0) Then
                        For Each zwd In pl
                            If zwd Is Nothing Then Continue For
                            ' These checks drop child devices, nodes that are not listening, and
                            ' nodes with no manufacturer data that report COMMAND_CLASS_MARK. They
                            ' also drop one specific manufacturer and product-type pair, and
                            ' generic or static controllers.
                            If zwd.CHILD Then Continue For
                            If (zNet.gZWave.ZWMain.IsListening(zwd.Node_ID) = False) Then Continue For
                            If (zwd.ZWRoot.Manufacturer_ID < 1) And (zwd.ZWRoot.Manufacturer_Prod_ID = 0) And (zwd.ZWRoot.Manufacturer_Prod_Type = 0) And _
                                (zwd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK)) Then
                                Continue For
                            End If
                            If (zwd.ZWRoot.Manufacturer_ID = 26) And (zwd.ZWRoot.Manufacturer_Prod_Type = 21314) Then
                                Continue For
                            End If
                            If (zwd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_GENERIC_CONTROLLER) OrElse (zwd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_STATIC_CONTROLLER) Then
                                Continue For
                            End If
                            ' A candidate qualifies if it has the Basic or Scene Activation class,
                            ' or if the network always allows non-scene devices.
                            ' IsCooperSceneController is given the controller being edited, zd, so
                            ' a True result lets every remaining candidate qualify.
                            If (zwd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC) Or
                                zwd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION) Or
                                clsZWave.IsCooperSceneController(zd) Or
                                zNet.AlwaysAllowNonSceneDevices()) Then
                                Dim skip_it As Boolean = False

                                ' This scans the whole member array for each candidate to leave
                                ' out nodes already in the scene. It reuses the dv variable from
                                ' the member loop.
                                If (Not data Is Nothing) AndAlso (data.Count > 0) Then
                                    For Each dv In data
                                        If (dv Is Nothing) Then Continue For
                                        If (dv.NodeID = zwd.Node_ID) Then
                                            skip_it = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                If (Not skip_it) Then
                                    ns = New NodeStuff
                                    ns.NName = Util.DeviceName(zwd)
                                    ns.NNum = zwd.Node_ID.ToString
                                    ' SortedList throws on a duplicate key, so a second device
                                    ' with the same name is stored under the name plus its
                                    ' reference. For example, two devices named "Lamp" give "Lamp"
                                    ' and "Lamp_57" when the second has dvRef 57.
                                    Try
                                        alp.Add(ns.NName, ns)
                                    Catch ex As Exception
                                        alp.Add(ns.NName & "_" & zwd.dvRef.ToString, ns)
                                    End Try
                                End If
                            End If
                        Next
                    End If
                End If

                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT))
                dl = New clsJQuery.jqDropList("scene_add_device", PageName, False)
                Dim stuff As clsZWDataManager.clsZWStuff = Nothing
                Try
                    ' If fetching the interface data fails, stuff is Nothing and only the single
                    ' HomeSeer entry is offered.
                    stuff = zNet.GetStuff()
                Catch ex As Exception
                    stuff = Nothing
                End Try
                Dim icnt As Integer = 0
                If Not zNet.gNoHSZWave Then
                    ' With more than one interface, HomeSeer is selected first with the main
                    ' controller's node. It is followed by each fully initialised interface, other
                    ' than the main one, labelled with its friendly name and controller node.
                    If (Not stuff Is Nothing) AndAlso (stuff.IFace_Count > 1) Then
                        dl.AddItem("HomeSeer", zNet.gZWave.ZWMain.CTRL_Node.ToString, True)
                        icnt = 1
                        For x = 0 To stuff.IFace_Count_MinusOne
                            Dim zw1 As ZWaveAPI = stuff.IFace_Get_ByIndex(x)
                            If zw1 Is Nothing Then Continue For
                            If (zw1.InitFull = False) Then Continue For
                            If (zw1.CTRL_Node = zNet.gZWave.ZWMain.CTRL_Node) Then Continue For

                            icnt = icnt + 1
                            dl.AddItem(zw1.gFriendlyName & " (" & zw1.CTRL_Node.ToString & ")", zw1.CTRL_Node.ToString, False)
                        Next
                    Else
                        dl.AddItem("HomeSeer", zNet.gZWave.ZWMain.CTRL_Node.ToString, True)
                        icnt = 1
                    End If
                Else
                    ' With gNoHSZWave set, no controller entry is offered, only devices.
                    icnt = 0
                End If
                ' Reading by index returns the entries in SortedList key order, so the devices
                ' follow the controller entries sorted by name.
                For x = 0 To alp.Count - 1
                    ns = alp.GetByIndex(x)
                    If (Not ns Is Nothing) Then
                        dl.AddItem(ns.NName, ns.NNum, False)
                    End If
                Next

                stb.Append(dl.Build)
                stb.Append("</td>")

                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT))
                btn = New clsJQuery.jqButton("add_device_to_scene", "Add", PageName, True)
                stb.Append(btn.Build)
                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)
                Me.iTR = Me.iTR Xor 1
            End If

            stb.Append(Web_UI_Util.HTML_StartRow())

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))
            stb.Append("&nbsp;")
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.RIGHT))

            ' The reload button and the warnings are outside the member block, so they are shown
            ' even when the member section is not.
            btn = New clsJQuery.jqButton("reload_sceneinfo", RM.GS("load_scene"), PageName, True)
            stb.Append(btn.Build)
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT))

            stb.Append(RM.GS("scene_warning1"))
            stb.Append("&nbsp;&nbsp;" & RM.GS("scene_warning2"))

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            Me.iTR = Me.iTR Xor 1

            ' The scene object is written back and the device is saved each time the form is
            ' built. A failure here is ignored, so the markup is still returned.
            Try
                zd.ZWData.Scene = s
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            Catch ex As Exception
            End Try

            Return stb.ToString

        Catch ex As Exception
            ' Any exception is logged and returned as text, so the caller never sees it thrown.
            Util.LogError("Exception in ModDevice for MANUAL scene: " & ex.Message, Nothing, "")
            Return "Exception generating UI for MANUAL scene: " & ex.Message
        End Try
    End Function

End Class
End Namespace
