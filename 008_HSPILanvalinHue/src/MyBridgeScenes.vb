' Keeps the shared bridge-scene table matched to each bridge's cached scene list, and writes
' plug-in scenes back to a bridge. Each instance serves one bridge. The constructor syncs once,
' and later TriggerCheck calls raise an event whose handler counts calls and resyncs after
' Maxcounter of them. A sync adds, updates and deletes rows in MyBridgeSceneTable, then the shared
' CheckScenes links plug-in scenes to bridge scenes whose IDs start with "Lanvalin". The shared
' save routines PUT the scene to the bridge first, record it locally, then queue per-light state
' PUTs on that bridge's command queue.
Imports System.Threading

Public Class MyBridgeScenes
    Private bridgeserial As String = ""

    Public Event CheckBridgeScenes As EventHandler
    Dim Counter As Integer = 0
    ''' <summary>
    ''' Declared without a type, so it holds a Double, since "/" always divides in floating point.
    ''' With RefreshRate 3000 it is 300, and the handler resyncs on the 301st call because its test
    ''' is strictly greater than.
    ''' </summary>
    Dim Maxcounter = 900000 / RefreshRate

    ''' <summary>
    ''' Both overloads raise the same event with the cache as sender. The handler ignores that
    ''' sender and resyncs by the stored serial, so which cache is passed does not change what is
    ''' read.
    ''' </summary>
    Friend Sub TriggerCheck(bridgecache As HueCache)
        RaiseEvent CheckBridgeScenes(bridgecache, EventArgs.Empty)
    End Sub

    Friend Sub TriggerCheck(bridgecache As DeCONZCache)
        RaiseEvent CheckBridgeScenes(bridgecache, EventArgs.Empty)
    End Sub


    Friend Sub New(bridgerow As HueDataSet.MyBridgesTableRow)
        bridgeserial = bridgerow.BridgeSerial
        InitialBridgeScenes(bridgeserial)
        ' CheckBridgeScenesEvent is the delegate field Visual Basic provides for the event. It is
        ' still Nothing in a fresh instance, so the handler is attached exactly once here.
        If CheckBridgeScenesEvent Is Nothing Then AddHandler CheckBridgeScenes, AddressOf TriggerCheckHandler
    End Sub

    ''' <summary>
    ''' Counter is per instance, so each bridge counts only its own triggers. The sync runs only
    ''' when the count passes Maxcounter, and then the count restarts from zero.
    ''' </summary>
    Private Sub TriggerCheckHandler(ByVal bridgecache As Object, ByVal e As EventArgs)
        Counter += 1
        If Counter > Maxcounter Then
            Counter = 0
            InitialBridgeScenes(bridgeserial)
        End If
    End Sub
    Friend Sub InitialBridgeScenes(ByRef bridgeserial As String)
        ' Snapshot of this bridge's rows, taken before any additions. The delete passes below walk
        ' only rows that existed at the start, and rows added in this call are in the cache
        ' dictionary anyway.
        Dim myscnerows() As HueDataSet.MyBridgeSceneTableRow = MyBridgeSceneTable.Select("bridgeserial='" & bridgeserial & "'")
        Dim myscnerow As HueDataSet.MyBridgeSceneTableRow
        Dim bridgerow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(bridgeserial)
        Dim scenetrigger As Boolean = False

        Try
            Log("starting for '" & bridgerow.Name & "'", LogLevel.Debug)
            ' The supplier string picks the source: HueBridgeCaches for "Philips",
            ' DeConzBridgeCaches for any other value.
            If HueTools.BridgeSupplier(bridgeserial) = "Philips" Then
                Dim lightstates As Dictionary(Of String, Hue.BridgeScene) = New Dictionary(Of String, Hue.BridgeScene)
                Dim lightstate As New Hue.BridgeScene
                lightstates = HueBridgeCaches(bridgerow.BridgeSerial).scenes

                If lightstates IsNot Nothing Then
                    'if Havent Lanvalin configure all, add
                    For Each jscid As String In lightstates.Keys
                        lightstate = lightstates.Item(jscid)
                        myscnerow = MyBridgeSceneTable.FindByBridgeSerialID(bridgerow.BridgeSerial, jscid)
                        ' A cache ID with no row gets a new row keyed by serial and ID. Lights and
                        ' name are then overwritten on every pass, new row or not, so renames on
                        ' the bridge reach the table.
                        If myscnerow Is Nothing Then
                            myscnerow = MyBridgeSceneTable.NewMyBridgeSceneTableRow
                            myscnerow.BridgeSerial = bridgerow.BridgeSerial
                            myscnerow.ID = jscid
                            MyBridgeSceneTable.AddMyBridgeSceneTableRow(myscnerow)
                            scenetrigger = True
                        End If
                        myscnerow.lights = lightstate.lights
                        myscnerow.name = lightstate.name
                        ' The extra fields are copied only when HueTools.VersionOK accepts the
                        ' bridge's apiversion against "1.11"; otherwise the row keeps whatever it
                        ' held.
                        If HueTools.VersionOK("1.11", bridgerow.apiversion) Then
                            myscnerow.appdata = lightstate.appdata
                            myscnerow.owner = lightstate.owner
                            myscnerow.picture = lightstate.picture
                            myscnerow.recycle = lightstate.recycle
                            myscnerow.locked = lightstate.locked
                            myscnerow.version = lightstate.version
                        End If

                        ' Each row is committed at once, so the table holds no pending edits after
                        ' the sync.
                        myscnerow.AcceptChanges()
                    Next
                End If

                'if Havent Lanvalin find and delete
                For Each myscnerow In myscnerows
                    ' A row whose ID the bridge no longer reports is deleted, and AcceptChanges
                    ' then removes it from the table outright.
                    If Not lightstates.ContainsKey(myscnerow.ID) Then
                        myscnerow.Delete()
                        myscnerow.AcceptChanges()
                    End If
                Next
            Else
                'deconz
                Dim deconzStates As Dictionary(Of String, DeCONZ.BridgeScene) = New Dictionary(Of String, DeCONZ.BridgeScene)
                Dim deconzstate As New DeCONZ.BridgeScene
                ' Same add, update and delete steps as the Philips branch, but only lights and
                ' name are copied.
                deconzStates = DeConzBridgeCaches(bridgerow.BridgeSerial).scenes

                If deconzStates IsNot Nothing Then
                    'if Havent Lanvalin configure all, add
                    For Each jscid As String In deconzStates.Keys
                        deconzstate = deconzStates.Item(jscid)
                        myscnerow = MyBridgeSceneTable.FindByBridgeSerialID(bridgerow.BridgeSerial, jscid)
                        If myscnerow Is Nothing Then 'Havent added yet, add first
                            myscnerow = MyBridgeSceneTable.NewMyBridgeSceneTableRow
                            myscnerow.BridgeSerial = bridgerow.BridgeSerial
                            myscnerow.ID = jscid
                            MyBridgeSceneTable.AddMyBridgeSceneTableRow(myscnerow)
                            scenetrigger = True
                        End If
                        myscnerow.lights = deconzstate.lights
                        myscnerow.name = deconzstate.name

                        myscnerow.AcceptChanges()
                    Next
                End If

                'if Havent Lanvalin find and delete
                For Each myscnerow In myscnerows
                    If Not deconzStates.ContainsKey(myscnerow.ID) Then
                        myscnerow.Delete()
                        myscnerow.AcceptChanges()
                    End If
                Next
            End If
            ' Linking runs only when plug-in scenes exist, and it scans the rows of every bridge,
            ' not just this one.
            If MyScenesTable.Rows.Count > 0 Then CheckScenes()
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
    End Sub

    ''' <summary>
    ''' Links across all bridges. A bridge scene whose ID starts with "Lanvalin" is matched to a
    ''' plug-in scene by name. When several rows share a name, the last one visited wins.
    ''' </summary>
    Friend Shared Sub CheckScenes()

        'now link all scenes
        For Each myscnerow As HueDataSet.MyBridgeSceneTableRow In MyBridgeSceneTable.Rows
            ' Tap-off scenes, with IDs such as "Lanvalin-Off-2-Hall", also pass this prefix test.
            ' They link only if a plug-in scene is named exactly like their display name, e.g.
            ' "Lanvalin Off 2 Hall".
            If myscnerow.ID.StartsWith("Lanvalin") Then 'is a Lanvalin Scene
                Dim myscerow As HueDataSet.MyScenesTableRow
                myscerow = MyScenesTable.FindByName(myscnerow.name)
                If myscerow IsNot Nothing Then 'Set Bridge Scene ID
                    myscerow.BridgeScene = myscnerow.ID
                    myscerow.AcceptChanges()
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes a plug-in scene to one bridge under the ID in scenerow.BridgeScene. It returns that
    ''' ID, or an empty string, with nothing sent, when the supplier is not "Philips".
    ''' </summary>
    Friend Shared Function SaveSceneBridge(scenerow As HueDataSet.MyScenesTableRow, BridgeSerial As String) As String
        ' BridgeScene must already hold the target ID, such as one from LanvalinSceneID. It is
        ' used unchanged both in the URLs and as the local row key.
        Dim bridgescenename As String = scenerow.BridgeScene
        Dim url As String
        Dim changeset As New Hue.BridgeScene

        'Layer 1 Create Scene on Bridge StateSet
        If HueTools.BridgeSupplier(BridgeSerial) <> "Philips" Then
            Log("Trying to save scene for deConz - is disabled still", LogLevel.Normal)
            Return ""
        End If

        changeset.name = scenerow.Name
        changeset.lights = New List(Of String)

        Dim scenedata As SceneDetail
        Dim groupstate As HueDataSet.MyGroupsTableRow
        ' Lights are collected only from IDKeys on this bridge. A light entry adds its own ID, and
        ' a group entry adds every light MyGroupsTable lists for that group. Example: light 3 plus
        ' group 1 holding lights 4 and 5 gives 3, 4, 5.
        For Each scenedata In scenerow.SceneSet.Values
            For Each id As HueTools.IDKey In scenedata.IDSet
                If id.BridgeSerial = BridgeSerial Then 'On same scenerow
                    If scenedata.LightAction Then
                        changeset.lights.Add(id.ID)
                    Else 'Group check has every light
                        groupstate = MyGroupsTable.FindByBridgeSerialID(id.BridgeSerial, id.ID)
                        For Each lightID In groupstate.Lights
                            changeset.lights.Add(lightID)
                        Next
                    End If
                End If
            Next
        Next
        url = MyBridgesTable.FindByBridgeSerial(BridgeSerial).BaseURL & "/scenes/" & bridgescenename
        ' The scene and its light list are PUT before any per-light state is queued, because the
        ' state URLs below address lights inside this scene. The reply is not checked.
        SendJsonCommand(url, changeset, "PUT")

        'Layer 2 create/update Lanvalin Scenes Configuration
        Dim bridgeSceneRow As HueDataSet.MyBridgeSceneTableRow
        ' The local row is created or updated with the same lights and name that were sent, so
        ' MyBridgeSceneTable matches the bridge without waiting for the next sync.
        bridgeSceneRow = MyBridgeSceneTable.FindByBridgeSerialID(BridgeSerial, bridgescenename)
        If bridgeSceneRow Is Nothing Then
            bridgeSceneRow = MyBridgeSceneTable.NewMyBridgeSceneTableRow
            bridgeSceneRow.ID = bridgescenename
            bridgeSceneRow.BridgeSerial = BridgeSerial
            MyBridgeSceneTable.AddMyBridgeSceneTableRow(bridgeSceneRow)
        End If
        bridgeSceneRow.lights = changeset.lights
        bridgeSceneRow.name = changeset.name
        bridgeSceneRow.AcceptChanges()

        'Layer 3 create states de wenst voor scene
        Dim statechange As StateSet
        For Each scenedata In scenerow.SceneSet.Values
            statechange = New StateSet
            ' With a preset, the preset's state is used and only a brightness set on the scene
            ' overrides it. Without one, the five colour and brightness fields are copied as they
            ' are, unset ones included.
            If scenedata.PresetName <> "" Then
                statechange = MyPresets.PresetStateSet(scenedata.PresetName)
                If scenedata.StateSet.bri.HasValue Then statechange.bri = scenedata.StateSet.bri
            Else
                statechange.ct = scenedata.StateSet.ct
                statechange.hue = scenedata.StateSet.hue
                statechange.sat = scenedata.StateSet.sat
                statechange.bri = scenedata.StateSet.bri
                statechange.xy = scenedata.StateSet.xy
            End If
            '''01-02-2019 deze twee toegevoegd, because not all scenes gave on
            statechange.on = IIf(scenedata.StateSet.on.HasValue, scenedata.StateSet.on, True)
            statechange.transitiontime = scenedata.StateSet.transitiontime

            For Each id As HueTools.IDKey In scenedata.IDSet
                If id.BridgeSerial = BridgeSerial Then 'On same scenerow
                    ' One PUT is queued per light, to /scenes/<id>/lights/<light>/state. Group
                    ' entries expand to one command for each member light.
                    url = MyBridgesTable.FindByBridgeSerial(id.BridgeSerial).BaseURL & "/scenes/" & bridgescenename & "/lights/" & id.ID & "/state"
                    command = New CommandQueuePUT
                    If scenedata.LightAction Then
                        command.url = url
                        command.StateSet = statechange
                        command.type = ApiSubTypes.Scene
                        ' Commands go to the queue of the bridge being saved, and nothing here
                        ' waits for them before returning the ID.
                        BridgeCommandQueue(BridgeSerial).EnQueue(command)
                    Else
                        groupstate = MyGroupsTable.FindByBridgeSerialID(id.BridgeSerial, id.ID)
                        For Each ListLightID In groupstate.Lights 'not caringf if already set a time before
                            url = MyBridgesTable.FindByBridgeSerial(id.BridgeSerial).BaseURL & "/scenes/" & bridgescenename & "/lights/" & ListLightID & "/state"
                            command = New CommandQueuePUT
                            command.url = url
                            command.StateSet = statechange
                            command.type = ApiSubTypes.Scene
                            BridgeCommandQueue(BridgeSerial).EnQueue(command)
                        Next
                    End If
                End If
            Next

        Next

        Return bridgescenename
    End Function

    ''' <summary>
    ''' Every non-empty BridgeScene here must be "Lanvalin" followed by an integer, since the suffix
    ''' goes through implicit conversion. For Lanvalin3 and Lanvalin7 the result is Lanvalin8. With none,
    ''' it is Lanvalin1.
    ''' </summary>
    Friend Shared Function LanvalinSceneID(SceneName As String) As String
        'called when new scene is creaed from Existing scene
        'needs to fidn max scene number and add 1
        Dim sceneint As Integer = 0
        For Each myscerow As HueDataSet.MyScenesTableRow In MyScenesTable.Select("BridgeScene <> ''")
            Dim myscenestring As Integer = myscerow.BridgeScene.Replace("Lanvalin", "")
            If myscenestring > sceneint Then sceneint = myscenestring
        Next
        ' In Visual Basic, & binds more loosely than +, so sceneint + 1 is worked out first:
        ' sceneint 7 gives 8, then "Lanvalin8".
        Return "Lanvalin" & sceneint + 1
    End Function

    ''' <summary>
    ''' The work runs on a new thread, so the caller gets True at once and never sees the False the
    ''' thread returns on failure or an unsupported supplier.
    ''' </summary>
    Friend Shared Function AddTapOffScene(ByVal button As TapValues, n As String, lights As List(Of String), bridgeserial As String) As Boolean
        'this allows asynchronus create
        Dim SceneAddOff As New Thread(
        Sub() AddTapOffSceneThread(button, n, lights, bridgeserial))
        SceneAddOff.Start()
        Return True
    End Function
    Friend Shared Function AddTapOffSceneThread(ByVal button As TapValues, n As String, lights As List(Of String), bridgeserial As String) As Boolean
        'scene is prefix-state-on/off "-"- name
        'saet scene to turn off all lights in group
        Dim scenename As String = "Lanvalin-Off-" & CInt(button) & "-" & n
        ' The lookup by serial and ID happens before the supplier test. A row is created only on
        ' first use, but its lights are replaced on every call, and the scene is re-sent with the
        ' current list.
        Dim myscenerow As HueDataSet.MyBridgeSceneTableRow = MyBridgeSceneTable.FindByBridgeSerialID(bridgeserial, scenename)
        Try
            If HueTools.BridgeSupplier(bridgeserial) <> "Philips" Then
                Log("Trying to save TAP scene for deConz - is disabled still", LogLevel.Normal)
                Return False
            End If
            If myscenerow Is Nothing Then
                myscenerow = MyBridgeSceneTable.NewMyBridgeSceneTableRow
                myscenerow.name = scenename.Replace("-", " ")
                myscenerow.ID = scenename
                myscenerow.BridgeSerial = bridgeserial
                MyBridgeSceneTable.AddMyBridgeSceneTableRow(myscenerow)
                'Scene is saved before so no save needed unless named TAP has been updated
            End If
            myscenerow.lights = lights
            myscenerow.AcceptChanges()

            Dim url As String
            Dim lightscenewant As New Hue.BridgeScene
            lightscenewant.name = myscenerow.name
            lightscenewant.lights = lights

            url = MyBridgesTable.FindByBridgeSerial(myscenerow.BridgeSerial).BaseURL & "/scenes/" & myscenerow.ID
            Dim jsonstring As String = SendJsonCommand(url, lightscenewant, "PUT")
            ' The string reply is compared with 0 through implicit conversion. Only a reply equal
            ' to zero queues the per-light off states. A reply that cannot convert throws into the
            ' Catch, which returns False.
            If jsonstring = 0 Then
                'http put works
                Dim lightstateset As StateSet = New StateSet
                ' Only on is set, to False, so each light's queued state carries no colour,
                ' brightness or transition.
                lightstateset.on = False
                For Each lightid In lights
                    url = MyBridgesTable.FindByBridgeSerial(myscenerow.BridgeSerial).BaseURL & "/scenes/" & myscenerow.ID & "/lights/" & lightid & "/state"
                    command = New CommandQueuePUT
                    command.url = url
                    command.StateSet = lightstateset
                    command.type = ApiSubTypes.Scene
                    BridgeCommandQueue(myscenerow.BridgeSerial).EnQueue(command)
                Next
            End If
            Return True

        Catch ex As Exception
            ' Failures are logged and give False, but when run through AddTapOffScene that result
            ' is discarded.
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return False
        End Try
    End Function

End Class
