' Takes JSON event strings from any thread through EnQueue and processes them on one worker thread
' that the constructor starts. The worker waits on an auto-reset event, drains the queue, and
' holds each message until the cache reports it has fully loaded. It then dispatches on the
' message's event and resource fields. Added sensors become new table rows and possibly devices.
' Changed sensors, lights and groups update their table rows and are passed to the cache's
' handlers. The worker stops when LanvalinProperties.EndAllThreads is set or the instance is
' disposed, and Dispose signals the event so a waiting worker wakes up and sees the flag.
Imports System.Collections.Concurrent
Imports System.Threading
Friend Class WebCommander
    Implements IDisposable
    ''' <summary>
    ''' Filled by EnQueue from any thread and emptied only by the worker thread in HandleWebQueue.
    ''' </summary>
    Private CommandQueue As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' Starts unsignaled. Several Set calls made before the worker waits count as one wake-up,
    ''' which is enough because each wake-up drains the whole queue.
    ''' </summary>
    Private _resetevent As New AutoResetEvent(False)
    Private BridgeSerial As String
    Protected disposed As Boolean = False

    ''' <summary>
    ''' Holds the most recently dequeued message text. Only the worker thread writes it.
    ''' </summary>
    Protected command As String
    ''' <summary>
    ''' These two fields are written only by SetSensorConfig and SetSensorState.
    ''' </summary>
    Protected SensorConfig As SensorConfig
    Protected Sensorstate As Sensorstate
    Protected Mycache As DeCONZCache

    ''' <summary>
    ''' The same texts appear as literals in the Select Case on WebMessage.e.
    ''' </summary>
    Private Structure Events
        Const added = "added"
        Const changed = "changed"
    End Structure

    ''' <summary>
    ''' The worker thread is a default foreground thread, so it keeps the process alive until
    ''' EndAllThreads or Dispose lets it leave its loop.
    ''' </summary>
    Public Sub New(ByVal Cache As DeCONZCache)
        Mycache = Cache
        BridgeSerial = Mycache.Bridgeserial
        Dim newThread As New Thread(AddressOf HandleWebQueue)
        newThread.Start()
    End Sub

    ''' <summary>
    ''' Once Dispose has run, a message is still queued but no wake-up is signalled.
    ''' </summary>
    Sub EnQueue(ByVal Command As Object)
        CommandQueue.Enqueue(CStr(Command))
        If Not disposed Then _resetevent.Set()
    End Sub

    Friend Sub HandleWebQueue()
        Try
            While True
                ' The stop flag is checked here and in the cache wait below, so otherwise it takes
                ' effect after the thread is woken or finishes draining the queue.
                If LanvalinProperties.EndAllThreads Then Exit While
                ' Skips the drain loop when there is nothing to process.
                If CommandQueue.IsEmpty Then GoTo WaitforNext

                While Not CommandQueue.IsEmpty
                    Try
                        ' Messages that arrive before the cache has fully loaded stay queued, and
                        ' this thread polls every 100 ms until it has or the stop flag is set.
                        While Not Mycache.CacheStarted 'wait for cache full load'
                            If LanvalinProperties.EndAllThreads Then Exit Sub
                            Thread.Sleep(100)
                        End While
                        ' The worker is the only consumer, so the dequeue succeeds whenever the
                        ' queue was reported as not empty.
                        CommandQueue.TryDequeue(command)
                        ' If the cache flag has dropped again, the message just dequeued is
                        ' discarded and the loop moves on.
                        If Mycache.CacheStarted = False Then Continue While
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("Dequeue command: json " & command.ToString & " new queue size is " & CommandQueue.Count & " on " & BridgeSerial, utils.LogLevel.Verbose)
                        ' This first pass reads only the routing fields (e, r, id, state). Sensor
                        ' messages are deserialized a second time into the full Websensor type.
                        Dim Websocket As DeCONZ.WebMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.WebMessage)(command)
                        Select Case Websocket.e
                            Case "added"
                                Select Case Websocket.r
                                    Case "sensors"
                                        Dim Response As DeCONZ.Websensor = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.Websensor)(command)
                                        ' The uniqueid is matched across all bridges. A single
                                        ' quote is doubled for DataTable.Select syntax, so O'x
                                        ' becomes 'O''x'. If the uniqueid is already known, the
                                        ' added event is ignored.
                                        If LanvalinProperties.MySensorsTable.Select("uniqueid='" & Replace(Response.sensor.uniqueid, "'", "''") & "'").Count = 0 Then
                                            'this is a new sensor'
                                            Dim NewSensor As HueDataSet.MySensorsTableRow = LanvalinProperties.MySensorsTable.NewMySensorsTableRow
                                            NewSensor.BridgeSerial = Mycache.Bridgeserial
                                            NewSensor.ID = Response.sensor.id
                                            NewSensor.uniqueid = Response.sensor.uniqueid
                                            NewSensor.type = Response.sensor.type
                                            NewSensor.manufacturer = Response.sensor.manufacturername
                                            NewSensor.modelid = Response.sensor.modelid
                                            NewSensor.name = Response.sensor.name
                                            ' This placeholder state lasts until the first changed
                                            ' event for the sensor arrives.
                                            NewSensor.sensorstate = New Sensorstate With {.lastupdated = "just now"}
                                            NewSensor.sensorconfig = Response.sensor.config
                                            LanvalinProperties.MySensorsTable.AddMySensorsTableRow(NewSensor)
                                            ' Marks the new row as unchanged, so later edits are
                                            ' tracked against it.
                                            NewSensor.AcceptChanges()
                                            Mycache.sensors.Add(NewSensor.ID, Response.sensor)
                                            'check for already moved device
                                            NewSensor.ref = MySensors.IsSensorMoved(NewSensor, BridgeSerial)

                                            If NewSensor.ref = 0 Then   '0 device not found.
                                                'create the HomeSeer device based on deconz sensortype config field       
                                                If NewSensor.SensorTypesTableRow.DeviceCreationDefault Then
                                                    ' A ZGPSwitch gets a tap device whose ref is stored.
                                                    ' Other types with button events enabled get a
                                                    ' remote device, but this branch does not assign
                                                    ' NewSensor.ref.
                                                    If NewSensor.type = "ZGPSwitch" Then NewSensor.ref = HueTools.CreateTapDevice(NewSensor) Else If NewSensor.SensorTypesTableRow.ButtoneventEnabled Then HueTools.CreateRemoteDevice(NewSensor)
                                                End If
                                            End If
                                            ' Commits the ref assigned above.
                                            NewSensor.AcceptChanges()
                                        End If
                                    Case Else
                                        utils.Log("Unknown add in webcommand found:" & command, utils.LogLevel.Normal)
                                End Select

                            Case "changed"
                                Select Case Websocket.r
                                    Case "sensors"
                                        'deconz sends a complete sensor object on changes.
                                        Dim Response As DeCONZ.Websensor = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeCONZ.Websensor)(command)
                                        ' Sensor changes carry the complete state and config, so
                                        ' both are handed over whole.
                                        Mycache.MySensors.UpdateSensor(Websocket.id, Response.state, Response.config)

                                    Case "lights"
                                        ' Rows are keyed by bridge serial plus the bridge-local
                                        ' id.
                                        Dim lightRow As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(Mycache.Bridgeserial, Websocket.id)
                                        ' A light can appear first through a change event. It is
                                        ' adopted from the cache only when the cache holds it and
                                        ' no row anywhere already has its uniqueid. Otherwise the
                                        ' message is dropped.
                                        If lightRow Is Nothing Then 'new light that didnt ws discovery add
                                            If Mycache.lights.ContainsKey(Websocket.id) Then
                                                If LanvalinProperties.MyLightsTable.Select("uniqueid='" & Replace(Mycache.lights(Websocket.id).uniqueid, "'", "''") & "'").Count = 0 Then
                                                    ' Stamps the cached object with the bridge serial
                                                    ' and id so that AddLight creates a row under the
                                                    ' same key looked up below.
                                                    Mycache.lights(Websocket.id).BridgeSerial = BridgeSerial
                                                    Mycache.lights(Websocket.id).id = Websocket.id
                                                    Mylights.AddLight(Mycache.lights(Websocket.id))
                                                    lightRow = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(Mycache.Bridgeserial, Websocket.id)
                                                    If lightRow Is Nothing Then Continue While
                                                End If
                                            Else
                                                Continue While
                                            End If

                                        End If

                                        If lightRow Is Nothing Then Continue While
                                        ' Change messages are partial. Only fields present in the
                                        ' message overwrite the row, and absent fields keep their
                                        ' earlier values.
                                        If lightRow.state Is Nothing Then lightRow.state = New State
                                        If Websocket.state.bri IsNot Nothing Then lightRow.state.bri = Websocket.state.bri
                                        If Websocket.state.colormode IsNot Nothing Then lightRow.state.colormode = Websocket.state.colormode
                                        If Websocket.state.ct IsNot Nothing Then lightRow.state.ct = Websocket.state.ct
                                        If Websocket.state.effect IsNot Nothing Then lightRow.state.effect = Websocket.state.effect
                                        If Websocket.state.hue IsNot Nothing Then lightRow.state.hue = Websocket.state.hue
                                        If Websocket.state.on IsNot Nothing Then lightRow.state.on = Websocket.state.on
                                        If Websocket.state.reachable IsNot Nothing Then lightRow.state.reachable = Websocket.state.reachable
                                        If Websocket.state.sat IsNot Nothing Then lightRow.state.sat = Websocket.state.sat

                                        'process xy cause values come separate
                                        If Websocket.state.x IsNot Nothing Then
                                            If lightRow.state.xy Is Nothing Then
                                                lightRow.state.xy = New List(Of Double)
                                                ' Values above 1 are taken as a 16-bit scale, so
                                                ' 32768 becomes 0.5, while 0.3 is kept as is. The y
                                                ' slot is 0 until its own message arrives.
                                                lightRow.state.xy.add(If(Websocket.state.x > 1, Websocket.state.x / 65536, Websocket.state.x))
                                                lightRow.state.xy.add(0)
                                            Else
                                                lightRow.state.xy(0) = If(Websocket.state.x > 1, Websocket.state.x / 65536, Websocket.state.x)
                                            End If
                                        End If
                                        If Websocket.state.y IsNot Nothing Then
                                            If lightRow.state.xy Is Nothing Then
                                                lightRow.state.xy = New List(Of Double)
                                                ' Mirrors the x case: x stays 0 until it arrives.
                                                lightRow.state.xy.add(0)
                                                lightRow.state.xy.add(If(Websocket.state.y > 1, Websocket.state.y / 65536, Websocket.state.y))
                                            Else
                                                lightRow.state.xy(1) = If(Websocket.state.y > 1, Websocket.state.y / 65536, Websocket.state.y)
                                            End If
                                        End If

                                        ' Lamps that have xy but no hue support get hue and sat
                                        ' derived from xy and brightness, so both colour forms
                                        ' stay in step.
                                        If lightRow.LampTypesTableRow.HueEnabled = False AndAlso lightRow.LampTypesTableRow.xyEnabled = True Then  'xy only we sync to hue and sat value
                                            Dim deCONZLight As DeCONZ.Light = Mycache.lights(lightRow.ID)
                                            If lightRow.state.xy IsNot Nothing AndAlso lightRow.state.bri IsNot Nothing Then 'it might be nothing at this point in json on or off commands
                                                ' The conversion reads xy and brightness from the
                                                ' row, which holds the values just received.
                                                Dim MyHSV As New ConvertColor(lightRow.state.xy(0), lightRow.state.xy(1), lightRow.state.bri.Value)
                                                lightRow.state.hue = MyHSV.Hue
                                                lightRow.state.sat = MyHSV.Sat
                                                ' The cached light receives the row's state,
                                                ' including the derived hue and sat.
                                                deCONZLight.state = lightRow.state
                                            End If
                                        End If

                                        ' Marks the row's edits as accepted before the row is
                                        ' handed to the cache's light update.
                                        lightRow.AcceptChanges()
                                        Mycache.MyLights.UpdateLight(lightRow)

                                    Case "groups"
                                        Dim FirstSetSync As Boolean = False
                                        Dim groupsRow As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(Mycache.Bridgeserial, Websocket.id)
                                        ' A group missing from the table is added from the cache
                                        ' when the cache has it. Otherwise the message is dropped.
                                        If groupsRow Is Nothing Then 'new group
                                            If Mycache.groups.ContainsKey(Websocket.id) Then
                                                MyGroups.AddGroup(Mycache.groups(Websocket.id))
                                                groupsRow = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(Mycache.Bridgeserial, Websocket.id)
                                                If groupsRow Is Nothing Then Continue While
                                            Else
                                                Continue While
                                            End If
                                        End If

                                        ' With no stored state, the message's own state object is
                                        ' adopted, and the copies below then write onto it.
                                        If groupsRow.state Is Nothing Then groupsRow.state = Websocket.state
                                        If Websocket.state.bri IsNot Nothing Then groupsRow.state.bri = Websocket.state.bri
                                        If Websocket.state.colormode IsNot Nothing Then groupsRow.state.colormode = Websocket.state.colormode
                                        If Websocket.state.ct IsNot Nothing Then groupsRow.state.ct = Websocket.state.ct
                                        If Websocket.state.effect IsNot Nothing Then groupsRow.state.effect = Websocket.state.effect
                                        If Websocket.state.hue IsNot Nothing Then groupsRow.state.hue = Websocket.state.hue
                                        If Websocket.state.on IsNot Nothing Then groupsRow.state.on = Websocket.state.on
                                        If Websocket.state.reachable IsNot Nothing Then groupsRow.state.reachable = Websocket.state.reachable
                                        If Websocket.state.sat IsNot Nothing Then groupsRow.state.sat = Websocket.state.sat
                                        ' Unlike lights, a group message carries xy as a full
                                        ' list, so the list is replaced whole.
                                        If Websocket.state.xy IsNot Nothing Then groupsRow.state.xy = Websocket.state.xy
                                        If Websocket.state.all_on IsNot Nothing Then groupsRow.state.all_on = Websocket.state.all_on
                                        If Websocket.state.any_on IsNot Nothing Then groupsRow.state.any_on = Websocket.state.any_on

                                        groupsRow.AcceptChanges()
                                        ' A group with no lights keeps its updated row but is not
                                        ' passed to UpdateGroup.
                                        If groupsRow.Lights Is Nothing Then Continue While
                                        Mycache.MyGroups.UpdateGroup(groupsRow)
                                    Case Else
                                        utils.Log("Unknown change in webcommand found:" & command, utils.LogLevel.Normal)
                                End Select
                        End Select
                    Catch ex As Exception
                        utils.Log(ex.Message, utils.LogLevel._Error)
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
                    End Try
                End While
WaitforNext:
                ' This is checked only before waiting. A thread already blocked in WaitOne keeps
                ' waiting until the event is set.
                If disposed Then Exit While
                ' Blocks until EnQueue or Dispose sets the event. After waking, the loop rechecks
                ' the stop flag and the queue.
                _resetevent.WaitOne()
            End While
        Catch ex As Exception
            utils.Log(ex.Message, utils.LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each config field from a deserialized sensor message into the SensorConfig field.
    ''' Nothing in this class calls it.
    ''' </summary>
    Sub SetSensorConfig(ByVal strJson As DeCONZ.Websensor)
        SensorConfig.alert = strJson.config.alert
        SensorConfig.battery = strJson.config.battery
        SensorConfig.configured = strJson.config.configured
        SensorConfig.lat = strJson.config.lat
        SensorConfig.ledindication = strJson.config.ledindication
        SensorConfig.long = strJson.config.long
        SensorConfig.on = strJson.config.on
        SensorConfig.pending = strJson.config.pending
        SensorConfig.reachable = strJson.config.reachable
        SensorConfig.sensitivity = strJson.config.sensitivity
        SensorConfig.sensitivitymax = strJson.config.sensitivitymax
        SensorConfig.sunriseoffset = strJson.config.sunriseoffset
        SensorConfig.sunsetoffset = strJson.config.sunsetoffset
        SensorConfig.tholddark = strJson.config.tholddark
        SensorConfig.tholdoffset = strJson.config.tholdoffset
        SensorConfig.url = strJson.config.url
        SensorConfig.usertest = strJson.config.usertest
    End Sub

    ''' <summary>
    ''' Copies each state field into the Sensorstate field in the same way. Nothing in this class
    ''' calls it.
    ''' </summary>
    Sub SetSensorState(ByVal strJson As DeCONZ.Websensor)
        Sensorstate.buttonevent = strJson.state.buttonevent
        Sensorstate.dark = strJson.state.dark
        Sensorstate.daylight = strJson.state.daylight
        Sensorstate.flag = strJson.state.flag
        Sensorstate.humidity = strJson.state.humidity
        Sensorstate.lastupdated = strJson.state.lastupdated
        Sensorstate.lightlevel = strJson.state.lightlevel
        Sensorstate.open = strJson.state.open
        Sensorstate.presence = strJson.state.presence
        Sensorstate.status = strJson.state.status
        Sensorstate.temperature = strJson.state.temperature
    End Sub

    ' Protected implementation of Dispose pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Makes repeated Dispose calls do nothing.
        If disposed Then Return

        If disposing Then
            ' Free other state (managed objects).
        End If
        ' The flag is set before signalling, so the woken worker finds it at WaitforNext and exits
        ' after draining any queued messages.
        disposed = True
        _resetevent.Set()
        ' Free your own state (unmanaged objects).
        _resetevent.Dispose()

        ' Mark as disposed.
        disposed = True
    End Sub

    ''' <summary>
    ''' Runs the shared disposal with disposing set to True and then suppresses finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Dispose of unmanaged resources.
        Dispose(True)
        ' Suppress finalization.
        GC.SuppressFinalize(Me)
    End Sub

End Class
