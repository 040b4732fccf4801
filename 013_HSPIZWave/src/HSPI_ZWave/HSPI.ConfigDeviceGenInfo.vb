' Builds the HTML "general information" panel for one Z-Wave device on the device configuration
' pages. ConfigDevice_GenInfo reads the node's root data, the device's own command-class data, its
' HomeSeer device record and, when a network ID is given, the matching network object. It turns
' what it finds into description/value pairs in a fixed order. Those pairs are laid out two per
' table row inside a sliding tab, and the tab is wrapped in a one-cell outer table and returned as
' a string. The method can also write empty strings back into the caller's NetID and into the
' node's retrieved name and location when those are Nothing.
Imports HSPI_ZWave.Web_UI_Util

#Region "Imports"
Imports System.Drawing.Color
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports HomeSeerAPI
Imports HSPI_ZWave.Class_NoObfuscation
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.clsJQuery
Imports Scheduler.Classes
Imports Zensys.ZWave
Imports ZWave_Company
Imports System.Data.SQLite
Imports System.Web.UI.WebControls

#End Region

Namespace HSPI_ZWave
Partial Public Class HSPI
  Inherits HSCF.Communication.ScsServices.Service.ScsService
  Implements IPlugInAPI

#Region "Web Method Sub-Routines and Functions"

