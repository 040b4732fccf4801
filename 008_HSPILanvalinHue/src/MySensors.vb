' Keeps one bridge's rows in MySensorsTable in step with that bridge's cached sensor list (Philips
' Hue or deCONZ) and writes sensor readings into HomeSeer devices. The constructor runs a full
' resync through InititialSensors and attaches TriggerCheckHandler to the CheckSensors event.
' After that, each TriggerCheck runs the lighter UpdateSensors pass, and once more than Maxcounter
' triggers have passed, or whenever the shared scanning flag is set, it repeats the full resync.
' The resync adds, re-keys and removes rows, while UpdateSensor turns state and config into device
' values and creates devices only once PluginInited is True. Shared helpers create tap, remote and
' motion devices, filter rows by sensor type, and move a sensor's HomeSeer devices over when the
' same uniqueid turns up on another bridge.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports HomeSeerAPI
Imports System.Net
Imports Newtonsoft.Json
Imports Scheduler.Classes

''' <summary>
''' One instance serves a single bridge, fixed by the serial taken from the bridge row in the
''' constructor; the Shared members work on rows of every bridge in MySensorsTable.
''' </summary>
Public Class MySensors


    ''' <summary>
    ''' Serial of the bridge this instance serves; it filters MySensorsTable and indexes the shared
    ''' bridge cache dictionaries.
    ''' </summary>
    Private bridgeserial As String = "" 'used to initiate the class for a specific serial
    ''' <summary>
    ''' Number of TriggerCheck passes since the last full resync; it goes back to 0 once it exceeds
    ''' Maxcounter.
    ''' </summary>
    Private Counter As Integer = 0 'counter to decide to refresh the list from the bridge
    ''' <summary>
    ''' Declared without a type, so it is an Object; InititialSensors overwrites it with 2, 10 or
    ''' 300000 / RefreshRate, and the last is a Double, e.g. a RefreshRate of 1000 gives 300.
    ''' </summary>
    Private Maxcounter = 15 'decide when to update the underlying svensor list
    Private initiated As Boolean = False
    ''' <summary>
    ''' Row count for this bridge after the last successful resync; only the verbose log line in
    ''' InititialSensors reads it.
    ''' </summary>
    Private LastCountSensors As Integer = 0

    ''' <summary>
    ''' Raised with the bridge cache as sender, so the handler can tell Hue from deCONZ by the
    ''' sender's runtime type.
    ''' </summary>
    Public Event CheckSensors As EventHandler 'used to trigger the collection of id's and connection with the bridge

    ''' <summary>
    ''' RaiseEvent calls handlers synchronously, so the update pass and any resync finish on the
    ''' caller's thread before this returns.
    ''' </summary>
    Friend Sub TriggerCheck(ByVal bridgecache As HueCache)
        RaiseEvent CheckSensors(bridgecache, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' deCONZ overload; it raises the same event, and the handler dispatches on the cache's type.
    ''' </summary>
    Friend Sub TriggerCheck(ByVal bridgecache As DeCONZCache)
        RaiseEvent CheckSensors(bridgecache, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' The first full resync runs here, before the handler is attached, so this bridge's rows exist
    ''' before the first TriggerCheck reaches UpdateSensors.
    ''' </summary>
    Friend Sub New(ByVal bridgerow As HueDataSet.MyBridgesTableRow)

        bridgeserial = bridgerow.BridgeSerial

        Call InititialSensors(bridgeserial)
        ' CheckSensorsEvent is the hidden delegate field VB generates for the event; on a fresh
        ' instance it is Nothing, so the handler is attached exactly once.
        If CheckSensorsEvent Is Nothing Then
            AddHandler CheckSensors, AddressOf TriggerCheckHandler

        End If
    End Sub

    ''' <summary>
    ''' Runs on every TriggerCheck: first the per-sensor update for the matching bridge type, then
    ''' it counts passes and escalates to a full resync. Example: with Maxcounter 2, Counter becomes
    ''' 1, 2, 3, and only at 3 does the resync run and Counter go back to 0, so every third trigger
    ''' resyncs.
    ''' </summary>
    Private Sub TriggerCheckHandler(ByVal bridgecache As Object, ByVal e As EventArgs)
        Dim l_HueBridgeCache = TryCast(bridgecache, HueCache)
        Dim l_DeCONZBridgeCache = TryCast(bridgecache, DeCONZCache)

        If l_HueBridgeCache IsNot Nothing Then
            Call UpdateSensors(l_HueBridgeCache)
        ElseIf l_DeCONZBridgeCache IsNot Nothing Then
            Call UpdateSensors(l_DeCONZBridgeCache)
        Else
            ' A sender of neither cache type is only logged; the counter below still advances.
            Log("Error triggering check for bridgecache!", LogLevel._Error)
        End If

        Counter += 1
        ' scanning is a shared flag; InititialSensors clears it, so one scan request causes a
        ' single extra resync.
        If Counter > Maxcounter Or scanning Then
            Counter = 0
            Call InititialSensors(bridgeserial)
        End If
    End Sub

    ''' <summary>
    ''' Full resync of this bridge's rows against the cached bridge sensor list. It adds rows for
    ''' new IDs, refreshes stored state, config, correction and device details, deletes rows whose
    ''' ID the bridge no longer reports, then lets InitTaps and InitRemoteControl create any missing
    ''' devices. An exception inside the Try is logged and leaves the table partly updated. The
    ''' parameter shadows the field of the same name.
    ''' </summary>
    Friend Sub InititialSensors(ByVal bridgeserial As String)
        'Adds all sensors to myhomeseer with relative information 
        'Adaot names in direct and homeseerto name of sensord at bridge
        Dim MySensorsrow As HueDataSet.MySensorsTableRow
        Dim l_Mybridgesrow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(bridgeserial)
        Dim NewSensor As Boolean = False
        Dim l_SensorstoremoveCount As New List(Of String)

        If TrSwitchAll.TraceVerbose Then Log("starting for " & l_Mybridgesrow.Name, LogLevel.Verbose)

        ' Cleared before the work, so the handler's scanning check does not start another resync
        ' on the next pass.
        scanning = False

        If l_Mybridgesrow.deCONZ Then
            ' Verbose diagnostics for deCONZ only: the last stored count, the current row count
            ' and the cache's sensor count side by side.
            If TrSwitchAll.TraceVerbose Then Log("Max counter = " & Maxcounter & " last sensor count is " & LastCountSensors & " sensorrow count is " & MySensorsTable.Select("bridgeserial='" & bridgeserial & "'").Count & " bridgesensor count is " & LanvalinProperties.DeConzBridgeCaches.Item(bridgeserial).sensors.Count, LogLevel.Verbose)
        End If

        Try
            ' Both branches follow the same three steps: insert or refresh a row per cached
            ' sensor, maintain the HomeSeer device where one exists, and collect stale IDs. The
            ' Else branch handles every bridge that is not flagged Philips through the deCONZ
            ' cache.
            If l_Mybridgesrow.Philips Then
                Dim l_HueSensors As Dictionary(Of String, Hue.Sensor) = LanvalinProperties.HueBridgeCaches.Item(bridgeserial).sensors


                'now we've got all sensors we could check if the ones in the mysensors table still are present
                'if not we should delete those from the sensorstable

                Dim SensorCurrent As New Hue.Sensor
                ' Resync interval in trigger passes: 2 while the plugin is still starting, so
                ' resyncs are frequent then; afterwards 300000 / RefreshRate passes.
                Maxcounter = If(LanvalinProperties.PluginInited, 300000 / LanvalinProperties.RefreshRate, 2)


                For Each Sensorkey_loopVariable As String In l_HueSensors.Keys
                    Dim SensorID As String = Sensorkey_loopVariable
                    SensorCurrent = l_HueSensors(SensorID)
                    MySensorsrow = MySensorsTable.FindByBridgeSerialID(l_Mybridgesrow.BridgeSerial, SensorID)
                    ' Unknown bridge ID: a new row is built from the cached sensor, with no ref
                    ' set here; devices come later from UpdateSensor, InitTaps or
                    ' InitRemoteControl.
                    If MySensorsrow Is Nothing Then
                        MySensorsrow = MySensorsTable.NewMySensorsTableRow
                        MySensorsrow.name = SensorCurrent.name
                        MySensorsrow.BridgeSerial = l_Mybridgesrow.BridgeSerial
                        MySensorsrow.ID = SensorID
                        MySensorsrow.uniqueid = SensorCurrent.uniqueid
                        MySensorsrow.type = SensorCurrent.type
                        MySensorsrow.manufacturer = SensorCurrent.manufacturername
                        MySensorsrow.modelid = SensorCurrent.modelid
                        MySensorsTable.AddMySensorsTableRow(MySensorsrow)
                        ' AcceptChanges right after the add marks the row unchanged, so the table
                        ' keeps no pending Added state.
                        MySensorsrow.AcceptChanges()
                        NewSensor = True
                    End If

                    If CDbl(MySensorsrow.ref) <> 0 Then 'only do this if we already have a device, otherwise we must make a device and this iteration should check that first

                        Dim l_HSDevice As DeviceClass = hs.GetDeviceByRef(MySensorsrow.ref)
                        Dim ped = l_HSDevice.PlugExtraData_Get(hs)
                        ' Backfills the uniqueid into the device's plugin extra data when it is
                        ' empty, so the device carries the same uniqueid as the row.
                        If PEDGet(ped, "uniqueid") = "" Then
                            PEDAdd(ped, "uniqueid", MySensorsrow.uniqueid)
                            l_HSDevice.PlugExtraData_Set(hs) = ped
                        End If
                        'correct some incidental wrong renaming
                        If l_HSDevice.Name(hs) <> SensorCurrent.name Then
                            ' The bridge's name wins: both the HomeSeer device and the row take
                            ' the name the bridge reports.
                            l_HSDevice.Name(hs) = SensorCurrent.name
                            MySensorsrow.name = SensorCurrent.name
                        End If

                        ' Devices whose stored Version is below 10 go through UpgradeDevice with
                        ' that version; CInt throws on an empty or non-numeric Version, which
                        ' sends control to the outer Catch and ends this resync.
                        If CInt(PEDGet(ped, "Version")) < 10 Then
                            Call UpgradeDevice(l_HSDevice, PEDGet(ped, "Version"))
                            Log("Device " & MySensorsrow.name & " has been upgraded to version 10", LogLevel.Normal)
                        End If
                        ' Saves HomeSeer's device database once for each sensor that has a device.
                        hs.SaveEventsDevices()
                    End If

                    ' The correction is read from SQLite by uniqueid on every resync; UpdateSensor
                    ' adds it to temperature readings.
                    MySensorsrow.correction = SQLiteFunctions.GetSensorCorrection(MySensorsrow.uniqueid)

                    ' These bridge snapshots become the baseline UpdateSensor compares incoming
                    ' values against, e.g. its lastupdated checks.
                    MySensorsrow.sensorconfig = SensorCurrent.config
                    MySensorsrow.sensorstate = SensorCurrent.state
                    MySensorsrow.swversion = SensorCurrent.swversion
                    MySensorsrow.productid = SensorCurrent.productid

                    MySensorsrow.AcceptChanges()
                    If TrSwitchAll.TraceVerbose AndAlso NewSensor Then Log("Added hue Sensor " & MySensorsrow.name & " of type " & MySensorsrow.type & " and ref " & MySensorsrow.ref, LogLevel.Verbose)
                    ' Reset so that the Added log fires only for the sensor created in this
                    ' iteration.
                    NewSensor = False
                Next

                'now we've got all sensors we could check if the ones in the mysensors table still are present
                'if not we should delete those from the sensorstable


                Dim l_Sensorrows() As DataRow = MySensorsTable.Select("bridgeserial='" & bridgeserial & "'")

                ' Any row of this bridge whose ID is missing from the cache is marked for removal;
                ' the deletion waits until both scans are done.
                For sensorcount As Integer = 0 To l_Sensorrows.Length - 1

                    MySensorsrow = l_Sensorrows(sensorcount)
                    If Not l_HueSensors.Keys.Contains(MySensorsrow.ID) Then
                        l_SensorstoremoveCount.Add(MySensorsrow.ID)
                    End If
                Next
            Else

                'descend into deCONZ realm..... lulz

                Dim l_deCONZSensors As Dictionary(Of String, DeCONZ.Sensor) = LanvalinProperties.DeConzBridgeCaches.Item(bridgeserial).sensors
                Dim SensorCurrent As New DeCONZ.Sensor

                'now we've got all sensors we could check if the ones in the mysensors table still are present
                'if not we should delete those from the sensorstable

                If LanvalinProperties.DeConzBridgeCaches.Item(bridgeserial).Webconnection.Connected Then
                    ' A deCONZ bridge with a live web connection resyncs on every 11th trigger
                    ' once started (Counter must exceed 10); without the connection it uses the
                    ' same 300000 / RefreshRate interval as Hue, and 2 during startup.
                    Maxcounter = If(LanvalinProperties.PluginInited, 10, 2)
                Else
                    Maxcounter = If(LanvalinProperties.PluginInited, 300000 / LanvalinProperties.RefreshRate, 2)
                End If

                For Each Sensorkey_loopVariable In l_deCONZSensors.Keys
                    Dim SensorID As String = Sensorkey_loopVariable
                    SensorCurrent = l_deCONZSensors(SensorID)
                    MySensorsrow = MySensorsTable.FindByBridgeSerialID(l_Mybridgesrow.BridgeSerial, SensorID)

                    If MySensorsrow Is Nothing Then
                        ' No row for this ID, but one with the same bridge and uniqueid exists:
                        ' the sensor got a new ID on the bridge, so that row is re-keyed and keeps
                        ' its ref and battery ref, and its HomeSeer devices stay attached.
                        If MySensorsTable.Select("bridgeserial= '" & l_Mybridgesrow.BridgeSerial & "' AND uniqueid ='" & SensorCurrent.uniqueid & "'").Count > 0 Then
                            'we've got an internal change of sensorid. It could happen when the bridge is powercycled when it is not initiated from the bridge
                            'we now need to change the ID in the mysensors and make sure evrythng still works
                            MySensorsrow = MySensorsTable.Select("bridgeserial= '" & l_Mybridgesrow.BridgeSerial & "' AND uniqueid ='" & SensorCurrent.uniqueid & "'").First
                            ' Changes part of the row's key in place; from now on
                            ' FindByBridgeSerialID finds the row under the new ID.
                            MySensorsrow.ID = SensorID
                            Log("Internal move dsicovered of sensor " & MySensorsrow.name & " to id " & MySensorsrow.ID, LogLevel.Normal)
                        Else
                            ' A truly new deCONZ sensor gets a fresh row, built the same way as in
                            ' the Hue branch.
                            MySensorsrow = MySensorsTable.NewMySensorsTableRow
                            MySensorsrow.BridgeSerial = l_Mybridgesrow.BridgeSerial
                            MySensorsrow.name = SensorCurrent.name
                            MySensorsrow.ID = SensorID
                            MySensorsrow.uniqueid = SensorCurrent.uniqueid
                            MySensorsrow.type = SensorCurrent.type
                            MySensorsrow.manufacturer = SensorCurrent.manufacturername
                            MySensorsrow.modelid = SensorCurrent.modelid
                            MySensorsTable.AddMySensorsTableRow(MySensorsrow)
                            MySensorsrow.AcceptChanges()
                            NewSensor = True
                        End If
                    End If

                    If CDbl(MySensorsrow.ref) <> 0 Then 'only do this if we already have a device, otherwise we must make a device and this iteration should check that first

                        Dim l_HSDevice As DeviceClass = hs.GetDeviceByRef(MySensorsrow.ref)
                        Dim ped = l_HSDevice.PlugExtraData_Get(hs)

                        If PEDGet(ped, "uniqueid") = "" Then
                            PEDAdd(ped, "uniqueid", MySensorsrow.uniqueid)
                            l_HSDevice.PlugExtraData_Set(hs) = ped
                        End If

                        'correct some incidental wrong renaming
                        If l_HSDevice.Name(hs) <> SensorCurrent.name Then
                            l_HSDevice.Name(hs) = SensorCurrent.name
                            MySensorsrow.name = SensorCurrent.name
                        End If

                        If CInt(PEDGet(ped, "Version")) < 10 Then
                            Call UpgradeDevice(l_HSDevice, PEDGet(ped, "Version"))
                            Log("Device " & MySensorsrow.name & " has been upgraded to version 10", LogLevel.Normal)
                        End If
                        hs.SaveEventsDevices()
                    End If

                    MySensorsrow.correction = SQLiteFunctions.GetSensorCorrection(MySensorsrow.uniqueid)
                    ' On deCONZ the modelid is refreshed on every resync, whereas the Hue branch
                    ' sets it only when the row is created.
                    MySensorsrow.modelid = SensorCurrent.modelid

                    MySensorsrow.sensorconfig = SensorCurrent.config
                    MySensorsrow.sensorstate = SensorCurrent.state
                    MySensorsrow.swversion = SensorCurrent.swversion

                    MySensorsrow.AcceptChanges()
                    If TrSwitchAll.TraceVerbose AndAlso NewSensor Then Log("Added deCONZ Sensor " & MySensorsrow.name & " of type " & MySensorsrow.type, LogLevel.Verbose)
                    NewSensor = False
                Next

                'now we've got all sensors we could check if the ones in the mysensors table still are present
                'if not we should delete those from the sensorstable

                Dim l_Sensorrows() As DataRow = MySensorsTable.Select("bridgeserial='" & bridgeserial & "'")
                For sensorcount As Integer = 0 To l_Sensorrows.Length - 1

                    MySensorsrow = l_Sensorrows(sensorcount)
                    If Not l_deCONZSensors.Keys.Contains(MySensorsrow.ID) Then
                        l_SensorstoremoveCount.Add(MySensorsrow.ID)
                    End If
                Next

            End If

            ' Deleting only after both scans means no row is removed while a Select result is
            ' being walked; the HomeSeer devices of removed rows are not touched here.
            If l_SensorstoremoveCount.Count > 0 Then
                For Each Sensor In l_SensorstoremoveCount

                    MySensorsTable.FindByBridgeSerialID(bridgeserial, Sensor).Delete()

                Next
                ' AcceptChanges turns the rows marked Deleted into real removals from the table.
                MySensorsTable.AcceptChanges()
            End If


            ' InitTaps and InitRemoteControl are Shared and scan the rows of every bridge, not
            ' just this one.
            Call InitTaps()


            Call InitRemoteControl()

            LastCountSensors = MySensorsTable.Select("bridgeserial='" & bridgeserial & "'").Count
        Catch ex As Exception
            ' Only the message is logged normally; the full exception detail needs verbose
            ' tracing.
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Light pass over this bridge's rows that feeds each cached Hue sensor's state and config to
    ''' UpdateSensor. A row whose ID has vanished from the cache has its main and battery devices
    ''' and then the row itself deleted.
    ''' </summary>
    Private Sub UpdateSensors(ByRef bridgecache As HueCache)
        ' The array is a snapshot of the rows, so deleting rows inside the loop does not disturb
        ' the iteration.
        Dim Sensors() As HueDataSet.MySensorsTableRow = MySensorsTable.Select("Bridgeserial = '" & bridgecache.Bridgeserial & "'")
        Dim onesensor As HueDataSet.MySensorsTableRow
        Dim newadded As Boolean = False


        ' A Static local in an instance method gives one flag per instance and per overload, so a
        ' trigger that arrives while this overload is running on the same instance returns at
        ' once; the flag is reset after the Try, so an exception does not leave it set.
        Static _updatinginprogress As Boolean = False
        If _updatinginprogress Then
            Exit Sub
        End If

        Try


            'Only for Phillips as only this bridge has some properties like connected earlier on
            _updatinginprogress = True

            ' Only bridges whose supplier is Philips are processed here; for any other supplier
            ' this pass does nothing.
            If HueTools.BridgeSupplier(bridgecache.Bridgeserial) = "Philips" Then


                Dim l_HueSensors As Dictionary(Of String, Hue.Sensor) = HueBridgeCaches.Item(bridgeserial).sensors
                Dim BridgeSensor As Hue.Sensor = Nothing


                For Each onesensor In Sensors
                    newadded = False
                    BridgeSensor = Nothing
                    Try
                        ' Item throws KeyNotFoundException for an ID the bridge no longer reports;
                        ' that exception is what triggers the removal in the Catch.
                        BridgeSensor = l_HueSensors.Item(onesensor.ID)
                    Catch ex As Exception
                        ' BridgeSensor is still Nothing because the lookup threw before assigning
                        ' it, so both devices are deleted from HomeSeer where a ref is set (0
                        ' means no device) and the row is removed.
                        If BridgeSensor Is Nothing Then
                            If onesensor.ref <> 0 Then
                                hs.DeleteDevice(onesensor.ref)
                            End If
                            If onesensor.batteryref <> 0 Then
                                hs.DeleteDevice(onesensor.batteryref)
                            End If
                            onesensor.Delete()
                            onesensor.AcceptChanges()
                        End If
                        ' Skips the update for the row that was just removed.
                        Continue For

                    End Try

                    If BridgeSensor IsNot Nothing Then
                        ' Normal case: UpdateSensor looks the row up again by ID and applies the
                        ' state and config.
                        Call UpdateSensor(onesensor.ID, BridgeSensor.state, BridgeSensor.config)
                    Else
                        ' Reached when the dictionary holds the ID with a Nothing value: the
                        ' devices are deleted and the refs set to 0, but the row stays.
                        If onesensor.ref <> 0 Then
                            hs.DeleteDevice(onesensor.ref)
                        End If
                        If onesensor.batteryref <> 0 Then
                            hs.DeleteDevice(onesensor.batteryref)
                        End If
                        onesensor.ref = 0
                        onesensor.batteryref = 0

                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors show only with verbose tracing, and the loop stops at the first exception
            ' that escapes the inner Try.
            If TrSwitchAll.TraceVerbose Then Call Log(ex.Message, LogLevel.Verbose)
            If TrSwitchAll.TraceVerbose Then Call Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try

        _updatinginprogress = False
    End Sub

    ''' <summary>
    ''' deCONZ counterpart with no supplier check: a missing ID deletes the row's HomeSeer devices
    ''' and sets its refs to 0, but the row itself is left for the resync to remove.
    ''' </summary>
    Private Sub UpdateSensors(ByRef bridgecache As DeCONZCache)
        Dim Sensors() As HueDataSet.MySensorsTableRow = MySensorsTable.Select("Bridgeserial = '" & bridgecache.Bridgeserial & "'")
        Dim onesensor As HueDataSet.MySensorsTableRow
        Dim newadded As Boolean = False


        Static _updatinginprogress As Boolean = False
        If _updatinginprogress Then
            Exit Sub
        End If

        Try


            _updatinginprogress = True
            Dim l_deCONZSensors As Dictionary(Of String, DeCONZ.Sensor) = DeConzBridgeCaches.Item(bridgeserial).sensors
            Dim BridgeSensor As DeCONZ.Sensor = Nothing

            For Each onesensor In Sensors
                newadded = False
                BridgeSensor = Nothing
                Try
                    BridgeSensor = l_deCONZSensors.Item(onesensor.ID)
                Catch ex As Exception
                    ' After a failed lookup BridgeSensor is still Nothing, so the Else branch
                    ' runs: both devices are deleted and the refs set to 0.
                    If BridgeSensor IsNot Nothing Then
                        Log(ex.Message, LogLevel._Error)
                        If TrSwitchAll.TraceVerbose Then Call Log(GetExceptionInfo(ex), LogLevel.Verbose)
                    Else
                        If onesensor.ref <> 0 Then
                            hs.DeleteDevice(onesensor.ref)
                        End If
                        If onesensor.batteryref <> 0 Then
                            hs.DeleteDevice(onesensor.batteryref)
                        End If
                        onesensor.ref = 0
                        onesensor.batteryref = 0
                    End If
                    Continue For
                End Try

                If BridgeSensor IsNot Nothing Then
                    Call UpdateSensor(onesensor.ID, BridgeSensor.state, BridgeSensor.config)
                Else
                    If onesensor.ref <> 0 Then
                        hs.DeleteDevice(onesensor.ref)
                    End If
                    If onesensor.batteryref <> 0 Then
                        hs.DeleteDevice(onesensor.batteryref)
                    End If
                    onesensor.ref = 0
                    onesensor.batteryref = 0
                End If
            Next

        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Call Log(ex.Message, LogLevel.Verbose)
            If TrSwitchAll.TraceVerbose Then Call Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try

        _updatinginprogress = False
    End Sub


    ''' <summary>
    ''' Applies one sensor's state and config to its row and HomeSeer devices. State is handled by
    ''' the first capability flag of the sensor type that is True, in the order button, temperature,
    ''' light level, presence. Config fields are then merged one by one, and finally the battery
    ''' device and the low-battery message are refreshed. An ID that does not belong to this bridge
    ''' finds no row and is ignored.
    ''' </summary>
    Friend Sub UpdateSensor(ByVal id As String, ByVal state As Sensorstate, ByVal config As SensorConfig)
        Dim onesensor As HueDataSet.MySensorsTableRow = MySensorsTable.FindByBridgeSerialID(bridgeserial, id)
        'wrong place to find. It's not in this bridge

        Try

            If Not onesensor Is Nothing Then
                If Not state Is Nothing Then
                    ' Without a sensor type row the capabilities are unknown, so the whole call
                    ' ends here, config and battery included.
                    If onesensor.SensorTypesTableRow Is Nothing Then
                        If TrSwitchAll.TraceVerbose Then Log("Error Cannot check " & onesensor.name & " as there is no capabilities known (yet) for this sensor (" & onesensor.type & "). This might indicatie the plugin is not yet fully initialised", LogLevel.Verbose)
                        Exit Sub
                    End If
                    ' result is the constant True, so each ElseIf below tests whether a capability
                    ' flag is True, and only the first match runs.
                    Dim result = True

                    If result = onesensor.SensorTypesTableRow.ButtoneventEnabled Then
                        If state.buttonevent IsNot Nothing Then
                            ' A press is detected by a changed buttonevent or a changed
                            ' lastupdated, so pressing the same button twice still counts as two
                            ' events.
                            If state.buttonevent <> onesensor.sensorstate.buttonevent OrElse state.lastupdated <> onesensor.sensorstate.lastupdated Then
                                'button pressed, need to generate an event
                                Dim newvalue As Double = state.buttonevent
                                If onesensor.ref <> 0 Then

                                    ' True is HomeSeer's trigger argument; the last-change time is
                                    ' stamped too, because a repeated press writes the same value
                                    ' again.
                                    hs.SetDeviceValueByRef(onesensor.ref, newvalue, True)
                                    hs.SetDeviceLastChange(onesensor.ref, Now)

                                    If TrSwitchAll.TraceVerbose Then Log("UpdateSensor... updated " & onesensor.name & " type " & onesensor.type & " To " & newvalue, LogLevel.Verbose)
                                End If
                                If TrSwitchAll.TraceVerbose Then Log("UpdateSensors button pressed " & onesensor.name & " button value " & state.buttonevent, LogLevel.Verbose)
                                ' Storing the new values in the cached sensorstate makes the next
                                ' call compare against this press.
                                onesensor.sensorstate.buttonevent = state.buttonevent

                                onesensor.sensorstate.lastupdated = state.lastupdated
                            End If
                        End If
                    ElseIf result = onesensor.SensorTypesTableRow.TemperatureEnabled Then
                        'check first if we have a device
                        If onesensor.ref = 0 AndAlso PluginInited Then 'don't do this before the plugin has started, otherwise we will add devices to the pluginname of how it might be used.
                            ' First tries to adopt a device from the same uniqueid on another
                            ' bridge; only if that returns 0 is the whole motion group created,
                            ' which can set this row's ref through CreateMotionDevices.
                            onesensor.ref = IsSensorMoved(onesensor, bridgeserial)
                            If onesensor.ref = 0 Then ' no the sensor is not yet moved, so create all other new devices
                                CreateMotionDevices(onesensor.uniqueid)
                            End If
                        End If
                        ' Temperature is rewritten only when lastupdated moves.
                        If state.lastupdated <> onesensor.sensorstate.lastupdated Then
                            If onesensor.ref <> 0 And state.temperature IsNot Nothing Then
                                ' Example: a reading of 2150 with a correction of 0.5 gives 21.5 +
                                ' 0.5 = 22; with TemperatureScaleF it becomes 22 * 1.8 + 32 =
                                ' 71.6.
                                Dim newvalue As Double = Math.Round(state.temperature / 100 + onesensor.correction, 2)
                                If TemperatureScaleF Then
                                    newvalue = Math.Round(newvalue * 1.8 + 32, 2)
                                End If

                                ' Writing only on a changed value keeps identical readings from
                                ' firing HomeSeer triggers.
                                If newvalue <> hs.DeviceValueEx(onesensor.ref) Then
                                    hs.SetDeviceValueByRef(onesensor.ref, newvalue, True)

                                    If TrSwitchAll.TraceVerbose Then Log("UpdateSensors updated " & onesensor.name & " type " & onesensor.type & " To " & newvalue, LogLevel.Verbose)
                                End If
                                ' The stored temperature and lastupdated are refreshed only when a
                                ' device exists and a temperature was sent.
                                onesensor.sensorstate.temperature = state.temperature

                                onesensor.sensorstate.lastupdated = state.lastupdated
                            End If
                        End If
                    ElseIf result = onesensor.SensorTypesTableRow.LightlevelEnabled And state.lightlevel IsNot Nothing Then
                        'check first if we have a device
                        If onesensor.ref = 0 AndAlso PluginInited Then 'don't do this before the plugin has started, otherwise we will add devices to the pluginname of how it might be used.
                            onesensor.ref = IsSensorMoved(onesensor, bridgeserial)
                            If onesensor.ref = 0 Then ' no the sensor is not yet moved, so create all other new devices
                                CreateMotionDevices(onesensor.uniqueid)
                            End If
                        End If

                        If state.lastupdated <> onesensor.sensorstate.lastupdated Then
                            If onesensor.ref <> 0 Then
                                Dim newvalue As Double

                                ' With LightLevelLux the raw value becomes 10^((lightlevel - 1) /
                                ' 10000), rounded to a whole number, e.g. 20001 gives 10^2 = 100;
                                ' otherwise the raw value is written.
                                newvalue = If(Not LightLevelLux, state.lightlevel, Math.Round(Math.Pow(10, (state.lightlevel - 1) / 10000), 0))

                                If newvalue <> hs.DeviceValueEx(onesensor.ref) Then
                                    hs.SetDeviceValueByRef(onesensor.ref, newvalue, True)
                                    If TrSwitchAll.TraceVerbose Then Log("UpdateSensors updated " & onesensor.name & " type " & onesensor.type & " To " & newvalue, LogLevel.Verbose)
                                End If
                            End If
                            ' Unlike temperature, light level state is stored even while no device
                            ' exists yet.
                            onesensor.sensorstate.lightlevel = state.lightlevel
                            onesensor.sensorstate.lastupdated = state.lastupdated
                        End If
                    ElseIf result = onesensor.SensorTypesTableRow.PresenceEnabled And state.presence IsNot Nothing Then
                        'check first if we have a device
                        If onesensor.ref = 0 AndAlso PluginInited Then 'don't do this before the plugin has started, otherwise we will add devices to the pluginname of how it might be used.
                            onesensor.ref = IsSensorMoved(onesensor, bridgeserial)
                            ' The type prefix picks the creator: ZLL sensors get the three-part
                            ' motion group, ZHA sensors only the presence and battery devices, and
                            ' any other prefix gets neither.
                            If onesensor.type.StartsWith("ZLL") AndAlso onesensor.ref = 0 Then ' no the sensor is not yet moved, so create all other new devices
                                CreateMotionDevices(onesensor.uniqueid)
                            End If
                            If onesensor.type.StartsWith("ZHA") AndAlso onesensor.ref = 0 Then ' no the sensor is not yet moved, so create all other new devices
                                CreateZHAMotionDevices(onesensor.uniqueid)
                            End If
                        End If

                        ' Presence does not check lastupdated; the comparison with the current
                        ' device value alone prevents rewriting an unchanged value.
                        If onesensor.ref <> 0 Then
                            ' 100 for present and 0 for absent, overridden to -1 when the stored
                            ' config marks the sensor unreachable.
                            Dim newvalue As Double = If(state.presence, 100, 0)
                            ' reachable is read from the stored config, which is merged with the
                            ' incoming config only further down, so a new reachable value takes
                            ' effect on the next call.
                            If onesensor.sensorconfig.reachable = False Then newvalue = -1
                            Dim promotestring As String = ""
                            If newvalue <> hs.DeviceValueEx(onesensor.ref) Then
                                hs.SetDeviceValueByRef(onesensor.ref, newvalue, True)

                                If TrSwitchAll.TraceVerbose Then Log("UpdateSensors updated " & onesensor.name & " type " & onesensor.type & " To " & newvalue, LogLevel.Verbose)
                            End If
                        End If

                        onesensor.sensorstate.presence = state.presence
                        onesensor.sensorstate.lastupdated = state.lastupdated

                    End If


                End If

                ' Each field is copied only when the incoming value is set and differs, so fields
                ' left out of a partial update keep their stored values.
                If config IsNot Nothing Then
                    Dim l_sensorconfig As SensorConfig = onesensor.sensorconfig
                    Dim updatenecessary As Boolean = False
                    'so we eyball if we've got a changed state for these properties
                    If config.alert IsNot Nothing AndAlso l_sensorconfig.alert <> config.alert Then

                        l_sensorconfig.alert = config.alert
                        updatenecessary = True
                    End If


                    ' If(condition, comparison, False) keeps a Nothing incoming value from ever
                    ' counting as a change.
                    If If(config.battery IsNot Nothing, l_sensorconfig.battery <> config.battery, False) Then
                        l_sensorconfig.battery = config.battery
                        updatenecessary = True
                    End If

                    If If(config.configured IsNot Nothing, l_sensorconfig.configured <> config.configured, False) Then
                        l_sensorconfig.configured = config.configured
                        updatenecessary = True
                    End If

                    If config.lat IsNot Nothing AndAlso l_sensorconfig.lat <> config.lat Then
                        l_sensorconfig.lat = config.lat
                        updatenecessary = True
                    End If

                    If If(config.ledindication IsNot Nothing, l_sensorconfig.ledindication <> config.ledindication, False) Then
                        l_sensorconfig.ledindication = config.ledindication
                        updatenecessary = True
                    End If

                    If config.long IsNot Nothing AndAlso l_sensorconfig.long <> config.long Then
                        l_sensorconfig.long = config.long
                        updatenecessary = True
                    End If

                    If If(config.on IsNot Nothing, l_sensorconfig.on <> config.on, False) Then
                        l_sensorconfig.on = config.on
                        updatenecessary = True
                    End If

                    If If(config.reachable IsNot Nothing, l_sensorconfig.reachable <> config.reachable, False) Then
                        l_sensorconfig.reachable = config.reachable
                        updatenecessary = True
                    End If

                    If If(config.sensitivity IsNot Nothing, l_sensorconfig.sensitivity <> config.sensitivity, False) Then
                        l_sensorconfig.sensitivity = config.sensitivity
                        updatenecessary = True
                    End If

                    If If(config.sensitivitymax IsNot Nothing, l_sensorconfig.sensitivitymax <> config.sensitivitymax, False) Then
                        l_sensorconfig.sensitivitymax = config.sensitivitymax
                        updatenecessary = True
                    End If

                    If If(config.sunriseoffset IsNot Nothing, l_sensorconfig.sunriseoffset <> config.sunriseoffset, False) Then
                        l_sensorconfig.sunriseoffset = config.sunriseoffset
                        updatenecessary = True
                    End If

                    If If(config.sunsetoffset IsNot Nothing, l_sensorconfig.sunsetoffset <> config.sunsetoffset, False) Then
                        l_sensorconfig.sunsetoffset = config.sunsetoffset
                        updatenecessary = True
                    End If

                    If If(config.tholddark IsNot Nothing, l_sensorconfig.tholddark <> config.tholddark, False) Then
                        l_sensorconfig.tholddark = config.tholddark
                        updatenecessary = True
                    End If

                    If If(config.tholdoffset IsNot Nothing, l_sensorconfig.tholdoffset <> config.tholdoffset, False) Then
                        l_sensorconfig.tholdoffset = config.tholdoffset
                        updatenecessary = True
                    End If

                    If config.url IsNot Nothing AndAlso l_sensorconfig.url <> config.url Then
                        l_sensorconfig.url = config.url
                        updatenecessary = True
                    End If

                    If If(config.usertest IsNot Nothing, l_sensorconfig.usertest <> config.usertest, False) Then
                        l_sensorconfig.usertest = config.usertest
                        updatenecessary = True
                    End If
                    If updatenecessary Then
                        ' Assigned back through the row property so the row holds the merged
                        ' config.
                        onesensor.sensorconfig = l_sensorconfig
                        If TrSwitchAll.TraceVerbose Then Log("UpdateSensors updated config of " & onesensor.name & " type " & onesensor.type, LogLevel.Verbose)
                    End If
                End If
                ' Committed before the battery step reads sensorconfig from the row.
                onesensor.AcceptChanges()
                ' the battery sensor
                If onesensor.sensorconfig.battery IsNot Nothing AndAlso PluginInited Then
                    ' batteryref stays 0 until a battery device is created or adopted; until then
                    ' only the low-battery check below runs.
                    If onesensor.batteryref <> 0 Then ' so we have a batteryrepresentation

                        'first we check if we have a device
                        If onesensor.sensorconfig.battery <> hs.DeviceValueEx(onesensor.batteryref) Then
                            hs.SetDeviceValueByRef(onesensor.batteryref, onesensor.sensorconfig.battery, True)
                            If TrSwitchAll.TraceVerbose Then Log("UpdateSensors updated " & onesensor.name & " type battery To " & onesensor.sensorconfig.battery, LogLevel.Verbose)
                        End If
                    End If
                    Dim batteryvalue As Double = onesensor.sensorconfig.battery
                    ' Below 15 percent, one warning is logged and an hourly message added, keyed
                    ' by Battery- plus serial and ID so it is not repeated; at 15 or above the
                    ' message is removed, e.g. 12 warns once and a later 40 clears it.
                    If batteryvalue < 15 And PluginInited Then
                        If Not HourlyMessages.ContainsKey("Battery-" & onesensor.BridgeSerial & onesensor.ID) Then
                            HourlyMessages.Add("Battery-" & onesensor.BridgeSerial & onesensor.ID, "Battery Of " & onesensor.name & " is reporting low(" & batteryvalue & "%), consider replacing battery.")
                            Log("Battery Of " & onesensor.name & " is reporting low (" & batteryvalue & "%), consider replacing battery.", LogLevel.Warning)
                        End If
                    Else
                        If HourlyMessages.ContainsKey("Battery-" & onesensor.BridgeSerial & onesensor.ID) Then
                            HourlyMessages.Remove("Battery-" & onesensor.BridgeSerial & onesensor.ID)
                        End If
                    End If
                End If

                onesensor.AcceptChanges()
            End If

        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
                ' State and config dumps show which incoming values were being processed when the
                ' failure happened.
                Log(DisplayObjectInfo(state), LogLevel.Verbose)
                Log(DisplayObjectInfo(config), LogLevel.Verbose)
            End If
        End Try
    End Sub


    'grouping of workers for 1 tap

    Public Function CreateMotionDevices(ByVal uniqueid As String) As Boolean
        ' A uniqueid without a dash cannot be grouped, so it is rejected at once.
        If Not uniqueid.Contains("-") Then
            Return False
        End If
        Dim Sensorrow As HueDataSet.MySensorsTableRow
        Try
            ' Group pattern: everything before the last dash plus a LIKE wildcard, e.g. abc-01
            ' becomes abc%, which matches the endpoints of the same device on any bridge.
            Dim Sensorsuniqueid As String = Left(uniqueid, uniqueid.LastIndexOf("-")) & "%"

            Dim sensorrows() As HueDataSet.MySensorsTableRow
            sensorrows = MySensorsTable.Select("uniqueid Like '" & Sensorsuniqueid & "'")
            ' The group must have exactly three rows. Otherwise no devices are created, each row
            ' without a device only tries to adopt one from another bridge, and False is returned.
            If sensorrows.Count <> 3 Then
                For Each SensorRow In sensorrows
                    If CDbl(SensorRow.ref) = 0 Then SensorRow.ref = IsSensorMoved(SensorRow, SensorRow.BridgeSerial)
                Next
                Return False
            End If
            Dim motiondevice As Integer
            Dim lightlevel As Integer
            Dim temperature As Integer
            Dim motionbatteryref As Integer
            For Each Sensorrow In sensorrows
                ' Select Case True takes the first case that is True, so a row counts as presence
                ' before light level and light level before temperature.
                Select Case True
                    Case Sensorrow.SensorTypesTableRow.PresenceEnabled

                        ' The presence row owns both the motion device and the battery device.
                        Sensorrow.ref = CreateSensorMotionDevice(Sensorrow)
                        Sensorrow.batteryref = CreateSensorBatteryDevice(Sensorrow)
                        Sensorrow.AcceptChanges()
                        motiondevice = Sensorrow.ref
                        motionbatteryref = Sensorrow.batteryref
                    Case Sensorrow.SensorTypesTableRow.LightlevelEnabled
                        Sensorrow.ref = CreateSensorLightLevelDevice(Sensorrow)
                        Sensorrow.AcceptChanges()
                        lightlevel = Sensorrow.ref
                    Case Sensorrow.SensorTypesTableRow.TemperatureEnabled
                        Sensorrow.ref = CreateSensorTemperatureDevice(Sensorrow)
                        Sensorrow.AcceptChanges()
                        temperature = Sensorrow.ref
                    Case Else
                        Log("Unexpected sensor found for motion! " & Sensorrow.name, LogLevel.Warning)
                End Select
                Log("Devices created for " & Sensorrow.name, LogLevel.Normal)
            Next

            ' Light level, temperature and battery devices become children of the motion device; a
            ' kind missing from the group leaves its ref at 0 for these calls.
            SetParentChild(motiondevice, lightlevel)
            SetParentChild(motiondevice, temperature)
            SetParentChild(motiondevice, motionbatteryref)
        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log("Error creating motion devices:" & ex.Message, LogLevel.Verbose)
            If TrSwitchAll.TraceVerbose Then Log(" for uniqueid " & uniqueid, LogLevel.Verbose)
        End Try

        ' True is returned even when the Catch ran.
        Return True
    End Function

    ''' <summary>
    ''' Variant for ZHA presence sensors: no group size check, only presence rows create devices,
    ''' and only the battery device is linked as a child.
    ''' </summary>
    Public Function CreateZHAMotionDevices(ByVal uniqueid As String) As Boolean
        If Not uniqueid.Contains("-") Then
            Return False
        End If
        Dim Sensorrow As HueDataSet.MySensorsTableRow
        Try
            Dim Sensorsuniqueid As String = Left(uniqueid, uniqueid.LastIndexOf("-")) & "%"

            Dim sensorrows() As HueDataSet.MySensorsTableRow
            sensorrows = MySensorsTable.Select("uniqueid Like '" & Sensorsuniqueid & "'")
            Dim motiondevice As Integer
            Dim motionbatteryref As Integer
            For Each Sensorrow In sensorrows
                Select Case True
                    Case Sensorrow.SensorTypesTableRow.PresenceEnabled

                        Sensorrow.ref = CreateSensorMotionDevice(Sensorrow)
                        Sensorrow.batteryref = CreateSensorBatteryDevice(Sensorrow)
                        Sensorrow.AcceptChanges()
                        motiondevice = Sensorrow.ref
                        motionbatteryref = Sensorrow.batteryref
                        Log("Motion devices created for " & Sensorrow.name, LogLevel.Normal)

                    Case Else
                        Log("Unexpected sensor found for motion! " & Sensorrow.name, LogLevel.Warning)
                End Select
            Next

            'now we set the presence sensor as parent of the Presencesensor device
            SetParentChild(motiondevice, motionbatteryref)
        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log("Error creating motion devices:" & ex.Message, LogLevel.Verbose)
            If TrSwitchAll.TraceVerbose Then Log(" for uniqueid " & uniqueid, LogLevel.Verbose)
        End Try

        Return True
    End Function


    ''' <summary>
    ''' First throws on an empty result, which the Catch turns into Nothing; when several rows share
    ''' the ref, the first one is returned.
    ''' </summary>
    Friend Shared Function GetSensorByRef(ByVal ref As Integer) As HueDataSet.MySensorsTableRow
        Try
            Return MySensorsTable.Select("ref=" & ref).First
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
    'end of workers for 1 tap


#Region "Remotes"
    ''' <summary>
    ''' Creates a HomeSeer device for each ZGPSwitch row of any bridge that has none, after trying
    ''' IsSensorMoved, and records in TapsPresent whether any tap rows exist at all; devices are
    ''' created only once PluginInited is True.
    ''' </summary>
    Friend Shared Sub InitTaps()
        If TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)
        If TapRows.Count > 0 Then
            If Not TapsPresent Then
                TapsPresent = True
            End If

            'create all taps directly from the sensors
            For Each onesensor In TapRows()

                If CDbl(onesensor.ref) = 0 And PluginInited Then 'don't do this before the plugin has started, otherwise we will add devices to the pluginname of how it might be used.
                    onesensor.ref = IsSensorMoved(onesensor, onesensor.MyBridgesTableRow.BridgeSerial)
                    If CDbl(onesensor.ref) = 0 Then ' no the sensor is not yet moved, as ref=0 sensor was newly added or existed from before the update to version 8, so add new device
                        onesensor.ref = CreateTapDevice(onesensor)
                        onesensor.AcceptChanges()
                        Log("Tap device " & onesensor.name & " created", LogLevel.Normal)
                    End If
                End If

                Dim l_taprow As Boolean = False
            Next
        Else
            TapsPresent = False
        End If
    End Sub


    ''' <summary>
    ''' ZGPSwitch rows of every bridge, ordered by bridge serial and then name.
    ''' </summary>
    Friend Shared Function TapRows() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZGPSwitch")
    End Function


    ''' <summary>
    ''' Same pattern as InitTaps for ZLLSwitch and ZHASwitch rows, with devices created through
    ''' HueTools.CreateRemoteDevice; errors show only with verbose tracing.
    ''' </summary>
    Friend Shared Sub InitRemoteControl()
        If TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)
        Try

            If RemoteControlDevices.Count > 0 Then


                For Each RemoteDevice In RemoteControlDevices()

                    ' Logging only: the first branch notes a device that has to wait, and the
                    ' second fires for every remote once the plugin has started, whatever its ref.
                    If RemoteDevice.ref = 0 AndAlso PluginInited = False Then 'don't do this before the plugin has started, otherwise we will add devices to the pluginname of how it might be used.
                        Log("would love to add " & RemoteDevice.name & " but need to wait for plugin to finish starting", LogLevel.Verbose)
                    ElseIf PluginInited = True Then
                        Log("Found existing remote on ref " & RemoteDevice.ref & " - " & RemoteDevice.name, LogLevel.Verbose)
                    End If

                    If CDbl(RemoteDevice.ref) = 0 And PluginInited Then 'don't do this before the plugin has started, otherwise we will add devices to the pluginname of how it might be used.
                        RemoteDevice.ref = IsSensorMoved(RemoteDevice, RemoteDevice.BridgeSerial)
                        If RemoteDevice.ref = 0 Then ' no the sensor is not yet moved, so create all other new devices
                            RemoteDevice.ref = HueTools.CreateRemoteDevice(RemoteDevice)
                            RemoteDevice.AcceptChanges()
                            Log("Remote control device " & RemoteDevice.name & " created", LogLevel.Normal)
                        End If
                    End If
                Next
            End If

        Catch ex As System.Exception
            If TrSwitchAll.TraceVerbose Then Log(ex.Message, LogLevel.Verbose)
        End Try

    End Sub

    ''' <summary>
    ''' Hue and ZHA remote switch rows of every bridge, sorted like the other filters.
    ''' </summary>
    Friend Shared Function RemoteControlDevices() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZLLSwitch", "ZHASwitch")
    End Function
#End Region

#Region "Presenceandlightlevel"

    ''' <summary>
    ''' These filters match exact type names, so only ZLL presence, temperature and light level rows
    ''' are returned, never the ZHA ones.
    ''' </summary>
    Friend Shared Function MotionSensorRows() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZLLPresence")
    End Function

    Friend Shared Function TemperatureSensorRows() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZLLTemperature")
    End Function

    ''' <summary>
    ''' The Devices variants keep only rows that already have a HomeSeer device (ref &lt;&gt; 0).
    ''' </summary>
    Friend Shared Function TemperatureDevices() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZLLTemperature", , True)
    End Function

    Friend Shared Function LightlevelSensorRows() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZLLLightlevel")
    End Function


    Friend Shared Function LightlevelDevices() As HueDataSet.MySensorsTableRow()
        Return Sensorrows("ZLLLightlevel", , True)
    End Function


    ''' <summary>
    ''' Builds a DataTable.Select filter on one or two type names, optionally limited to rows with a
    ''' device, sorted by Bridgeserial and then name. It returns Object, so callers declared with
    ''' typed row arrays convert the result late-bound; with no match the result is an empty array,
    ''' not Nothing.
    ''' </summary>
    Friend Shared Function Sensorrows(ByVal SensorType As String, Optional ByVal sensortype2 As String = Nothing, Optional ByVal bDevices As Boolean = False) As Object
        If bDevices Then 'so we pick all sensors that have a HS device connected to them
            If sensortype2 Is Nothing Then
                Return MySensorsTable.Select("type='" & SensorType & "' AND ref <> 0", "Bridgeserial, name")
            Else
                Return MySensorsTable.Select("(type='" & SensorType & "' OR type='" & sensortype2 & "') AND ref <> 0", "Bridgeserial, name")
            End If

        Else
            If sensortype2 Is Nothing Then
                Return MySensorsTable.Select("type='" & SensorType & "'", "Bridgeserial, name")
            Else
                Return MySensorsTable.Select("(type='" & SensorType & "' OR type='" & sensortype2 & "')", "Bridgeserial, name")
            End If

        End If
    End Function
