Partial Module HueTools
    'upgrade old devices
    'these are devices that were found during initialization and already registered in HomeSeer when the plugin was started
    Friend Sub InitDevices()
        'Starting with app version 2, the unique id will be used instead of just the ID since that # was not truly unique, so we must go
        'through all devices marked for this plugin and check if it is of an older date and if YES, update with the unique id. It should then be
        'present in the usage table, so we can just use it to find the data

        'we are also going to use this routine to update devices to a newer version !!
        Dim RelatedDevice As Scheduler.Classes.DeviceClass
        Dim lightdevice As Scheduler.Classes.DeviceClass
        Dim myDT As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
        Dim strVersion As String = Nothing
        Dim indicated As Boolean = False
        Dim x As Scheduler.Classes.clsDeviceEnumeration = hs.GetDeviceEnumerator
        If TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)
        If IsNothing(x) Then Log("Error: No devices found in HS!!", LogLevel._Error)
        Log("InitDevices: Searching for Hue devices", LogLevel.Debug)
        Do While Not x.Finished
            Dim dv As Scheduler.Classes.DeviceClass = x.GetNext
            ' Only devices whose interface is this plugin are processed, and all others are
            ' skipped before any plugin data is read.
            If dv.Interface(Nothing) <> IFACE_NAME Then Continue Do
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(hs)
            myDT = dv.DeviceType_Get(hs)
            ' st is taken before the Try and before myDT is reused for related devices. After the
            ' association loops myDT no longer describes dv, so the Catch and Case Else report st
            ' instead.
            Dim st As ApiSubTypes = CType(myDT.Device_SubType, ApiSubTypes)
            ' The auto voice command flag is cleared on every plugin device at each start,
            ' whatever its subtype.
            dv.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
            ' Each plugin device is handled in its own Try. A failure in one device is logged and
            ' the loop moves on to the next device, so a single bad device does not stop the
            ' others being reconciled.
            Try
                Select Case myDT.Device_SubType
                    ' Bridge devices need nothing here but still go through the bridge cache
                    ' refresh and the version check.
                    Case ApiSubTypes.BridgeSwitch
                    Case ApiSubTypes.Group
                        ' Refs start at 0, and a subtype not found among the associated devices
                        ' keeps 0 in the group row.
                        Dim grp As New Hue.Group With {
                                .ref = 0,
                                .RefBri = 0,
                                .RefCT = 0,
                                .RefHue = 0,
                                .RefSat = 0,
                                .id = PEDGet(PED, "ID"),
                                .BridgeSerial = PEDGet(PED, "BridgeSerial"),
                                .name = dv.Name(hs)
                            }
                        'find all related devices and update their ref
                        grp.ref = dv.Ref(hs)
                        'let's loop over all the affected devices
                        For Each related In dv.AssociatedDevices(hs)
                            RelatedDevice = hs.GetDeviceByRef(related)
                            myDT = RelatedDevice.DeviceType_Get(hs)
                            Select Case myDT.Device_SubType
                                Case ApiSubTypes.LightBrightness
                                    grp.RefBri = related
                                Case ApiSubTypes.LightHue
                                    grp.RefHue = related
                                Case ApiSubTypes.LightSat
                                    grp.RefSat = related
                                Case ApiSubTypes.LightCT
                                    grp.RefCT = related
                            End Select
                        Next
                        'there is a group id here
                        Dim tstrow = MyGroupsTable.FindByBridgeSerialID(grp.BridgeSerial, grp.id)
                        ' Groups are keyed on bridge serial plus id. A known group only gets its
                        ' refs refreshed, and its name and other columns are left as they were.
                        If tstrow Is Nothing Then
                            'group not known yet
                            MyGroups.AddGroup(grp)
                        Else
                            'group is known
                            tstrow.Ref = CShort(grp.ref)
                            ' CShort throws OverflowException for a ref above 32767. The outer
                            ' Catch logs it, and the rest of this device's steps, including the
                            ' version upgrade, are skipped.
                            tstrow.RefBri = CShort(grp.RefBri)
                            tstrow.RefHue = CShort(grp.RefHue)
                            tstrow.RefSat = CShort(grp.RefSat)
                            tstrow.RefCT = CShort(grp.RefCT)
                        End If
                    Case ApiSubTypes.Light
                        'we are just coming back from a restart of homeseer
                        'get the data from device pdata
                        Dim bserial As String = PEDGet(PED, "BridgeSerial")
                        ' Only bridges flagged Philips go through this branch and deCONZ bridges
                        ' go through the next one. A light whose serial matches neither kind, or
                        ' no bridge at all, is left untouched apart from the version check below.
                        If Not MyBridgesTable.FindByBridgeSerial(bserial) Is Nothing AndAlso MyBridgesTable.FindByBridgeSerial(bserial).Philips Then
                            'only add philips devices here
                            'so first get the data and recreate the light object 
                            'it is not registered, so we need to create it here from pluginData
                            Dim light As New Hue.Light With {
                                .id = PEDGet(PED, "ID"),
                                .BridgeSerial = PEDGet(PED, "BridgeSerial"),
                                .modelid = PEDGet(PED, "Lamptype"),
                                .RecoverUnreachable = PEDGet(PED, "Recover"),
                                .SuspectAfterDeRegistration = PEDGet(PED, "SuspectAfterDeRegistration"),
                                .uniqueid = PEDGet(PED, "uniqueid"),
                                .name = dv.Name(hs),
                                .ref = dv.Ref(hs)
                            }
                            ' A missing serial is only reported by listing the stored keys.
                            ' Processing goes on with an empty serial, so the table lookup below
                            ' uses "".
                            If light.BridgeSerial = "" Then
                                Log($"no serial number found for {light.name}", LogLevel.Warning)
                                If Not IsNothing(PED) Then
                                    If PED.NamedCount > 0 Then
                                        ' The empty array is replaced straight away by the keys
                                        ' returned from PED.
                                        Dim keys(-1) As String
                                        keys = PED.GetNamedKeys()
                                        If Not IsNothing(keys) AndAlso keys.Count > 0 Then
                                            For j As Integer = 0 To keys.Length - 1
                                                Log("Named key:" & keys(j), LogLevel.Warning)
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            ' Refs are rebuilt from the HomeSeer associations rather than read
                            ' from plugin data, so re-added or moved child devices are picked up.
                            For Each related In dv.AssociatedDevices(hs)
                                lightdevice = hs.GetDeviceByRef(related)
                                myDT = lightdevice.DeviceType_Get(hs)
                                'Device exists, but we need to update the refs on the light object due to the possibility of completely re-adding lights etc or moving them over once reachable again to phoscon server
                                Select Case myDT.Device_SubType
                                    Case ApiSubTypes.LightBrightness
                                        light.RefBri = related
                                    Case ApiSubTypes.LightHue
                                        light.RefHue = related
                                    Case ApiSubTypes.LightSat
                                        light.RefSat = related
                                    Case ApiSubTypes.LightCT
                                        light.RefCT = related
                                    Case Else
                                        'could be an switch device from v7 plugin version (v2)
                                        Log("Unexpected reference to device found: " & related, LogLevel.Warning)
                                End Select
                            Next

                            'please note that AddLight will also add created devices to the bridge cache which can affect
                            'other tasks, so do not continue to use bridge cache after this
                            Dim tstrow = MyLightsTable.FindByBridgeSerialID(light.BridgeSerial, light.id)
                            'As bridge device is now UNregistered, this device will be UNreachable
                            If tstrow Is Nothing Then
                                Try
                                    'this one holds also a check if the bridge is reachable at all
                                    If Not MyBridgesTable.FindByBridgeSerial(light.BridgeSerial) Is Nothing AndAlso Not MyBridgesTable.FindByBridgeSerial(light.BridgeSerial).Reachable Then
                                        If TrSwitchAll.TraceVerbose Then Log("Light unreachable due to disconnected bridge " & light.name, LogLevel.Verbose)
                                        ' -1 is the value written for a light behind a bridge that
                                        ' is not reachable. The call is made whether or not the
                                        ' light is already in the lights table.
                                        hs.SetDeviceValueByRef(dv.Ref(hs), LightsValues.Unreachable, True)
                                        hs.SaveEventsDevices()
                                    Else
                                        'no bridgetableentry at all...should not happen...
                                        If MyBridgesTable.FindByBridgeSerial(light.BridgeSerial) Is Nothing Then Log("Orphaned Light " & light.name & " found, bridge device is unknown or bridge no longer registered", LogLevel.Warning)
                                    End If
                                Catch
                                    ' The bare Catch covers any failure in the bridge lookups
                                    ' above, and the light is still added after it.
                                    Log("InitDevices: Warning: Light " & light.name & " found, but bridge is unknown or not registered", LogLevel.Normal)
                                End Try
                                ' The light is added even when the bridge lookup threw or the
                                ' bridge is unknown, so orphaned lights still get a row.
                                Mylights.AddLight(light)
                            Else
                                'a registered lightdevice was found, we need to check if light has info not yet known by the table.
                                'read back the values 
                                'this happens when a light gets marked suspect and is not in our lights table, 
                                'but after reregistering the bridge, it reappears with its own settings for usage and unique id

                                If TrSwitchAll.TraceVerbose Then Log("Updating lightrow " & tstrow.Name, LogLevel.Verbose)
                                ' The flags held in the device's plugin data override what the
                                ' lights table had.
                                tstrow.SuspectAfterDeRegistration = light.SuspectAfterDeRegistration
                                tstrow.RecoverUnreachable = light.RecoverUnreachable

                                ' The device and the table row are made to agree on uniqueid. If
                                ' only one side has a value, it is copied to the other. If they
                                ' differ ignoring case, the device value wins and overwrites the
                                ' table. If both are empty, nothing changes.
                                If tstrow.Uniqueid <> "" And light.uniqueid = "" Then
                                    PEDAdd(PED, "uniqueid", tstrow.Uniqueid)
                                    dv.PlugExtraData_Set(hs) = PED
                                    light.uniqueid = tstrow.Uniqueid
                                ElseIf tstrow.Uniqueid = "" And light.uniqueid <> "" Then
                                    'uniqueid exists in lightdevice, but is missing in the lightstable
                                    PEDAdd(PED, "uniqueid", light.uniqueid)
                                    dv.PlugExtraData_Set(hs) = PED
                                    tstrow.Uniqueid = light.uniqueid
                                ElseIf LCase(tstrow.Uniqueid) <> LCase(light.uniqueid) Then
                                    'something wrong..
                                    Log("Mismatching uniqueid for light " & light.name & " Correcting", LogLevel.Normal)
                                    tstrow.Uniqueid = light.uniqueid
                                    PEDAdd(PED, "uniqueid", light.uniqueid)
                                    dv.PlugExtraData_Set(hs) = PED
                                End If
                                'update the refs, could be something changed since this device was created
                                'due to restoring backup, deletion of plugin..blabla
                                tstrow.Ref = CShort(light.ref)
                                tstrow.RefBri = CShort(light.RefBri)
                                tstrow.RefHue = CShort(light.RefHue)
                                tstrow.RefSat = CShort(light.RefSat)
                                tstrow.RefCT = CShort(light.RefCT)
                                ' AcceptChanges commits these edits and clears the row's modified
                                ' state. Any change made after it, such as the RefCT set below for
                                ' a new colour temperature device, leaves the row Modified again.
                                tstrow.AcceptChanges()

                                ' A bridge that is in the table but not reachable marks the light
                                ' unreachable, even though the light row itself was found.
                                If Not tstrow.MyBridgesTableRow.Reachable Then
                                    If TrSwitchAll.TraceVerbose Then Log("Light unreachable due to disconnected bridge " & light.name, LogLevel.Verbose)
                                    hs.SetDeviceValueByRef(dv.Ref(hs), LightsValues.Unreachable, True)
                                    hs.SaveEventsDevices()
                                End If
                                'remove usage data from device so we are sure no longer present
                                Dim usage As LightsUsage = PEDGet(PED, "Usage")
                                ' Usage is moved from the device into the usage table under the
                                ' row's uniqueid, so the table becomes the only place it is kept.
                                If Not usage Is Nothing Then
                                    If TrSwitchAll.TraceVerbose Then Log("Removing usage data from device for " & dv.Name(Nothing), LogLevel.Verbose)
                                    Dim ndr As HueDataSet.UsageTableRow = UsageTable.NewUsageTableRow
                                    ndr.UniqueId = tstrow.Uniqueid
                                    ndr.LastOff = usage.LastOff
                                    ndr.LastOn = usage.LastOn
                                    ndr.PurchaseDate = usage.PurchaseDate
                                    ' HoursOnBefore is folded into TotalTimeOn before it is stored
                                    ' as seconds. For example, 10 h on plus 2.5 h before gives
                                    ' 12.5 h, stored as 45000. Only ndr is kept; the changed usage
                                    ' object is discarded with the PED entry.
                                    usage.TotalTimeOn = usage.TotalTimeOn.Add(TimeSpan.FromHours(usage.HoursOnBefore))
                                    ndr.TotalTimeOn = usage.TotalTimeOn.TotalSeconds
                                    ndr.TotalSwitches = usage.TotalSwitches
                                    'finally add it to the usage table
                                    Try
                                        ' A ConstraintException here means the usage table already
                                        ' holds a row for this uniqueid. The existing row is kept,
                                        ' and the device's usage is still removed below, so the
                                        ' device copy is dropped rather than merged.
                                        UsageTable.AddUsageTableRow(ndr)
                                    Catch ex As System.Data.ConstraintException
                                        'already present, ignore
                                    End Try
                                    ' A failed removal is only logged. PED is still written back
                                    ' and saved, so the Usage entry may stay on the device while a
                                    ' table row now exists.
                                    If Not PED.RemoveNamed("Usage") Then
                                        Log("remove usage from device " & dv.Ref(Nothing) & " failed", LogLevel.Normal)
                                    End If
                                    ' The changed plugin data has to be written back before
                                    ' saving, or the removal is not stored on the device.
                                    dv.PlugExtraData_Set(hs) = PED
                                    hs.SaveEventsDevices()
                                End If

                                ' RefCT stays 0 when no colour temperature child was found among
                                ' the associated devices. It is only created for types that
                                ' CTEnabled accepts.
                                If tstrow.RefCT = 0 Then
                                    If CTEnabled(tstrow.Type) Then
                                        'add the ref for colourtemperature, used in setupdevices. As this subtype does not exists for old devices!!
                                        tstrow.RefCT = CType(CreateDevice(tstrow.ID, tstrow.Ref, tstrow.Modelid, tstrow.Name, ApiSubTypes.LightCT, tstrow.BridgeSerial, ApiSubTypes.Light, "", False), Short)
                                        Log("Created new colourtemperature device for " & tstrow.Name, LogLevel.Normal)
                                    End If

                                End If

                            End If
                        ElseIf MyBridgesTable.FindByBridgeSerial(bserial) IsNot Nothing AndAlso MyBridgesTable.FindByBridgeSerial(bserial).deCONZ Then
                            ' This repeats the Philips steps with a DeCONZ.Light and writes to the
                            ' same lights and usage tables, so a change to the reconciliation
                            ' above has to be made here as well.
                            Dim light As New DeCONZ.Light With {
                                .id = PEDGet(PED, "ID"),
                                .BridgeSerial = PEDGet(PED, "BridgeSerial"),
                                .modelid = PEDGet(PED, "Lamptype"),
                                .RecoverUnreachable = PEDGet(PED, "Recover"),
                                .SuspectAfterDeRegistration = PEDGet(PED, "SuspectAfterDeRegistration"),
                                .uniqueid = PEDGet(PED, "uniqueid"),
                                .name = dv.Name(hs),
                                .ref = dv.Ref(hs)
                            }
                            If light.BridgeSerial = "" Then
                                Log($"no serial number found for {light.name}", LogLevel.Warning)
                                If Not IsNothing(PED) Then
                                    If PED.NamedCount > 0 Then
                                        Dim keys(-1) As String
                                        keys = PED.GetNamedKeys()
                                        If Not IsNothing(keys) AndAlso keys.Count > 0 Then
                                            For j As Integer = 0 To keys.Length - 1
                                                Log("Named key:" & keys(j), LogLevel.Warning)
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            For Each related In dv.AssociatedDevices(hs)
                                lightdevice = hs.GetDeviceByRef(related)
                                myDT = lightdevice.DeviceType_Get(hs)
                                Select Case myDT.Device_SubType
                                    Case ApiSubTypes.LightBrightness
                                        light.RefBri = related
                                    Case ApiSubTypes.LightHue
                                        light.RefHue = related
                                    Case ApiSubTypes.LightSat
                                        light.RefSat = related
                                    Case ApiSubTypes.LightCT
                                        light.RefCT = related
                                    Case Else
                                        Log("Unexpected reference to device found: " & related, LogLevel.Warning)
                                End Select
                            Next

                            Dim tstrow = MyLightsTable.FindByBridgeSerialID(light.BridgeSerial, light.id)
                            'As bridge device is now UNregistered, this device will be UNreachable
                            If tstrow Is Nothing Then
                                Try
                                    'this one holds also a check if the bridge is reachable at all
                                    If Not MyBridgesTable.FindByBridgeSerial(light.BridgeSerial) Is Nothing AndAlso Not MyBridgesTable.FindByBridgeSerial(light.BridgeSerial).Reachable Then
                                        If TrSwitchAll.TraceVerbose Then Log("Light unreachable due to disconnected bridge " & light.name, LogLevel.Verbose)
                                        hs.SetDeviceValueByRef(dv.Ref(hs), LightsValues.Unreachable, True)
                                        hs.SaveEventsDevices()
                                    Else
                                        'no bridgetableentry at all...should not happen...
                                        If MyBridgesTable.FindByBridgeSerial(light.BridgeSerial) Is Nothing Then Log("Orphaned Light " & light.name & " found, bridge device is unknown or bridge no longer registered", LogLevel.Warning)
                                    End If
                                Catch
                                    Log("InitDevices: Warning: Light " & light.name & " found, but bridge is unknown or not registered", LogLevel.Normal)
                                End Try
                                Mylights.AddLight(light)
                            Else
                                'a registered lightdevice was found, we need to check if light has info not yet known by the table.
                                'read back the values 
                                'this happens when a light gets marked suspect and is not in our lights table, 
                                'but after reregistering the bridge, it reappears with its own settings for usage and unique id

                                If TrSwitchAll.TraceVerbose Then Log("Updating lightrow " & tstrow.Name, LogLevel.Verbose)
                                tstrow.SuspectAfterDeRegistration = light.SuspectAfterDeRegistration
                                tstrow.RecoverUnreachable = light.RecoverUnreachable

                                If tstrow.Uniqueid <> "" And light.uniqueid = "" Then
                                    PEDAdd(PED, "uniqueid", tstrow.Uniqueid)
                                    dv.PlugExtraData_Set(hs) = PED
                                    light.uniqueid = tstrow.Uniqueid
                                ElseIf tstrow.Uniqueid = "" And light.uniqueid <> "" Then
                                    'uniqueid exists in lightdevice, but is missing in the lightstable
                                    PEDAdd(PED, "uniqueid", light.uniqueid)
                                    dv.PlugExtraData_Set(hs) = PED
                                    tstrow.Uniqueid = light.uniqueid
                                ElseIf LCase(tstrow.Uniqueid) <> LCase(light.uniqueid) Then
                                    Log("Mismatching uniqueid for light " & light.name & " Correcting", LogLevel.Normal)
                                    tstrow.Uniqueid = light.uniqueid
                                    PEDAdd(PED, "uniqueid", light.uniqueid)
                                    dv.PlugExtraData_Set(hs) = PED
                                End If
                                tstrow.Ref = CShort(light.ref)
                                tstrow.RefBri = CShort(light.RefBri)
                                tstrow.RefHue = CShort(light.RefHue)
                                tstrow.RefSat = CShort(light.RefSat)
                                tstrow.RefCT = CShort(light.RefCT)
                                tstrow.AcceptChanges()

                                If Not tstrow.MyBridgesTableRow.Reachable Then
                                    If TrSwitchAll.TraceVerbose Then Log("Light unreachable due to disconnected bridge " & light.name, LogLevel.Verbose)
                                    hs.SetDeviceValueByRef(dv.Ref(hs), LightsValues.Unreachable, True)
                                    hs.SaveEventsDevices()
                                End If
                                'remove usage data from device so we are sure no longer present
                                Dim usage As LightsUsage = PEDGet(PED, "Usage")
                                If Not usage Is Nothing Then
                                    If TrSwitchAll.TraceVerbose Then Log("Removing usage data from device for " & dv.Name(Nothing), LogLevel.Verbose)
                                    Dim ndr As HueDataSet.UsageTableRow = UsageTable.NewUsageTableRow
                                    ndr.UniqueId = tstrow.Uniqueid
                                    ndr.LastOff = usage.LastOff
                                    ndr.LastOn = usage.LastOn
                                    ndr.PurchaseDate = usage.PurchaseDate
                                    usage.TotalTimeOn = usage.TotalTimeOn.Add(TimeSpan.FromHours(usage.HoursOnBefore))
                                    ndr.TotalTimeOn = usage.TotalTimeOn.TotalSeconds
                                    ndr.TotalSwitches = usage.TotalSwitches
                                    'finally add it to the usage table
                                    Try
                                        UsageTable.AddUsageTableRow(ndr)
                                    Catch ex As System.Data.ConstraintException
                                        'already present, ignore
                                    End Try
                                    If Not PED.RemoveNamed("Usage") Then
                                        Log("remove usage from device " & dv.Ref(Nothing) & " failed", LogLevel.Normal)
                                    End If
                                    dv.PlugExtraData_Set(hs) = PED
                                    hs.SaveEventsDevices()
                                End If

                                If tstrow.RefCT = 0 Then
                                    If CTEnabled(tstrow.Type) Then
                                        tstrow.RefCT = CType(CreateDevice(tstrow.ID, tstrow.Ref, tstrow.Modelid, tstrow.Name, ApiSubTypes.LightCT, tstrow.BridgeSerial, ApiSubTypes.Light, "", False), Short)
                                        Log("Created new colourtemperature device for " & tstrow.Name, LogLevel.Normal)
                                    End If

                                End If

                            End If
                        End If
                    ' Child devices of lights and groups need nothing here because they are picked
                    ' up through their parent. They still reach the version check below.
                    Case ApiSubTypes.LightBrightness
                    Case ApiSubTypes.LightCT
                    Case ApiSubTypes.LightHue
                    Case ApiSubTypes.LightSat
                    Case ApiSubTypes.Sensor
                        If TrSwitchAll.TraceVerbose Then Log("Found sensor " & dv.Name(hs) & " on ref " & dv.Ref(hs), LogLevel.Verbose)
                        Dim btmp As Object = PEDGet(PED, "BridgeSerial")
                        Dim idtmp As Object = PEDGet(PED, "ID")
                        Dim uitmp As Object = PEDGet(PED, "uniqueid")
                        ' Serial and id are passed as read from plugin data. A sensor not yet in
                        ' the table gets a new row with its uniqueid and name.
                        Dim trow As HueDataSet.MySensorsTableRow = MySensorsTable.FindByBridgeSerialID(btmp, idtmp)
                        If trow Is Nothing Then
                            trow = MySensorsTable.NewMySensorsTableRow()
                            trow.BridgeSerial = btmp
                            trow.ID = idtmp
                            trow.uniqueid = uitmp
                            trow.name = dv.Name(hs)
                            MySensorsTable.AddMySensorsTableRow(trow)
                        End If
                        ' This fills in a name for a row that existed without one, and the ref is
                        ' always overwritten with this device's ref.
                        If trow.name Is Nothing Then trow.name = dv.Name(hs)
                        trow.ref = dv.Ref(hs)
                        trow.AcceptChanges()
                        Dim listkeys(-1) As String
                        ' Every named key is written at Verbose level without checking
                        ' TraceVerbose.
                        listkeys = PED.GetNamedKeys()
                        For Each namedkey In listkeys
                            Log("Sensor namedkey:" & namedkey, LogLevel.Verbose)
                        Next
                        'check if this is a sensor for temperature
                        If CBool(PEDGet(PED, "SensorTemperature")) Then
                            Dim TempPair As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status) With {
                                .PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range,
                                .RangeStart = 0,
                                .RangeEnd = 130,
                                .RangeStatusSuffix = "°" & If(TemperatureScaleF, "F", "C"),
                                .RangeStatusDecimals = 2
                            }
                            hs.DeviceVSP_ClearAll(dv.Ref(hs), True)
                            hs.DeviceVSP_AddPair(dv.Ref(hs), TempPair)
                        End If
                    Case ApiSubTypes.OtherDeviceTypes
                        If TrSwitchAll.TraceVerbose Then
                            Dim keys() As String = PED.GetNamedKeys()
                            For Each k As String In keys
                                Log("other subtype:" & k, LogLevel.Verbose)
                            Next
                        End If
                        'UpdateDevice means to change the Updatestate for all sensors from 30/60m to 5m as firmware 1.19 update only
                        'was indicated. In that re-registration is needed prior to starting to update the sensorstate. Among others batterysensors
                        'will indicate this updatestate. So, if present, the updating of all sensors will be blocked until bridge is re-registered.
                        'We do not expect an update of the firmware if this plugin is running, so we check before enabling the sensorupdate
                        Dim present As Boolean = False
                        present = PEDGet(PED, "UpdateDevice") 'avoid conversion exception if element is not present in plugin xtradata
                        If present Then
                            ' UpdateDevice is only ever set to True here, so once any device
                            ' carries the entry the flag stays set for the rest of the run.
                            UpdateDevice = True
                            UpdateDeviceRef = dv.Ref(hs)
                            If TrSwitchAll.TraceVerbose Then Log("Update device reference = " & UpdateDeviceRef, LogLevel.Verbose)
                        End If
                        present = PEDGet(PED, "SensorBattery")
                        If present Then
                            Dim btmp As Object = PEDGet(PED, "BridgeSerial")
                            Dim idtmp As Object = PEDGet(PED, "ID")
                            'find the related device, do not use pdata here since it may change (bridgeserial is for example injected when missing) !!
                            For Each related In dv.AssociatedDevices(hs)
                                RelatedDevice = hs.GetDeviceByRef(related)
                                'find the sensordevice and get its pdata regarding bridgeserial and Hue ID and link the batteryref
                                If RelatedDevice.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                    Dim PEDtemp As HomeSeerAPI.PlugExtraData.clsPlugExtraData = RelatedDevice.PlugExtraData_Get(hs)
                                    ' When the battery's serial differs from the sensor's, both
                                    ' serial and ID are copied from the sensor, and the lookup
                                    ' below uses the copied values.
                                    If btmp <> PEDGet(PEDtemp, "BridgeSerial") Then
                                        'bridgeserial is not present, take it from the sensordevice and put it in the battery device
                                        PEDAdd(PED, "BridgeSerial", PEDGet(PEDtemp, "Bridgeserial"))
                                        PEDAdd(PED, "ID", PEDGet(PEDtemp, "ID"))
                                        dv.PlugExtraData_Set(hs) = PED
                                        hs.SaveEventsDevices()
                                        btmp = PEDGet(PEDtemp, "Bridgeserial")
                                        idtmp = PEDGet(PEDtemp, "ID")
                                    End If
                                End If
                            Next
                            ' The lookup uses the serial and ID after any correction above, so a
                            ' battery is linked to its sensor row rather than to stale data.
                            Dim trow As HueDataSet.MySensorsTableRow = MySensorsTable.FindByBridgeSerialID(btmp, idtmp)
                            If trow Is Nothing Then
                                trow = MySensorsTable.NewMySensorsTableRow()
                                trow.BridgeSerial = btmp
                                trow.ID = idtmp
                                'also add device name so name of sensor can be derived
                                trow.name = dv.Name(Nothing).Replace("Battery ", "") 'don't localize
                                trow.batteryref = dv.Ref(Nothing)
                                MySensorsTable.AddMySensorsTableRow(trow)
                            End If
                            ' batteryref is set for both new and existing rows, so a re-created
                            ' battery device replaces the old ref.
                            trow.batteryref = dv.Ref(Nothing)
                            trow.AcceptChanges()
                            If TrSwitchAll.TraceVerbose Then Log("Battery sensor device reference = " & trow.batteryref, LogLevel.Verbose)
                        End If
                    Case Else
                        ' An unknown subtype is only logged, and the device still goes through the
                        ' bridge cache refresh and the version check.
                        Log("Error: INITDevices: unknown related device found: " & dv.Name(Nothing) & " ref:" & dv.Ref(Nothing) & " with devicetype: " & st.ToString, LogLevel.Normal)
                End Select
                'Bridge device is staying the same.
                'Bridge device is getting updated in setupdevices
                'Lights are updated above
                'Switches remain unknown
                'Update the informaton from the new Hue API for the units in the Bridge Caches

                For Each bridgerw As HueDataSet.MyBridgesTableRow In MyBridgesTable.Select("registered=true AND reachable=true")
                    ' This loop sits inside the device loop, so every registered and reachable
                    ' bridge cache is refreshed once per plugin device, after that device's rows
                    ' have been reconciled.
                    If bridgerw.Philips AndAlso HueBridgeCaches.ContainsKey(bridgerw.BridgeSerial) Then HueBridgeCaches(bridgerw.BridgeSerial).UpdateDevices()
                    If bridgerw.deCONZ AndAlso DeConzBridgeCaches.ContainsKey(bridgerw.BridgeSerial) Then DeConzBridgeCaches(bridgerw.BridgeSerial).UpdateDevices()
                Next

                Try
                    'check if device is obsolete and should be upgraded or not.
                    strVersion = PEDGet(PED, "Version")
                    ' Devices whose Version is below 10 are upgraded, and indicated keeps the
                    ' notice to one log line per run.
                    If CInt(strVersion) < CInt(DeviceVersion) Then
                        If Not indicated Then
                            Log("Upgrading devices to latest version 10", LogLevel.Normal)
                            indicated = True
                        End If
                        UpgradeDevice(dv, CInt(strVersion))
                    End If
                Catch ex As Exception
                    ' This path runs when Version cannot be read as a number. The notice is logged
                    ' once here as well.
                    If Not indicated Then
                        Log("Upgrading devices to latest version 10", LogLevel.Normal)
                        indicated = True
                    End If
                    'could not convert strVersion into a number, so other device version
                    UpgradeDevice(dv, CInt(Val(strVersion)))
                End Try
            Catch ex As Exception
                ' Details are logged for the failing device only, and the loop continues with the
                ' next device.
                Log(ex.Message, LogLevel._Error)
                If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
                Log("Gathering information from device " & dv.Name(Nothing) & " ref:" & dv.Ref(Nothing) & " of type " & st.ToString, LogLevel._Error)
                Dim txt As String = ""
                'if PED = nothing then we do not need to dump it
                If IsNothing(PED) Then
                    ' Without plugin data there is nothing to dump, so the loop goes straight to
                    ' the next device.
                    Continue Do
                End If
                Dim keysinpdata() As String = PED.GetNamedKeys()
                For Each k As String In keysinpdata
                    txt &= " " & k
                Next
                If TrSwitchAll.TraceVerbose Then Log("InitDevices found keys in device:" & txt, LogLevel.Verbose)
                If TrSwitchAll.TraceVerbose Then
                    Log("------ PluginExtraData error info  ==========", LogLevel.Verbose)
                    If PED.NamedCount > 0 Then
                        For Each key As String In PED.GetNamedKeys()
                            Dim line As String = ""
                            line = "     " & key
                            Select Case key
                                ' Values under these keys are objects, so they are dumped through
                                ' DisplayObjectInfo. All other values are appended as text.
                                Case "bridge", "light", "usage", "bri", "hue", "sat", "group"
                                    line &= "= " & DisplayObjectInfo(PEDGet(PED, key))
                                Case Else
                                    line = line & "=" & PEDGet(PED, key)
                            End Select
                            Log(line, LogLevel.Verbose)
                        Next
                        Log("------ PluginExtraData ENDS  ==========", LogLevel.Verbose)
                    End If
                End If
            End Try
        Loop
        Log("InitDevices: End Hue Device search", LogLevel.Debug)
    End Sub


End Module