#Region "Configure Devices"

    ''' <summary>
    ''' Returns the finished HTML, or a red error message if there is no device. Rows are gathered
    ''' into infol first and rendered only at the end, so the order of the blocks below is the order
    ''' shown on the page. Both parameters are ByRef, so any change made to them here is visible to
    ''' the caller.
    ''' </summary>
    Private Function ConfigDevice_GenInfo(ByRef zd As clsZWaveDevice, ByRef NetID As String) As String

        ' A missing device returns only the error text, with no table or tab around it.
        If zd Is Nothing Then Return HTML_StartFont("#FF0000") & "ERROR - device passed to GenInfo is NOTHING</font>"

        Dim stm As New StringBuilder
        Dim infol As New List(Of InfoList)

        Dim tmp As InfoList

        Dim s As Byte
        Dim stb As New StringBuilder
        Dim z_net_ As clsZWNetwork_V3dot0 = Nothing

        ' Because NetID is ByRef, a Nothing argument becomes an empty string in the caller's
        ' variable as well.
        If NetID Is Nothing Then NetID = ""
        ' The network is looked up only for a non-blank ID, after trimming and upper-casing it.
        ' z_net_ stays Nothing otherwise and is used only to decide whether the neighbor list can
        ' be shown.
        If Not String.IsNullOrEmpty(NetID.Trim) Then z_net_ = DM.Network_Get_30(NetID.Trim.ToUpper)

        stb.Append(HTML_StartTable)

        stb.Append(HTML_StartRow & vbCrLf)
        stb.Append(HTML_StartCell("GroupSelectCell", 1))
        ' Both the selected and unselected captions carry the node number, so the tab header stays
        ' the same whichever state it is in.
        Dim tab As New jqSlidingTab("zwave_info", "deviceutility", False)
        tab.tab.tabName.Unselected = "Information About Node " & zd.Node_ID.ToString
        tab.tab.tabName.Selected = "Information About Node " & zd.Node_ID.ToString
        stm.Append(HTML_StartTable(0))

        ' Without command-class data, the table gets a single error row and every other block is
        ' skipped, but the page markup is still built and returned.
        If zd.ZWData Is Nothing Then
            tmp = New InfoList
            tmp.Description = "Device Info"
            tmp.Info = "Error, the Z-Wave data object for this node is invalid."
            infol.Add(tmp)
        Else
            tmp = New InfoList
            tmp.Description = "Network and Node ID"
            tmp.Info = zd.HomeID & ", " & zd.Node_ID.ToString
            infol.Add(tmp)

            tmp = New InfoList
            tmp.Description = "Manufacturer"
            ' The long manufacturer name is looked up from all three IDs, and the raw manufacturer
            ' ID is added in hex. For example, ID 134 is shown as "(ID=0x86)".
            tmp.Info = ZWave_Company.ZW_Company.NameLong(zd.ZWRoot.Manufacturer_ID, zd.ZWRoot.Manufacturer_Prod_Type, zd.ZWRoot.Manufacturer_Prod_ID) & _
             " (ID=0x" & Hex(zd.ZWRoot.Manufacturer_ID) & ")"
            infol.Add(tmp)

            ' A product type or product ID of zero is treated as not reported, and its row is left
            ' out.
            If zd.ZWRoot.Manufacturer_Prod_Type > 0 Then
                tmp = New InfoList
                tmp.Description = "Product Type"
                tmp.Info = "0x" & Hex(zd.ZWRoot.Manufacturer_Prod_Type)
                infol.Add(tmp)
            End If

            If zd.ZWRoot.Manufacturer_Prod_ID > 0 Then
                tmp = New InfoList
                tmp.Description = "Product ID"
                tmp.Info = "0x" & Hex(zd.ZWRoot.Manufacturer_Prod_ID)
                infol.Add(tmp)
            End If

            ' Name and location rows appear only for nodes that support the Name command class.
            If zd.ZWRoot.CheckClass(CommandClasses.Types.CC_Name) Then
                'Gather the name and location
                tmp = New InfoList
                tmp.Description = "Node Name from Node"
                ' A Nothing value is replaced with "" on the node object itself, so the Trim check
                ' below cannot fail. This also changes the stored value.
                If zd.ZWRoot.Node_Name_Retrieved Is Nothing Then zd.ZWRoot.Node_Name_Retrieved = ""
                If String.IsNullOrEmpty(zd.ZWRoot.Node_Name_Retrieved.Trim) Then
                    tmp.Info = "(No Data - Use 'Settings' to Update)"
                Else
                    ' The text comes from the node and is placed inside HTML, so it is
                    ' HTML-encoded first.
                    tmp.Info = System.Net.WebUtility.HtmlEncode(zd.ZWRoot.Node_Name_Retrieved)
                End If
                infol.Add(tmp)

                tmp = New InfoList
                tmp.Description = "Node Location from Node"
                If zd.ZWRoot.Node_Location_Retrieved Is Nothing Then zd.ZWRoot.Node_Location_Retrieved = ""
                If String.IsNullOrEmpty(zd.ZWRoot.Node_Location_Retrieved.Trim) Then
                    tmp.Info = "(No Data - Use 'Settings' to Update)"
                Else
                    tmp.Info = System.Net.WebUtility.HtmlEncode(zd.ZWRoot.Node_Location_Retrieved)
                End If
                infol.Add(tmp)
            End If

            ' Z-Wave Plus nodes show their Plus node and role types once that info has been
            ' retrieved, or a notice if it has not. Other nodes show their generic node type
            ' instead.
            If zd.ZWRoot.CheckClass(CommandClasses.Types.CC_ZWavePlusInfo) Then
                If zd.ZWRoot.ZWPlusInfo.Populated_Valid Then
                    tmp = New InfoList
                    tmp.Description = "Z-Wave Plus Node Type"
                    tmp.Info = ZWave_Utils.ZWPlus_Node_Friendly(zd.ZWRoot.ZWPlusInfo.ZWP_Node_Type)
                    infol.Add(tmp)

                    tmp = New InfoList
                    tmp.Description = "Z-Wave Plus Role Type"
                    tmp.Info = ZWave_Utils.ZWPlus_Role_Friendly(zd.ZWRoot.ZWPlusInfo.ZWP_Role_Type)
                    infol.Add(tmp)
                Else
                    tmp = New InfoList
                    tmp.Description = "Z-Wave Plus"
                    tmp.Info = "Node is Z-Wave Plus but<br>ZW Plus Info not retrieved."
                    infol.Add(tmp)
                End If
            Else
                tmp = New InfoList
                tmp.Description = "Node Type"
                ' The enum name is shown with underscores turned into spaces, so SWITCH_MULTILEVEL
                ' is displayed as "SWITCH MULTILEVEL".
                tmp.Info = Replace(zd.ZWRoot.Node_Type.ToString, "_", " ")
                infol.Add(tmp)
            End If

            ' Status and dim support come from the HomeSeer device record, so these rows are
            ' skipped when the device has no record.
            If zd.HSDV IsNot Nothing Then
                tmp = New InfoList
                tmp.Description = "Supports Status"
                tmp.Info = IIf(zd.HSDV.Status_Support(hs), "Yes", "No")
                infol.Add(tmp)

                ' The Dimmable row is only offered for multilevel and remote switch generic types.
                If zd.ZWRoot.Node_Type = GenericDevices.Types.SWITCH_MULTILEVEL Or zd.ZWRoot.Node_Type = GenericDevices.Types.SWITCH_REMOTE Then
                    tmp = New InfoList
                    tmp.Description = "Dimmable"
                    tmp.Info = IIf(zd.HSDV.Can_Dim(hs), "Yes", "No")
                    infol.Add(tmp)
                End If

            End If
            ' A Z-Wave library version of zero is taken to mean no version report was received. In
            ' that case all the version rows are replaced by one "Not Available" row.
            If zd.ZWRoot.Node_Version_Info._ZWave = 0 Then

                tmp = New InfoList
                tmp.Description = "Node Version"
                tmp.Info = "Not Available"
                infol.Add(tmp)

            Else
                tmp = New InfoList
                tmp.Description = "Library Type"
                tmp.Info = LibraryFriendly(zd.ZWRoot.Node_Version_Info._LibType)
                infol.Add(tmp)

                tmp = New InfoList
                tmp.Description = "Z-Wave Lib Version"
                Dim zwlib As String = Translate_ZW_Lib(zd.ZWRoot.Node_Version_Info._ZWave)
                ' Shows the raw library number followed by its translation in parentheses.
                tmp.Info = zd.ZWRoot.Node_Version_Info._ZWave.ToString & " (" & zwlib & ")"
                infol.Add(tmp)

                tmp = New InfoList
                tmp.Description = "Application Version"
                tmp.Info = zd.ZWRoot.Node_Version_Info._AppString.ToString
                infol.Add(tmp)

                ' Hardware and firmware sub-versions are shown only when non-zero. Each one gets
                ' its own row.
                If zd.ZWRoot.Node_Version_Info._Hardware <> 0 Then
                    tmp = New InfoList
                    tmp.Description = "Hardware Version"
                    tmp.Info = zd.ZWRoot.Node_Version_Info._Hardware
                    infol.Add(tmp)
                End If

                If zd.ZWRoot.Node_Version_Info._Firm_Sub_0 <> 0 Then
                    tmp = New InfoList
                    tmp.Description = "Firmware 0 Version"
                    tmp.Info = zd.ZWRoot.Node_Version_Info._Firm_Sub_0
                    infol.Add(tmp)
                End If

                If zd.ZWRoot.Node_Version_Info._Firm_Sub_1 <> 0 Then
                    tmp = New InfoList
                    tmp.Description = "Firmware 1 Version"
                    tmp.Info = zd.ZWRoot.Node_Version_Info._Firm_Sub_1
                    infol.Add(tmp)
                End If

                If zd.ZWRoot.Node_Version_Info._Firm_Sub_2 <> 0 Then
                    tmp = New InfoList
                    tmp.Description = "Firmware 2 Version"
                    tmp.Info = zd.ZWRoot.Node_Version_Info._Firm_Sub_2
                    infol.Add(tmp)
                End If
            End If

            ' Each associated HomeSeer device adds one row, built from its name plus its command
            ' class, version and channel when those are non-zero. Any exception ends the loop
            ' without a message, and the rows already added stay in the list.
            If zd.HSDV IsNot Nothing AndAlso zd.HSDV.AssociatedDevices_Count(hs) > 0 Then
                Try
                    Dim zdf As clsZWaveDevice = Nothing
                    For Each pdc As Integer In zd.HSDV.AssociatedDevices(hs)
                        zdf = Nothing
                        zdf = DM.Device_Get(pdc)

                        ' Associated references that do not resolve to a Z-Wave device with data
                        ' are skipped.
                        If zdf Is Nothing OrElse zdf.ZWData Is Nothing Then Continue For

                        tmp = New InfoList
                        tmp.Description = "Associated Device"
                        tmp.Info = Util.DeviceName(zdf)

                        ' The class version is appended only when a command class is present. The
                        ' channel does not depend on the class and is appended whenever it is
                        ' non-zero.
                        If zdf.ZWData.CommandClass > 0 Then
                            tmp.Info &= "<br>" & vbCrLf & "<b>Cmd Class: </b>" & CleanZWCommandClass(zdf.ZWData.CommandClass)
                            If zdf.ZWData.CommandClass_Version > 0 Then
                                tmp.Info &= "<br>" & vbCrLf & "<b>Cmd Class Version: </b>" & zdf.ZWData.CommandClass_Version.ToString
                            End If
                        End If

                        If zdf.ZWData.CommandClass_Instance > 0 Then
                            tmp.Info &= "<br>" & vbCrLf & "<b>Channel: </b>" & zdf.ZWData.CommandClass_Instance.ToString
                        End If

                        infol.Add(tmp)

                    Next
                Catch ex As Exception

                End Try
            End If

            ' The meter block runs only after the meter support report has been populated. Its
            ' type and reset rows are always added, and then one scale label is worked out.
            If zd.ZWData.Meter_Support_Obj IsNot Nothing AndAlso zd.ZWData.Meter_Support_Obj.Populated Then

                tmp = New InfoList
                tmp.Description = "Meter Type"
                tmp.Info = zd.ZWData.Meter_Support_Obj.Meter_Type.ToString.Replace("_", " ")
                infol.Add(tmp)

                tmp = New InfoList
                tmp.Description = "Meter Reset Supported"
                ' The reset flag is shown as proper-cased text.
                tmp.Info = StrConv(zd.ZWData.Meter_Support_Obj.Reset_Supported.ToString, VbStrConv.ProperCase)
                infol.Add(tmp)

                Dim tmpx As String = ""
                Dim tmp2 As String = ""

                Dim mval As ZW_METER_SCALE_SUPPORTED_VALUES
                Dim et As ZW_METER_SUPPORTED_SCALE_electric_bit
                Dim gt As ZW_METER_SUPPORTED_SCALE_gas_bit
                Dim wt As ZW_METER_SUPPORTED_SCALE_water_bit

                ' Only the scale in ccs_Scale is checked. It is converted to the scale-bit enum
                ' for this meter type and used to index Scale_Supported. Each branch produces at
                ' most one label, so the "Supported Meter Scales" row lists at most one scale.
                Select Case zd.ZWData.Meter_Support_Obj.Meter_Type

                    Case METER_REPORT_METER_TYPE.Electric_meter
                        ' The meter type and the device's scale are mapped to the electric scale
                        ' bit, which then selects the supported value for that scale.
                        et = Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)
                        mval = zd.ZWData.Meter_Support_Obj.Scale_Supported(et)

                        ' A NOT_SUPPORTED scale adds nothing. A value other than ACCUMULATED or
                        ' INSTANT also leaves tmp2 empty.
                        If mval = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED Then
                            'Ignore
                        Else
                            tmp2 = ""
                            Select Case et
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_kVAh
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated kVAh"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous kVAh"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_kWh
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated kWh"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous kWh"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_Pulse
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Pulse Count"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Pulse Count"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_W
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Watts"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Watts"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_V
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Volts"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Volts"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_A
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Amperes"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Amperes"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_PF
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Power Factor"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Power Factor"
                                    End If
                                Case Else
                            End Select

                            ' The label is appended to tmpx with a comma separator, but only when
                            ' it is not blank.
                            If tmp2 Is Nothing Then tmp2 = ""
                            If Not String.IsNullOrEmpty(tmp2.Trim) Then
                                If String.IsNullOrEmpty(tmpx.Trim) Then
                                    tmpx = tmp2
                                Else
                                    tmpx &= ", " & tmp2
                                End If
                            End If

                        End If

                    Case METER_REPORT_METER_TYPE.Gas_meter
                        ' Same lookup as the electric case, using the gas scale bits.
                        gt = Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)
                        mval = zd.ZWData.Meter_Support_Obj.Scale_Supported(gt)

                        If mval = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED Then
                            'Ignore
                        Else
                            tmp2 = ""
                            Select Case gt
                                Case ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_cuF
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated cuFeet"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous cuFeet"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_cuM
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated cuMeter"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous cuMeter"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_Pulse
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Pulse Count"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Pulse Count"
                                    End If
                                Case Else
                            End Select

                            If tmp2 Is Nothing Then tmp2 = ""
                            If Not String.IsNullOrEmpty(tmp2.Trim) Then
                                If String.IsNullOrEmpty(tmpx.Trim) Then
                                    tmpx = tmp2
                                Else
                                    tmpx &= ", " & tmp2
                                End If
                            End If

                        End If

                    Case METER_REPORT_METER_TYPE.Water_meter
                        ' Same lookup as the electric case, using the water scale bits, which
                        ' include US gallons.
                        wt = Convert_Meter_Report_to_Support(zd.ZWData.Meter_Support_Obj.Meter_Type, zd.ZWData.ccs_Scale)
                        mval = zd.ZWData.Meter_Support_Obj.Scale_Supported(wt)

                        If mval = ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED Then
                            'Ignore
                        Else
                            tmp2 = ""
                            Select Case wt
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_cuF
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated cuFeet"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous cuFeet"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_cuM
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated cuMeter"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous cuMeter"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_Pulse
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Pulse Count"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Pulse Count"
                                    End If
                                Case ZW_METER_SUPPORTED_SCALE_water_bit.WATER_USGal
                                    If mval = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                        tmp2 = "Accumulated Gallons"
                                    ElseIf mval = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT Then
                                        tmp2 = "Instantaneous Gallons"
                                    End If
                                Case 3
                                    'reserved - don't add
                                Case Else
                            End Select

                            If tmp2 Is Nothing Then tmp2 = ""
                            If Not String.IsNullOrEmpty(tmp2.Trim) Then
                                If String.IsNullOrEmpty(tmpx.Trim) Then
                                    tmpx = tmp2
                                Else
                                    tmpx &= ", " & tmp2
                                End If
                            End If

                        End If

                    Case Else

                End Select

                ' This row is added even when no label matched, in which case its value cell is
                ' blank.
                tmp = New InfoList
                tmp.Description = "Supported Meter Scales"
                tmp.Info = tmpx
                infol.Add(tmp)

            End If

            ' The scene button number is shown only on scene-controller-configuration devices that
            ' have a button assigned.
            If zd.ZWData.CommandClass = CommandClasses.Types.CC_SceneControllerConf Then
                If zd.ZWData.Scene_Button > 0 Then
                    tmp = New InfoList
                    tmp.Description = "Scene Activation Button"
                    tmp.Info = zd.ZWData.Scene_Button.ToString
                    infol.Add(tmp)
                End If
            End If

            ' Child devices show their instance number. A parent, or a child with instance 0,
            ' shows no instance row.
            If zd.CHILD Then
                If zd.ZWData.CommandClass_Instance > 0 Then
                    tmp = New InfoList
                    tmp.Description = "Command Class Instance"
                    tmp.Info = zd.ZWData.CommandClass_Instance.ToString
                    infol.Add(tmp)
                End If
            End If

            If zd.ZWRoot.CheckClass(CommandClasses.Types.CC_FirmwareUpdateMeta) Then
                If zd.ZWRoot IsNot Nothing Then
                    ' The Firmware Update Meta class version comes from the network's per-node
                    ' class version table. A value of 0 is not displayed.
                    Dim ccv As Byte = zd.API.MyNetwork.CCVersion(zd.Node_ID, CommandClasses.Types.CC_FirmwareUpdateMeta)
                    If ccv > 0 Then
                        tmp = New InfoList
                        tmp.Description = "Firmware Update<br>" & vbCrLf & "Command Class Version"
                        tmp.Info = ccv.ToString
                        infol.Add(tmp)
                    End If
                End If
            End If

            ' Once a command class is set, its version row is always shown, even when the version
            ' is 0.
            If zd.ZWData.CommandClass > 0 Then
                tmp = New InfoList
                tmp.Description = "Command Class"
                tmp.Info = CleanZWCommandClass(zd.ZWData.CommandClass)
                infol.Add(tmp)

                tmp = New InfoList
                tmp.Description = "Command Class Version"
                tmp.Info = zd.ZWData.CommandClass_Version.ToString
                infol.Add(tmp)
            End If


            ' The ccs type, sub-type and scale values are each shown as raw numbers, and only when
            ' greater than zero.
            If zd.ZWData.ccs_Type > 0 Then
                tmp = New InfoList
                tmp.Description = "Command Class Type"
                tmp.Info = zd.ZWData.ccs_Type.ToString
                infol.Add(tmp)
            End If

            If zd.ZWData.ccs_SubType > 0 Then
                tmp = New InfoList
                tmp.Description = "Command Class Sub-Type"
                tmp.Info = zd.ZWData.ccs_SubType.ToString
                infol.Add(tmp)
            End If

            If zd.ZWData.ccs_Scale > 0 Then
                tmp = New InfoList
                tmp.Description = "Command Class Scale Type"
                tmp.Info = zd.ZWData.ccs_Scale.ToString
                infol.Add(tmp)
            End If

            ' Association groups are listed only on the parent (root) device. Children do not
            ' repeat them.
            If zd.PARENT Then

                If zd.ZWRoot.Associations.AssGroupList IsNot Nothing AndAlso zd.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                    tmp = New InfoList
                    tmp.Description = "Association Groups"

                    ' When the reported group count is 255, the count of groups actually added is
                    ' shown instead. The group list string follows in either case.
                    If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 255 Then
                        tmp.Info = "(" & zd.ZWRoot.Associations.Num_Ass_Groups_Added.ToString & ") = " & zd.ZWRoot.Associations.AssGroupListString
                    Else
                        tmp.Info = "(" & zd.ZWRoot.Associations.Num_Ass_Groups_Reported.ToString & ") = " & zd.ZWRoot.Associations.AssGroupListString
                    End If

                    infol.Add(tmp)

                    Dim agro As clsAssInformationV3.clsAssDetailMultiV2 = Nothing
                    ' Each listed group ID is looked up through the Associations indexer. IDs that
                    ' return Nothing are skipped without adding a row.
                    For Each ass_g As Byte In zd.ZWRoot.Associations.AssGroupList
                        agro = zd.ZWRoot.Associations(ass_g)
                        If agro Is Nothing Then Continue For

                        tmp = New InfoList
                        tmp.Description = "Association Group " & ass_g.ToString
                        tmp.Info = "Max=" & agro.MaxThisGroup.ToString

                        ' The flag puts the "Nodes=" prefix before only the first member. For
                        ' example, members 1 and 5 give "Max=…, Nodes=1, 5", and a group with no
                        ' members gives ", Currently Empty".
                        Dim first As Boolean = True
                        If agro.Associations IsNot Nothing AndAlso agro.Associations.Count > 0 Then
                            For Each nid As AssNodeEnd In agro.Associations
                                If first Then
                                    first = False
                                    tmp.Info &= ", Nodes=" & nid.Node.ToString
                                Else
                                    tmp.Info &= ", " & nid.Node.ToString
                                End If
                            Next
                        Else
                            tmp.Info &= ", Currently Empty"
                        End If

                        infol.Add(tmp)

                    Next

                End If

            End If

            ' Wake-up queue details apply only to non-listening nodes. The root device shows the
            ' queue size and names its first queued command, while child devices just point to the
            ' root.
            If Not ZWave_Utils.IsListener(zd) Then
                If zd.PARENT Then

                    If zd.ZWRoot.WakeUp_CQ IsNot Nothing AndAlso zd.ZWRoot.WakeUp_CQ.Count > 0 Then
                        tmp = New InfoList
                        tmp.Description = "Wake-Up Queue Size and First Item"

                        Dim wakeq As clsWakeUp_Queue_Item = Nothing
                        wakeq = zd.ZWRoot.WakeUp_CQ.Peek
                        ' If the first queue item is Nothing, only the count is shown.
                        If wakeq Is Nothing Then
                            tmp.Info = zd.ZWRoot.WakeUp_CQ.Count.ToString & " Items in the Queue"
                        Else
                            tmp.Info = zd.ZWRoot.WakeUp_CQ.Count.ToString & " Items in Queue, First is " & Wakeup_Command_Name(wakeq)
                        End If
                        infol.Add(tmp)
                    End If

                Else
                    tmp = New InfoList
                    tmp.Description = "Wake-Up Queue Information"
                    tmp.Info = "View Wake-Up Queue info in the Root device"
                    infol.Add(tmp)
                End If
            End If

            ' For polled devices, the next poll time is estimated as the current local time plus
            ' PollCounter seconds. For example, 90 seconds added at 10:00 shows about 10:01 or
            ' 10:02, depending on the seconds, followed by "/" and the failure count.
            If zd.ZWData.PollRate > 0 Then
                tmp = New InfoList
                tmp.Description = "Next Poll Time and Failures"
                Dim dutc As Date = Date.Now
                dutc = dutc.AddSeconds(zd.ZWData.PollCounter)
                tmp.Info = dutc.ToShortTimeString & " / " & zd.ZWData.Poll_Failures.ToString
                infol.Add(tmp)
            End If

            ' The LINQ count is only a non-empty test on the neighbor collection. The neighbor
            ' rows are added only when it has entries.
            If zd.ZWRoot.Neighbor_Info IsNot Nothing AndAlso (From Entry In zd.ZWRoot.Neighbor_Info Select Entry).Count > 0 Then
                tmp = New InfoList
                tmp.Description = "Neighboring Nodes"

                ' Without a resolved network, the list is not requested. If the list call throws,
                ' it is replaced with a fixed message so the rest of the page still renders.
                If z_net_ Is Nothing Then
                    tmp.Info = "No Network Set"
                Else
                    Try
                        tmp.Info = zd.API.App.Get_Neighbor_List(zd, False)
                    Catch ex As Exception
                        tmp.Info = "Error, not available at this time."
                    End Try
                End If

                infol.Add(tmp)

                tmp = New InfoList
                tmp.Description = "Neighbor Info Updated"
                ' A default Date value is taken to mean the neighbor info was never updated.
                If zd.ZWRoot.Neighbor_Info_Updated <> Nothing Then
                    tmp.Info = zd.ZWRoot.Neighbor_Info_Updated.ToShortDateString & " " & zd.ZWRoot.Neighbor_Info_Updated.ToShortTimeString
                Else
                    tmp.Info = "Never"
                End If
                infol.Add(tmp)
            End If
        End If

        ' The list is rendered two entries per row: a bold label cell and a value cell on the
        ' left, then the same on the right. With 5 entries, x walks 0→2→4→5 and the rows hold
        ' (0,1), (2,3) and (4, blank). With 4 entries, the loop exits after (2,3), when x reaches
        ' 4.
        Dim x As Integer = 0
        Dim tmpRight As InfoList

        ' An empty list produces a table with no rows. This cannot happen once zd.ZWData is
        ' checked, because both paths add at least one entry.
        If infol.Count > 0 Then
            Do
                tmp = infol.Item(x)
                x += 1

                ' When the entry count is odd, the last row's right-hand side is filled with
                ' non-breaking spaces so the columns stay aligned.
                If x > (infol.Count - 1) Then
                    tmpRight = New InfoList
                    tmpRight.Description = AddNBSP(1)
                    tmpRight.Info = AddNBSP(1)
                Else
                    tmpRight = infol.Item(x)
                    x += 1
                End If

                stm.Append(HTML_StartRow & vbCrLf)

                stm.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True))
                stm.Append("<b>" & tmp.Description & "</b>")
                stm.Append("</td>" & vbCrLf)

                stm.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT))
                stm.Append(tmp.Info)
                stm.Append("</td>" & vbCrLf)

                stm.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True))
                stm.Append("<b>" & tmpRight.Description & "</b>")
                stm.Append("</td>" & vbCrLf)

                stm.Append(HTML_StartCell("tablecell", 3, HTML_Align.LEFT))
                stm.Append(tmpRight.Info)
                stm.Append("</td>" & vbCrLf)

                stm.Append("</tr>" & vbCrLf & vbCrLf)

                s = s Xor 1

                ' Stops once every entry has been consumed. The check sits after the row is
                ' written, so the first pass always runs, which the Count > 0 guard allows.
                If x > (infol.Count - 1) Then Exit Do

            Loop

        End If

        ' Closes the inner table and puts it into the tab. The built tab then goes into the single
        ' cell opened at the start of the outer table, which is closed last.
        stm.Append("</table>" & vbCrLf & vbCrLf)

        tab.tab.AddContent(stm.ToString)
        stb.Append(tab.Build)

        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf)


        Return stb.ToString

    End Function

#End Region

#End Region

  End Class
End Namespace
