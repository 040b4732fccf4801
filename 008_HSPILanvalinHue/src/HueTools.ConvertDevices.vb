' Creates the bridge-update status device in HomeSeer, keeps the plugin's light, group, bridge and
' sensor tables in line with renames and deletions made in HomeSeer, and migrates existing devices
' to newer layouts. The migration routines rebuild value/status and graphic pairs, fold separate
' brightness devices into their main on/off devices, apply the dimming setting, and remove devices
' for groups that have a device membership. UpdateConfigDevices and the dim conversions share the
' LanvalinProperties.IgnoreDeletes flag. While a conversion has it set, a deletion passed to
' UpdateConfigDevices does not cascade into removing the rest of that light's or group's devices.
' CheckAnimations reports the number of running animations in each registered bridge's device
' string.
Imports System.Threading
Imports System.Web
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports HueAllData
Imports HomeSeerAPI

Partial Friend Module HueTools


    ''' <summary>
    ''' Builds a single status device with address and type string "Hue BridgeUpdate" and two status
    ''' pairs, value 0 for no updates and 1 for an available update. It returns the new reference.
    ''' If anything throws, the Function ends without a Return, so the caller gets Integer's default
    ''' of 0.
    ''' </summary>
    Friend Function CreateUpdateDevice() As Integer
        ' adds a new device to homeseer
        Try


            Dim ref As Integer = hs.NewDeviceRef("LanvalinHue BridgeUpdate")
            Dim dv As DeviceClass = hs.GetDeviceByRef(ref)
            Dim PED As New PlugExtraData.clsPlugExtraData

            Dim devcode As String = ""

            Dim Name As String
            Dim Addr As String
            Dim devtype As String


            Name = "Hue BridgeUpdate"
            Addr = Name
            devtype = "Bridge update"

            ' The BridgeUpdate sub type set here is what UpdateConfigDevices checks, so that
            ' renaming this device is ignored.
            InitHSDevice(dv, devtype, LanvalinEnums.ApiClassTypes.BridgeUpdate)

            dv.Address(hs) = Addr
            dv.Device_Type_String(hs) = Name

            ' The plugin extra data is assigned to the device only after both entries are added,
            ' so the device never carries a partial set.
            PEDAdd(PED, "Version", LanvalinEnums.ApiClassTypes.BridgeUpdate)

            PEDAdd(PED, "UpdateDevice", True)

            dv.PlugExtraData_Set(hs) = PED

            ' The device is saved before its pairs are added; the pairs are attached by reference
            ' through hs, not through dv.
            hs.SaveEventsDevices()

            Log("CreatePairs: for  " + dv.Name(hs), LogLevel.Debug)
            Dim VSPair As New VSVGPairs.VSPair(ePairStatusControl.Status)


            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSPair.Value = 0
            VSPair.Status = "No bridge updates"
            hs.DeviceVSP_AddPair(ref, VSPair)


            VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)


            VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
            VSPair.Value = 1
            VSPair.Status = "Bridge update available"
            hs.DeviceVSP_AddPair(ref, VSPair)

            ' Starts the device at 0 so it shows the "No bridge updates" status from the first
            ' pair.
            hs.SetDeviceValueByRef(dv.Ref(hs), 0, True)


            Return ref
        Catch ex As Exception

            ' The exception is logged only when verbose tracing is on; otherwise failure shows
            ' only as a return value of 0.
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)

        End Try
    End Function

    ''' <summary>
    ''' Handles a HomeSeer device change or deletion for ref. On CHANGED it copies a new device name
    ''' into the matching table row and related devices. On DELETED it removes the companion devices
    ''' and the table row. In both Select Case True blocks only the first matching case runs,
    ''' checked in the order light, group, bridge, sensor.
    ''' </summary>
    Friend Sub UpdateConfigDevices(ref As Integer, configchange As LanvalinEnums.DAC)
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("UpdateConfigDevices called for ref " & ref & IIf(configchange = LanvalinEnums.DAC.DELETED, " deletion ", " change"), LogLevel.Verbose)
        Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(ref)
        Dim PED As New PlugExtraData.clsPlugExtraData

        If configchange = LanvalinEnums.DAC.CHANGED Then
            dv = hs.GetDeviceByRef(ref)
            Dim devtypeinfo As DeviceTypeInfo_m.DeviceTypeInfo = dv.DeviceType_Get(hs)
            If devtypeinfo.Device_SubType = LanvalinEnums.ApiClassTypes.BridgeUpdate Then Exit Sub
            Select Case True
                ' CheckRefLight returns the light's main reference for any of its devices (the
                ' delete branch looks the row up by that value as "ref"). A rename is therefore
                ' acted on only when ref is the main device itself. For example, if ref 120 is the
                ' brightness device of a light whose main ref is 100, CheckRefLight gives 100, not
                ' 120, and nothing is renamed.
                Case Mylights.CheckRefLight(ref) <> 0
                    If Mylights.CheckRefLight(ref) = ref Then
                        Dim light As HueDataSet.MyLightsTableRow = Mylights.GetLightByRef(ref, True)
                        If light.Name <> dv.Name(hs) Then
                            light.Name = dv.Name(hs)
                            Mylights.RenameLight(light)
                            RenameDevice(dv, dv.Name(Nothing))
                            hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                            hs.WriteLogEx(IFACE_NAME, "Light device has been renamed to " + light.Name + ", correcting related devices and internal administration", "#660099")
                            hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Light device has been renamed" + light.Name, LogLevel.Verbose)
                        End If
                    End If

                Case MyGroups.CheckRefGroup(ref) <> 0
                    If MyGroups.CheckRefGroup(ref) = ref Then
                        Dim group As HueDataSet.MyGroupsTableRow = MyGroups.GetGroupRowByRef(ref)
                        If group.Name <> dv.Name(hs) Then
                            group.Name = dv.Name(hs)
                            Dim IDKey As IDKey = HueTools.GetIDKey(group)
                            ' A group with ID 0 is renamed only locally; no rename is sent to the
                            ' bridge.
                            If group.ID <> 0 Then BridgeApi.GroupRename(IDKey, dv.Name(hs))
                            hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                            hs.WriteLogEx(IFACE_NAME, "Group device has been renamed to " + group.Name + ", correcting related devices And internal administration", "#660099")
                            RenameDevice(dv, dv.Name(Nothing))
                            hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Group device has been renamed" + group.Name, LogLevel.Verbose)
                        End If
                    End If

                ' Bridges and sensors are matched only on their own main ref, not on companion
                ' devices.
                Case LanvalinProperties.MyBridgesTable.Select("ref=" & ref).Count > 0
                    Dim Bridge As HueDataSet.MyBridgesTableRow = MyBridges.GetBridgeByRef(ref)
                    If Bridge.Name <> dv.Name(hs) Then
                        hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                        hs.WriteLogEx(IFACE_NAME, "Renaming Bridge " + Bridge.Name + " To " + dv.Name(hs), "#660099")
                        MyBridges.BridgeRename(Bridge, dv.Name(hs))
                        hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bridge device has been renamed" + Bridge.Name, LogLevel.Verbose)
                    End If
                Case LanvalinProperties.MySensorsTable.Select("ref=" & ref).Count > 0
                    Dim sensor As HueDataSet.MySensorsTableRow = MySensors.GetSensorByRef(ref)
                    If sensor.name <> dv.Name(hs) Then
                        hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                        hs.WriteLogEx(IFACE_NAME, "Renaming Sensor " + sensor.name + " To " + dv.Name(hs), "#660099")
                        sensor.name = dv.Name(hs)
                        MySensors.RenameSensor(sensor)
                        ' A sensor's battery device follows the rename as "Battery " plus the new
                        ' name, and is saved right away.
                        If sensor.batteryref <> 0 Then
                            Dim batdv As DeviceClass = hs.GetDeviceByRef(sensor.batteryref)
                            hs.WriteLogEx(IFACE_NAME, "Renaming Battery Sensor " + batdv.Name(hs) + " To Battery " + dv.Name(hs), "#660099")
                            batdv.Name(hs) = "Battery " + dv.Name(hs)
                            hs.SaveEventsDevices()
                        End If
                        hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Sensor device has been renamed" + sensor.name, LogLevel.Verbose)
                    End If
                Case Else

            End Select
        End If

        ' Deletions are skipped entirely while IgnoreDeletes is set, so devices removed by the dim
        ' conversions do not trigger the cascade below.
        If configchange = LanvalinEnums.DAC.DELETED And Not LanvalinProperties.IgnoreDeletes Then
            'bridge deletes actions update caches if needed

            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Device deleted, no bridge action taken yet - future implementation", LogLevel.Verbose)
            Select Case True
                Case Mylights.CheckRefLight(ref) <> 0
                    Dim thelightref As Integer = Mylights.CheckRefLight(ref)
                    ' The row is found by the main reference, so this works whichever of the
                    ' light's devices was deleted.
                    Dim light As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.Select("ref =" & thelightref)(0)

                    ' If a companion device was deleted, the main device goes too. For example,
                    ' with ref 120 deleted and main ref 100, device 100 is deleted here.
                    If thelightref <> ref Then hs.DeleteDevice(thelightref)

                    ' Each companion is deleted unless it is the device already being removed or
                    ' its reference is 0, meaning the light has no such device.
                    If ref <> light.RefHue And light.RefHue <> 0 Then hs.DeleteDevice(light.RefHue)
                    If ref <> light.RefBri And light.RefBri <> 0 Then hs.DeleteDevice(light.RefBri)
                    If ref <> light.RefSat And light.RefSat <> 0 Then hs.DeleteDevice(light.RefSat)
                    If ref <> light.RefCT And light.RefCT <> 0 Then hs.DeleteDevice(light.RefCT)
                    Log("One of the  devices for light " + light.Name + " was removed, removing all associated devices", LogLevel.Warning)
                    ' DataRow.Delete only marks an existing row as deleted; AcceptChanges then
                    ' removes it from the table for good.
                    light.Delete()
                    light.AcceptChanges()

                Case MyGroups.CheckRefGroup(ref) <> 0
                    Dim thegroupref As Integer = MyGroups.CheckRefGroup(ref)
                    Dim group As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("ref =" & thegroupref)(0)

                    If thegroupref <> ref Then hs.DeleteDevice(thegroupref)

                    If ref <> group.RefHue And group.RefHue <> 0 Then hs.DeleteDevice(group.RefHue)
                    If ref <> group.RefBri And group.RefBri <> 0 Then hs.DeleteDevice(group.RefBri)
                    If ref <> group.RefSat And group.RefSat <> 0 Then hs.DeleteDevice(group.RefSat)
                    If ref <> group.RefCT And group.RefCT <> 0 Then hs.DeleteDevice(group.RefCT)
                    Log("One of the devices for group " + group.Name + " was removed, removing all associated devices", LogLevel.Warning)
                    group.Delete()
                    group.AcceptChanges()

                Case LanvalinProperties.MyBridgesTable.Select("ref=" & ref).Count > 0
                    Dim bridge As HueDataSet.MyBridgesTableRow = LanvalinProperties.MyBridgesTable.Select("ref=" & ref)(0)

                    Log("bridge device " + bridge.Name + " was removed, removing bridge from caches", LogLevel.Warning)
                    ' The Philips flag chooses which cache dictionary holds this bridge. Either
                    ' way the cache's timers are stopped and it is disposed before its entry is
                    ' removed by serial.
                    If bridge.Philips Then

                        LanvalinProperties.HueBridgeCaches(bridge.BridgeSerial).StopTimers()
                        LanvalinProperties.HueBridgeCaches(bridge.BridgeSerial).Dispose()
                        LanvalinProperties.HueBridgeCaches(bridge.BridgeSerial) = Nothing
                        LanvalinProperties.HueBridgeCaches.Remove(bridge.BridgeSerial)
                        bridge.Delete()
                    Else
                        LanvalinProperties.DeConzBridgeCaches(bridge.BridgeSerial).StopTimers()
                        LanvalinProperties.DeConzBridgeCaches(bridge.BridgeSerial).Dispose()
                        LanvalinProperties.DeConzBridgeCaches(bridge.BridgeSerial) = Nothing
                        LanvalinProperties.DeConzBridgeCaches.Remove(bridge.BridgeSerial)
                        bridge.Delete()
                    End If
                    bridge.AcceptChanges()
                Case LanvalinProperties.MySensorsTable.Select("ref=" & ref).Count > 0
                    Dim sensor As HueDataSet.MySensorsTableRow = LanvalinProperties.MySensorsTable.Select("ref=" & ref)(0)
                    ' Only the battery device is a companion for sensors; it is deleted before the
                    ' row is removed.
                    If sensor.batteryref <> 0 Then hs.DeleteDevice(sensor.batteryref)

                    Log("sensor device " + sensor.name + " was removed, cleaning related devices", LogLevel.Warning)
                    sensor.Delete()
                    sensor.AcceptChanges()
                Case Else

            End Select
        End If
    End Sub

    ''' <summary>
    ''' The two arrays are taken before any conversion, so clearing RefBri during the loop does not
    ''' change what gets processed. IgnoreDeletes is cleared on both the success and error paths.
    ''' The first failing row stops the rest, which stay pending for NeedConvertDimDevices.
    ''' </summary>
    Friend Sub ConvertDimDevices()
        Dim lightswithdim() As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.Select("RefBri <> 0")
        Dim grpwithdim() As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("RefBri <> 0")
        Log("Start conversion dim devices", LogLevel.Normal)
        LanvalinProperties.IgnoreDeletes = True
        Try
            ' Each ConvertDimDevice call sets IgnoreDeletes at its start and clears it at its end,
            ' so the flag is briefly off between items.
            For Each lightrow As HueDataSet.MyLightsTableRow In lightswithdim
                ConvertDimDevice(lightrow)
            Next
            For Each grouprow As HueDataSet.MyGroupsTableRow In grpwithdim
                ConvertDimDevice(grouprow)
            Next
            LanvalinProperties.IgnoreDeletes = False
            Log("End conversion dim devices", LogLevel.Normal)
        Catch ex As Exception
            LanvalinProperties.IgnoreDeletes = False
            Log("An error occured while combining dim devices with their on/off devices: " & ex.Message, LogLevel.Normal)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the main light device's pairs so that it handles dimming itself, then deletes the
    ''' separate brightness device. The fourth argument is True when LuminaireUniqueID is not empty.
    ''' </summary>
    Friend Sub ConvertDimDevice(lightrow As HueDataSet.MyLightsTableRow)
        LanvalinProperties.IgnoreDeletes = True
        CreatePairLight(lightrow.Ref, LanvalinEnums.ApiSubTypes.Light, lightrow.Modelid, Not lightrow.LuminaireUniqueID = "")
        hs.DeleteDevice(lightrow.RefBri)
        ' Clearing RefBri and committing the row keeps NeedConvertDimDevices from selecting this
        ' light again. It also means a later delete cascade skips the removed device.
        lightrow.RefBri = 0
        lightrow.AcceptChanges()
        hs.SaveEventsDevices()
        ' IgnoreDeletes is cleared only after this 200 ms pause, so it is still set while the
        ' pause runs.
        Thread.Sleep(200)

        LanvalinProperties.IgnoreDeletes = False
        Log("converted dim function for Light " + lightrow.Name, LogLevel.Normal)
    End Sub

    Friend Sub ConvertDimDevice(grouprow As HueDataSet.MyGroupsTableRow)
        LanvalinProperties.IgnoreDeletes = True
        ' Groups pass True when their Uniqueid is not empty, where lights use LuminaireUniqueID.
        CreatePairLight(grouprow.Ref, LanvalinEnums.ApiSubTypes.Group, grouprow.Modelid, Not grouprow.Uniqueid = "")
        hs.DeleteDevice(grouprow.RefBri)
        grouprow.RefBri = 0
        grouprow.AcceptChanges()
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bright device for group " + grouprow.Name + " combined", LogLevel.Verbose)
        hs.SaveEventsDevices()
        Thread.Sleep(200)

        LanvalinProperties.IgnoreDeletes = False
        Log("converted dim function for group " + grouprow.Name, LogLevel.Normal)
    End Sub

    ''' <summary>
    ''' Returns True as long as any light or group row still has a separate brightness device
    ''' (RefBri not 0), which is the same filter ConvertDimDevices works from.
    ''' </summary>
    Friend Function NeedConvertDimDevices() As Boolean
        Dim lightswithdim() As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.Select("RefBri <> 0")
        Dim grpwithdim() As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("RefBri <> 0")
        Select Case True
            Case lightswithdim.Count > 0
                Return True

            Case grpwithdim.Count > 0
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Applies the Can_DimDevices setting to the main device of every light and group with a
    ''' nonzero ref, saving after each one.
    ''' </summary>
    Friend Sub DeviceConvertCan_Dim()
        Dim alllights() As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.Select("ref<>0")
        Dim alllgroups() As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("ref<>0")
        For Each light As HueDataSet.MyLightsTableRow In alllights
            Dim dv As DeviceClass = hs.GetDeviceByRef(light.Ref)
            dv.Can_Dim(hs) = LanvalinProperties.Can_DimDevices
            hs.SaveEventsDevices()
        Next
        For Each group As HueDataSet.MyGroupsTableRow In alllgroups
            Dim dv As DeviceClass = hs.GetDeviceByRef(group.Ref)
            dv.Can_Dim(hs) = LanvalinProperties.Can_DimDevices
            hs.SaveEventsDevices()
        Next

    End Sub
    ''' <summary>
    ''' For every light and group with a color-temperature device, clears that device's status and
    ''' graphic pairs and recreates them with CreatePairCT. Clearing first stops old pairs from
    ''' mixing with the new ones.
    ''' </summary>
    Friend Sub DeviceConvertCT()
        Dim allctlights() As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.Select("refCT<>0")
        Dim allctgroups() As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("refCT<>0")
        For Each light As HueDataSet.MyLightsTableRow In allctlights
            hs.DeviceVSP_ClearAll(light.RefCT, True)
            hs.DeviceVGP_ClearAll(light.RefCT, True)
            CreatePairCT(light.RefCT)
        Next
        For Each group As HueDataSet.MyGroupsTableRow In allctgroups
            hs.DeviceVSP_ClearAll(group.RefCT, True)
            hs.DeviceVGP_ClearAll(group.RefCT, True)
            CreatePairCT(group.RefCT)
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the pairs on every main light and group device. Groups always pass False as the
    ''' fourth argument, while lights pass whether LuminaireUniqueID is set.
    ''' </summary>
    Friend Sub DeviceConvertDim()
        Dim alllights() As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.Select("ref<>0")
        Dim alllgroups() As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("ref<>0")
        For Each light As HueDataSet.MyLightsTableRow In alllights
            hs.DeviceVSP_ClearAll(light.Ref, True)
            hs.DeviceVGP_ClearAll(light.Ref, True)
            CreatePairLight(light.Ref, LanvalinEnums.ApiSubTypes.Light, light.Modelid, light.LuminaireUniqueID <> "")

        Next
        For Each group As HueDataSet.MyGroupsTableRow In alllgroups
            hs.DeviceVSP_ClearAll(group.Ref, True)
            hs.DeviceVGP_ClearAll(group.Ref, True)
            CreatePairLight(group.Ref, LanvalinEnums.ApiSubTypes.Group, group.Modelid, False)
        Next

    End Sub

    Friend Sub DeviceConvertLighlevel()
        ' Only sensor types with LightlevelEnabled are scanned; the other types are left as they
        ' are.
        For Each stype As HueDataSet.SensorTypesTableRow In LanvalinProperties.SensorTypesTable.Rows
            If stype.LightlevelEnabled Then 'scan for  alightlevel capable this type of Sensor

                ' The type text is placed inside single quotes in the DataTable filter, so only
                ' sensors whose type equals it exactly match.
                For Each sensor As HueDataSet.MySensorsTableRow In LanvalinProperties.MySensorsTable.Select("type='" & stype.Type & "'")
                    ' Sensors with ref 0 have no HomeSeer device, so there are no pairs to
                    ' rebuild.
                    If sensor.ref <> 0 Then
                        hs.DeviceVGP_ClearAll(sensor.ref, True)
                        hs.DeviceVSP_ClearAll(sensor.ref, True)
                        CreatePairLightLevel(sensor.ref)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' When HideSensorGroups is on, deletes the HomeSeer device of every group whose
    ''' devicemembership is not empty. The group rows and their Ref values stay in the table.
    ''' </summary>
    Friend Sub DeviceGroupHide()
        'only usefull if MyGroupscontain all device membership groups
        If LanvalinProperties.HideSensorGroups Then
            Dim allgroupswithdevicemembership() As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.Select("devicemembership <> ''")
            For Each group As HueDataSet.MyGroupsTableRow In allgroupswithdevicemembership
                If group.Ref <> 0 Then hs.DeleteDevice(group.Ref)
            Next
        End If

    End Sub

    ''' <summary>
    ''' For each model id in the list, rebuilds the pairs of every light with that ModelID, passing
    ''' the model id through to CreatePairLight.
    ''' </summary>
    Public Sub DevicesUpdateImages(Modelids As List(Of String))
        Dim dv As DeviceClass = Nothing
        For Each modelid As String In Modelids
            Dim Lightrefs As HueDataSet.MyLightsTableRow() = LanvalinProperties.MyLightsTable.Select("ModelID='" & modelid & "'")
            For Each light As HueDataSet.MyLightsTableRow In Lightrefs
                CreatePairLight(light.Ref, LanvalinEnums.ApiSubTypes.Light, modelid, light.LuminaireUniqueID <> "")
            Next

        Next
    End Sub

    ''' <summary>
    ''' Counts running animations and shows the count in each registered bridge's device string. It
    ''' returns the count when any are running, 0 when it clears a bridge's string, and otherwise
    ''' the value passed in.
    ''' </summary>
    Private Function CheckAnimations(lastNumberOfAnimations As Integer) As Integer
        Dim running As Integer = 0
        For Each k As String In LanvalinProperties.Animations.Keys
            If LanvalinProperties.Animations(k).Running Then running = running + 1
        Next
        For Each bridge As HueDataSet.MyBridgesTableRow In MyBridges.GetRegisteredBridges
            If running > 0 Then
                If hs.DeviceString(bridge.Ref) <> "" Then
                    Dim cgs = hs.DeviceString(bridge.Ref).Split(" "c)
                    ' The first word of the existing string is compared with the count, so the
                    ' string is rewritten only when the count changes. For example, "3
                    ' animation(s) running" splits to "3"; with running = 2 the string becomes "2
                    ' animation(s) running".
                    If running <> cgs(0) Then
                        hs.SetDeviceString(bridge.Ref, running & " animation(s) running", True)
                    End If

                Else
                    hs.SetDeviceString(bridge.Ref, running & " animation(s) running", True)
                End If
                lastNumberOfAnimations = running
            Else
                ' With nothing running, only bridges that still show a string are cleared and set
                ' back to Available. If every string is already empty, the input value is returned
                ' unchanged.
                If hs.DeviceString(bridge.Ref) <> "" Then
                    hs.SetDeviceString(bridge.Ref, "", False)
                    hs.SetDeviceValueByRef(bridge.Ref, BridgeValues.Available, True)
                    lastNumberOfAnimations = 0
                End If
            End If
        Next
        Return lastNumberOfAnimations
    End Function

End Module