#End Region

    ''' <summary>
    ''' Builds a Hue sensor object from the row's stored fields for use in a bridge command; the
    ''' sensor ID is not part of the object and goes in the command URL.
    ''' </summary>
    Friend Shared Function Row2Sensorhue(ByVal sensorrow As HueDataSet.MySensorsTableRow) As Hue.Sensor
        'Raw2Sensor, needed to supply a command to a bridge
        Dim sensor As New Hue.Sensor
        sensor.name = sensorrow.name
        sensor.config = sensorrow.sensorconfig
        sensor.state = sensorrow.sensorstate
        sensor.manufacturername = sensorrow.manufacturer
        sensor.modelid = sensorrow.modelid
        sensor.swversion = sensorrow.swversion
        sensor.type = sensorrow.type
        sensor.uniqueid = sensorrow.uniqueid
        Return sensor
    End Function

    ''' <summary>
    ''' deCONZ counterpart of Row2Sensorhue, filling the same fields from the row.
    ''' </summary>
    Friend Shared Function Row2Sensordeconz(ByVal sensorrow As HueDataSet.MySensorsTableRow) As DeCONZ.Sensor
        'Raw2Sensor, needed to supply a command to a bridge
        Dim sensor As New DeCONZ.Sensor
        sensor.name = sensorrow.name
        sensor.config = sensorrow.sensorconfig
        sensor.state = sensorrow.sensorstate
        sensor.manufacturername = sensorrow.manufacturer
        sensor.modelid = sensorrow.modelid
        sensor.swversion = sensorrow.swversion
        sensor.type = sensorrow.type
        sensor.uniqueid = sensorrow.uniqueid
        Return sensor
    End Function

    ''' <summary>
    ''' Searches every bridge for rows with this uniqueid that have a device; one on another bridge
    ''' with the same model lends its name, ref and battery ref, and the new name is pushed to the
    ''' new bridge. Each match, whether adopted or not, is then deleted from its bridge and cache,
    ''' its devices are pointed at the new ID and serial, and its row is removed. Returns the
    ''' resulting ref, which is 0 when nothing matched.
    ''' </summary>
    Friend Shared Function IsSensorMoved(ByVal sensorrow As HueDataSet.MySensorsTableRow, ByVal bridgeserial As String) As Integer
        'only returns something if a sensor is already moved to our new sensors location, but has not yet got a ref in the table, then connect the sensor to the existing ony, including ref
        Dim HSPrefix As String = AllowedPrefix(MyPluginConfig.PrefixPolicy.sensors) & " "


        Dim sensoricon, SensorName As String
        SensorName = sensorrow.name

        Dim l_HSDevice As DeviceClass
        Dim ped As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Dim bridgesercorrection As New Dictionary(Of String, String)
        ' The ref <> 0 filter leaves out the caller's own row, which has no device when the
        ' callers in this class call here.
        Dim Sensorsrows() As DataRow = MySensorsTable.Select("uniqueid = '" & sensorrow.uniqueid & "' AND ref <>  0")
        For ExistingSensorsrowcounter As Integer = 0 To Sensorsrows.Length - 1
            'do the admin with the underlying table
            Dim existingsensorrow As HueDataSet.MySensorsTableRow = Sensorsrows(ExistingSensorsrowcounter)
            If TrSwitchAll.TraceVerbose Then Call Log("existing sensor found " & sensorrow.name & " has already a device " & existingsensorrow.ref & ". moving administration...", LogLevel.Verbose)
            ' Adopts only when the model matches and the old row belongs to another bridge; the
            ' adopted name then goes to the new bridge through RenameSensor.
            If existingsensorrow.modelid = sensorrow.modelid And existingsensorrow.BridgeSerial <> bridgeserial Then
                sensorrow.name = existingsensorrow.name
                sensorrow.ref = existingsensorrow.ref
                sensorrow.batteryref = existingsensorrow.batteryref

                sensorrow.AcceptChanges()

                RenameSensor(sensorrow)

            End If
            'delete sensor at bridge

            Dim responseStr As String = ""
            ' The old sensor is removed from its bridge with an HTTP DELETE on BaseURL/sensors/ID;
            ' a failure is logged and the move carries on.
            Dim uri As String = existingsensorrow.MyBridgesTableRow.BaseURL & "/sensors/" & existingsensorrow.ID

            Try
                Using client As New WebClient()

                    responseStr = client.UploadString(uri, "DELETE", "")

                End Using

                If TrSwitchAll.TraceVerbose Then Call Log("Old sensor on bridge " & existingsensorrow.MyBridgesTableRow.Name & " succesfully deleted", LogLevel.Verbose)

            Catch ex As Exception
                Log("Error while deleting sensor: " & GetExceptionInfo(ex), LogLevel.Normal)
            End Try

            'delete sensor from old bridgecache
            If existingsensorrow.MyBridgesTableRow.Philips Then
                ' Removing the ID from the old bridge's cache means that bridge's own passes no
                ' longer see it.
                HueBridgeCaches(existingsensorrow.BridgeSerial).sensors.Remove(existingsensorrow.ID)
            Else
                DeConzBridgeCaches(existingsensorrow.BridgeSerial).sensors.Remove(existingsensorrow.ID)
            End If

            ' The old row's device is loaded even when nothing was adopted, and its plugin extra
            ' data is pointed at the new ID and serial.
            l_HSDevice = hs.GetDeviceByRef(existingsensorrow.ref)
            ped = l_HSDevice.PlugExtraData_Get(hs)
            PEDAdd(ped, "ID", sensorrow.ID)
            PEDAdd(ped, "BridgeSerial", sensorrow.BridgeSerial)

            l_HSDevice.PlugExtraData_Set(hs) = ped
            hs.SaveEventsDevices()

            ' The test uses the caller's row, which has a battery ref only if one was adopted,
            ' while the device loaded belongs to the old row's battery ref.
            If sensorrow.batteryref <> 0 Then
                l_HSDevice = hs.GetDeviceByRef(existingsensorrow.batteryref)
                ped = l_HSDevice.PlugExtraData_Get(hs)
                PEDAdd(ped, "ID", sensorrow.ID)
                PEDAdd(ped, "BridgeSerial", sensorrow.BridgeSerial)
                l_HSDevice.PlugExtraData_Set(hs) = ped
            End If
            ' Old rows are deleted after the loop by bridge serial and ID, so the Sensorsrows
            ' array is not changed while it is being walked.
            bridgesercorrection.Add(existingsensorrow.ID, existingsensorrow.BridgeSerial)


            ' Highlighted log block so the move stands out in HomeSeer's log.
            hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
            hs.WriteLogEx(IFACE_NAME, "Sensor  " & sensorrow.name & ", has been succesfully moved to bridge " & sensorrow.MyBridgesTableRow.Name, "#660099")
            hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")

            If TrSwitchAll.TraceVerbose Then Call Log("Sensor " & sensorrow.name & " succesfully moved to bridge " & sensorrow.MyBridgesTableRow.Name, LogLevel.Verbose)

        Next
        For Each key In bridgesercorrection.Keys
            MySensorsTable.FindByBridgeSerialID(bridgesercorrection(key), key).Delete()
        Next
        MySensorsTable.AcceptChanges()

        ' Still 0 when no match was adopted, which tells callers to create new devices.
        Return sensorrow.ref
    End Function


    ''' <summary>
    ''' Queues a PUT to BaseURL/sensors/ID whose body is a sensor object of the bridge's kind with
    ''' only the name set. The command is put on this bridge's entry in BridgeCommandQueue rather
    ''' than sent here, after being assigned to the shared command variable.
    ''' </summary>
    Friend Shared Sub RenameSensor(ByVal sensorrow As HueDataSet.MySensorsTableRow)
        command = New CommandQueuePUT
        command.url = sensorrow.MyBridgesTableRow.BaseURL & "/sensors/" & sensorrow.ID
        If sensorrow.MyBridgesTableRow.Philips Then
            Dim l_HueSensor As New Hue.Sensor()
            l_HueSensor.name = sensorrow.name
            command.Other = l_HueSensor
        End If
        If sensorrow.MyBridgesTableRow.deCONZ Then
            Dim l_DeConzSensor As New DeCONZ.Sensor
            l_DeConzSensor.name = sensorrow.name
            command.Other = l_DeConzSensor
        End If
        command.type = LanvalinEnums.ApiSubTypes.Sensor
        BridgeCommandQueue.Item(sensorrow.BridgeSerial).EnQueue(command)
        If TrSwitchAll.TraceVerbose Then Call Log("Sensor renamed on bridge " & sensorrow.MyBridgesTableRow.Name, LogLevel.Verbose)
    End Sub

End Class
