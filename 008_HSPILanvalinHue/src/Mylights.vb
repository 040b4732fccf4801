Imports System.Net
Imports HomeSeerAPI
Imports Newtonsoft.Json

''' <summary>
''' One instance per bridge row. The Philips flag picks the Hue cache; otherwise the deCONZ cache is
''' used.
''' </summary>
Public Class Mylights
	Private bridgeserial As String = ""
	Private Counter As Integer = 0
	''' <summary>
	''' Number of check events between re-scans of the bridge. Example: 900000 / 3000 = 300.
	''' InitialLights overwrites it on every call.
	''' </summary>
	Private Maxcounter As Object = 900000 / LanvalinProperties.RefreshRate
	Private firstrun As Boolean = True
    Private Philips As Boolean = False
    Private Dresden As Boolean = False
    Public Event CheckLights As System.EventHandler

    ''' <summary>
    ''' The cache is sent as the event sender; the handler tells Hue and deCONZ caches apart by
    ''' type.
    ''' </summary>
    Friend Sub TriggerCheck(bridgecache As HueCache)
        RaiseEvent CheckLights(bridgecache, EventArgs.Empty)
    End Sub

    Friend Sub TriggerCheck(bridgecache As DeCONZCache)
        RaiseEvent CheckLights(bridgecache, EventArgs.Empty)
    End Sub


    Public Sub New(bridgerow As HueDataSet.MyBridgesTableRow)
        bridgeserial = bridgerow.BridgeSerial
        Philips = bridgerow.Philips
        Dresden = bridgerow.deCONZ
        If Philips Then
            InitialLights(LanvalinProperties.HueBridgeCaches(bridgeserial))
        Else
            InitialLights(LanvalinProperties.DeConzBridgeCaches(bridgeserial))
        End If

        ' CheckLightsEvent is the hidden delegate field VB declares for the CheckLights event. The
        ' handler is attached only while nothing is subscribed, so an instance never handles one
        ' check twice.
        If CheckLightsEvent Is Nothing Then AddHandler CheckLights, AddressOf TriggerCheckHandler ' create handler
    End Sub
	''' <summary>
	''' Handler for the CheckLights event: updates the lights of the bridge cache that raised it
	''' </summary>
	Private Sub TriggerCheckHandler(bridgecache As Object, e As System.EventArgs)
        ' TryCast gives Nothing for the other type, so at most one of these is set. A sender of
        ' any other type only logs an error, but still advances Counter.
        Dim HueBridgeCache = TryCast(bridgecache, HueCache)
        Dim DeConzBridgeCache = TryCast(bridgecache, DeCONZCache)


        If HueBridgeCache IsNot Nothing Then
            UpdateLights(HueBridgeCache)
        ElseIf DeConzBridgeCache IsNot Nothing Then
            UpdateLights(DeConzBridgeCache)
        Else
            Log("Error triggering check for bridgecache!", LogLevel._Error)
        End If
        Counter += 1
        'lanvalin: once in a while we re-initialize, so new lights become known
        If Counter > Maxcounter Or scanning Then
            Counter = 0
            If Philips Then
                InitialLights(LanvalinProperties.HueBridgeCaches(bridgeserial))
            Else
                InitialLights(LanvalinProperties.DeConzBridgeCaches(bridgeserial))
            End If
        End If
	End Sub


    Friend Function InitialLights(bridgecache As HueCache) As Boolean
        Dim lights = bridgecache.lights
        Dim Light As Hue.Light = Nothing
        Dim Lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "' AND SuspectAfterDeRegistration = True ")
        Dim Lightrow As HueDataSet.MyLightsTableRow
        Dim MyBridgesRow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(bridgeserial)
        Dim newids As String = ""
        Dim Newdevie As Boolean = False
        Dim prevcount As Integer = 0
        Dim newcount As Integer = 0
        Dim Keyslookup As String = ""
        'lanvalin: once in a while we reinitialize, so new lights become known
        Try
            If TrSwitchAll.TraceVerbose Then Log("starting for '" & MyBridgesRow.Name & "'", LogLevel.Verbose)

            'lanvalin: meaning, if the plugin is refreshed, the counter maxcount is resetted and the GetLightPropertiesSub is re-executed
            Maxcounter = If(PluginInited, 300000 / LanvalinProperties.RefreshRate, 2)

            'lanvalin: if there are lights in the bridge and there are lights configured in the db
            If Lightrows.GetUpperBound(0) >= 0 And lights.Count > 0 Then
                ' Suspect rows are rematched by uniqueid only for a bridge whose supplier is
                ' Philips.
                If HueTools.BridgeSupplier(bridgeserial) = "Philips" Then
                    Dim lightrowsid As New Dictionary(Of String, Hue.Light)
                    ResetSuspectedLights(lights, Lightrows)
                Else
                End If
            End If
            ' Row count before the scan, compared after the loop.
            prevcount = MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "'").Count
            For Each Keyslookup In lights.Keys
                Light = lights(Keyslookup)
                ' The serial and ID are stamped onto the cached light because AddLight and
                ' CorrectRowkUniqueid read them from the light object.
                Light.BridgeSerial = MyBridgesRow.BridgeSerial
                Light.id = Keyslookup
                Lightrow = MyLightsTable.FindByBridgeSerialID(Light.BridgeSerial, Keyslookup)

                'lanvalin Next checks if the specific light is already in the db
                If Lightrow Is Nothing Then
                    ' This looks up the uniqueid across all bridges. A row found here sits under
                    ' another (bridge, ID) key, meaning the same physical light is known
                    ' elsewhere.
                    Lightrows = MyLightsTable.Select("Uniqueid = '" & Light.uniqueid & "'")
                    Dim result As Boolean? = False
                    ' True only when a row exists and the light reports reachable; a null
                    ' reachable counts as False in the If below.
                    result = If(Lightrows.Count > 0, Light.state.reachable, False)
                    'lanvalin: if the found lightrow's unique id is the same as the lightrow according to the lights collection
                    If result Then
                        ' The existing row is moved to this bridge and ID instead of adding a
                        ' second row for the same physical light.
                        CorrectRowkUniqueid(bridgeserial, Lightrows(0), lights(Keyslookup))
                    ElseIf Light.state.reachable Then
                        AddLight(Light)
                        Newdevie = True
                    End If
                Else
                    ' Same ID but a different uniqueid means the bridge has given this ID to
                    ' another light, so every row of the bridge is rematched by uniqueid.
                    If Not Light.uniqueid = Lightrow.Uniqueid Then
                        ResetSuspectedLights(lights, MyLightsTable.Select("Bridgeserial ='" & MyBridgesRow.BridgeSerial & "'"))
                        Newdevie = True
                    End If
                    ' Suspect rows are not overwritten here, so they keep their stored uniqueid
                    ' for rematching by ResetSuspectedLights.
                    If Lightrow.SuspectAfterDeRegistration = False Then
                        If Not Lightrow.Name = Light.name Then
                            Newdevie = True
                            Lightrow.Name = Light.name
                        End If
                        Lightrow.Modelid = Light.modelid
                        Lightrow.state = Light.state
                        Lightrow.Type = Light.type
                        Lightrow.swversion = Light.swversion
                        Lightrow.Uniqueid = Light.uniqueid
                        Lightrow.AcceptChanges()
                    End If
                End If
                'lanvalin: the newids string contains all id's of the bridge, so we can remove the rows of the lights that are no longer in the bridge
                If newids = "" Then newids = "'" & Keyslookup & "'" Else newids &= ",'" & Keyslookup & "'"

            Next
            newcount = MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "'").Count
            ' The shared NewDevices flag is raised when the number of rows for this bridge changed
            ' during the scan.
            If Not newcount = prevcount Then NewDevices = True
            'lanvalin: newids contains all the id's (that the bridge lights have right now) that we know, so we can remove the duplicates...
            If lights.Count > 0 And Not newids = "" Then
                ' Rows missing from the bridge are only reported, never deleted.
                Lightrows = MyLightsTable.Select("ID NOT IN (" & newids & ")  AND BridgeSerial='" & MyBridgesRow.BridgeSerial & "'")
                If Lightrows.Count > 0 Then
                    For Each Lightrow In Lightrows

                        ' On a Hue bridge the missing-light report appears only under verbose
                        ' tracing; the deCONZ path always logs it.
                        If TrSwitchAll.TraceVerbose Then
                            Log("Found light no longer defined on bridge:" & Lightrow.MyBridgesTableRow.Name & Lightrow.ID & " -- " & Lightrow.Name & " -- " & CStr(Lightrow.Ref), LogLevel.Verbose)
                            Log("=========================================================================================", LogLevel.Normal)
                            Log("GetLightsFromBridge: Found light no longer defined on bridge:" & Lightrow.MyBridgesTableRow.Name & "  ID-" & Lightrow.ID & " -- " & Lightrow.Name & " -- " & CStr(Lightrow.Ref), LogLevel.Normal)
                            Log("Dynamic deletion of light not implemented in plugin; It is advised to remove the devices for this light as well ", LogLevel.Normal)
                            Log("You can safely remove the devices belonging to this light", LogLevel.Normal)
                            Log("=========================================================================================", LogLevel.Normal)
                        End If
                    Next
                End If
            End If

            'lanvalin: takes all mylights rows of this bridge that have a link to a homeseer ref so if that is the case they need updating
            For Each Lightrow In MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "' AND ref <> 0 ")

                UpdateLight(Lightrow)
            Next
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If DebugTrace = 4 Then
                ' Keyslookup is set only inside the loop, so this guard also keeps Light from
                ' being read before it was assigned.
                If Keyslookup <> "" Then Log("ID=" & Keyslookup & " modelid=" & Light.modelid & " uniqueid=" & Light.uniqueid, LogLevel.Verbose)
                If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End If
        End Try
        Return Newdevie
    End Function

    ''' <summary>
    ''' For all lights on the bridge, to be called 
    ''' </summary>
    ''' <param name="bridgecache">the bridgecache this concerns</param>
    ''' <returns></returns>
    Friend Function InitialLights(bridgecache As DeCONZCache) As Boolean
        Dim lights = bridgecache.lights
        Dim Light As DeCONZ.Light = Nothing
        Dim Lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "' AND SuspectAfterDeRegistration = True ")
        Dim Lightrow As HueDataSet.MyLightsTableRow
        Dim MyBridgesRow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(bridgeserial)
        Dim Newdevice As Boolean = False
        Dim prevcount As Integer = 0
        Dim newcount As Integer = 0
        Dim Keyslookup As String = ""
        'lanvalin: once in a while we reinitialize, so new lights become known
        Try
            Log("starting for '" & MyBridgesRow.Name & "'", LogLevel.Debug)
            If bridgecache.Webconnection.Connected Then
                'base of 10 cycles
                Maxcounter = If(PluginInited, 10, 2)
            Else
                'lanvalin: meaning, if the plugin is refreshed, the counter maxcount is resetted and the GetLightPropertiesSub is re-executed ; still undesided if 1 hour or 6 hours
                Maxcounter = If(PluginInited, 300000 / LanvalinProperties.RefreshRate, 2)
            End If

            prevcount = MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "'").Count
            For Each Keyslookup In lights.Keys
                Light = lights(Keyslookup)
                Light.BridgeSerial = MyBridgesRow.BridgeSerial
                Light.id = Keyslookup
                Lightrow = MyLightsTable.FindByBridgeSerialID(Light.BridgeSerial, Keyslookup)

                'lanvalin Next checks if the specific light is already in the db
                If Lightrow Is Nothing Then
                    Lightrows = MyLightsTable.Select("Uniqueid = '" & Light.uniqueid & "'")
                    Dim result As Boolean? = False
                    result = If(Lightrows.Count > 0, Light.state.reachable, False)
                    'meaning: the light was in the db and has a different id, so it has been moved to another bridge.
                    If result Then
                        CorrectRowkUniqueid(bridgeserial, Lightrows(0), lights(Keyslookup))
                    Else
                        AddLight(Light)
                        Newdevice = True
                    End If
                Else
                    If Not Light.uniqueid = Lightrow.Uniqueid Then
                        ResetSuspectedLights(lights, MyLightsTable.Select("Bridgeserial ='" & MyBridgesRow.BridgeSerial & "'"))
                        Newdevice = True
                    End If
                    If Lightrow.SuspectAfterDeRegistration = False Then
                        If Not Lightrow.Name = Light.name Then
                            Newdevice = True
                            Lightrow.Name = Light.name
                        End If
                        Lightrow.Modelid = Light.modelid
                        ' A light with no state stores a default State, so the row never holds
                        ' Nothing after this update.
                        Lightrow.state = If(Light.state, New State)
                        Lightrow.Type = Light.type
                        Lightrow.swversion = Light.swversion
                        Lightrow.Uniqueid = Light.uniqueid
                        Lightrow.AcceptChanges()
					End If
				End If
			Next

			newcount = MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "'").Count
			If Not newcount = prevcount Then NewDevices = True
            'lanvalin: rows of this bridge whose id is no longer among the bridge lights
            If lights.Count > 0 And DeConzBridgeCaches(MyBridgesRow.BridgeSerial).Reliable Then
                Lightrows = MyLightsTable.Select("ID NOT IN ('" & String.Join("','", DeConzBridgeCaches(bridgeserial).lights.Keys) & "') AND bridgeserial ='" & MyBridgesRow.BridgeSerial & "'")
				If Lightrows.Count > 0 Then
					For Each Lightrow In Lightrows
						Log("=========================================================================================", LogLevel.Normal)
                        Log("GetLightsFromBridge: Found light no longer defined on bridge: " & Lightrow.MyBridgesTableRow.Name & " ID-" & Lightrow.ID & " -- " & Lightrow.Name & " -- " & CStr(Lightrow.Ref), LogLevel.Normal)
						Log("Dynamic deletion of light not implemented in plugin; It is advised to remove the devices for this light as well ", LogLevel.Normal)
						Log("You can safely remove the devices belonging to this light", LogLevel.Normal)
						Log("=========================================================================================", LogLevel.Normal)
					Next
				End If
			End If

			'lanvalin: takes all mylights rows of this bridge that have a link to a homeseer ref so if that is the case they need updating
			For Each Lightrow In MyLightsTable.Select("Bridgeserial ='" & bridgeserial & "' AND ref <> 0 ")
				UpdateLight(Lightrow)
			Next
		Catch ex As Exception
			Log(ex.Message, LogLevel._Error)
			If DebugTrace = 4 Then
				If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
				If Keyslookup <> "" Then Log("ID=" & Keyslookup & " modelid=" & Light.modelid & " uniqueid=" & Light.uniqueid, LogLevel.Verbose)
				Log(DisplayObjectInfo(Light), LogLevel.Verbose)
			End If
		End Try
		Return Newdevice
	End Function


	''' <summary>
	''' checks for all lights in the bridge against the those in the datastores, updates the db if needed and updates the linked devices that were changed.
	''' </summary>
    ''' <param name="bridgecache"></param>
    Private Sub UpdateLights(bridgecache As HueCache)
        Dim lights = bridgecache.lights
        Dim Light As Hue.Light = Nothing
        Dim Lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Bridgeserial ='" & bridgecache.Bridgeserial & "'")
        Dim Lightrow As HueDataSet.MyLightsTableRow = Nothing
        Dim Deviceupdated As Boolean = False
        Try
            'lanvalin: JSON responsestring from the Bridge
            If lights Is Nothing Then Exit Sub
            For Each Lightrow In Lightrows
                Deviceupdated = False
                'lanvalin: some check on lightrow being connected to ref or luminairuniqueID: in case of problem with the bridge... not sure if this sort of things still occurs
				'lanvalin if not, then it is useless to check!
				If Not Lightrow.Ref = 0 OrElse Lightrow.LuminaireUniqueID <> "" And LimitLuminairs Then
					'lanvalin: if the key is a hue key, we can act else log that the key is not found.
                    If lights.TryGetValue(Lightrow.ID, Light) Then
                        ' Exit Sub ends the whole pass, not just this row, and skips the firstrun
                        ' = False after End Try, so the next pass is again treated as a first run.
                        If Light Is Nothing OrElse Light.state Is Nothing Then Exit Sub
                        'lanvalin: is the published state the same as the state in the json response?
                        If Lightrow.state Is Nothing OrElse firstrun Then
                            Lightrow.state = Light.state
                            Lightrow.AcceptChanges()
                            UpdateLight(Lightrow)
                        Else
                            ' The row's reachable flag is rebuilt from the device value: -1 is the
                            ' marker UpdateLight and SetLightSuspected write for an unreachable
                            ' light. The transition checks below therefore compare the bridge with
                            ' what the device shows.
                            If Not Lightrow.Ref = 0 Then  ' added reachable flag
                                If hs.DeviceValue(Lightrow.Ref) = LightsValues.Unreachable Then
                                    Lightrow.state.reachable = False
                                Else ' set it to true
                                    Lightrow.state.reachable = True
                                End If
                                Lightrow.AcceptChanges()
                            End If

                            ' Comparestate returns True when the two states differ, so this branch
                            ' runs only on a change.
                            If Comparestate(Light.state, Lightrow.state) Then
                                'is this change about the reachable flag?....
                                'lanvalin: if the light has become reachable again, recover its stored state
                                If Light.state.reachable And Lightrow.state.reachable = False Then
                                    If Lightrow.RecoverUnreachable Then
                                        If TrSwitchAll.TraceVerbose Then Log("UpdateDevices Recovering unreachable light " & Lightrow.Name, LogLevel.Verbose)
                                        SQLiteFunctions.RecoverUnreachable(Lightrow)
                                    End If
                                ElseIf Not Light.state.reachable And Lightrow.state.reachable Then
                                    ' reachable value has changed and has become unreachable; Probably the light has just been turned off at the switch.
                                    ' in this case we should store the state ===> for that to work we need an extra column reachability  in lights table
                                    If TrSwitchAll.TraceVerbose Then Log("light " & Lightrow.Name & " became unreachable", LogLevel.Verbose)
                                    If Lightrow.RecoverUnreachable Then
                                        'lanvalin: here we store the state of the dataset.
                                        If TrSwitchAll.TraceVerbose Then Log("UpdateDevices saving state unreachable light " & Lightrow.Name, LogLevel.Verbose)
                                        SQLiteFunctions.StoreUnreachable(Lightrow)
                                    End If
								End If
								'lanvalin: if the state has changed: update the state to the row and update the Homeseer device.
                                Lightrow.state = Light.state
                                Lightrow.AcceptChanges()
                                UpdateLight(Lightrow)
                            End If
                        End If
                    Else
                        ' The key is "UpdateLights " followed by name and ID, so each missing
                        ' light is queued once while its key stays in HourlyMessages.
                        If Not HourlyMessages.ContainsKey("UpdateLights " & Lightrow.Name & Lightrow.ID) Then
                                HourlyMessages.Add("UpdateLights " & Lightrow.Name & Lightrow.ID, "Cannot find key for light " & Lightrow.Name & " (id=" & Lightrow.ID & ")  was it removed from the bridge?")
                        End If
                    End If
                End If
            Next
        Catch ex2 As System.Collections.Generic.KeyNotFoundException
            If TrSwitchAll.TraceVerbose Then Log("Issue finding lights key For " & Lightrow.Name, LogLevel.Verbose)
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
                If Not Lightrow Is Nothing Then Log("ID=" & Lightrow.ID & " modelid=" & Lightrow.Modelid & " uniqueid=" & Lightrow.Uniqueid, LogLevel.Verbose)
                Log(DisplayObjectInfo(Lightrow), LogLevel.Verbose)
            End If
        End Try
        ' firstrun is per instance and is cleared only after a pass that reached the end of the
        ' Try.
        firstrun = False
    End Sub

    ''' <summary>
    ''' checks for all lights in the bridge against the those in the datastores, updates the db if needed and updates the linked devices that were changed.
    ''' </summary>
    ''' <param name="bridgecache"></param>
    Private Sub UpdateLights(bridgecache As DeCONZCache)
        Dim lights = bridgecache.lights
        Dim Light As DeCONZ.Light = Nothing
        Dim Lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Bridgeserial ='" & bridgecache.Bridgeserial & "'")
        Dim Lightrow As HueDataSet.MyLightsTableRow = Nothing
        Dim Deviceupdated As Boolean = False

		'lanvalin: loop through the lights as perceived by the bridge
		Try
            'lanvalin: JSON responsestring from the Bridge
            If lights Is Nothing Then Exit Sub
            For Each Lightrow In Lightrows
                Deviceupdated = False
                'lanvalin: some check on lightrow being connected to ref or luminairuniqueID: in case of problem with the bridge... not sure if this sort of things still occurs
                'lanvalin if not, then it is useless to check!
                If Not Lightrow.Ref = 0 OrElse Lightrow.LuminaireUniqueID <> "" And LimitLuminairs Then
                    'lanvalin: if the key is a hue key, we can act else log that the key is not found.
                    If lights.TryGetValue(Lightrow.ID, Light) Then
                        If Light Is Nothing OrElse Light.state Is Nothing Then Exit Sub
                        ' A lamp type with xy but no hue support gets hue and sat derived from xy,
                        ' so the hue and sat devices and Comparestate have values. An xy component
                        ' of 0 is treated as absent.
                        If Lightrow.LampTypesTableRow.HueEnabled = False AndAlso Lightrow.LampTypesTableRow.xyEnabled = True Then
                            If Not Light.state.xy Is Nothing AndAlso Light.state.xy(0) > 0 AndAlso Light.state.xy(1) > 0 Then
                                Dim bri = New ConvertColor(Light.state.xy(0), Light.state.xy(1), If(Light.state.bri, 254))
                                Light.state.hue = bri.Hue()
                                Light.state.sat = bri.Sat()
                            End If
                        End If
                        'lanvalin: is the published state the same as the state in the json response?
                        If Lightrow.state Is Nothing OrElse firstrun Then
                            Lightrow.state = Light.state
                            Lightrow.AcceptChanges()
                            UpdateLight(Lightrow)
                        Else
                            If Not Lightrow.Ref = 0 Then  ' added reachable flag
                                If hs.DeviceValue(Lightrow.Ref) = LightsValues.Unreachable Then
                                    Lightrow.state.reachable = False
                                Else ' set it to true
                                    Lightrow.state.reachable = True
                                End If
                                Lightrow.AcceptChanges()
                            End If

                            If Comparestate(Light.state, Lightrow.state) Then
                                'is this change about the reachable flag?....
                                'lanvalin: if the light has become reachable again, recover its stored state
                                If Light.state.reachable And Lightrow.state.reachable = False Then
                                    If Lightrow.RecoverUnreachable Then
                                        If TrSwitchAll.TraceVerbose Then Log("UpdateDevices Recovering unreachable light " & Lightrow.Name, LogLevel.Verbose)
                                        SQLiteFunctions.RecoverUnreachable(Lightrow)
                                    End If
                                ElseIf Not Light.state.reachable And Lightrow.state.reachable Then
                                    ' reachable value has changed and has become unreachable; Probably the light has just been turned off at the switch.
                                    ' in this case we should store the state ===> for that to work we need an extra column reachability  in lights table
                                    If TrSwitchAll.TraceVerbose Then Log("light " & Lightrow.Name & " became unreachable", LogLevel.Verbose)
                                    If Lightrow.RecoverUnreachable Then
                                        'lanvalin: here we store the state of the dataset.
                                        If TrSwitchAll.TraceVerbose Then Log("UpdateDevices saving state unreachable light " & Lightrow.Name, LogLevel.Verbose)
                                        SQLiteFunctions.StoreUnreachable(Lightrow)
                                    End If
                                End If
                                'lanvalin: if the state has changed: update the state to the row and update the Homeseer device.
                                Lightrow.state = Light.state
                                Lightrow.AcceptChanges()
                                UpdateLight(Lightrow)
                            End If
                        End If
                    Else
                        ' deCONZ logs a missing key at verbose level on every pass instead of
                        ' queuing a message.
                        Log("Issue finding key for light " & Lightrow.Name & ". Did the bridge restart just now?", LogLevel.Verbose)
                    End If
                End If
            Next
        Catch ex2 As System.Collections.Generic.KeyNotFoundException
            If TrSwitchAll.TraceVerbose Then Log("Issue finding lights key For " & Lightrow.Name, LogLevel.Verbose)
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then
                Log(GetExceptionInfo(ex), LogLevel.Verbose)
                If Not Lightrow Is Nothing Then Log("ID=" & Lightrow.ID & " modelid=" & Lightrow.Modelid & " uniqueid=" & Lightrow.Uniqueid, LogLevel.Verbose)
            End If
        End Try
        firstrun = False
    End Sub

	''' <summary>
	''' updates the devices that are associated with the light that was updated
	''' </summary>
    ''' <param name="lightrow">a LightRow from the dataset to be tested, was published in the lights table before and belongs to a bridge</param>
    ''' <remarks>behavior depends of the bridge and the type of associated device</remarks>
	Public Sub UpdateLight(ByVal lightrow As HueDataSet.MyLightsTableRow)
		Dim luminaire As Boolean = If(lightrow.LuminaireUniqueID = "", False, True)
		' The group row is looked up only for luminaire lights and may be Nothing.
		Dim Grouprow As HueDataSet.MyGroupsTableRow = If(luminaire, MyGroups.GetLightSource(lightrow), Nothing)

		'lanvalin: sanity check
		If lightrow.state Is Nothing Then Exit Sub
		Try
			'Remark: if the light is unreachable, a 0 value is returned, but a value larger than 0 is not enough to switch to on state, this is very important.
			'the state property of the light element indicates that the ON/OFF button of the device is pressed OR some other value (hue or ct) has been set to something, so the light is considered
			'to be switched on. SO state ON means that the light is reacable and is showing the light. With an unreachable light the state is OFF

			'added reachability check
			'lanvalin: if the light is unreachable, it is switched off.
			If Not lightrow.state.reachable Then
				If luminaire AndAlso Grouprow IsNot Nothing Then
					' The switch-off goes to EnergyProcess only if the group device was at 255 and
					' the plugin is initialised.
					If PluginInited And hs.DeviceValue(Grouprow.Ref) = LightsValues.[On] Then HueTools.EnergyProcess(lightrow.ID, lightrow.BridgeSerial, False, True)

					If Not hs.DeviceValue(Grouprow.Ref) = LightsValues.Unreachable Then
						hs.SetDeviceValueByRef(Grouprow.Ref, LightsValues.Unreachable, True)
						If TrSwitchAll.TraceVerbose Then Log(lightrow.Name & " is unreachable ", LogLevel.Verbose)
					End If
					' Without LimitLuminairs the light's own device is marked unreachable along
					' with its group.
					If Not LimitLuminairs Then hs.SetDeviceValueByRef(lightrow.Ref, LightsValues.Unreachable, True)
				Else
					If PluginInited And hs.DeviceValue(lightrow.Ref) > 0 Then HueTools.EnergyProcess(lightrow.ID, lightrow.BridgeSerial, False, True)
					' The value is written only when it is not already -1, so repeated polls do
					' not rewrite it or repeat the log line.
					If Not hs.DeviceValue(lightrow.Ref) = LightsValues.Unreachable Then
						hs.SetDeviceValueByRef(lightrow.Ref, LightsValues.Unreachable, True)
						If TrSwitchAll.TraceVerbose Then Log(lightrow.Name & " is unreachable ", LogLevel.Verbose)
					End If
				End If
				'lanvalin: you cannot set other properties..... so we are done
			Else
                Dim ref, refhue, refsat, refct As Integer
                ' Under LimitLuminairs the group's devices stand for this light. With no group row
                ' there is nothing to update.
                If luminaire And LimitLuminairs Then
                    If Not Grouprow Is Nothing Then
                        ref = Grouprow.Ref
                        refhue = Grouprow.RefHue
                        refsat = Grouprow.RefSat
                        refct = Grouprow.RefCT
                    Else
                        Exit Sub
                    End If
                Else
                    ref = lightrow.Ref
                    refhue = lightrow.RefHue
                    refsat = lightrow.RefSat
                    refct = lightrow.RefCT
                End If
                'lanvalin: plug type device treatment: all 4 channels are on or off at a time
                If lightrow.LampTypesTableRow.BrightEnabled = False Then
                    Log("plug device switches from " & hs.DeviceValue(ref) & " to " & If(lightrow.state.on, 255, 0), LogLevel.Verbose)
                    If Not hs.DeviceValue(ref) = If(lightrow.state.on, 255, 0) Then hs.SetDeviceValueByRef(ref, If(lightrow.state.on, 255, 0), True)
                Else
                    'lanvalin: lights treatment and update; update status, bright, hue, sat and ct.    															

                    If hs.DeviceValue(ref) <> If(lightrow.state.on = False, LanvalinEnums.LightsValues.Off, If(DimPercentage, HueTools.ToPercentage(lightrow.state.bri), lightrow.state.bri)) Then

                        Dim brightness As Integer = If(DimPercentage, HueTools.ToPercentage(lightrow.state.bri), lightrow.state.bri)
                        Dim prevvalue = hs.DeviceValue(ref)

                        ' EnergyProcess is called only for an on/off transition: when the device
                        ' was 0, or when the light is now off.
                        If PluginInited AndAlso (hs.DeviceValue(ref) = 0 Or lightrow.state.on = False) Then HueTools.EnergyProcess(lightrow.ID, lightrow.BridgeSerial, lightrow.state.on, True)

                        hs.SetDeviceValueByRef(ref, If(lightrow.state.on = False, 0, brightness), True)    'lanvalin; device is forced to off when state is off.
                        If TrSwitchAll.TraceVerbose Then Log("UpdateLight setting device " & ref & " On/off To " & If(lightrow.state.on = False, "off", brightness), LogLevel.Verbose)

                        If luminaire And LimitLuminairs Then
                            ' Siblings are the lights whose LuminaireUniqueID starts with the
                            ' group's uniqueid (LIKE prefix match).
                            For Each sibblingrow As HueDataSet.MyLightsTableRow In MyLightsTable.Select("luminaireuniqueid like '" & MyGroups.GetGroupRowByRef(ref).Uniqueid & "%'")
                                If PluginInited AndAlso (prevvalue = 0 Or lightrow.state.on = False) Then HueTools.EnergyProcess(sibblingrow.ID, sibblingrow.BridgeSerial, lightrow.state.on, True)
                            Next
                        Else
                        End If
                    End If
                End If
                'lanvalin: if there are hue and sat devices and the hue value is different: update hue and sat value; if they both disagree, show this in the logs and update them
                If refhue <> 0 And (hs.DeviceValue(refhue) <> lightrow.state.hue OrElse hs.DeviceValue(refsat) <> lightrow.state.sat) Then
                    If TrSwitchAll.TraceVerbose Then Log("UpdateLight setting device " & lightrow.Name & "  hue/sat " & lightrow.state.hue & "/" & lightrow.state.sat, LogLevel.Verbose)
                    If hs.DeviceValue(refhue) <> lightrow.state.hue Then hs.SetDeviceValueByRef(refhue, CDbl(lightrow.state.hue), True)

                    If hs.DeviceValue(refsat) <> lightrow.state.sat Then hs.SetDeviceValueByRef(refsat, CDbl(lightrow.state.sat), True)
                End If

                'lanvalin: if there is a ct device and the ct is different: update the value
                If refct AndAlso hs.DeviceValue(refct) <> If(LanvalinProperties.ShowKelvin, ConvertColor.CT2Kelvin(lightrow.state.ct), lightrow.state.ct) Then
                    hs.SetDeviceValueByRef(refct, If(LanvalinProperties.ShowKelvin, ConvertColor.CT2Kelvin(lightrow.state.ct), lightrow.state.ct), True)
                    If TrSwitchAll.TraceVerbose Then Log("UpdateLight setting device " & lightrow.Name & "  CT " & If(LanvalinProperties.ShowKelvin, ConvertColor.CT2Kelvin(lightrow.state.ct), lightrow.state.ct), LogLevel.Verbose)
                End If

                'lanvalin: if the light is used for a luminair and the limit luminairs is not set
                If luminaire And LimitLuminairs = False Then
                    hs.SetDeviceValueByRef(lightrow.Ref, hs.DeviceValue(ref), True)
                    If refhue Then hs.SetDeviceValueByRef(lightrow.RefHue, hs.DeviceValue(refhue), True)
                    If refsat Then hs.SetDeviceValueByRef(lightrow.RefSat, hs.DeviceValue(refsat), True)
                    If refct Then hs.SetDeviceValueByRef(lightrow.RefCT, hs.DeviceValue(refct), True)
                End If
			End If
		Catch ex As Exception
			Log(ex.Message, LogLevel._Error)
			If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
			If TrSwitchAll.TraceVerbose Then Log("UpdateLight causing light::  " & If(lightrow Is Nothing, "Nothing... nada!!!", lightrow.Name), LogLevel.Verbose)
		End Try

    End Sub

    ''' <summary>
    ''' Returns True when on, hue, sat, ct, bri or reachable differ, and False when all match.
    ''' Reachable is checked last, so the reachable log appears only when every other field is
    ''' equal. Both states must be non-null.
    ''' </summary>
    Friend Function Comparestate(State1 As State, state2 As State) As Boolean
        Comparestate = False

        If Not State1.on = state2.on Then Return True

        If Not State1.hue = state2.hue Then Return True


        If Not State1.sat = state2.sat Then Return True
        If Not State1.ct = state2.ct Then Return True
        If Not State1.bri = state2.bri Then Return True
        If Not State1.reachable = state2.reachable Then
            'lanvalin reachable value has changed
            If TrSwitchAll.TraceVerbose Then Log("Light reachable change", LogLevel.Verbose)
            Return True
        End If
    End Function

    ''' <summary>
    ''' adds the light to the mylightstable in the db.
    ''' </summary>
    ''' <param name="Light"></param>
    ''' <returns></returns>
    Friend Shared Function AddLight(Light As Hue.Light) As Boolean

        'lanvalin: by calling this function, you have added a row to Mylights. Note that a light has no name.

        Dim added As Boolean = False
        If TrSwitchAll.TraceVerbose Then Log("Adding light " & Light.name, LogLevel.Verbose)
        Dim newrow As HueDataSet.MyLightsTableRow = MyLightsTable.NewMyLightsTableRow()
        Dim Matchinglights As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Uniqueid = '" & Light.uniqueid & "'")
        Try
            ' A reachable light whose uniqueid already has a row is relinked to that row instead
            ' of duplicating it. With no match, or no state, a new row is created.
            If If(Not Matchinglights.Count > 0 OrElse Light.state Is Nothing, False, Light.state.reachable) Then
                CorrectRowkUniqueid(Light.BridgeSerial, Matchinglights(0), Light)
            Else
                newrow.ID = Light.id
				newrow.BridgeSerial = Light.BridgeSerial
                newrow.Name = Light.name
				newrow.Type = Light.type
                newrow.Modelid = Light.modelid
                newrow.swversion = Light.swversion
				newrow.Uniqueid = Light.uniqueid
                ' Refs are stored as Short, so a ref above 32767 throws OverflowException. The
                ' catch logs it, no row is added, and the function returns False.
                newrow.Ref = CShort(Light.ref)
				newrow.RefHue = CShort(Light.RefHue)
                newrow.RefSat = CShort(Light.RefSat)
                newrow.RefCT = CShort(Light.RefCT)
                ' Only the Hue overload copies LuminaireUniqueID onto a new row.
                newrow.LuminaireUniqueID = Light.luminaireuniqueid
				newrow.SuspectAfterDeRegistration = Light.SuspectAfterDeRegistration
				newrow.RecoverUnreachable = Light.RecoverUnreachable
				newrow.manufacturername = Light.manufacturername
				newrow.state = Light.state
                MyLightsTable.AddMyLightsTableRow(newrow)
				MyLightsTable.AcceptChanges()
                If TrSwitchAll.TraceVerbose Then
                    Log("Added hue bridge light " & newrow.Name & " of type " & newrow.Type, LogLevel.Verbose)
                End If
                added = True
            End If
        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log("AddLight hue subject: " & DisplayObjectInfo(Light), LogLevel.Verbose)
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        Return added
    End Function

    Friend Shared Function AddLight(Light As DeCONZ.Light) As Boolean

        'lanvalin: by calling this function, you have added a row to Mylights. Note that a light has no name.

        Dim added As Boolean = False
        If TrSwitchAll.TraceVerbose Then Log("Adding light " & Light.name, LogLevel.Verbose)
        Dim newrow As HueDataSet.MyLightsTableRow = MyLightsTable.NewMyLightsTableRow()
        Dim Matchinglights As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Uniqueid = '" & Light.uniqueid & "'")
        Try
            ' Without a bridge serial no row is made and the function returns False.
            If Light.BridgeSerial = "" Then
                Log("Addlight called, but bridgeserial is unknown....", LogLevel.Normal)
                If TrSwitchAll.TraceVerbose Then Log(System.Environment.StackTrace.ToString(), LogLevel.Verbose)
                Exit Function
            End If
            If If(Not Matchinglights.Count > 0 OrElse Light.state Is Nothing, False, Light.state.reachable) Then
                CorrectRowkUniqueid(Light.BridgeSerial, Matchinglights(0), Light)
            Else
                newrow.ID = Light.id
                newrow.BridgeSerial = Light.BridgeSerial
                ' A nameless light is named from model and ID; for example, modelid M1 and id 7
                ' give M1-7.
                newrow.Name = If(Light.name <> "", Light.name, Light.modelid & "-" & Light.id)
                newrow.Type = Light.type
                newrow.Modelid = Light.modelid
                newrow.swversion = Light.swversion
                newrow.Uniqueid = Light.uniqueid
                newrow.Ref = CShort(Light.ref)
                newrow.RefHue = CShort(Light.RefHue)
                newrow.RefSat = CShort(Light.RefSat)
                newrow.RefCT = CShort(Light.RefCT)
                newrow.SuspectAfterDeRegistration = Light.SuspectAfterDeRegistration
                newrow.RecoverUnreachable = Light.RecoverUnreachable
                newrow.manufacturername = Light.manufacturername
                newrow.state = Light.state
                MyLightsTable.AddMyLightsTableRow(newrow)
                MyLightsTable.AcceptChanges()
                If TrSwitchAll.TraceVerbose Then
                    Log("Added deCONZ bridge light " & newrow.Name & " of type " & newrow.Type, LogLevel.Verbose)
                End If
                added = True
            End If
        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log("AddLight deCONZ subject: " & DisplayObjectInfo(Light), LogLevel.Verbose)
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        Return added
    End Function


	''' <summary>
	''' corrects the unique id within the mylightstable rows and all associated states
	''' </summary>
	''' <param name="BridgeSerial"></param>
	''' <param name="lightrow"></param>
	''' <param name="light"></param>
	Friend Shared Sub CorrectRowkUniqueid(ByVal BridgeSerial As String, ByVal lightrow As HueDataSet.MyLightsTableRow, ByVal light As Hue.Light)
		' With no device on either side there is nothing to relink.
		If lightrow.Ref = 0 And light.ref = 0 Then Exit Sub
		' The target bridge must be reachable before anything is changed.
		If MyBridgesTable.FindByBridgeSerial(light.BridgeSerial).Reachable = False Then Exit Sub
		' The URL is built from the old bridge and old ID before the row is rekeyed, so the DELETE
		' below removes the light from the bridge it left.
		Dim Url As String = lightrow.MyBridgesTableRow.BaseURL & "/lights/" & lightrow.ID
		Dim devc As Scheduler.Classes.DeviceClass
		Dim objEds As New PlugExtraData.clsPlugExtraData
		Dim outcomeingdata As String
		Dim Newrow As HueDataSet.MyLightsTableRow

		Try
			' Every scene entry that points at the old (bridge, ID) is rewritten to the new pair.
			' Scenes are rebuilt into a fresh collection, and only changed ones are saved.
			For Each Scener As HueDataSet.MyScenesTableRow In MyScenesTable.Rows
				Dim Newhscol As New classes.hsCollection
				Dim corrected As Boolean = False
				For Each strKey As String In Scener.SceneSet.keys
					Dim Sceneobject As SceneDetail = Scener.SceneSet(strKey)
					Dim newlist As New ArrayList
					For Each Key As HueTools.IDKey In Sceneobject.IDSet
						Dim newkey As New HueTools.IDKey With {.BridgeSerial = Key.BridgeSerial, .ID = Key.ID}
						If Key.BridgeSerial = lightrow.BridgeSerial And Key.ID = lightrow.ID Then
							newkey.BridgeSerial = BridgeSerial
							newkey.ID = light.id
							corrected = True
						End If
						newlist.Add(newkey)
					Next
					Sceneobject.IDSet = newlist
					Newhscol.Add(Sceneobject, strKey)

				Next
				If corrected Then
					Scener.SceneSet = Newhscol
					Scener.AcceptChanges()
					SQLiteFunctions.UpdateSceneDB(MyScenes.RowtoScene(Scener.Name), "", False)
				End If
			Next
		Catch ex As Exception  ' an arraylist might not convert properly
		End Try

		' A failed DELETE is only logged; the relink continues.
		Try ' in case the light does not exist.....
			Using wclient As New WebClient
				outcomeingdata = wclient.UploadString(Url, "DELETE", "")
			End Using
		Catch ex As Exception
			Log("Error while deleting light" & lightrow.Name & ": " & GetExceptionInfo(ex), LogLevel.Normal)
		End Try
		' The row keeps its own devices when it has them. Otherwise it takes over the refs carried
		' by the light.
		If Not lightrow.Ref = 0 Then
			devc = hs.GetDeviceByRef((lightrow.Ref))
		Else
			devc = hs.GetDeviceByRef(light.ref)

			' for the unlikely condition that the devices is registered in the lights table but not linked to a device
			lightrow.Ref = CShort(light.ref)
			lightrow.RefHue = CShort(light.RefHue)
			lightrow.RefSat = CShort(light.RefSat)
			lightrow.RefCT = CShort(light.RefCT)
		End If
		' Any row already holding the target (bridge, ID) key is deleted first, so the moved row
		' can take that key.
		Newrow = MyLightsTable.FindByBridgeSerialID(light.BridgeSerial, light.id)
		If Not Newrow Is Nothing Then
			Newrow.Delete()
			Newrow.AcceptChanges()
		End If

		' BridgeSerial and ID form the row key and are changed here. On failure they are retried
		' in the other order.
		Try
			lightrow.ID = light.id
			lightrow.BridgeSerial = light.BridgeSerial
		Catch ex As Exception
			Try ' lanvalin: doing them simultaneously does not always work, so lets try them separately.... odd...
				lightrow.BridgeSerial = light.BridgeSerial
				lightrow.ID = light.id
			Catch ex2 As Exception
				'worst case scenario
				Dim NewLightrow As HueDataSet.MyLightsTableRow = MyLightsTable.NewMyLightsTableRow
				NewLightrow.BridgeSerial = light.BridgeSerial
				NewLightrow.ID = light.id
				NewLightrow.manufacturername = lightrow.manufacturername
				NewLightrow.Modelid = lightrow.Modelid
				NewLightrow.Name = lightrow.Name
				NewLightrow.Ref = lightrow.Ref
				NewLightrow.RefCT = lightrow.RefCT
				NewLightrow.RefHue = lightrow.RefHue
				NewLightrow.RefSat = lightrow.RefSat
				NewLightrow.state = lightrow.state
				NewLightrow.swversion = lightrow.swversion
				NewLightrow.Type = lightrow.Type
				NewLightrow.Uniqueid = lightrow.Uniqueid
				NewLightrow.SuspectAfterDeRegistration = lightrow.SuspectAfterDeRegistration
				NewLightrow.RecoverUnreachable = lightrow.RecoverUnreachable
				NewLightrow.LuminaireUniqueID = lightrow.LuminaireUniqueID
				lightrow.Delete()
				MyLightsTable.AddMyLightsTableRow(NewLightrow)
				MyLightsTable.AcceptChanges()
				lightrow = NewLightrow
			End Try
		End Try

		lightrow.AcceptChanges()

		'lanvalin: now we are going to rename the Light to its name
		RenameLight(lightrow)

		'lanvalin: and corrects the name of the light in the bridge
		light.name = lightrow.Name

		' Each linked device gets the new BridgeSerial and ID in its extra data, so later commands
		' reach the new bridge.
		objEds = devc.PlugExtraData_Get(hs)


		PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
		PEDAdd(objEds, "ID", lightrow.ID)
		devc.PlugExtraData_Set(hs) = objEds
		hs.SaveEventsDevices()

		If Not lightrow.RefHue = 0 Then
			devc = hs.GetDeviceByRef((lightrow.RefHue))
			objEds = devc.PlugExtraData_Get(hs)
			PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
			PEDAdd(objEds, "ID", lightrow.ID)
			devc.PlugExtraData_Set(hs) = objEds
			hs.SaveEventsDevices()
		End If

		If Not lightrow.RefSat = 0 Then
			devc = hs.GetDeviceByRef((lightrow.RefSat))
			objEds = devc.PlugExtraData_Get(hs)
			PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
			PEDAdd(objEds, "ID", lightrow.ID)
			devc.PlugExtraData_Set(hs) = objEds
			hs.SaveEventsDevices()
		End If
		If Not lightrow.RefCT = 0 Then
			devc = hs.GetDeviceByRef((lightrow.RefCT))
			objEds = devc.PlugExtraData_Get(hs)
			PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
			PEDAdd(objEds, "ID", lightrow.ID)
			devc.PlugExtraData_Set(hs) = objEds
			hs.SaveEventsDevices()
		End If

		'lanvalin: and finally the new state
		'lanvalin: get the state of the new Hue bridge and updates the lightrow
		lightrow.state = light.state
		hs.SaveEventsDevices()
		lightrow.AcceptChanges()

		hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
		hs.WriteLogEx(IFACE_NAME, "A light was moved between bridges(" & lightrow.Name & ")", "#660099")
		hs.WriteLogEx(IFACE_NAME, "Light was removed from the old bridge an kept its name on the new bridge " & lightrow.MyBridgesTableRow.Name & ")", "#660099")
		hs.WriteLogEx(IFACE_NAME, "=================================================================================================", "#660099")
		Log("Light " & lightrow.Name & " was moved to the bridge " & lightrow.MyBridgesTableRow.Name & ". Device administration corrected", LogLevel.Warning)

	End Sub


    ''' <summary>
    ''' corrects the unique id within the mylightstable rows and all associated states
    ''' </summary>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="lightrow"></param>
    ''' <param name="light"></param>
    Friend Shared Sub CorrectRowkUniqueid(ByVal BridgeSerial As String, ByVal lightrow As HueDataSet.MyLightsTableRow, ByVal light As DeCONZ.Light)
        If lightrow.Ref = 0 And light.ref = 0 Then Exit Sub
        If MyBridgesTable.FindByBridgeSerial(light.BridgeSerial).Reachable = False Then Exit Sub
        Dim Url As String = lightrow.MyBridgesTableRow.BaseURL & "/lights/" & lightrow.ID
        Dim devc As Scheduler.Classes.DeviceClass
        Dim objEds As New PlugExtraData.clsPlugExtraData
		Dim outcomeingdata As String
		Dim Newrow As HueDataSet.MyLightsTableRow

		Try
			For Each Scener As HueDataSet.MyScenesTableRow In MyScenesTable.Rows
				Dim Newhscol As New classes.hsCollection
				Dim corrected As Boolean = False
				For Each strKey As String In Scener.SceneSet.keys
					Dim Sceneobject As SceneDetail = Scener.SceneSet(strKey)
					Dim newlist As New ArrayList
					For Each Key As HueTools.IDKey In Sceneobject.IDSet
						Dim newkey As New HueTools.IDKey With {.BridgeSerial = Key.BridgeSerial, .ID = Key.ID}
						If Key.BridgeSerial = lightrow.BridgeSerial And Key.ID = lightrow.ID Then
							newkey.BridgeSerial = BridgeSerial
							newkey.ID = light.id
							corrected = True
						End If
						newlist.Add(newkey)
					Next
					Sceneobject.IDSet = newlist
					Newhscol.Add(Sceneobject, strKey)

				Next
				If corrected Then
					Scener.SceneSet = Newhscol
					Scener.AcceptChanges()
					SQLiteFunctions.UpdateSceneDB(MyScenes.RowtoScene(Scener.Name), "", False)
				End If
			Next
		Catch ex As Exception  ' an arraylist might not convert properly

		End Try

		Try
			Using wclient As New WebClient
				outcomeingdata = wclient.UploadString(Url, "DELETE", "")
            End Using
            Log("Light " & lightrow.Name & " has been removed from bridge" & lightrow.MyBridgesTableRow.Name, LogLevel.Normal)
        Catch ex As Exception
            Log("Error while deleting light" & lightrow.Name & ": " & GetExceptionInfo(ex), LogLevel.Normal)
        End Try
        If Not lightrow.Ref = 0 Then
            devc = hs.GetDeviceByRef((lightrow.Ref))
        Else
            devc = hs.GetDeviceByRef(light.ref)

			' for the unlikely condition that the devices is registered in the lights table but not linked to a device
			lightrow.Ref = CShort(light.ref)
            ' The deCONZ overload also carries and relinks a separate brightness device.
            lightrow.RefBri = CShort(light.RefBri)
            lightrow.RefHue = CShort(light.RefHue)
            lightrow.RefSat = CShort(light.RefSat)
            lightrow.RefCT = CShort(light.RefCT)
        End If
        Newrow = MyLightsTable.FindByBridgeSerialID(light.BridgeSerial, light.id)
        If Not Newrow Is Nothing Then
            Newrow.Delete()
            Newrow.AcceptChanges()
        End If
        Try
            lightrow.ID = light.id
            lightrow.BridgeSerial = light.BridgeSerial
        Catch ex As Exception
            Try ' for some odd reason this fails; this try catch solves the issue in the example
                lightrow.BridgeSerial = light.BridgeSerial
                lightrow.ID = light.id
            Catch ex2 As Exception
                Dim NewLightrow As HueDataSet.MyLightsTableRow = MyLightsTable.NewMyLightsTableRow
                NewLightrow.BridgeSerial = light.BridgeSerial
                NewLightrow.ID = light.id
                NewLightrow.manufacturername = lightrow.manufacturername
                NewLightrow.Modelid = lightrow.Modelid
                NewLightrow.Name = lightrow.Name
                NewLightrow.Ref = lightrow.Ref
                NewLightrow.RefCT = lightrow.RefCT
                NewLightrow.RefHue = lightrow.RefHue
                NewLightrow.RefSat = lightrow.RefSat
                NewLightrow.state = lightrow.state
                NewLightrow.swversion = lightrow.swversion
                NewLightrow.Type = lightrow.Type
                NewLightrow.Uniqueid = lightrow.Uniqueid
                NewLightrow.SuspectAfterDeRegistration = lightrow.SuspectAfterDeRegistration
                NewLightrow.RecoverUnreachable = lightrow.RecoverUnreachable
                NewLightrow.LuminaireUniqueID = lightrow.LuminaireUniqueID
                lightrow.Delete()
				MyLightsTable.AddMyLightsTableRow(NewLightrow)
                MyLightsTable.AcceptChanges()
                lightrow = NewLightrow
            End Try
        End Try
        lightrow.AcceptChanges()

        RenameLight(lightrow)

        'lanvalin: to correct the name of the light in the bridge... so the names are in sync again.
        light.name = lightrow.Name

        objEds = devc.PlugExtraData_Get(hs)

        PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
		PEDAdd(objEds, "ID", lightrow.ID)
		devc.PlugExtraData_Set(hs) = objEds
		hs.SaveEventsDevices()
		If Not lightrow.RefBri = 0 Then
			devc = hs.GetDeviceByRef((lightrow.RefBri))
			objEds = devc.PlugExtraData_Get(hs)
            PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
            PEDAdd(objEds, "ID", lightrow.ID)
            devc.PlugExtraData_Set(hs) = objEds
            hs.SaveEventsDevices()
        End If

        If Not lightrow.RefHue = 0 Then
            devc = hs.GetDeviceByRef((lightrow.RefHue))
            objEds = devc.PlugExtraData_Get(hs)
            PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
            PEDAdd(objEds, "ID", lightrow.ID)
            devc.PlugExtraData_Set(hs) = objEds
            hs.SaveEventsDevices()
		End If

		If Not lightrow.RefSat = 0 Then
			devc = hs.GetDeviceByRef((lightrow.RefSat))
			objEds = devc.PlugExtraData_Get(hs)
			PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
			PEDAdd(objEds, "ID", lightrow.ID)
			devc.PlugExtraData_Set(hs) = objEds
			hs.SaveEventsDevices()
		End If
		If Not lightrow.RefCT = 0 Then
			devc = hs.GetDeviceByRef((lightrow.RefCT))
			objEds = devc.PlugExtraData_Get(hs)
			PEDAdd(objEds, "BridgeSerial", lightrow.BridgeSerial)
			PEDAdd(objEds, "ID", lightrow.ID)
			devc.PlugExtraData_Set(hs) = objEds
			hs.SaveEventsDevices()
		End If

		lightrow.state = light.state
		hs.SaveEventsDevices()
		lightrow.AcceptChanges()

		Log("Light " & lightrow.Name & " was moved to the bridge " & lightrow.MyBridgesTableRow.Name & ". Device administration corrected", LogLevel.Warning)

    End Sub

    Friend Shared Function RenameLight(Lightrow As HueDataSet.MyLightsTableRow) As Boolean

        'lanvalin: purpose is to rename the lights in the bridge based on what the name is in the Mylights table...

        Dim finished As Boolean = False
        Dim ChangeName As Hue.Light
        Dim url As String
        ' Names longer than 32 characters are cut before sending; a 40-character name keeps its
        ' first 32.
        If Lightrow.Name.Length > 32 Then
            Lightrow.Name = Lightrow.Name.Substring(0, 32)
            Lightrow.AcceptChanges()
            Log("Length Of New name For light Is too Long, using " & Lightrow.Name, LogLevel.Warning)
        End If
        ' Call the bridge API and rename the light
        If Lightrow.MyBridgesTableRow.Philips Then
            'Philips bridge
            ChangeName = New Hue.Light With {.name = Lightrow.Name}
            url = Lightrow.MyBridgesTableRow.BaseURL & "/lights/" & Lightrow.ID
            BridgeApi.SendJsonCommand(url, ChangeName, "PUT", Nothing)
        Else
            Dim deConz As New Hue.Light With {.name = Lightrow.Name}
            url = Lightrow.MyBridgesTableRow.BaseURL & "/lights/" & Lightrow.ID
            BridgeApi.SendJsonCommand(url, deConz, "PUT", Nothing)
        End If
        ' Returns True whenever the send does not throw.
        finished = True

        Return finished
    End Function


    ''' <summary>
    ''' Maps any of the five refs of a light to that light's main Ref; for example, passing its
    ''' RefHue returns its Ref. Returns 0 when no row matches, and the first row when several do.
    ''' </summary>
    Friend Shared Function CheckRefLight(ref) As Integer
        Dim Lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Ref=" & ref & " OR RefBri=" & ref & " OR RefHue=" & ref & " OR RefSat=" & ref & " OR RefCT=" & ref)
        If Lightrows.Count > 0 Then
            Return Lightrows.First.Ref
        Else
            Return 0
        End If
    End Function

    Friend Shared Sub RemoveLuminaireLightDevices()
        ' Since in the new mode the light and the luminaire are representing the same light
        ' This leads to dontcare lights in the lights table; Since the group is master here, remove
        ' Light from the HS devices
        Dim Lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("LuminaireUniqueID <> '' ")
        ' The devices are deleted and all refs zeroed, so later passes see these lights as having
        ' no device.
        For Each Lightrow As HueDataSet.MyLightsTableRow In Lightrows
            hs.DeleteDevice(Lightrow.Ref)
            If Not Lightrow.RefBri = 0 Then hs.DeleteDevice(Lightrow.RefBri)
            If Not Lightrow.RefCT = 0 Then hs.DeleteDevice(Lightrow.RefCT)
            ' RefSat is deleted together with RefHue, matching the hue/sat pairing used in
            ' UpdateLight.
            If Not Lightrow.RefHue = 0 Then
                hs.DeleteDevice(Lightrow.RefHue)
                hs.DeleteDevice(Lightrow.RefSat)
            End If
            Lightrow.Ref = 0
            Lightrow.RefBri = 0
            Lightrow.RefHue = 0
            Lightrow.RefSat = 0
            Lightrow.RefCT = 0
            Lightrow.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' checks if devices that are now known as unreachable were already known on the bridge, if so, corrects that device
    ''' </summary>
    ''' <param name="lights"></param>
    ''' <param name="lightrows"></param>
    Friend Shared Sub ResetSuspectedLights(ByVal lights As Dictionary(Of String, Hue.Light), lightrows As HueDataSet.MyLightsTableRow())
		Dim Light As Hue.Light
		Dim devc As Scheduler.Classes.DeviceClass
		Dim objEds As New PlugExtraData.clsPlugExtraData
		Dim ID As String
		Dim originphilipsid As HueTools.IDKey

		Dim IDArrayList As ArrayList
		Dim newphilipsid As HueTools.IDKey
		Dim Scene As SceneDetail
		Dim Newrow As HueDataSet.MyLightsTableRow
		Dim Scener As HueDataSet.MyScenesTableRow = Nothing
		Dim NewHsCollection As classes.hsCollection
		Dim Modified As Boolean = False

		Log("checking suspected lights", LogLevel.Debug)
        Try
            ' Each row is matched to the bridge light with the same uniqueid. Only the first match
            ' is used, because of Exit For.
            For Each lightrow In lightrows
                For Each ID In lights.Keys
                    Light = lights(ID)
                    If lightrow.Uniqueid = Light.uniqueid Then

                        ' Scenes are rewritten only when the ID changed. Their BridgeSerial stays
                        ' the same, since the light is still on this bridge.
                        If Not lightrow.ID = ID Then
                            Log("ResetSuspectedLights: Suspected light found. Probably due to bridge reset? (" & lightrow.Name & ") Correcting connection info", LogLevel.Warning)

                            ' Reset the Scene contents

                            Try
                                For Each Scener In MyScenesTable.Rows
                                    Modified = False
                                    NewHsCollection = New classes.hsCollection
                                    For Each strKey As String In Scener.SceneSet.keys
                                        Scene = Scener.SceneSet(strKey)
                                        IDArrayList = New ArrayList
                                        For Each originphilipsid In Scene.IDSet
                                            newphilipsid = New HueTools.IDKey With {.BridgeSerial = originphilipsid.BridgeSerial, .ID = originphilipsid.ID}
                                            If originphilipsid.BridgeSerial = lightrow.BridgeSerial And originphilipsid.ID = lightrow.ID Then
                                                newphilipsid.ID = ID
                                                Modified = True
                                            End If
                                            IDArrayList.Add(newphilipsid)
                                        Next
                                        Scene.IDSet = IDArrayList
                                        NewHsCollection.Add(Scene, strKey)
                                    Next
                                    If Modified Then
                                        Scener.SceneSet = NewHsCollection
                                        Scener.AcceptChanges()
                                        SQLiteFunctions.UpdateSceneDB(MyScenes.RowtoScene(Scener.Name), "", False)
                                    End If
                                Next
                            Catch ex As Exception
                                Log(ex.Message, LogLevel._Error)
                                If TrSwitchAll.TraceVerbose Then
                                    Log(GetExceptionInfo(ex), LogLevel.Verbose)
                                    Log("ID=" & ID & " light name=" & Light.name & " Scene name =" & If(Scener Is Nothing, "Nothing", Scener.Name), LogLevel.Verbose)
                                End If
                            End Try
                        End If
                        Newrow = MyLightsTable.FindByBridgeSerialID(lightrow.BridgeSerial, ID)
                        If Not Newrow Is Nothing Then
                            Dim oldid As String = lightrow.ID
                            lightrow.ID = "old"
                            Newrow.ID = oldid ' temp workaround 
                            lightrow.AcceptChanges()
                            Newrow.AcceptChanges()
                        End If
                        ' Even with an unchanged ID, a matched row is rekeyed, cleared of
                        ' suspicion and renamed on the bridge.
                        lightrow.ID = ID
                        lightrow.SuspectAfterDeRegistration = False
                        lightrow.AcceptChanges()
                        RenameLight(lightrow)
                        If Not lightrow.Ref = 0 Then
                            devc = hs.GetDeviceByRef(lightrow.Ref)
                            objEds = devc.PlugExtraData_Get(hs)
                            ' The device's extra data gets the new ID and the cleared flag, so it
                            ' agrees with the row.
                            PEDAdd(objEds, "ID", ID)
                            PEDAdd(objEds, "SuspectAfterDeRegistration", False)
                            devc.PlugExtraData_Set(hs) = objEds
                            hs.SaveEventsDevices()
                        End If
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            Log("ResetSuspectedLights:" & ex.Message, LogLevel.Normal)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
	End Sub
	Friend Shared Sub ResetSuspectedLights(ByVal lights As Dictionary(Of String, DeCONZ.Light), lightrows As HueDataSet.MyLightsTableRow())
		Dim Light As DeCONZ.Light
		Dim devc As Scheduler.Classes.DeviceClass
		Dim objEds As New PlugExtraData.clsPlugExtraData
		Dim ID As String
		Dim originphilipsid As HueTools.IDKey

		Dim IDArrayList As ArrayList
		Dim newphilipsid As HueTools.IDKey
		Dim Scene As SceneDetail
		Dim Newrow As HueDataSet.MyLightsTableRow
		Dim Scener As HueDataSet.MyScenesTableRow = Nothing
		Dim NewHsCollection As classes.hsCollection
		Dim Modified As Boolean = False

		Log("checking suspected lights", LogLevel.Debug)
		Try
			For Each lightrow In lightrows
				For Each ID In lights.Keys
					Light = lights(ID)
					If lightrow.Uniqueid = Light.uniqueid Then

						If Not lightrow.ID = ID Then
							Log("ResetSuspectedLights: Suspected light found. Probably due to bridge reset? (" & lightrow.Name & ") Correcting connection info", LogLevel.Warning)

							' Reset the Scene contents

							Try
								For Each Scener In MyScenesTable.Rows
									Modified = False
									NewHsCollection = New classes.hsCollection
									For Each strKey As String In Scener.SceneSet.keys
										Scene = Scener.SceneSet(strKey)
										IDArrayList = New ArrayList
										For Each originphilipsid In Scene.IDSet
											newphilipsid = New HueTools.IDKey With {.BridgeSerial = originphilipsid.BridgeSerial, .ID = originphilipsid.ID}
											If originphilipsid.BridgeSerial = lightrow.BridgeSerial And originphilipsid.ID = lightrow.ID Then
												newphilipsid.ID = ID
												Modified = True
											End If
											IDArrayList.Add(newphilipsid)
										Next
										Scene.IDSet = IDArrayList
										NewHsCollection.Add(Scene, strKey)
									Next
									If Modified Then
										Scener.SceneSet = NewHsCollection
										Scener.AcceptChanges()
										SQLiteFunctions.UpdateSceneDB(MyScenes.RowtoScene(Scener.Name), "", False)
									End If
								Next
							Catch ex As Exception
								Log(ex.Message, LogLevel._Error)
								If TrSwitchAll.TraceVerbose Then
									Log(GetExceptionInfo(ex), LogLevel.Verbose)
									Log("ID=" & ID & " light name=" & Light.name & " Scene name =" & If(Scener Is Nothing, "Nothing", Scener.Name), LogLevel.Verbose)
								End If
							End Try
						End If
						Newrow = MyLightsTable.FindByBridgeSerialID(lightrow.BridgeSerial, ID)
						If Not Newrow Is Nothing Then
							Dim oldid As String = lightrow.ID
							lightrow.ID = "old"
							Newrow.ID = oldid ' temp workaround 
							lightrow.AcceptChanges()
							Newrow.AcceptChanges()
						End If
						lightrow.ID = ID
						lightrow.SuspectAfterDeRegistration = False
						lightrow.AcceptChanges()
						RenameLight(lightrow)
						If Not lightrow.Ref = 0 Then
							devc = hs.GetDeviceByRef(lightrow.Ref)
							objEds = devc.PlugExtraData_Get(hs)
							PEDAdd(objEds, "ID", ID)
							PEDAdd(objEds, "SuspectAfterDeRegistration", False)
							devc.PlugExtraData_Set(hs) = objEds
							hs.SaveEventsDevices()
						End If
						Exit For
					End If
				Next
			Next
		Catch ex As Exception
			Log("ResetSuspectedLights:" & ex.Message, LogLevel.Normal)
			If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
		End Try
	End Sub
	''' <summary>
	''' Marks every row of the bridge suspect and sets its device to -1. Hue InitialLights selects
	''' these suspect rows for rematching, and UpdateLights reads -1 as unreachable.
	''' </summary>
	Friend Shared Sub SetLightSuspected(bridgeserial As String)

		' This sub is used after reset; We don't know which devices will be matched again as we have optional name matching
		' In order to facilitate later processing the lights are set suspect; If during scenes processing the lights are matched
		' Again, there is nothing to suspect anymore.

		Dim devc As Scheduler.Classes.DeviceClass
		Dim objEds As New PlugExtraData.clsPlugExtraData

		Log("SetLightSuspected: Bridge has been reset, setting all bridge lights suspected, so original settings can be restored later if needed", LogLevel.Warning)

        Dim Lightrows = MyLightsTable.Select("BridgeSerial='" & bridgeserial & "'")

        For Each Lightrow As HueDataSet.MyLightsTableRow In Lightrows
            Lightrow.SuspectAfterDeRegistration = True
            Lightrow.AcceptChanges()
            If Not Lightrow.Ref = 0 Then
                devc = hs.GetDeviceByRef((Lightrow.Ref))
                objEds = devc.PlugExtraData_Get(hs)
                PEDAdd(objEds, "SuspectAfterDeRegistration", True)
                devc.PlugExtraData_Set(hs) = objEds
                ' -1 is the same unreachable marker that UpdateLight writes.
                hs.SetDeviceValueByRef(devc.Ref(hs), LightsValues.Unreachable, True)
                hs.SaveEventsDevices()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Matches only the main Ref column, unlike CheckRefLight. Returns Nothing when no row has it.
    ''' </summary>
    Friend Shared Function GetLightByRef(ref As Integer, Optional Returnrow As Boolean = True) As HueDataSet.MyLightsTableRow
        Dim lightrows As HueDataSet.MyLightsTableRow() = MyLightsTable.Select("Ref=" & ref)
        If lightrows.Count > 0 Then Return lightrows.First Else Return Nothing
    End Function

    Friend Shared Function GetLightByName(name As String) As HueDataSet.MyLightsTableRow

        ' With no matching row, indexing (0) throws.
        Return MyLightsTable.Select("Name='" & name.Replace("'", "''") & "'")(0)
    End Function

    ''' <summary>
    ''' retrieves the LightRow for a certain light by its ID.
    ''' </summary>
    ''' <param name="ID">the ID of the light</param>
    ''' <returns>The LightRow (datarow object)</returns>
    Friend Shared Function GetLight(ID As String, BridgeSerial As String) As HueDataSet.MyLightsTableRow
        ' The key order is BridgeSerial, then ID. Returns Nothing when no row has that key.
        Return MyLightsTable.FindByBridgeSerialID(BridgeSerial, ID)
    End Function
End Class
