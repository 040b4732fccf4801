' Implements the plugin class's callbacks for device configuration pages, event actions, event
' triggers, startup and shutdown, and the routing of the plugin's own web pages. ConfigDevice
' renders an HTML form for each device subtype (bridge, light, group, sensor) from the shared data
' tables and bridge caches. ConfigDevicePost reads the posted query string back to rename devices,
' store usage and sensor settings, and enqueue sensor config PUT commands on the bridge's command
' queue. Event actions follow a cycle: ActionBuildUI renders controls named with a prefix plus the
' action UID, ActionProcessPostUI validates the posted values into the shared action collection
' and serializes it into DataOut, and ActionConfigured, ActionFormatUI and HandleAction
' deserialize and read it back. Triggers use the same pattern with the shared trigger collection
' and a single group-name key.
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder

Public Class plugin
    ''' <summary>
    ''' Page names are passed to the page objects built in New and registered under the same names
    ''' in InitIO. SelectPage matches incoming page names against the PageName of those objects, so
    ''' these strings tie registration and routing together.
    ''' </summary>
    Dim sConfigPage As String = "LanvalinHue_Configuration"
    Dim sStatusPage As String = "Creativity"
    Dim sMaintenancePage As String = "Bridge_Maintenance"

    ''' <summary>
    ''' One page object for each registered page, created once in New and reused for every request
    ''' that SelectPage routes to them.
    ''' </summary>
    Dim ConfigPage As web_config
    Dim StatusPage As Web_creativity
    Dim MaintenancePage As Web_Maintenance
    ''' <summary>
    ''' Declared without a type, so it is Object and the postBackProc and GetPagePlugin calls on it
    ''' are late-bound. It holds whichever page object the most recent request selected.
    ''' </summary>
    Dim WebPage

    ''' <summary>
    ''' The action and subaction lists are filled lazily by SetActions and SetSubActions on first
    ''' use, and their Count = 0 checks keep later calls from adding duplicates.
    ''' </summary>
    Dim actions As New classes.hsCollection
    Dim subactions As New classes.hsCollection
    ''' <summary>
    ''' Shared by every action callback as the target of DeSerializeObject and the source of
    ''' SerializeObject. Its contents are whatever the last callback loaded or posted into it.
    ''' </summary>
    Dim action As New classes.action
    Dim triggers As New classes.hsCollection
    ''' <summary>
    ''' Shared by TriggerTrue, TriggerConfigured, TriggerBuildUI, TriggerProcessPostUI and
    ''' TriggerFormatUI in the same way that action is shared by the action callbacks.
    ''' </summary>
    Dim trigger As New classes.trigger
    Dim Commands As New classes.hsCollection
    ''' <summary>
    ''' Used as the page argument of every jQuery control built for the event action and trigger
    ''' UIs.
    ''' </summary>
    Private Const Pagename As String = "Events"

    ''' <summary>
    ''' Builds the three page objects with the names that InitIO later registers, so SelectPage can
    ''' compare against their PageName values.
    ''' </summary>
    Sub New()
        ConfigPage = New web_config(sConfigPage)
        StatusPage = New Web_creativity(sStatusPage)
        MaintenancePage = New Web_Maintenance(sMaintenancePage)
    End Sub

    ''' <summary>
    ''' Returns the HTML for the device's configuration tab, choosing a layout from the device
    ''' subtype. Every branch looks up its row in the shared tables by bridge serial, ID or ref
    ''' taken from the device's plug extra data. The form field names it emits (tbBridge, tbLight,
    ''' cbRecover, tbPreUsage and the others) are exactly the keys ConfigDevicePost looks for, so
    ''' renaming a control means changing both methods.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Dim hspage As New StringBuilder
        Dim btndone As New clsJQuery.jqButton("Save", "Done", "DeviceUtility", True)
        Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(ref)
        Dim Data As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(hs)
        Dim dt = dv.DeviceType_Get(hs)
        ' BridgeSerial comes from the plug extra data and keys every bridge-table and cache lookup
        ' below. An exception anywhere in the Try is logged, and its description is returned as
        ' the page body.
        Dim BridgeSerial As String = PEDGet(Data, "BridgeSerial")
        Try
            If dt.Device_SubType = ApiSubTypes.Bridge Then 'bridge
                ' Bridge configuration comes from one of two cache dictionaries, depending on the
                ' bridge row's Philips flag. Both expose the Config fields read below, such as
                ' swversion, apiversion, ipaddress and mac.
                Dim Config = If(MyBridgesTable.FindByBridgeSerial(BridgeSerial).Philips, HueBridgeCaches(BridgeSerial).Config, DeConzBridgeCaches(BridgeSerial).Config)
                'in detail tab show bridge information, like id, ip address, model, api version
                hspage.Append("<form id='frmBridge' name='BridgeTab' method='Post'>")
                hspage.Append(" <table cellspacing='0' width='100%' >")
                hspage.Append("  <tr><td colspan='1' align='Center' style='width:150px'; height:50px'; nowrap></td></tr>")
                hspage.Append("  <tr><td colspan='4' align='Center' nowrap>Bridge details</td></tr>")
                hspage.Append("  <tr>")
                ' rename bridge
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Bridge name: </td>")
                Dim edit As New clsJQuery.jqTextBox("tbBridge", "text", MyBridgesTable.FindByBridgeSerial(BridgeSerial).Name, "deviceutility", 20, False) With {
                    .editable = True
                }
                edit.Build()
                ' The text box markup is wrapped in a div with a fixed id, so the posted tbBridge
                ' value can be matched in ConfigDevicePost.
                Dim result = "<div id='txtBridge_div'>" & edit.Build & "</div>"
                hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & result & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Bridge id: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & BridgeSerial & "</td>")
                hspage.Append("  </tr>")

                hspage.Append("  <tr>")
                ' Maps the bridge row's modelid to a label. "BSB001" or an empty modelid gives
                ' "V1", "BSB002" gives "Bridge V2", and any other value gives an empty label. The
                ' raw modelid is still shown in front of the label.
                Dim myModel As String = If(Not (MyBridgesTable.FindByBridgeSerial(BridgeSerial).modelid <> "BSB001" AndAlso MyBridgesTable.FindByBridgeSerial(BridgeSerial).modelid <> ""), "V1", If(MyBridgesTable.FindByBridgeSerial(BridgeSerial).modelid = "BSB002", "Bridge V2", ""))
                ' For deCONZ bridges the label is replaced by " on a " plus the config's
                ' devicename, or by an empty string when devicename is Nothing. The result is a
                ' row such as "modelid on a devicename".
                If MyBridgesTable.FindByBridgeSerial(BridgeSerial).deCONZ Then
                    myModel = If(Config.devicename Is Nothing, "", " on a " & Config.devicename)
                End If
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Bridge model: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyBridgesTable.FindByBridgeSerial(BridgeSerial).modelid & " " & myModel & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Bridge user: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyBridgesTable.FindByBridgeSerial(BridgeSerial).User & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Software version: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='4' >" & Config.swversion & "</td><td nowrap class='tablecell' colspan='5' > API: " & Config.apiversion & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Zigbee channel: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & Config.zigbeechannel & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > IP address: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='2' >" & Config.ipaddress & ":" & MyBridgesTable.FindByBridgeSerial(BridgeSerial).Port & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > mac address: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & Config.mac & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > DHCP used: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & Config.dhcp & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Bridge time: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & Config.localtime & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Portal services: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & Config.portalservices & "</td>")
                hspage.Append("  </tr>")
                ' The replaced-bridge row appears only for bridges with the Philips flag, and only
                ' when replacesbridgeid is not empty.
                If MyBridgesTable.FindByBridgeSerial(BridgeSerial).Philips AndAlso Config.replacesbridgeid <> "" Then
                    hspage.Append("  <tr>")
                    hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > This bridge replaced bridgeid: </td>")
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & Config.replacesbridgeid & "</td>")
                    hspage.Append("  </tr>")
                End If
                hspage.Append("   <td class='tablerowodd' align='left'>" & btndone.Build & "</td>")
                hspage.Append(" </table>")
                hspage.Append("</form>")
                Return hspage.ToString
            ElseIf dt.Device_SubType = ApiSubTypes.Light Then 'lighting
                ' Light branch. MyDevice is the light row found by device ref; its UsageTableRow
                ' and LampTypesTableRow supply the usage, lifetime and capability rows further
                ' down.
                Dim ID As String = PEDGet(Data, "ID")
                Dim MyDevice = Mylights.GetLightByRef(dv.Ref(Nothing), True)
                hspage.Append("<form id='frmlight' name='LightTab' method='Post'>")

                hspage.Append(" <table cellspacing='0' width='100%' >")
                hspage.Append("  <tr><td colspan='1' align='Center' style='width:150px'; height:50px'; nowrap></td></tr>")
                hspage.Append("  <tr><td colspan='5' align='Center' nowrap><b>Light details</b></td></tr>")
                hspage.Append("  <tr>")
                ' rename light
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Light name: </td>")
                Dim edit As New clsJQuery.jqTextBox("tbLight", "text", MyDevice.Name, "deviceutility", 20, False) With {
                    .editable = True
                }
                Dim result = DivStart("txtLight_div", "") & edit.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='5' > " & result & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > ID: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' ><b>" & MyDevice.ID & " on bridge: " & MyDevice.MyBridgesTableRow.Name & " </b>" & MyDevice.BridgeSerial & " </td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Recovery: </td>")
                Dim cb As New clsJQuery.jqCheckBox("cbRecover", "Recover light settings after being unreachable", "deviceutility", True, False) With {
                    .checked = MyDevice.RecoverUnreachable
                }
                result = DivStart("cbRecover_div", "") & cb.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='5' > " & result & "</td>")
                hspage.Append("  </tr>")
                ' The convert button appears only when the light still has a separate brightness
                ' device (RefBri not 0). ConfigDevicePost reacts to btConvert by calling
                ' ConvertDimDevice on the light row.
                If MyDevice.RefBri <> 0 Then
                    Dim dc As New clsJQuery.jqButton("btConvert", "Convert Dim", "DeviceUtility", True)
                    hspage.Append("  <tr>")
                    hspage.Append("    <td  class='tablecell_label' colspan='1' > Covert Dim device now: </td>")
                    result = DivStart("btConvert_div", "") & dc.Build & DivEnd()
                    hspage.Append("    <td  class='tablecell' > " & result & "</td><td class='tablecell' colspan='5'> Combine Dim device with its on/off device (When doing this events referencing the dim device will have to be corrected as the dim device is going to be removed with the conversion.)</td>")
                    hspage.Append("  </tr>")
                End If
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Purchase date: </td>")
                ' The purchase date picker defaults to the stored PurchaseDate, or to the current
                ' time when the light has no usage row yet.
                Dim dp As New clsJQuery.jqDatePicker("dpPurchase", "", "test", False, ",") With {
                    .multipleDates = False,
                    .allowWildcards = False,
                    .size = 8,
                    .defaultDate = If(MyDevice.UsageTableRow IsNot Nothing, MyDevice.UsageTableRow.PurchaseDate, Now())
                }
                result = DivStart("dpPurchase_div", "") & dp.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='5' > " & result & "</td>")
                hspage.Append("  </tr>")
                ' The pre-usage box is always prefilled with 0. ConfigDevicePost therefore
                ' receives "0" on every save and adds zero hours unless the user typed another
                ' number.
                Dim delta = 0
                hspage.Append("  <tr>")
                hspage.Append("    <td class='tablecell_label' colspan='1' > Hours of usage before using plugin(will be added): </td>")
                edit = New clsJQuery.jqTextBox("tbPreUsage", "text", delta, "deviceutility", 9, False) With {
                    .editable = True
                }
                result = DivStart("PreUsage_div", "") & edit.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='5' > " & result & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Light usage: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='3' >" & GetUsage(MyDevice.UsageTableRow, True) & "(" & GetUsage(MyDevice.UsageTableRow, False) & " hours)</td>")
                Log("Total Usage of this light " & MyDevice.Name & " is " & GetUsage(MyDevice.UsageTableRow, False), LogLevel.Debug)
                ' Remaining lifetime is the lamp type's MaxUsage minus the usage hours. For
                ' example, 15000 rated hours minus 500 used hours gives 14500 hours left.
                hspage.Append("    <td nowrap class='tablecell' colspan='1' > Expected lifetime left: " & MyDevice.LampTypesTableRow.MaxUsage - GetUsage(MyDevice.UsageTableRow, False) & " hours</td>")
                ' The end date is projected from average daily use. With 500 hours over 100 days
                ' since purchase, the rate is 5 hours per day, and 14500 remaining hours gives
                ' 2900 days added to today. Any exception here, such as a missing usage row, only
                ' leaves the end-date cell out of the page.
                Try
                    Dim PurchaseDays As Integer = DateAndTime.DateDiff(DateInterval.Day, MyDevice.UsageTableRow.PurchaseDate, Now)
                    Dim UsageHour As Double = GetUsage(MyDevice.UsageTableRow, False) / PurchaseDays
                    Dim ExpectedDays As Double = (MyDevice.LampTypesTableRow.MaxUsage - GetUsage(MyDevice.UsageTableRow, False)) / UsageHour
                    Dim endDate As Date
                    endDate = Now.Date.AddDays(Math.Round(ExpectedDays))
                    hspage.Append("    <td nowrap class='tablecell' colspan='1' > Expected end date: " & endDate & "</td>")
                Catch ex As Exception
                End Try
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Light has been switched:  </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' >" & If(MyDevice.UsageTableRow IsNot Nothing, MyDevice.UsageTableRow.TotalSwitches, 0) & " times</td>")
                hspage.Append("  </tr>")
                Dim [single] As Boolean
                ' A light's uniqueid appearing in more than one MyLightsTable row (for example on
                ' two bridges) switches the Uniqueid cell to a red warning instead of the plain
                ' value.
                If MyLightsTable.Select("uniqueid='" & MyDevice.Uniqueid & "'").Count > 1 Then
                    [single] = False
                Else
                    [single] = True
                End If
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Uniqueid: </td>")
                If [single] Then
                    hspage.Append("    <td nowrap class='tablecell' colspan='5' >" & MyDevice.Uniqueid & "</td>")
                Else
                    hspage.Append("    <td nowrap class='tablecell' colspan='5'  bgcolor='#FF0000' >The uniqueid " & MyDevice.Uniqueid & " is found on multiple bridges!!!</td>")
                End If
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Model: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' >" & MyDevice.Modelid & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Capabilities: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' > Dimmable" & If(MyDevice.LampTypesTableRow.ctEnabled, ", Colour temperature", "") & If(MyDevice.LampTypesTableRow.HueEnabled, ", Hue / Saturation", "") & If(MyDevice.LampTypesTableRow.xyEnabled, ", cie colorspace(xy) ", "") & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Type: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' >" & MyDevice.Type & "</td>")
                hspage.Append("  </tr>")
                ' The luminaire unique id row appears only for bridges with the Philips flag, and
                ' only when LuminaireUniqueID is not empty.
                If MyBridgesTable.FindByBridgeSerial(BridgeSerial).Philips Then
                    If MyDevice.LuminaireUniqueID <> "" Then
                        hspage.Append("  <tr>")
                        hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Lumunaire unique id: </td>")
                        hspage.Append("    <td nowrap class='tablecell' colspan='5' >" & MyDevice.LuminaireUniqueID & "</td>")
                        hspage.Append("  </tr>")
                    End If
                End If
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Software version: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' >" & MyDevice.swversion & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > technical details: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='5' >Power Usage standby: " & MyDevice.LampTypesTableRow.StandbyPower & "W<br />")
                hspage.Append(" Power Usage Max: " & MyDevice.LampTypesTableRow.MaxPower & "W<br />")
                hspage.Append(" Lifetime : " & MyDevice.LampTypesTableRow.MaxUsage & " Hours<br /></td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("   <td class='tablerowodd' colspan='6' align='right'>" & btndone.Build & "</td>")
                hspage.Append("  </tr>")
                hspage.Append(" </table>")
                hspage.Append("</form>")
                Return hspage.ToString
            ElseIf dt.Device_SubType = ApiSubTypes.Group Then
                'lightgroup
                Dim ID As String = PEDGet(Data, "ID")
                ' Group branch. The group row is looked up by device ref; its Lights list holds
                ' light IDs that are resolved to names on the same bridge further down.
                Dim MyDevice = MyGroups.GetGroupRowByRef(dv.Ref(hs))
                hspage.Append("<form id='frmlight' name='GroupTab' method='Post'>")

                hspage.Append(" <table cellspacing='0' width='100%' >")
                hspage.Append("  <tr><td colspan='1' align='Center' style='width:150px'; height:50px'; nowrap></td></tr>")
                hspage.Append("  <tr><td colspan='4' align='Center' nowrap>Group details</td></tr>")
                ' rename group
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Group name: </td>")
                Dim edit As New clsJQuery.jqTextBox("tbGroup", "text", MyDevice.Name, "deviceutility", 20, False) With {
                    .editable = True
                }
                Dim result = DivStart("txtGroup_div", "") & edit.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & result & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > on bridge: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & MyDevice.MyBridgesTableRow.Name & " Serial: " & MyDevice.BridgeSerial)
                hspage.Append("  </tr>")
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Group type: </td>")
                hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyDevice.Type & "</td>")
                hspage.Append("  </tr>")
                ' Extra rows depend on the group's Type string. "LightSource" shows the uniqueid,
                ' "Luminaire" shows the model and the uniqueid, and "Room" shows the room class.
                ' Other types show only the common rows.
                If MyDevice.Type = "LightSource" Then
                    hspage.Append("  <tr>")
                    hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > unique id of luminaiire lightsource: </td>")
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyDevice.Uniqueid & "</td>")
                    hspage.Append("  </tr>")
                End If
                If MyDevice.Type = "Luminaire" Then
                    hspage.Append("  <tr>")
                    hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Multisource Luminaire model: </td>")
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyDevice.Modelid & "</td>")
                    hspage.Append("  </tr>")
                    hspage.Append("  <tr>")
                    hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > unique id of luminaire: </td>")
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyDevice.Uniqueid & "</td>")
                    hspage.Append("  </tr>")
                End If
                If MyDevice.Type = "Room" Then
                    hspage.Append("  <tr>")
                    hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Room class: </td>")
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' >" & MyDevice._class & "</td>")
                    hspage.Append("  </tr>")
                End If
                hspage.Append("  <tr>")
                hspage.Append("    <td  class='tablecell_label' colspan='1' > connected lights: </td>")
                Dim laempjes As String = ""
                ' Each light ID in the group is resolved with FindByBridgeSerialID on the group's
                ' own bridge, and the names are joined with line breaks into one cell.
                For Each item In MyDevice.Lights
                    laempjes &= MyLightsTable.FindByBridgeSerialID(MyDevice.BridgeSerial, item).Name & "<br> "
                Next
                hspage.Append("    <td  class='tablecell' colspan='9' > " & laempjes & "</td>")
                hspage.Append("  </tr>")

                If MyDevice.RefBri <> 0 Then
                    Dim dc As New clsJQuery.jqButton("btGConvert", "Convert Dim", "DeviceUtility", True)
                    hspage.Append("  <tr>")
                    hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Covert Dim device now: </td>")
                    result = DivStart("btGConvert_div", "") & dc.Build & DivEnd()
                    hspage.Append("    <td  class='tablecell' colspan='1' > " & result & "</td><td class='tablecell' colspan='8'> Combine Dim device with its on/off device (When doing this events referencing the dim device will have to be corrected as the dim device is going to be removed with the conversion.)</td>")
                    hspage.Append("  </tr>")
                End If
                hspage.Append(" </table>")
                hspage.Append("</form>")
                Return hspage.ToString
            ElseIf dt.Device_SubType = ApiSubTypes.Sensor Then
                'Sensor
                Dim ID As String = PEDGet(Data, "ID")
                ' Sensor branch. Unlike the light and group branches, the sensor row is found by
                ' bridge serial plus the ID from plug extra data, not by device ref.
                Dim MyDevice = MySensorsTable.FindByBridgeSerialID(BridgeSerial, ID)
                hspage.Append("<form id='frmlight' name='LightTab' method='Post'>")

                hspage.Append(" <table cellspacing='0' width='100%' >")
                hspage.Append("  <tr><td colspan='1' align='Center' style='width:150px'; height:50px'; nowrap></td></tr>")
                hspage.Append("  <tr><td colspan='4' align='Center' nowrap></td></tr>")
                'sensor name
                hspage.Append("  <tr>")
                hspage.Append("    <td nowrap class='tablecell_label' colspan='1' > Sensor name: " & " </td>")
                Dim edit As New clsJQuery.jqTextBox("tbSensor", "text", MyDevice.name, "deviceutility", 20, False) With {
                    .editable = True
                }
                Dim result = DivStart("txtSensor_div", "") & edit.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & result & "</td>")
                hspage.Append("  </tr>")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> Bridge:</td><td  class='tablecell'>" & MyDevice.BridgeSerial & " (" & MyDevice.MyBridgesTableRow.Name & ")</td></tr><tr> ")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> ID:</td><td  class='tablecell'>" & MyDevice.ID & "</td> </tr><tr>")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> UniqueID:</td><td  class='tablecell'>" & MyDevice.uniqueid & "</td> </tr><tr>")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> Type:</td><td  class='tablecell'>" & MyDevice.type & "</td> </tr><tr>")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> Model:</td><td  class='tablecell'>" & MyDevice.modelid & "</td> </tr><tr>")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> Last update:</td><td  class='tablecell'>" & MyDevice.sensorstate.lastupdated & "</td> </tr><tr>")
                hspage.Append("<td nowrap class='tablecell' colspan='1'> Software version:</td><td  class='tablecell'>" & MyDevice.swversion & "</td> </tr><tr>")
                'enable disable
                hspage.Append("<td nowrap class='tablecell' colspan='1'> Enable Sensor :</td>")
                ' The enable checkbox reflects sensorconfig.on. ConfigDevicePost turns the posted
                ' cbSensorEnable value into a config PUT for the sensor.
                Dim cb As New clsJQuery.jqCheckBox("cbSensorEnable", "", "deviceutility", True, False)
                cb.checked = MyDevice.sensorconfig.on
                result = DivStart("cbSensorEnable_div", "") & cb.Build & DivEnd()
                hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & result & "</td>")
                hspage.Append("</tr>")
                ' The LED and sensitivity controls are offered only for sensor types flagged
                ' PresenceEnabled whose manufacturer string matches the value compared here.
                If MyDevice.SensorTypesTableRow.PresenceEnabled AndAlso MyDevice.manufacturer = "Philips" Then
                    hspage.Append("<td nowrap class='tablecell' colspan='1'> Enable ledindicator :</td>")
                    cb = New clsJQuery.jqCheckBox("cbSensorLightEnable", "", "deviceutility", True, False)
                    cb.checked = MyDevice.sensorconfig.ledindication
                    result = DivStart("cbSensorLightEnable_div", "") & cb.Build & DivEnd()
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & result & "</td>")

                    hspage.Append("</tr>")
                    hspage.Append("<td nowrap class='tablecell' colspan='1'> Motion sensitivity:</td>")
                    ' Sensitivity radio values are "0" (Low), "1" (Middle) and "2" (High).
                    ' ConfigDevicePost converts the posted rbSensor value with CInt and sends it
                    ' as config.sensitivity.
                    Dim rb As New clsJQuery.jqRadioButton("rbSensor", "deviceutility", False)
                    rb.values.Add("Low", "0")
                    rb.values.Add("Middle", "1")
                    rb.values.Add("High", "2")
                    rb.checked = MyDevice.sensorconfig.sensitivity
                    result = DivStart("radioSensor_div", "") & rb.Build & DivEnd()
                    hspage.Append("    <td nowrap class='tablecell' colspan='9' > " & result & "</td>")
                    hspage.Append("</tr>")
                End If

                ' Light-level sensors show their dark threshold and offset as read-only values;
                ' they are not posted back.
                If MyDevice.type = "ZLLLightLevel" Then
                    hspage.Append("<td nowrap class='tablecell' colspan='1'> Threshold dark:</td><td  class='tablecell'>" & MyDevice.sensorconfig.tholddark & "</td> </tr><tr>")
                    hspage.Append("<td nowrap class='tablecell' colspan='1'> Threshold relative from dark (light):</td><td  class='tablecell'>" & MyDevice.sensorconfig.tholdoffset & "</td> </tr><tr>")
                End If
                ' Temperature sensors get an editable correction box (tbSensorCorrection).
                ' ConfigDevicePost accepts it only when the text is numeric.
                If MyDevice.type = "ZLLTemperature" Then
                    hspage.Append("<td nowrap class='tablecell' colspan='1'> Temperature correction:</td><td  class='tablecell'>")
                    edit = New clsJQuery.jqTextBox("tbSensorCorrection", "text", MyDevice.correction, "deviceutility", 20, False) With {
                        .editable = True
                    }
                    result = DivStart("txtSensorCorrection_div", "") & edit.Build & DivEnd()
                    hspage.Append(result & "</td> </tr><tr>")
                End If
                hspage.Append("  <tr><td class='tablerowodd' align='left'>" & "" & "</td>")
                hspage.Append("   <td class='tablerowodd' align='left'>" & btndone.Build & "</td>")
                hspage.Append("  </tr>")
                hspage.Append(" </table>")
                Return hspage.ToString
            ElseIf dt.Device_SubType = ApiSubTypes.LightBri OrElse dt.Device_SubType = ApiSubTypes.LightHue OrElse dt.Device_SubType = ApiSubTypes.LightSat Then
                hspage.Append(" <table cellspacing='0' width='100%' >")
                hspage.Append("  <tr><td colspan='1' align='Center' style='width:150px'; height:50px'; nowrap></td></tr>")
                hspage.Append("  <tr><td colspan='4' align='Center' nowrap>Configuration for this light should be viewed on the parent device.</td></tr>")
                hspage.Append("  <tr>")
                hspage.Append(" </table>")
                Return hspage.ToString
            End If
        Catch ex As Exception
            ' Errors are logged, with full exception detail only when verbose tracing is on.
            ' Err.Description, the VB Err object's text for the caught exception, becomes the page
            ' content.
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Err.Description
        End Try
        ' Reached only for subtypes that none of the branches above handles.
        Return "No configuration possible for this device"
    End Function


    ''' <summary>
    ''' Applies a posted device configuration form. Every block tests its own field name, so one
    ''' post can rename a device, change sensor settings and update usage together, in the order of
    ''' the blocks. The method always returns DoneAndCancel, including after an exception, which is
    ''' only logged.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn
        Dim dc As Scheduler.Classes.DeviceClass = Nothing
        Dim returnValue As Integer = HomeSeerAPI.Enums.ConfigDevicePostReturn.DoneAndCancel

        Try
            ' The posted body is a URL-encoded query string. A missing field reads as Nothing, and
            ' comparing Nothing with "" counts as equal in VB, so absent fields skip their block.
            Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(data)
            ' The bridge is renamed only when the name actually differs: first in the bridge row
            ' through BridgeRename, then on the device. SaveEventsDevices is called after the
            ' device name is set.
            If parts("tbBridge") <> "" Then 'bridge
                Dim name As String = parts("tbBridge")
                Dim rwBridge = GetBridgeByRef(ref)
                If name <> rwBridge("Name") Then
                    BridgeRename(rwBridge, name)
                    dc = hs.GetDeviceByRef(ref)
                    dc.Name(hs) = name
                    hs.SaveEventsDevices()
                    Log("Name of Hue bridge sucessfully changed to " & name, LogLevel.Normal)
                End If
            End If
            ' The light row name is set before RenameLight and RenameDevice are called, so both
            ' see the new name. An unchanged name does nothing.
            If parts("tbLight") <> "" Then 'Lights
                Dim name As String = parts("tbLight")
                dc = hs.GetDeviceByRef(ref)
                Dim PlugData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dc.PlugExtraData_Get(hs)
                Dim ID As String = PEDGet(PlugData, "ID")
                Dim MyLight As HueDataSet.MyLightsTableRow = GetLightByRef(ref, True)
                If name <> MyLight.Name Then
                    MyLight.Name = name
                    RenameLight(MyLight)
                    RenameDevice(dc, name)
                End If
            End If
            ' The group is renamed on the bridge through an IDKey of bridge serial and group ID,
            ' and then on the device.
            If parts("tbGroup") <> "" Then 'groups
                Dim name As String = parts("tbGroup")
                dc = hs.GetDeviceByRef(ref)
                Dim PlugData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dc.PlugExtraData_Get(hs)
                Dim ID As String = PEDGet(PlugData, "ID")
                Dim MyGroupRow As HueDataSet.MyGroupsTableRow = MyGroups.GetGroupRowByRef(ref)
                If name <> MyGroupRow.Name Then
                    MyGroupRow.Name = name
                    MyGroups.RenameGroup(New HueTools.IDKey With {.BridgeSerial = MyGroupRow.BridgeSerial, .ID = MyGroupRow.ID}, name)
                    RenameDevice(dc, name)
                End If
            End If
            ' A numeric correction such as "-0.5" is stored as -0.5 in the sensor row and passed
            ' to SQLiteFunctions.AddOrUpdateSensorCorrection keyed by the sensor's uniqueid.
            ' Non-numeric text is ignored.
            If parts("tbSensorCorrection") <> "" Then 'Sensors
                Dim name As String = parts("tbSensorCorrection")
                dc = hs.GetDeviceByRef(ref)
                Dim PlugData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dc.PlugExtraData_Get(hs)
                Dim ID As String = PEDGet(PlugData, "ID")
                Dim mysensor As HueDataSet.MySensorsTableRow = GetSensorByRef(ref)
                If IsNumeric(name) Then
                    mysensor.correction = CDbl(name)
                    mysensor.AcceptChanges()
                    SQLiteFunctions.AddOrUpdateSensorCorrection(mysensor.uniqueid, CDbl(name))
                End If
            End If
            ' The sensor is renamed only when the row exists and the name differs. The device is
            ' renamed first, then the row through RenameSensor. Separator and rename lines are
            ' written to the log in a fixed colour.
            If parts("tbSensor") <> "" Then 'Sensors
                Dim name As String = parts("tbSensor")
                dc = hs.GetDeviceByRef(ref)
                Dim mySensor As HueDataSet.MySensorsTableRow = GetSensorByRef(ref)
                If mySensor IsNot Nothing Then
                    If mySensor.name <> name Then
                        dc.Name(hs) = name
                        hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                        hs.WriteLogEx(IFACE_NAME, "Renaming Sensor " & mySensor.name & " To " & name, "#660099")
                        mySensor.name = name
                        RenameSensor(mySensor)
                        ' A nonzero batteryref means a companion battery device exists; it is
                        ' renamed to "Battery " plus the new name. For example, "Hall" becomes
                        ' "Battery Hall".
                        If mySensor.batteryref Then
                            Dim ddc As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(mySensor.batteryref)
                            hs.WriteLogEx(IFACE_NAME, "Renaming Battery Sensor " & ddc.Name(hs) & " To " & "Battery " & name, "#660099")
                            ddc.Name(hs) = "Battery " & name
                            hs.SaveEventsDevices()
                        End If
                        hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                        If TrSwitchAll.TraceVerbose Then Log("Sensor device has been renamed" & mySensor.name, LogLevel.Verbose)
                        hs.SaveEventsDevices()
                        mySensor.AcceptChanges()
                    End If
                End If
            End If

            ' Sensitivity changes become a PUT to the bridge's BaseURL plus /sensors/ID/config.
            ' The command carries a fresh SensorConfig with only sensitivity assigned, built
            ' inside a supplier-specific sensor object.
            If parts("rbSensor") <> "" Then 'switch Sensor Sensitivity
                Dim value As String = parts("rbSensor") 'select low=0, median=1 or high=2 switch
                Dim mySensor As HueDataSet.MySensorsTableRow = GetSensorByRef(ref)
                Dim apiUrl = mySensor.MyBridgesTableRow.BaseURL & "/sensors/" & mySensor.ID & "/config"
                ' The two branches differ only in which Sensor class wraps the config.
                ' BridgeSupplier on the sensor's bridge serial picks the branch.
                If BridgeSupplier(mySensor.BridgeSerial) = "Philips" Then
                    Dim newsensor As New Hue.Sensor
                    newsensor.config = New SensorConfig
                    newsensor.config.sensitivity = CInt(value)
                    command = New CommandQueuePUT
                    command.url = apiUrl
                    command.Other = newsensor.config
                    command.type = ApiSubTypes.Sensor
                Else
                    Dim newsensor As New DeCONZ.Sensor
                    newsensor.config = New SensorConfig
                    newsensor.config.sensitivity = CInt(value)
                    command = New CommandQueuePUT
                    command.url = apiUrl
                    command.Other = newsensor.config
                    command.type = ApiSubTypes.Sensor
                End If
                ' The local row is updated and accepted before the command is queued, so the page
                ' shows the new value without waiting for the bridge to answer.
                mySensor.sensorconfig.sensitivity = CInt(value)
                mySensor.AcceptChanges()
                BridgeCommandQueue(mySensor.BridgeSerial).EnQueue(command)
            End If
            ' The posted checkbox value "checked" means enabled; any other non-empty value means
            ' disabled. The new state goes both to the row and to a config PUT on the sensor's
            ' bridge queue.
            If parts("cbSensorEnable") <> "" Then 'enable sensor
                Dim value As String = parts("cbSensorEnable")
                Dim mySensor As HueDataSet.MySensorsTableRow = GetSensorByRef(ref)
                Dim apiUrl = mySensor.MyBridgesTableRow.BaseURL & "/sensors/" & mySensor.ID & "/config"
                If BridgeSupplier(mySensor.BridgeSerial) = "Philips" Then
                    Dim newsensor As New Hue.Sensor
                    newsensor.config = New SensorConfig
                    newsensor.config.on = If(value = "checked", True, False)
                    command = New CommandQueuePUT
                    command.url = apiUrl
                    command.Other = newsensor.config
                    command.type = ApiSubTypes.Sensor
                    mySensor.sensorconfig.on = newsensor.config.on
                Else
                    Dim newsensor As New DeCONZ.Sensor
                    newsensor.config = New SensorConfig
                    newsensor.config.on = If(value = "checked", True, False)
                    command = New CommandQueuePUT
                    command.url = apiUrl
                    command.Other = newsensor.config
                    command.type = ApiSubTypes.Sensor
                    mySensor.sensorconfig.on = newsensor.config.on
                End If
                mySensor.AcceptChanges()
                BridgeCommandQueue(mySensor.BridgeSerial).EnQueue(command)
            End If

            ' Same pattern as the enable block, for the LED indication flag.
            If parts("cbSensorLightEnable") <> "" Then 'enable sensor led
                Dim value As String = parts("cbSensorLightEnable")
                Dim mySensor As HueDataSet.MySensorsTableRow = GetSensorByRef(ref)
                Dim apiUrl = mySensor.MyBridgesTableRow.BaseURL & "/sensors/" & mySensor.ID & "/config"
                If BridgeSupplier(mySensor.BridgeSerial) = "Philips" Then
                    Dim newsensor As New Hue.Sensor
                    newsensor.config = New SensorConfig
                    newsensor.config.ledindication = If(value = "checked", True, False)
                    mySensor.sensorconfig.ledindication = newsensor.config.ledindication
                    command = New CommandQueuePUT
                    command.url = apiUrl
                    command.Other = newsensor.config
                    command.type = ApiSubTypes.Sensor
                Else
                    Dim newsensor As New DeCONZ.Sensor
                    newsensor.config = New SensorConfig
                    newsensor.config.ledindication = If(value = "checked", True, False)
                    mySensor.sensorconfig.ledindication = newsensor.config.ledindication
                    command = New CommandQueuePUT
                    command.url = apiUrl
                    command.Other = newsensor.config
                    command.type = ApiSubTypes.Sensor
                End If
                mySensor.AcceptChanges()
                BridgeCommandQueue(mySensor.BridgeSerial).EnQueue(command)
            End If


            ' The recover flag is stored in two places: the device's plug extra data under
            ' "Recover", and the light row's RecoverUnreachable. Both stay in step because they
            ' are written together here.
            If parts("cbRecover") <> "" Then 'Lights
                dc = hs.GetDeviceByRef(ref)
                Dim PlugData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dc.PlugExtraData_Get(hs)
                Dim MyLight As HueDataSet.MyLightsTableRow = GetLightByRef(ref, True)
                If parts("cbRecover") = "checked" Then
                    PEDAdd(PlugData, "Recover", True)
                    MyLight.RecoverUnreachable = True
                Else
                    PEDAdd(PlugData, "Recover", False)
                    MyLight.RecoverUnreachable = False
                End If
                MyLight.AcceptChanges()
                dc.PlugExtraData_Set(hs) = PlugData
                hs.SaveEventsDevices()
            End If
            ' Adds the posted hours to the usage row's TotalTimeOn, which is kept in seconds. For
            ' example, 3600 stored seconds plus "10" hours gives 3600 + 36000 = 39600 seconds.
            ' Non-numeric input leaves the total unchanged.
            If parts("tbPreUsage") <> "" Then 'Lights
                Dim MyUsage = UsageTable.FindByUniqueId(GetLightByRef(ref, True).Uniqueid)
                Dim MyTotalTime = New TimeSpan(0, 0, CInt(MyUsage.TotalTimeOn))
                Dim Value As String = parts("tbPreUsage")
                If IsNumeric(Value) Then
                    Dim Delta = CInt(Value)
                    MyTotalTime = MyTotalTime.Add(TimeSpan.FromHours(Delta))
                    MyUsage.TotalTimeOn = MyTotalTime.TotalSeconds
                End If
            End If
            ' The posted date string is assigned directly, so VB converts it to a date using the
            ' current culture.
            If parts("dpPurchase") <> "" Then 'Lights
                Dim MyUsage = UsageTable.FindByUniqueId(GetLightByRef(ref, True).Uniqueid)
                MyUsage.PurchaseDate = parts("dpPurchase")
            End If
            ' Takes the first light row whose ref matches and passes it to ConvertDimDevice. The
            ' group block below does the same for group rows.
            If parts("btConvert") <> "" Then 'lights
                Dim myDimmer As HueDataSet.MyLightsTableRow = MyLightsTable.Select("ref=" & ref).First
                If myDimmer IsNot Nothing Then ConvertDimDevice(myDimmer)
            End If
            If parts("btGConvert") <> "" Then 'Group
                Dim myDimmer As HueDataSet.MyGroupsTableRow = MyGroupsTable.Select("ref=" & ref).First
                If myDimmer IsNot Nothing Then ConvertDimDevice(myDimmer)
            End If

            ' The same DoneAndCancel value is returned on success and after a logged exception.
            Return returnValue
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Forwards each control request to SetDeviceByUserRequest with its ref, type and string.
    ''' ControlValue is converted with CInt, which rounds to the nearest even integer on .5, so 2.5
    ''' becomes 2.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of HomeSeerAPI.CAPI.CAPIControl))
        For Each stat In colSend
            If TrSwitchAll.TraceVerbose Then Log("triggering by user request: " & Now & " ref:" & stat.Ref & " value:" & stat.ControlValue & " Type:" & stat.ControlType & " string:" & stat.ControlString, LogLevel.Verbose)
            SetDeviceByUserRequest(stat.Ref, CInt(stat.ControlValue), stat.ControlType, stat.ControlString)
        Next
    End Sub

    'Functions for actions
    Public Sub SetActions()
        ' SetActions registers the single action group, "LanvalinHue Actions"; the Count check
        ' makes repeated calls harmless.
        Dim DummyObject As Object = Nothing

        If actions.Count = 0 Then
            actions.Add(DummyObject, "LanvalinHue Actions")
        End If
    End Sub

    ''' <summary>
    ''' The order here defines the SubTANumber values used everywhere else. Entry 0 is the
    ''' placeholder, and 1 through 5 are Set Lights, Set Scene, Start Animation, Stop running
    ''' Animation and Pause Polling, matching the branches in HandleAction, ActionBuildUI and
    ''' ActionFormatUI.
    ''' </summary>
    Public Sub SetSubActions()
        Dim DummyObject As Object = Nothing

        If subactions.Count = 0 Then
            subactions.Add(DummyObject, "(select an action)")
            subactions.Add(DummyObject, "Set Lights")
            subactions.Add(DummyObject, "Set Scene")
            subactions.Add(DummyObject, "Start Animation")
            subactions.Add(DummyObject, "Stop running Animation")
            subactions.Add(DummyObject, "Pause Polling")
        End If
    End Sub

    ''' <summary>
    ''' Ensures the list is filled before counting, so the result is 1 once SetActions has run.
    ''' </summary>
    Public Function ActionCount() As Integer
        SetActions()
        Return actions.Count
    End Function

    ''' <summary>
    ''' Action numbers are 1-based: number 1 returns IFACE_NAME plus ": " plus the first action
    ''' name. Numbers outside 1..Count return an empty string.
    ''' </summary>
    Default Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Get
            SetActions()
            If ActionNumber > 0 AndAlso ActionNumber <= actions.Count Then
                Return IFACE_NAME & ": " & actions(ActionNumber - 1) 'Make Actions number based
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Subtracts 1 from the number, so SubActionName(1) returns the first entry of subactions,
    ''' which is the placeholder; out-of-range numbers return "". ActionBuildUI uses the zero-based
    ''' list position as each item's value instead.
    ''' </summary>
    Public ReadOnly Property SubActionName(ByVal SubActionNumber As Integer) As String
        Get
            SetSubActions()
            If SubActionNumber > 0 AndAlso SubActionNumber <= subactions.Count Then
                Return subactions(SubActionNumber - 1) 'Make SubActions number based
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds one trigger group whose two subtriggers are keyed 1 (any light on) and 2 (any light
    ''' off), matching the SubTANumber checks in TriggerTrue and TriggerFormatUI.
    ''' </summary>
    Public Sub SetTriggers()
        Dim trigger As New classes.trigger
        If triggers.Count = 0 Then
            Dim key As Object = 1
            trigger.Add(key, "Any light in group is on")
            key = 2
            trigger.Add(key, "Any light in group is off")
            triggers.Add(trigger, "Hue lights ")
        End If
    End Sub

    ''' <summary>
    ''' True once SetTriggers has filled the collection.
    ''' </summary>
    Public ReadOnly Property HasTriggers() As Boolean
        Get
            SetTriggers()
            Return IIf(triggers.Count > 0, True, False)
        End Get
    End Property

    Public Function TriggerCount() As Integer
        SetTriggers()
        Return triggers.Count
    End Function

    ''' <summary>
    ''' Returns the number of subtriggers in a valid trigger group, or 0 when the trigger number
    ''' fails ValidTrig or the entry is Nothing.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Get
            If ValidTrig(TriggerNumber) Then
                Dim trig As classes.trigger = triggers(TriggerNumber)
                If Not trig Is Nothing Then
                    Return trig.Count
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Trigger numbers are shown as IFACE_NAME plus ": " plus the entry at TriggerNumber - 1. Any
    ''' number ValidTrig rejects returns "".
    ''' </summary>
    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        Get
            If Not ValidTrig(TriggerNumber) Then Return ""
            Return IFACE_NAME & ": " & triggers(TriggerNumber - 1) 'Make Subtriggers number based
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Get
            If ValidSubTrig(TriggerNumber, SubTriggerNumber) Then
                Dim trig As classes.trigger = triggers(TriggerNumber)
                Return IFACE_NAME & ": " & trig(SubTriggerNumber - 1) 'Make Triggers number based
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Accepts only trigger number 1 within range. Outside 1..Count the function ends without a
    ''' Return and yields the Boolean default, False.
    ''' </summary>
    Friend Function ValidTrig(ByVal TrigIn As Integer) As Boolean
        SetTriggers()
        If TrigIn > 0 AndAlso TrigIn <= triggers.Count Then
            If TrigIn = 1 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' True only when both numbers are in range: 1..triggers.Count, then 1..Count of the selected
    ''' trigger. Otherwise it falls through to the default False.
    ''' </summary>
    Public Function ValidSubTrig(ByVal TrigIn As Integer, ByVal SubTrigIn As Integer) As Boolean
        Dim trig As classes.trigger = Nothing
        If TrigIn > 0 AndAlso TrigIn <= triggers.Count Then
            trig = triggers(TrigIn)
            If Not trig Is Nothing Then
                If SubTrigIn > 0 AndAlso SubTrigIn <= trig.Count Then
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs a configured event action. The serialized action is loaded into the shared collection,
    ''' its keys are read into locals by prefix, and then the SubTANumber selects the behaviour.
    ''' Light and scene changes run on new threads through WaitEventThread so the optional wait does
    ''' not block the caller. Exceptions are logged, and the function still returns True.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Dim key As String
        Dim UID = ActInfo.UID.ToString
        Dim thread As Threading.Thread
        Dim refLight As Integer = -1
        Dim cmdLights As String = ""
        Dim Hue = ""
        Dim Sat = ""
        Dim CT = ""
        Dim xValue = ""
        Dim yValue = ""
        Dim Transition = ""
        Dim Bri = ""
        Dim Scene = ""
        Dim WaitTimer As TimeSpan = TimeSpan.Zero
        Dim Preset = ""
        Dim Animation = ""
        Dim AnimationEnd As Integer = 0
        Dim AnimationEndTime = ""
        Dim ColorloopSpeed = ""
        Dim Effect = ""
        Dim Alert = ""
        Dim PausePolling As TimeSpan = TimeSpan.Zero

        Log("HandleAction was called", LogLevel.Debug)
        Try
            If ActInfo.DataIn IsNot Nothing Then
                ' Without DataIn there is nothing to execute, and the action reports False. This
                ' is the only path that returns False.
                DeSerializeObject(ActInfo.DataIn, action)
            Else
                Return False
            End If
            ' Keys are matched by substring: prefix plus UID, with the control's unique suffix
            ' following. Select Case True takes the first matching case, so case order matters
            ' where one prefix contains another.
            For Each key In action.Keys()
                Select Case True
                    Case InStr(key, "Light_" & UID) > 0
                        cmdLights = action(key)
                    Case InStr(key, "Preset_" & UID) > 0
                        Preset = action(key)
                    Case InStr(key, "Bri_" & UID) > 0
                        Bri = action(key)
                    Case InStr(key, "Hue_" & UID) > 0
                        Hue = action(key)
                    Case InStr(key, "Sat_" & UID) > 0
                        Sat = action(key)
                    Case InStr(key, "CT_" & UID) > 0
                        CT = action(key)
                    Case InStr(key, "xValue_" & UID) > 0
                        xValue = action(key)
                    Case InStr(key, "yValue_" & UID) > 0
                        yValue = action(key)
                    Case InStr(key, "Transition_" & UID) > 0
                        Transition = action(key)
                    Case InStr(key, "Scene_" & UID) > 0
                        Scene = action(key)
                    Case InStr(key, "WaitTimer_" & UID) > 0
                        WaitTimer = TimeSpan.Parse(action(key))
                    Case InStr(key, "Animation_" & UID) > 0
                        Animation = action(key)
                    Case InStr(key, "AnimationEnd_" & UID) > 0
                        AnimationEnd = action(key)
                    Case InStr(key, "AnimationEndTime_" & UID) > 0
                        AnimationEndTime = action(key)
                    Case InStr(key, "PausePolling_" & UID) > 0
                        PausePolling = TimeSpan.Parse(action(key))
                    Case InStr(key, "ColorloopSpeed_" & UID) > 0
                        ColorloopSpeed = action(key)
                    ' "cb_ShortAlert_" keys also contain "ShortAlert_", so this empty case must
                    ' come first to keep their value out of Alert.
                    Case InStr(key, "cb_ShortAlert_" & UID) > 0
                    Case InStr(key, "ShortAlert_" & UID) > 0
                        Alert = action(key)
                    Case Else
                End Select
            Next

            ' Set Lights builds one StateSet and hands it, with the light ref and the wait time,
            ' to a new thread.
            If ActInfo.SubTANumber = 1 Then ' Set Lights
                ' An empty light selection becomes Nothing, and CInt(Nothing) later gives 0, the
                ' ref ActionBuildUI treats as the whole-house option. A ref that no longer exists
                ' is only logged; the action still runs.
                If cmdLights = "" Then
                    cmdLights = Nothing
                ElseIf hs.GetDeviceByRef(CInt(cmdLights)) Is Nothing Then
                    Log("HandleAction:error device with reference " & cmdLights & " does not exist, please correct in event " & hs.Event_Info(ActInfo.evRef).Event_Name, LogLevel.Normal)
                End If
                Dim Lightstate As New StateSet
                ' A preset replaces the whole state with PresetStateSet values; the individual
                ' hue, saturation, CT and xy fields are read only when no preset is chosen.
                ' Brightness, colorloop, alert and transition below are still applied on top of
                ' either.
                If Preset <> "none" And Preset <> "" Then
                    Lightstate = PresetStateSet(Preset) 'set to presetvalues
                Else
                    'OK, no preset selected, now fill the values in the lightstate
                    If Hue <> "" Then Lightstate.hue = CInt(Hue)
                    If Sat <> "" Then Lightstate.sat = CInt(Sat)
                    If CT <> "" Then Lightstate.ct = CInt(CT)
                    ' xy is set only when both coordinates are present, and each is added to the
                    ' state's xy list in x, y order.
                    If xValue <> "" And yValue <> "" Then
                        Lightstate.xy.Add(CDbl(xValue))
                        Lightstate.xy.Add(CDbl(yValue))
                    End If
                End If

                If TrSwitchAll.TraceVerbose Then Log("triggering Set Lights at " & Now, LogLevel.Verbose)
                ' Brightness "0" means switch off (on = False). A positive value sets bri and
                ' leaves on untouched, so "120" dims to 120 without an explicit on.
                If Bri <> "" Then
                    If CInt(Bri) > 0 Then
                        Lightstate.bri = CInt(Bri)
                    End If
                    If CInt(Bri) = 0 Then
                        Lightstate.on = False
                    End If
                End If
                ' Any colorloop speed also sets effect to "colorloop", so entering a speed starts
                ' the loop.
                If ColorloopSpeed <> "" Then
                    Lightstate.colorloopspeed = CInt(ColorloopSpeed)
                    Lightstate.effect = "colorloop"
                End If
                If Alert = "checked" Then Lightstate.alert = "select"
                ' Transition time is in tenths of a second, as the UI tooltip says. Negative
                ' values are skipped, so the light's default transition applies.
                If Transition <> "" AndAlso CDbl(Transition) >= 0 Then Lightstate.transitiontime = CInt(Transition)
                ' The wait time is converted to milliseconds: 1 minute 30 seconds gives 90000. The
                ' lambda captures the locals, and the thread is started without being joined.
                thread = New Threading.Thread(Sub() WaitEventThread(CInt(WaitTimer.TotalSeconds * 1000), Nothing, CInt(cmdLights), Lightstate))
                thread.Start()
                Return True
            End If

            ' A scene name known to GetScene runs directly. Otherwise the value is treated as the
            ' ID of a scene row in MyBridgeSceneTable.
            If ActInfo.SubTANumber = 2 Then ' Set Scene
                If TrSwitchAll.TraceVerbose Then Log("triggering Set scene at " & Now, LogLevel.Verbose)
                If GetScene(Scene) IsNot Nothing Then 'set scene that is defined on the bridge by its from hue app generated name
                    thread = New Threading.Thread(Sub() WaitEventThread(CInt(WaitTimer.TotalSeconds * 1000), Scene, Nothing, Nothing))
                    thread.Start()
                Else 'scene is defined by user in the plugin config
                    ' Only the first row with that ID is used (Exit For). The scene is applied to
                    ' group "0" of that row's bridge, and only when BridgeSupplier reports the
                    ' supplier string checked here; for other bridges nothing is sent.
                    For Each rwScene As HueDataSet.MyBridgeSceneTableRow In MyBridgeSceneTable.Select("ID='" & Scene & "'")
                        Dim refWholeHouse = MyGroupsTable.FindByBridgeSerialID(rwScene.BridgeSerial, "0").Ref
                        If BridgeSupplier(rwScene.BridgeSerial) = "Philips" Then
                            Dim state As New StateSet With {.scene = Scene}
                            thread = New Threading.Thread(Sub() WaitEventThread(CInt(WaitTimer.TotalSeconds * 1000), "", refWholeHouse, state))
                            thread.Start()
                        Else
                            ' we must disable the scenes that are defined by jowihue as previously defined on deconz we create scenes on all groups and this is too much
                        End If
                        Exit For
                    Next
                End If
                Return True
            End If

            ' For stretched animations the baseline end is reset before starting: AnimationEnd 1
            ' uses sunset, 2 uses sunrise, and 3 uses the stored end time. Unknown animation names
            ' are only logged.
            If ActInfo.SubTANumber = 3 Then ' Start Animation
                If TrSwitchAll.TraceVerbose Then Log("triggering start animation at " & Now, LogLevel.Verbose)
                If Animations.ContainsKey(Animation) Then
                    'check if this animation has stretching and if so correct the baseline time
                    If Animations(Animation).Stretch Then
                        If AnimationEnd = 1 Then SetAnimationBaseLineTime(Animation, "sunset")
                        If AnimationEnd = 2 Then SetAnimationBaseLineTime(Animation, "sunrise")
                        If AnimationEnd = 3 Then SetAnimationBaseLineTime(Animation, AnimationEndTime)
                    End If
                    ExecuteAnimation(Animations(Animation))
                Else
                    Log("Animation " & Animation & " not found. Please check events", LogLevel.Normal)
                End If
            End If

            ' Stopping only sets StopRun on a running animation; nothing here waits for the
            ' animation to finish. A non-running or unknown animation is just logged.
            If ActInfo.SubTANumber = 4 Then 'Stop running Animation
                If TrSwitchAll.TraceVerbose Then Log("triggering stop animation on " & Now, LogLevel.Verbose)
                If Animations.ContainsKey(Animation) Then
                    If Animations(Animation).Running Then
                        Animations(Animation).StopRun = True
                        Log("Animation " & Animation & " signaled to end", LogLevel.Normal)
                    Else
                        Log("Animation " & Animation & " not running, skipped", LogLevel.Debug)
                    End If
                Else
                    Log("Animation " & Animation & " not found. Please check events", LogLevel.Normal)
                End If
            End If

            ' Sets PollingPaused and delays every bridge cache timer, of both kinds, by the chosen
            ' period. For example, 1 hour 30 minutes gives 5400000 ms. The log line shows only the
            ' hour and minute parts.
            If ActInfo.SubTANumber = 5 Then 'Stop polling
                If TrSwitchAll.TraceVerbose Then Log("triggering stop polling at " & Now, LogLevel.Verbose)
                Log("Pause polling for " & IIf(PausePolling.Hours > 0, PausePolling.Hours & " Hour, ", "") & IIf(PausePolling.Minutes > 0, PausePolling.Minutes & " minutes", ""), LogLevel.Normal)
                PollingPaused = True
                For Each ThisBridge In HueBridgeCaches.Values
                    ThisBridge.ChangeTimer(PausePolling.TotalMilliseconds, 0)
                Next
                For Each ThisBridge In DeConzBridgeCaches.Values
                    ThisBridge.ChangeTimer(PausePolling.TotalMilliseconds, 0)
                Next
            End If
        Catch ex As Exception
            ' Errors are logged without detail, and execution falls through to Return True.
            Log(ex.Message, LogLevel._Error)
        End Try

        ' Reached after the animation and pause branches, after an exception, and for an
        ' unrecognised SubTANumber.
        Return True
    End Function

    ''' <summary>
    ''' Decides whether an action has enough data to be saved, using the same prefix-matching loop
    ''' as HandleAction. cnt counts set values, such as a preset, a positive brightness, hue or a
    ''' scene. Each SubTANumber then has its own rule. Without DataIn the result stays False.
    ''' </summary>
    Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Dim result As Boolean = False
        Dim key As String
        Dim cnt As Integer = 0
        Dim cntrequired As Integer = 2
        Dim UID As String
        Dim Animation As String = ""
        Dim WaitTimerPresent As Boolean = False
        Dim ansbri As String = 0
        Dim ansAnimEnd As String = ""
        UID = ActInfo.UID.ToString
        Dim xChanged As String = ""
        Dim yChanged As String = ""
        Dim kelvinchanged As Boolean = False
        Dim PausePollingTime As TimeSpan = TimeSpan.Zero
        Dim noPreset As Boolean = False
        If ActInfo.DataIn IsNot Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
            For Each key In action.Keys()
                Select Case True
                    ' Set only when a light or group was selected. Set Lights returns False while
                    ' it is still False.
                    Case InStr(key, "Light_" & UID) > 0 AndAlso action(key) <> ""
                        noPreset = True
                    Case InStr(key, "Preset_" & UID) > 0 AndAlso action(key) <> ""
                        If action(key) <> "none" And action(key) <> "" Then
                            cnt += 1
                        End If
                    Case InStr(key, "Bri_" & UID) > 0 AndAlso action(key) <> ""
                        If CInt(action(key)) > 0 Then cnt += 1
                    Case InStr(key, "Hue_" & UID) > 0 AndAlso action(key) <> ""
                        cnt += 1
                    Case InStr(key, "Sat_" & UID) > 0 AndAlso action(key) <> ""
                        cnt += 1
                    ' Unlike the cases around it, this case has no non-empty guard, and CT counts
                    ' only when its value is positive.
                    Case InStr(key, "CT_" & UID) > 0
                        If CInt(action(key)) > 0 Then cnt += 1
                    Case InStr(key, "xValue_" & UID) > 0 AndAlso action(key) <> ""
                        xChanged = action(key)
                        kelvinchanged = True
                        cnt += 1
                    Case InStr(key, "yValue_" & UID) > 0 AndAlso action(key) <> ""
                        yChanged = action(key)
                        kelvinchanged = True
                        cnt += 1
                    Case InStr(key, "ColorloopSpeed_" & UID) > 0 AndAlso action(key) <> ""
                        cnt += 1
                    Case InStr(key, "ShortAlert_" & UID) > 0 AndAlso action(key) <> ""
                        cnt += 1
                    Case InStr(key, "Scene_" & UID) > 0 AndAlso action(key) <> ""
                        cnt += 1
                    Case InStr(key, "Animation_" & UID) > 0 AndAlso action(key) <> ""
                        Animation = action(key)
                    Case InStr(key, "WaitTimer_" & UID) > 0 AndAlso action(key) <> ""
                        WaitTimerPresent = True
                    Case InStr(key, "AnimationEnd_" & UID) > 0
                        ansbri = action(key)
                    Case InStr(key, "AnimationEndTime_" & UID) > 0
                        ansAnimEnd = action(key)
                    Case InStr(key, "PausePolling_" & UID) > 0
                        PausePollingTime = TimeSpan.Parse(action(key))
                End Select
            Next
            ' Set Lights needs a selected light, at least one counted setting, and both x and y
            ' whenever either one is given. For example, a light with only x = "0.3" returns
            ' False.
            If ActInfo.SubTANumber = 1 Then ' Set Lights
                If Not noPreset Then Return False 'no lights
                If cnt = 0 Then Return False
                If kelvinchanged And (xChanged = "" OrElse yChanged = "") Then Return False
                If cnt >= 1 Then Return True
                Return False
            End If

            If ActInfo.SubTANumber = 2 Then ' Set Scene
                If cnt >= 1 Then Return True
                Return False
            End If

            ' Stretched animations need an end choice: 1 or 2 is enough, while 3 also needs an end
            ' time. An AnimationEnd of 0, the initial "0", skips the check and returns True, as
            ' does any non-stretched animation that exists.
            If ActInfo.SubTANumber = 3 Then ' Start Animation
                If Animation <> "" AndAlso Animations.ContainsKey(Animation) Then
                    If Animations(Animation).Stretch Then
                        If CDbl(ansbri) > 0 Then
                            If CDbl(ansbri) < 3 Then Return True
                            If ansAnimEnd <> "" Then Return True
                            Return False
                        End If
                    End If
                    Return True
                Else
                    Return False
                End If
            End If

            If ActInfo.SubTANumber = 4 Then 'Stop running Animation
                If Animation <> "" Then Return True
            End If

            If ActInfo.SubTANumber = 5 Then 'Stop polling
                If PausePollingTime.TotalMilliseconds > 0 Then Return True
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds the HTML for an action in the event editor. The subaction drop list is always shown
    ''' first, and the controls for the chosen SubTANumber follow. Drop lists post back on change,
    ''' so the page is rebuilt after every selection, and the capability flags below decide which
    ''' colour fields the selected light shows. Control ids are prefix plus UID plus sUnique, the
    ''' same prefixes that ActionProcessPostUI and the reader methods match.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Dim UID As String = ActInfo.UID.ToString
        Dim stb As New StringBuilder
        Dim key As String

        ' bCD is True when at least one deCONZ bridge cache exists. It is one of the three
        ' conditions for offering the colorloop field.
        Dim bCant As Integer = If(DeConzBridgeCaches.Count <= 0, 0, 1)
        Dim SI As Scheduler.Classes.DeviceClass
        Dim bCD As Boolean = If(bCant, True, False)
        Dim ActDimL As Boolean = False
        Dim ActCT As Boolean = False
        Dim ActDimV As Boolean = False

        Dim drpLight As clsJQuery.jqDropList
        Dim drpPreset As clsJQuery.jqDropList
        Dim drpSubActions As clsJQuery.jqDropList
        Dim tmrWaitTimer As New clsJQuery.jqTimeSpanPicker("WaitTimer_" & UID & sUnique, "After waiting:", Pagename, True)

        Dim iLight As Integer = -1
        Dim sHue As String = ""
        Dim sSat As String = ""
        Dim sCT As String = ""
        Dim Preset As String = ""
        Dim sBri As String = ""
        Dim sx As String = ""
        Dim sy As String = ""
        Dim sTransition As String = ""
        Dim sColorloopSpeed As String = ""
        Dim sAlert As String = ""
        Dim sScene As String = ""
        Dim stmr As TimeSpan = TimeSpan.Zero
        ' These boxes all start at 0; their real defaults are set from the stored values further
        ' down, before Build is called.
        Dim txtBri As New clsJQuery.jqTextBox("Bri_" & UID & sUnique, "text", 0, Pagename, 5, True)
        Dim txtHue As New clsJQuery.jqTextBox("Hue_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtSat As New clsJQuery.jqTextBox("Sat_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtCT As New clsJQuery.jqTextBox("CT_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtKelvin As New clsJQuery.jqTextBox("Kelvin_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtX As New clsJQuery.jqTextBox("xValue_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtY As New clsJQuery.jqTextBox("yValue_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtTransition As New clsJQuery.jqTextBox("Transition_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim txtColorloopSpeed As New clsJQuery.jqTextBox("ColorloopSpeed_" & UID & sUnique, "text", 0, Pagename, 3, True)
        Dim chkAlert As New clsJQuery.jqCheckBox("ShortAlert_" & UID & sUnique, "Blink once", Pagename, True, True)

        Dim sAnimation As String = ""
        Dim AnimationEnd As New clsJQuery.jqRadioButton("AnimationEnd_" & UID & sUnique, Pagename, True)
        Dim AnimationEndTime As New clsJQuery.jqTimePicker("AnimationEndTime_" & UID & sUnique, "Select endtime ", Pagename, True)
        Dim AnimationEndPresent As String = ""
        Dim AnimationEndValue As String = 0
        Dim PausePolling As TimeSpan = TimeSpan.Zero
        If TrSwitchAll.TraceVerbose Then Log("ActionBuildUI: UID:" & UID & " TAnumber:" & ActInfo.TANumber & " SubTANumber:" & ActInfo.SubTANumber & " Instance: " & ActInfo.Instance & " sUnique:" & sUnique, LogLevel.Verbose)

        Try
            ' Without stored data the shared action collection is replaced by an empty one, so
            ' values from another action do not show up as defaults.
            If ActInfo.DataIn IsNot Nothing Then
                DeSerializeObject(ActInfo.DataIn, action)
            Else
                action = New classes.action

            End If

            For Each key In action.Keys()
                Select Case True
                    Case InStr(key, "Light_" & UID) > 0
                        iLight = action(key)
                    Case InStr(key, "Preset_" & UID) > 0
                        Preset = action(key)
                    Case InStr(key, "Bri_" & UID) > 0
                        sBri = action(key)
                    Case InStr(key, "Hue_" & UID) > 0
                        sHue = action(key)
                    Case InStr(key, "Sat_" & UID) > 0
                        sSat = action(key)
                    Case InStr(key, "CT_" & UID) > 0
                        sCT = action(key)
                    Case InStr(key, "xValue_" & UID) > 0
                        sx = action(key)
                    Case InStr(key, "yValue_" & UID) > 0
                        sy = action(key)
                    Case InStr(key, "Transition_" & UID) > 0
                        sTransition = action(key)
                    Case InStr(key, "Scene_" & UID) > 0
                        sScene = action(key)
                    Case InStr(key, "WaitTimer_" & UID) > 0
                        stmr = TimeSpan.Parse(action(key))
                    Case InStr(key, "Animation_" & UID) > 0
                        sAnimation = action(key)
                    Case InStr(key, "AnimationEnd_" & UID) > 0
                        AnimationEndValue = action(key)
                    Case InStr(key, "AnimationEndTime_" & UID) > 0
                        AnimationEndPresent = action(key)
                    Case InStr(key, "PausePolling_" & UID) > 0
                        PausePolling = TimeSpan.Parse(action(key))
                    Case InStr(key, "ColorloopSpeed_" & UID) > 0
                        sColorloopSpeed = action(key)
                    Case InStr(key, "cb_ShortAlert_" & UID) > 0
                    Case InStr(key, "ShortAlert_" & UID) > 0
                        sAlert = action(key)
                    Case Else
                End Select
            Next

            ' Items get values 0..5 in list order, and the item whose value equals the current
            ' SubTANumber is preselected; choosing one posts back "Subactions_" with the new
            ' number.
            drpSubActions = New clsJQuery.jqDropList("Subactions_" & UID & sUnique, Pagename, True) With {.autoPostBack = True}
            Dim i As Integer = 0
            If subactions.Count = 0 Then SetSubActions()
            For Each dscrp In subactions.Keys()
                drpSubActions.AddItem(dscrp, CStr(i), (ActInfo.SubTANumber = i))
                i += 1
            Next
            stb.Append(drpSubActions.Build() & "<br><br>")

            ' Until a subaction is chosen, only the drop list is returned.
            If ActInfo.SubTANumber = 0 Then Return stb.ToString


            If ActInfo.SubTANumber = 1 Then ' lights selection

                drpLight = New clsJQuery.jqDropList("Light_" & UID & sUnique, Pagename, True)
                drpPreset = New clsJQuery.jqDropList("Preset_" & UID & sUnique, Pagename, True)
                Dim MyDeviceSortedList As New SortedDictionary(Of String, Integer)
                Log("lightreference:" & CStr(iLight), LogLevel.Debug)

                ActDimL = False
                ActCT = False
                ActDimV = False

                ' Lights are listed under the label "Location Location2 Name" in sorted order. A
                ' second device with the same label is logged and left out. For the selected
                ' light, the deCONZ flag, a nonzero RefHue and a nonzero RefCT set ActDimL, ActCT
                ' and ActDimV.
                For Each rwLight As HueDataSet.MyLightsTableRow In MyLightsTable.Rows
                    Dim el = rwLight.Ref
                    If el Then
                        SI = hs.GetDeviceByRef(el)
                        If MyDeviceSortedList.ContainsKey(SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs)) Then
                            Log("duplicate key!!! " & SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs), LogLevel.Normal)
                            Log("duplicate key!!! " & SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs) & " refs " & el & " and " & MyDeviceSortedList(SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs)), LogLevel.Normal)
                        Else
                            MyDeviceSortedList.Add(SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs), el)
                            If iLight = el Then
                                If rwLight.MyBridgesTableRow.deCONZ Then ActDimL = True
                                If rwLight.RefHue Then ActCT = True
                                If rwLight.RefCT Then ActDimV = True
                            End If
                        End If
                    End If
                Next
                ' Groups share the same sorted list and labelling; the row with Ref 0 is skipped.
                ' A group row whose flags cannot be read is logged as needing removal and stays in
                ' the list.
                For Each rwGroup As HueDataSet.MyGroupsTableRow In MyGroupsTable.Rows
                    If rwGroup.Ref = 0 Then Continue For
                    Dim el = rwGroup.Ref
                    SI = hs.GetDeviceByRef(el)
                    If MyDeviceSortedList.ContainsKey(SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs)) Then
                        Log("duplicate key!!! " & SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs) & " at refs " & el & " and " & MyDeviceSortedList(SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs)), LogLevel.Normal)
                        Log("Pleas rename or remove one of these devices", LogLevel.Normal)

                    Else
                        MyDeviceSortedList.Add(SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs), el)
                        Try
                            If el = iLight Then
                                If rwGroup.MyBridgesTableRow.deCONZ Then ActDimL = True
                                If rwGroup.RefHue Then ActCT = True
                                If rwGroup.RefCT Then ActDimV = True
                            End If
                        Catch ex As Exception
                            Log("grouprow needs removing :" & rwGroup.Name, LogLevel.Normal)
                        End Try
                    End If
                Next
                ' Ref 0 is the whole-house selection; it turns on every capability flag, so all
                ' colour fields are offered.
                If iLight = 0 Then 'special option whole house
                    ActDimL = True
                    ActCT = True
                    ActDimV = True
                End If

                ' Items are added in label order, with the device ref as the value, and the stored
                ' light ref preselects its entry.
                For Each devicename In MyDeviceSortedList.Keys
                    drpLight.AddItem(devicename, MyDeviceSortedList(devicename), iLight = MyDeviceSortedList(devicename))
                Next
                MyDeviceSortedList = Nothing 'release memory
                drpLight.autoPostBack = True
                stb.Append("Light or Group")
                stb.Append(drpLight.Build & "<br><br>")
                drpPreset.autoPostBack = True
                drpPreset.AddItem("<no selection>", "none", False)
                ' Presets with a non-empty name are listed as "group - name", sorted by preset
                ' group and then name. The value stored is the preset name, which HandleAction
                ' passes to PresetStateSet.
                For Each rwPresets As HueDataSet.MyPresetsTableRow In MyPresetsTable.Select("name <> ''", "presetgroup asc, name asc")
                    drpPreset.AddItem(rwPresets.presetgroup & " - " & rwPresets.Name, rwPresets.Name, rwPresets.Name = Preset)
                Next
                drpPreset.id = "oPreset"
                stb.Append("Preset")
                stb.Append(drpPreset.Build & "<br><br>")

                Dim errmsg As String = "Please enter a value between 0(=off) and 254"
                txtBri.defaultText = sBri
                txtBri.toolTip = errmsg
                stb.Append(" Brightness")
                stb.Append(txtBri.Build())
                txtTransition.defaultText = sTransition
                txtTransition.toolTip = "please enter a time in 1/10th of seconds"
                stb.Append(" Transitiontime")
                chkAlert.checked = If(sAlert = "checked", 1, 0)
                chkAlert.toolTip = "Select to flash the light only"
                stb.Append(txtTransition.Build() & chkAlert.Build() & "<br><br>")
                'start colorloop
                If Preset = "none" OrElse Preset = "" Then
                    ' Colorloop needs a deCONZ cache (bCD), a deCONZ bridge for the selected
                    ' device (ActDimL) and hue support (ActCT). Once a speed is stored, the hue,
                    ' saturation, Kelvin and xy fields below are hidden.
                    If bCD And ActDimL And ActCT Then
                        stb.Append("start colorloop at tread ")
                        txtColorloopSpeed.defaultText = sColorloopSpeed
                        txtColorloopSpeed.toolTip = "enter a value between 1 (fast) and 255 (slow)"
                        stb.Append(txtColorloopSpeed.Build() & "<br><br>")
                    End If
                    If sColorloopSpeed = "" Then
                        If ActCT Then
                            txtHue.defaultText = sHue
                            txtHue.toolTip = "Please enter a value between 0 and 65535"
                            stb.Append(" Hue")
                            stb.Append(txtHue.Build())
                            txtSat.defaultText = sSat
                            txtSat.toolTip = errmsg
                            stb.Append(" Saturation")
                            stb.Append(txtSat.Build() & "<br><br>")

                        End If
                        ' The stored CT is converted back to Kelvin for display through
                        ' ConvertColor; ActionProcessPostUI converts the posted Kelvin to CT the
                        ' other way.
                        If ActDimV Then
                            stb.Append(" Kelvin colourtemperature: ")
                            Dim kelvin = ""
                            If sCT <> "" Then
                                Dim c As New ConvertColor
                                c.CT = CInt(sCT)
                                kelvin = c.Kelvin
                            End If
                            txtKelvin.defaultText = kelvin
                            txtKelvin.toolTip = "enter a value in Kelvin between 2000K and 6500K"
                            stb.Append(txtKelvin.Build() & "<br><br>")
                        End If

                        ' xy fields need both hue support and colour-temperature support on the
                        ' selected device.
                        If ActCT And ActDimV Then
                            stb.Append(" x value ")
                            txtX.defaultText = sx
                            txtX.toolTip = "Enter a value between 0 and 1"
                            stb.Append(txtX.Build())
                            stb.Append(" y value ")
                            txtY.defaultText = sy
                            txtY.toolTip = "Enter a value between 0 and 1"
                            stb.Append(txtY.Build() & "<br><br>")
                        End If
                    End If
                End If


                tmrWaitTimer.defaultTimeSpan = stmr
                tmrWaitTimer.showSeconds = True
                tmrWaitTimer.showDays = False
                stb.Append(tmrWaitTimer.Build())

                ' Only the first matching case adds a message. Complete xy overrides hue,
                ' saturation and CT; a lone x or y gets a warning; CT overrides hue and
                ' saturation. These messages describe the precedence the settings are meant to
                ' follow.
                Select Case True
                    Case sx <> "" And sy <> ""
                        If (sSat <> "" Or sHue <> "") OrElse sCT <> "" Then
                            stb.Append("<br><br></td></tr><td class='event_Message' align='left' colspan='20' style=' white-space: nowrap;'>Only x,y setting will be performed. Hue/Sat settings or colour temperature is ignored)")
                        End If
                    Case (sx <> "" And sy = "") OrElse (sx = "" And sy <> "")
                        stb.Append("<br><br></td></tr><td class='event_Message' align='left' colspan='20' style=' white-space: nowrap;'>When using xy setting, both x and y need to hold a value")
                    Case sCT <> "" And (sSat <> "" OrElse sHue <> "")
                        stb.Append("<br><br></td></tr><td class='event_Message' align='left' colspan='20' style=' white-space: nowrap;'>Only colour temperature setting will be performed. Hue/Sat settings will be ignored)")
                End Select

                Return stb.ToString
            End If


            ' The scene list combines two sources. MyScenesTable rows use the scene name as the
            ' value, and MyBridgeSceneTable rows use their ID. HandleAction tries GetScene first
            ' and then the ID lookup, so both kinds resolve.
            If ActInfo.SubTANumber = 2 Then 'set scene
                sHue = ""
                sSat = ""
                sCT = ""
                sx = ""
                sy = ""
                sTransition = ""
                sBri = ""
                tmrWaitTimer.defaultTimeSpan = stmr
                tmrWaitTimer.showSeconds = True
                tmrWaitTimer.showDays = False

                Dim drpScene As New clsJQuery.jqDropList("Scene_" & UID & sUnique, Pagename, True) With {.autoPostBack = True}

                drpLight = drpScene
                Log("lightreference:" & CStr(iLight), LogLevel.Debug)
                For Each rwScene As DataRow In MyScenesTable.Rows
                    Dim name As String = rwScene("name")
                    drpLight.AddItem(name, name, name = sScene)
                Next
                For Each rwScene As HueDataSet.MyBridgeSceneTableRow In MyBridgeSceneTable.Rows
                    ' Bridge scenes whose ID starts with "Lanvalin" are left out of the list.
                    If Not rwScene.ID.StartsWith("Lanvalin") Then  'we hide all scenes that start with lanvalin as those are auto generated
                        drpLight.AddItem(rwScene.name, rwScene.ID, rwScene.ID = sScene)
                    End If
                Next

                stb.Append("Select Scene:")
                stb.Append(drpLight.Build)
                stb.Append(tmrWaitTimer.Build())


                Return stb.ToString

            End If

            ' With no stored choice, the first animation is preselected so the end-time controls
            ' can be judged immediately. A stored name that no longer exists shows a warning
            ' instead.
            If ActInfo.SubTANumber = 3 Then ' select animation

                Dim drpAnimation As New clsJQuery.jqDropList("Animation_" & UID & sUnique, Pagename, True) With {.autoPostBack = True}
                drpLight = drpAnimation
                If sAnimation = "" And Animations.Count > 0 Then sAnimation = Animations.Keys(0)
                For Each AnimationName As String In Animations.Keys
                    drpLight.AddItem(AnimationName, AnimationName, AnimationName = sAnimation)
                Next
                stb.Append("Select Animation:")
                stb.Append(drpLight.Build)
                If sAnimation > "" Then
                    If Animations.ContainsKey(sAnimation) Then
                        If Animations(sAnimation).Stretch Then
                            stb.Append("<br> Select endtime: <br>")
                            AnimationEnd.values.Add("Sunset", "1")
                            AnimationEnd.values.Add("Sunrise", "2")
                            AnimationEnd.values.Add("Set time", "3")
                            AnimationEnd.checked = AnimationEndValue
                            stb.Append(AnimationEnd.Build)
                            If AnimationEndValue = 3 Then
                                stb.Append("<br>")
                                AnimationEndTime.showSeconds = False
                                ' The time picker uses 24-hour input when the current culture's
                                ' short time pattern contains "H". For example, "HH:mm" gives
                                ' 24-hour input and "h:mm tt" gives AM/PM.
                                If InStr(Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortTimePattern, "H") > 0 Then
                                    AnimationEndTime.ampm = False
                                    If TrSwitchAll.TraceVerbose Then Log("Start Animation using 24 hour format - ShortDatePattern=" & Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortTimePattern, LogLevel.Verbose)
                                Else
                                    AnimationEndTime.ampm = True
                                    If TrSwitchAll.TraceVerbose Then Log("Start Animation using 12 hour format - ShortDatePattern=" & Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortTimePattern, LogLevel.Verbose)
                                End If
                                AnimationEndTime.defaultValue = AnimationEndPresent
                                stb.Append(AnimationEndTime.Build)
                            End If
                        End If
                    Else
                        stb.Append("Unknown Animation!, please correct")
                    End If
                End If

                Return stb.ToString
            End If

            ' Same preselection as Start Animation, without any end-time controls.
            If ActInfo.SubTANumber = 4 Then ' select animation to end

                Dim drpAnimation As New clsJQuery.jqDropList("Animation_" & UID & sUnique, Pagename, True) With {.autoPostBack = True}
                drpLight = drpAnimation
                If sAnimation = "" And Animations.Count > 0 Then sAnimation = Animations.Keys(0)
                For Each AnimationName As String In Animations.Keys
                    drpLight.AddItem(AnimationName, AnimationName, AnimationName = sAnimation)
                Next
                stb.Append("Select Animation to force end: ")
                stb.Append(drpLight.Build)

                Return stb.ToString
            End If

            ' The pause period picker hides days and seconds, so only hours and minutes can be
            ' entered. HandleAction and ActionFormatUI read the stored span back with
            ' TimeSpan.Parse.
            If ActInfo.SubTANumber = 5 Then 'pause polling action

                Dim tmrPausePolling As New clsJQuery.jqTimeSpanPicker("PausePolling_" & UID & sUnique, "Select period to stop:", Pagename, True)
                stb.Append("<br>")
                tmrPausePolling.showSeconds = False
                tmrPausePolling.showDays = False
                tmrPausePolling.defaultTimeSpan = PausePolling
                stb.Append(tmrPausePolling.Build)

                Return stb.ToString
            End If

        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        ' Reached for an unrecognised SubTANumber or after an exception, which is logged only when
        ' verbose tracing is on.
        Return ""
    End Function

    ''' <summary>
    ''' Merges posted event-editor values into the shared action collection and serializes it into
    ''' DataOut. Numeric fields are range-checked, and an invalid or empty entry removes its key
    ''' instead of storing it. A changed subaction is returned through TrigActInfo. An empty sResult
    ''' tells the caller the post succeeded; any text there is the error shown.
    ''' </summary>
    Public Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Dim ret As New HomeSeerAPI.IPlugInAPI.strMultiReturn
        Dim key As String
        Dim bCmd As Boolean = False
        Dim UID As String
        UID = ActInfo.UID.ToString
        ret.sResult = ""
        ' DataOut starts as the incoming data, so an empty post returns the action unchanged.
        ret.DataOut = ActInfo.DataIn
        ret.TrigActInfo = ActInfo
        If PostData Is Nothing Then
            Return ret
        End If
        If PostData.Count < 1 Then
            Return ret
        End If

        If Not ActInfo.DataIn Is Nothing Then
            DeSerializeObject(ActInfo.DataIn, action)
        End If

        Try
            For Each key In PostData.Keys()
                If key Is Nothing Then
                    Continue For
                End If

                If String.IsNullOrEmpty(key.Trim) = True Then
                    Continue For
                End If
                Select Case True
                    ' Changing the subaction only updates the returned TrigActInfo. Keys stored
                    ' for the previous subaction stay in the collection.
                    Case InStr(key, "Subactions_" & UID) > 0
                        ret.TrigActInfo.SubTANumber = CInt(PostData(key))

                    ' The checkbox helper key "cb_ShortAlert_" also contains "ShortAlert_", so it
                    ' is skipped here before the combined case below can store it.
                    Case InStr(key, "cb_ShortAlert_") > 0
                        Continue For

                    Case InStr(key, "Preset_" & UID) > 0, InStr(key, "ShortAlert_") > 0
                        action.Add(PostData(key), key)
                    Case InStr(key, "Light_" & UID) > 0
                        action.Add(PostData(key), key)
                    ' Hue must be numeric and strictly between 0 and 65536. "70000" and "0" are
                    ' both removed, and "40000" is stored.
                    Case InStr(key, "Hue_" & UID) > 0
                        If PostData(key) <> "" AndAlso IsNumeric(PostData(key)) Then
                            If CDbl(PostData(key)) > 0 And CDbl(PostData(key)) < 65536 Then
                                action.Add(PostData(key), key)
                            Else
                                action.Remove(key)
                            End If
                        Else
                            action.Remove(key)
                        End If
                    ' Saturation and colorloop speed accept values strictly between 0 and 256, so
                    ' 1..255 for whole numbers. For example, "0" removes the key and "128" stores
                    ' it.
                    Case InStr(key, "Sat_" & UID) > 0, InStr(key, "ColorloopSpeed_" & UID) > 0
                        If PostData(key) IsNot Nothing Then
                            If IsNumeric(PostData(key)) Then
                                If CDbl(PostData(key)) > 0 And CDbl(PostData(key)) < 256 Then
                                    action.Add(PostData(key), key)
                                Else
                                    action.Remove(key)
                                End If
                            Else
                                action.Remove(key)
                            End If
                        Else
                            action.Remove(key)
                        End If
                    ' Brightness accepts 0 up to but not including 255. "0" is kept because
                    ' HandleAction reads it as switch-off.
                    Case InStr(key, "Bri_" & UID) > 0
                        If PostData(key) IsNot Nothing Then
                            If IsNumeric(PostData(key)) Then
                                If CDbl(PostData(key)) >= 0 And CDbl(PostData(key)) < 255 Then
                                    action.Add(PostData(key), key)
                                Else
                                    action.Remove(key)
                                End If
                            Else
                                action.Remove(key)
                            End If
                        Else
                            action.Remove(key)
                        End If
                    ' A trailing "K" is stripped before the range check, which allows 2000..6500.
                    ' The value is converted through ConvertColor and stored as CT under the key
                    ' with "Kelvin_" replaced by "CT_". An empty box leaves any stored CT
                    ' untouched.
                    Case InStr(key, "Kelvin_" & UID) > 0
                        If PostData(key) <> "" Then
                            Dim kelvin As String = PostData(key).Replace("K", "")
                            If IsNumeric(kelvin) Then
                                If CInt(kelvin) > 1999 And CInt(kelvin) < 6501 Then
                                    Dim hc As New ConvertColor With {.Kelvin = PostData(key)}
                                    Dim ct As Integer = hc.CT
                                    action.Add(ct, key.Replace("Kelvin_", "CT_"))
                                Else
                                    action.Remove(key)
                                End If
                            Else
                                action.Remove(key)
                            End If
                        End If
                    ' Coordinates must be numeric and strictly inside 0..1, so "0" and "1" are
                    ' both rejected.
                    Case InStr(key, "xValue_" & UID) > 0, InStr(key, "yValue_" & UID) > 0
                        If IsNumeric(PostData(key)) Then
                            If CDbl(PostData(key)) > 0 And CDbl(PostData(key)) < 1 Then
                                action.Add(PostData(key), key)
                            Else
                                action.Remove(key)
                            End If
                        Else
                            action.Remove(key)
                        End If
                    ' Transition is stored only while Set Lights is the subaction, and accepts
                    ' values above -1 and below 10000, tenths of a second.
                    Case InStr(key, "Transition_" & UID) > 0 And ActInfo.SubTANumber = 1
                        If PostData(key) IsNot Nothing Then
                            If IsNumeric(PostData(key)) Then
                                If CDbl(PostData(key)) > -1 And CDbl(PostData(key)) < 10000 Then
                                    action.Add(PostData(key), key)
                                Else
                                    action.Remove(key)
                                End If
                            Else
                                action.Remove(key)
                            End If
                        Else
                            action.Remove(key)
                        End If
                    ' Scene, animation, end-method, end-time and pause keys are stored only when
                    ' the current subaction uses them. WaitTimer is stored for every subaction.
                    Case InStr(key, "Scene_" & UID) > 0 And ActInfo.SubTANumber = 2
                        action.Add(PostData(key), key)
                    Case InStr(key, "WaitTimer_" & UID) > 0
                        action.Add(PostData(key), key)
                    Case InStr(key, "Animation_" & UID) > 0 And (ActInfo.SubTANumber = 3 OrElse ActInfo.SubTANumber = 4)
                        action.Add(PostData(key), key)
                        bCmd = True
                    Case InStr(key, "AnimationEnd_" & UID) > 0 And ActInfo.SubTANumber = 3
                        action.Add(PostData(key), key)
                    Case InStr(key, "AnimationEndTime_" & UID) > 0 And ActInfo.SubTANumber = 3
                        action.Add(PostData(key), key)
                    Case InStr(key, "PausePolling_" & UID) > 0 And ActInfo.SubTANumber = 5
                        action.Add(PostData(key), key)
                    Case Else
                End Select
            Next

            ' A serialization failure is reported through sResult, and the action is not saved.
            If Not SerializeObject(action, ret.DataOut) Then
                ret.sResult = IFACE_NAME & " Error, Serialization failed. Signal Action not added."
                Return ret
            End If
        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Action UI of " & IFACE_NAME & ": " & ex.Message
            If TrSwitchAll.TraceVerbose Then Log(ret.sResult & vbCrLf & GetExceptionInfo(ex), LogLevel.Verbose)
            Return ret
        End Try
        ret.sResult = ""
        Return ret
    End Function


    ''' <summary>
    ''' Produces the one-line summary of an action shown in the event list, from the same keys
    ''' HandleAction reads. Errors are logged only under verbose tracing, and whatever text was
    ''' built before the error is returned.
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Dim stb As New StringBuilder
        Dim key As String
        Dim Preset As String = ""
        Dim iLight As String = ""
        Dim sHue As String = ""
        Dim sSat As String = ""
        Dim sCT As String = ""
        Dim sx As String = ""
        Dim sy As String = ""
        Dim sBri As String = ""
        Dim sTransition As String = ""
        Dim sScene As String = ""
        Dim sColorloopSpeed As String = ""
        Dim light As String = ""
        Dim sAlert As String = ""
        Dim UID As String
        Dim stmr As TimeSpan = TimeSpan.Zero
        Dim sAnimation As String = ""
        Dim AnimationEndMethod As Integer = 0
        Dim AnimationEndValue As String = ""
        Dim stmrPausePolling As TimeSpan = TimeSpan.Zero

        UID = ActInfo.UID.ToString
        Try
            If Not ActInfo.DataIn Is Nothing Then
                DeSerializeObject(ActInfo.DataIn, action)
            End If
            For Each key In action.Keys()
                Select Case True
                    Case InStr(key, "Preset_" & UID) > 0 And ActInfo.SubTANumber = 1
                        Preset = action(key)
                    Case InStr(key, "Light_" & UID) > 0 And ActInfo.SubTANumber = 1
                        iLight = action(key)
                    Case InStr(key, "Hue_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sHue = action(key)
                    Case InStr(key, "Bri_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sBri = action(key)
                    Case InStr(key, "Sat_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sSat = action(key)
                    Case InStr(key, "CT_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sCT = action(key)
                    Case InStr(key, "xValue_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sx = action(key)
                    Case InStr(key, "yValue_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sy = action(key)
                    Case InStr(key, "Transition_" & UID) > 0 And ActInfo.SubTANumber = 1
                        sTransition = action(key)
                    Case InStr(key, "Scene_" & UID) > 0 And ActInfo.SubTANumber = 2
                        sScene = action(key)
                    Case InStr(key, "WaitTimer_" & UID) > 0
                        stmr = TimeSpan.Parse(action(key))
                    Case InStr(key, "Animation_" & UID) > 0
                        sAnimation = action(key)
                    Case InStr(key, "AnimationEnd_" & UID) > 0
                        AnimationEndMethod = action(key)
                    Case InStr(key, "AnimationEndTime_" & UID) > 0
                        AnimationEndValue = action(key)
                    Case InStr(key, "PausePolling_" & UID) > 0 And ActInfo.SubTANumber = 5
                        stmrPausePolling = TimeSpan.Parse(action(key))
                    Case InStr(key, "ColorloopSpeed_" & UID) > 0
                        sColorloopSpeed = action(key)
                    Case InStr(key, "ShortAlert_" & UID) > 0
                        sAlert = action(key)
                    Case Else
                End Select
            Next
            Select Case ActInfo.SubTANumber
                Case 1 'set light
                    ' A nonzero light ref is shown with the same "Location Location2 Name" label
                    ' as the drop list, or as a red UNKNOWN DEVICE when the lookup throws.
                    If CDbl(iLight) <> 0 Then
                        'lights slot filled in
                        Try
                            Dim SI As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(CInt(iLight))
                            light = SI.Location(hs) & " " & SI.Location2(hs) & " " & SI.Name(hs)
                        Catch ex As Exception
                            light = "<FONT COLOR='red'><b>UNKNOWN DEVICE</b></FONT>"
                        End Try
                    End If
                    If Preset <> "none" AndAlso Preset <> "" Then
                        stb.Append("LanvalinHue start preset " & Preset & " on " & light)
                    Else
                        stb.Append("LanvalinHue set " & light)
                    End If
                    ' Brightness 0 is described as switching off, and any other value as the
                    ' target brightness, matching HandleAction.
                    If sBri <> "" Then stb.Append(If(CDbl(sBri) > 0, " bright to " & sBri, " switch off "))
                    If sHue <> "" Then stb.Append(" hue to " & sHue)
                    If sSat <> "" Then stb.Append(" saturation to " & sSat)
                    If sCT <> "" Then stb.Append(" colour temperature to " & sCT)
                    If sx <> "" And sy <> "" Then stb.Append(" Cie colourspace to " & sx & " , " & sy)
                    If sColorloopSpeed <> "" Then
                        ' The speed is put in bands: below 5 is very fast, below 15 fast, below 30
                        ' normal, below 120 slow, and anything else very slow. For example, 20
                        ' reads as "normal".
                        stb.Append(" Start colorloop in a " & If(CDbl(sColorloopSpeed) < 5, "very fast", If(CDbl(sColorloopSpeed) < 15, "fast", If(CDbl(sColorloopSpeed) < 30, "normal", If(CDbl(sColorloopSpeed) < 120, "slow", "very slow")))) & " pace ")
                    End If
                    If sAlert = "checked" Then stb.Append(" flashing once")
                    ' Tenths of a second become seconds, so a transition of 25 reads "in 2.5
                    ' seconds".
                    If sTransition <> "" AndAlso CInt(sTransition) > 0 Then
                        Dim t As Double = 0.0
                        t = CInt(sTransition) / 10
                        t = FormatNumber(t, 1)
                        stb.Append(" in " & t & " seconds")
                    End If
                    ' Only the hour, minute and second parts are shown; days are not, because the
                    ' picker hides them.
                    If stmr.TotalSeconds <> 0 Then
                        stb.Append(" after a delay of ")
                        If stmr.Hours > 0 Then stb.Append(stmr.Hours & " hours ")
                        If stmr.Minutes > 0 Then stb.Append(stmr.Minutes & " minutes ")
                        If stmr.Seconds > 0 Then stb.Append(stmr.Seconds & " seconds ")
                    End If
                Case 2 ' set scene
                    ' A bridge scene ID that matches exactly one row is shown by its name;
                    ' otherwise the stored value itself is shown.
                    If MyBridgeSceneTable.Select("ID='" & sScene & "'").Count = 1 Then
                        Dim row As HueDataSet.MyBridgeSceneTableRow = MyBridgeSceneTable.Select("ID='" & sScene & "'")(0)
                        stb.Append("Activate Hue scene " & row.name)
                    Else
                        stb.Append("Activate Hue scene " & sScene)
                    End If
                    If stmr.TotalSeconds <> 0 Then
                        stb.Append(" after a delay of ")
                        If stmr.Hours > 0 Then stb.Append(stmr.Hours & " hours ")
                        If stmr.Minutes > 0 Then stb.Append(stmr.Minutes & " minutes ")
                        If stmr.Seconds > 0 Then stb.Append(stmr.Seconds & " seconds ")
                    End If
                Case 3 ' start animation
                    stb.Append("Start animation " & sAnimation)
                    ' For stretched animations, end method 1 shows sunset, 2 shows sunrise, and
                    ' any other value shows the stored end time.
                    If Animations(sAnimation).Stretch Then
                        stb.Append(" and stretch until ")
                        If AnimationEndMethod = 1 Then
                            stb.Append("sunset")
                        ElseIf AnimationEndMethod = 2 Then
                            stb.Append("sunrise")
                        Else
                            stb.Append(AnimationEndValue)
                        End If

                    End If
                Case 4 ' stop animation
                    stb.Append("Stop animation " & sAnimation)
                Case 5 'pause polling
                    ' Shows hours and minutes only, in the same wording as the log line in
                    ' HandleAction.
                    stb.Append("Pause polling for " & IIf(stmrPausePolling.Hours > 0, stmrPausePolling.Hours & " Hour, ", "") & IIf(stmrPausePolling.Minutes > 0, stmrPausePolling.Minutes & " minutes", ""))
            End Select

        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try

        Return stb.ToString
    End Function


    ''' <summary>
    ''' Evaluates a group trigger by the group name stored under "Group_" plus UID. Subtrigger 1
    ''' tests for a light that is on, and 2 tests for a light that is off. Missing data, no groups,
    ''' an unknown group or any exception give False.
    ''' </summary>
    Public Function TriggerTrue(ByVal triginfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Dim key As String
        Dim bRet As Boolean
        Dim UID As String = triginfo.UID.ToString
        Dim Group As String = ""
        Try
            bRet = False
            If triginfo.DataIn IsNot Nothing Then
                DeSerializeObject(triginfo.DataIn, trigger)
            Else
                bRet = False
                Return bRet
            End If
            For Each key In trigger.Keys
                Select Case True
                    Case InStr(key, "Group_" & UID) > 0
                        Group = trigger(key)
                End Select
            Next
            If Group = "" Then Return False
            If MyGroupsTable.Rows.Count = 0 Then Return False
            ' ison is the state being tested: True for subtrigger 1 (on) and False for subtrigger
            ' 2 (off).
            Dim ison As Boolean = IIf(triginfo.SubTANumber = 1, True, False)  ' check status on
            Dim rwGroup As HueDataSet.MyGroupsTableRow = MyGroups.GetGroupByName(Group)
            If rwGroup IsNot Nothing AndAlso rwGroup.Lights IsNot Nothing Then
                ' Bridges with the Philips flag whose API version passes VersionOK against "1.13"
                ' provide group-level any_on and all_on, so those flags are used directly. Other
                ' bridges are checked light by light.
                If rwGroup.MyBridgesTableRow.Philips AndAlso VersionOK("1.13", HueBridgeCaches(rwGroup.BridgeSerial).config.apiversion) Then 'Hue groups are automatically updated
                    If rwGroup.state Is Nothing Then Return False
                    If ison Then
                        If rwGroup.state.any_on OrElse rwGroup.state.all_on Then Return True
                    Else
                        ' "Off" is true whenever not all lights are on. For example, a group with
                        ' one light on and one off reports True for both subtriggers.
                        If Not rwGroup.state.all_on Then Return True
                    End If
                    Return False
                Else 'we must manually check every light record
                    ' Returns True on the first reachable light whose on state equals ison.
                    ' Unreachable lights and lights without state never match.
                    For Each grp In rwGroup.Lights
                        Dim rwLight As HueDataSet.MyLightsTableRow = Mylights.GetLight(grp, rwGroup.BridgeSerial)
                        If rwLight.state IsNot Nothing AndAlso (rwLight.state.on = ison And rwLight.state.reachable) Then Return True
                    Next
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log("error:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when exactly one non-empty "Group_" plus UID key exists, which matches the single
    ''' drop list built in TriggerBuildUI.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Get
            Dim result As Boolean = False
            Dim key As String
            Dim cnt As Integer = 0
            Dim cntrequired As Integer = 1
            Dim UID As String
            UID = TrigInfo.UID.ToString
            If TrigInfo.DataIn IsNot Nothing Then
                DeSerializeObject(TrigInfo.DataIn, trigger)
                For Each key In trigger.Keys
                    Select Case True
                        Case InStr(key, "Group_" & UID) > 0 AndAlso trigger(key) <> ""
                            cnt += 1
                    End Select
                Next
                If cnt = cntrequired Then result = True
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Builds the group drop list for both subtriggers. Group names are used as both text and
    ''' value, so the stored value is a name that TriggerTrue resolves through GetGroupByName.
    ''' </summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Dim UID As String = TrigInfo.UID.ToString
        Dim stb As New StringBuilder
        Dim key As String
        Dim Group As String = ""
        Dim drpGroup As New clsJQuery.jqDropList("Group_" & UID & sUnique, Pagename, True) With {.autoPostBack = True}
        ' The placeholder has an empty value, so leaving it selected stores "" and
        ' TriggerConfigured stays False.
        drpGroup.AddItem("--Please Select--", "", False)
        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        Else
            trigger = New classes.trigger
        End If
        For Each key In trigger.Keys
            Select Case True
                Case InStr(key, "Group_" & UID) > 0
                    Group = trigger(key)
            End Select
        Next
        If TrigInfo.SubTANumber = 1 OrElse TrigInfo.SubTANumber = 2 Then
            For Each rwGroup As HueDataSet.MyGroupsTableRow In MyGroupsTable.Rows
                drpGroup.AddItem(rwGroup.Name, rwGroup.Name, Group = rwGroup.Name)
            Next
            stb.Append("Any light in group:")
            stb.Append(drpGroup.Build)
        End If
        Return stb.ToString
    End Function


    ''' <summary>
    ''' Stores posted "Group_" values into the shared trigger collection and serializes it into
    ''' DataOut. An empty post returns the incoming data unchanged, and failures are reported
    ''' through sResult.
    ''' </summary>
    Public Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn
        Dim ret As New HomeSeerAPI.IPlugInAPI.strMultiReturn
        Dim key As String
        Dim UID As String = TrigInfo.UID.ToString
        ret.sResult = ""
        ret.DataOut = TrigInfo.DataIn
        ret.TrigActInfo = TrigInfo
        If PostData Is Nothing Then
            Return ret
        End If
        If PostData.Count < 1 Then
            Return ret
        End If

        If Not TrigInfo.DataIn Is Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If

        Try
            For Each key In PostData.Keys()
                If key Is Nothing Then
                    Continue For
                End If

                If String.IsNullOrEmpty(key.Trim) = True Then
                    Continue For
                End If
                Select Case True
                    Case InStr(key, "Group_" & UID) > 0
                        trigger.Add(PostData(key), key)
                End Select
            Next

            If Not SerializeObject(trigger, ret.DataOut) Then
                ret.sResult = IFACE_NAME & " Error, Serialization failed. Signal Trigger not added."
                Return ret
            End If
        Catch ex As Exception
            ret.sResult = "ERROR, Exception in Trigger UI of " & IFACE_NAME & ": " & ex.Message
            Return ret
        End Try

        ret.sResult = ""
        Return ret
    End Function


    ''' <summary>
    ''' Text is produced only for trigger number 1, in either the on or the off wording; any other
    ''' trigger number gives an empty string.
    ''' </summary>
    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
        Dim key As String
        Dim stb As New StringBuilder
        Dim Group As String = ""
        Dim UID As String
        UID = TrigInfo.UID.ToString
        If TrigInfo.DataIn IsNot Nothing Then
            DeSerializeObject(TrigInfo.DataIn, trigger)
        End If
        For Each key In trigger.Keys
            Select Case True
                Case InStr(key, "Group_" & UID) > 0
                    Group = trigger(key)
            End Select
        Next
        If TrigInfo.TANumber = 1 Then
            Select Case TrigInfo.SubTANumber
                Case 1
                    stb.Append(" any HUE light in group " & Group & " is on ")
                Case 2
                    stb.Append(" any HUE light in group " & Group & " is off ")
            End Select
        End If
        Return stb.ToString
    End Function

    Public Function name() As String
        Return IFACE_NAME
    End Function

    Public Function AccessLevel() As Integer
        Return 2
    End Function

    ''' <summary>
    ''' Starts the plugin. The order matters: the database is backed up before settings load and the
    ''' database initialises, timers start only after that, and pages and the config-change callback
    ''' are registered last.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String
        Try

            ' Any failure here is logged, and the remaining steps are skipped.
            BackupDB() 'take a backup of the sqlite database
            SQLiteFunctions.LoadSettings()
            SetTraceOptions(True)
            Log("Starting plugin LanvalinHue " & My.Application.Info.Version.ToString & " on " & If(hs.GetOSType = HomeSeerAPI.eOSType.Linux, "Linux", "Windows"), LogLevel.Normal)
            If TrSwitchAll.TraceVerbose Then Log("===================== start plugin at " & Now & " ========================", LogLevel.Verbose)
            Log("Database location " & HueDatabase, LogLevel.Debug)
            SQLiteFunctions.InitDatabase()
            HueTools.StartMainTimers()
            utils.RegisterWebPage(sConfigPage, "Configuration", "")
            utils.RegisterConfigPage(sConfigPage, "Configuration", "")
            utils.RegisterWebPage(sStatusPage, "", "")
            utils.RegisterWebPage(sMaintenancePage, "", "")
            utils.RegisterHelpPage()
            callback.RegisterEventCB(HomeSeerAPI.Enums.HSEvent.CONFIG_CHANGE, IFACE_NAME, "")
            Log("InitIO:Plugin basic initialisation done", LogLevel.Normal)
        Catch Ex As Exception
            Log("error occured during initialisation: " & Ex.Message, LogLevel._Error)

        End Try
        ' Returns an empty string whether or not initialisation succeeded.
        Return ""
    End Function

    Public Sub ShutdownIO()
        Try
            ' EndAllThreads is raised first, and then each timer is disabled with Change(Infinite,
            ' Infinite), which stops System.Threading.Timer callbacks without disposing the
            ' timers.
            EndAllThreads = True

            'Stop the running timer thread
            UpdateTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            RefreshTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            MainTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            ScanTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            'stop running animations
            StopAnimations(True)
            ' Running animations are stopped, followed by a short sleep before the bridges are
            ' disposed.
            System.Threading.Thread.Sleep(100)
            ' The keys are copied to a list because removing entries from a Dictionary while
            ' enumerating its Keys would throw. For each bridge, its command queue and cache are
            ' disposed before both entries are removed.
            Dim BridgeList As List(Of String) = HueBridgeCaches.Keys.ToList
            For Each ThisBridge As String In BridgeList 'it is important to call the dispose on every bridge because there is a shared service websockets that might be in use by this bridge
                BridgeCommandQueue(ThisBridge).Dispose()
                HueBridgeCaches(ThisBridge).Dispose()
                HueBridgeCaches.Remove(ThisBridge)
                BridgeCommandQueue.Remove(ThisBridge)
            Next
            BridgeList = DeConzBridgeCaches.Keys.ToList
            For Each ThisBridge As String In BridgeList 'it is important to call the dispose on every bridge because there is a shared service websockets that might be in use by this bridge
                BridgeCommandQueue(ThisBridge).Dispose()
                DeConzBridgeCaches(ThisBridge).Dispose()
                DeConzBridgeCaches.Remove(ThisBridge)
                BridgeCommandQueue.Remove(ThisBridge)
            Next
            ' The shared dataset is disposed only after every bridge has been released.
            LanvalinProperties.HueDataset.Dispose()
            Log(IFACE_NAME & " Plugin is stopped. Thanks for using it :-)", LogLevel.Normal)
        Catch ex As Exception
            Log("Error ending " & IFACE_NAME & " Plug-In", LogLevel._Error)
            Log(ex.Message, LogLevel._Error)
        Finally
            ' bShutDown is set in Finally, so it is raised even when one of the dispose steps
            ' throws.
            bShutDown = True
        End Try
    End Sub

    ''' <summary>
    ''' Maps a requested page name to its page object by comparing it with each object's PageName.
    ''' Any unknown name falls back to the configuration page.
    ''' </summary>
    Private Function SelectPage(ByVal pageName As String)
        'Return subPage of active webpage
        Dim Tab = Nothing
        Select Case pageName
            Case ConfigPage.PageName
                Tab = ConfigPage
            Case StatusPage.PageName
                Tab = StatusPage
            Case MaintenancePage.PageName
                Tab = MaintenancePage
            Case Else
                Tab = ConfigPage
        End Select
        Return Tab
    End Function

    ''' <summary>
    ''' Routes a form postback to the selected page object's own postBackProc, called late-bound
    ''' through WebPage.
    ''' </summary>
    Public Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        WebPage = SelectPage(page) 'more cleanly recognize which subpage is activated and which tab should return
        Return WebPage.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Routes a page request to the selected page object's GetPagePlugin, so each registered page
    ''' renders itself.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        WebPage = SelectPage(pageName) 'more cleanly recognize which tab we want on the configuration form
        Return WebPage.GetPagePlugin(pageName, user, userRights, queryString)
    End Function


End Class
