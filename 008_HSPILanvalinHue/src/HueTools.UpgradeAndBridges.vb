' Keeps the HomeSeer devices for each bridge and its lights and groups in step with the plugin's
' data tables. It creates the bridge device, adds missing light and group devices, renames parents
' together with their associated child devices, and steps a device's stored "Version" in
' PlugExtraData up to the current layout. It also adds or removes color picker control pairs,
' formats usage time, writes a bridge's JSON and its sensor rows to log files, and starts the two
' watch timers. State is shared through hs, the typed data tables and the module-level timers and
' bridge caches.
Imports System.Linq
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeerAPI.DeviceTypeInfo_m
Imports HomeSeerAPI.PlugExtraData
Imports Newtonsoft.Json
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Net

Partial Module HueTools

	''' <summary>
	''' TotalTimeOn is read as seconds. For example, 93784 seconds gives "1 Days, 2 Hours, 3 minutes
	''' and 4 seconds" when days is True; otherwise TotalHours 26.05 rounds to 26.1 and is returned
	''' as a string.
	''' </summary>
	Public Function GetUsage(USageRow As HueDataSet.UsageTableRow, Optional days As Boolean = False) As String

		' A missing row returns the number 0, which the String return type converts to "0".
		If USageRow Is Nothing Then Return 0

		Dim usedtime As New TimeSpan(0, 0, USageRow.TotalTimeOn)

		' get usage
		If days Then
			Return usedtime.Days & " Days, " & usedtime.Hours & " Hours, " & usedtime.Minutes & " minutes and " & usedtime.Seconds & " seconds"
		Else
			Return Math.Round(usedtime.TotalHours, 1)
		End If

	End Function

	''' <summary>
	''' The version checks are sequential Ifs rather than ElseIf, so a device at version 7 passes
	''' through 8 and 9 within one call. Each step writes the new "Version" into the PlugExtraData
	''' and saves, so an interrupted run resumes from the last saved step.
	''' </summary>
	Friend Sub UpgradeDevice(ByRef dv As DeviceClass, ByVal FromVersion As Integer)

		Dim RefDev As Integer = dv.Ref(hs)
		Dim dtinf As DeviceTypeInfo = dv.DeviceType_Get(hs)
		Dim ped As clsPlugExtraData = dv.PlugExtraData_Get(hs)

		If FromVersion = 7 Then
			' upgrade to version 8
			If Not UpgradeToVer8(dv, ped) Then Exit Sub
			PEDAdd(ped, "Version", 8)
			dv.PlugExtraData_Set(hs) = ped
			hs.SaveEventsDevices()
			FromVersion = "8"
		End If

		If FromVersion = 8 Then
			' No need for this update
			PEDAdd(ped, "Version", 9)
			dv.PlugExtraData_Set(hs) = ped
			hs.SaveEventsDevices()
			FromVersion = "9"
		End If

		' Version 10 creates the child pair devices for the matching subtype. The version is
		' written only for a group, a light, or a remote whose sensor row has a model id.
		If FromVersion = 9 Then
			'create pairs into 'child' devices
			Try
				'this does only the concverging of new versions
				'when all pairs replace jdev/jref this should still work copying from them
				If dtinf.Device_SubType = LanvalinEnums.ApiSubTypes.Group Then
					Dim GruRow As HueDataSet.MyGroupsTableRow = MyGroups.GetGroupRowByRef(RefDev)
					CreatePairLight(RefDev, LanvalinEnums.ApiSubTypes.Group, GruRow.Modelid, Not GruRow.Uniqueid = "")
					If GruRow.RefHue <> 0 Then CreatePairHue(GruRow.RefHue)
					If GruRow.RefCT <> 0 Then CreatePairCT(GruRow.RefCT)
					If GruRow.RefSat <> 0 Then CreatePairSat(GruRow.RefSat)
					PEDAdd(ped, "Version", 10)
					dv.PlugExtraData_Set(hs) = ped
					hs.SaveEventsDevices()
				End If
				If dtinf.Device_SubType = LanvalinEnums.ApiSubTypes.Light Then
					Dim LightRow As HueDataSet.MyLightsTableRow = Mylights.GetLightByRef(RefDev, True)
					CreatePairLight(LightRow.Ref, LanvalinEnums.ApiSubTypes.Light, LightRow.Modelid, Not LightRow.LuminaireUniqueID = "")
					If LightRow.RefHue <> 0 Then CreatePairHue(LightRow.RefHue)
					If LightRow.RefCT <> 0 Then CreatePairCT(LightRow.RefCT)
					If LightRow.RefSat <> 0 Then CreatePairSat(LightRow.RefSat)
					PEDAdd(ped, "Version", 10)
					dv.PlugExtraData_Set(hs) = ped
					hs.SaveEventsDevices()
				End If
				If dtinf.Device_SubType = LanvalinEnums.ApiSubTypes.Remote Then
					Dim s As HueDataSet.MySensorsTableRow = MySensors.GetSensorByRef(RefDev)
					' A remote with no sensor row, or an empty model id, stays at version 9 so it
					' can be converted on a later pass.
					If s Is Nothing OrElse s.modelid = "" Then
						Log("Sensor with reference " & RefDev & " will be converted later", LogLevel.Warning)
					Else
						If s IsNot Nothing AndAlso s.modelid = "TRADFRI remote control" Or s.modelid = "RWL021" Then
							CreatePairsRemote(s)
						End If
						PEDAdd(ped, "Version", 10)
						dv.PlugExtraData_Set(hs) = ped
						hs.SaveEventsDevices()
					End If
				End If
				FromVersion = 10
			Catch ex As Exception
				' Exceptions on remote devices are dropped without logging. Other subtypes log a
				' summary, the message and, at verbose level, the full exception details.
				If Not dtinf.Device_SubType = LanvalinEnums.ApiSubTypes.Remote Then
					Log("Error during conversion for deviceref " & RefDev & " " & dtinf.Device_Type, LogLevel.Normal)
					Log(ex.Message, LogLevel._Error)
					Log(GetExceptionInfo(ex), LogLevel.Verbose)
				End If
			End Try
		End If

	End Sub

	''' <summary>
	''' This step applies only to bridge devices, where it rebuilds the graphic pairs from the
	''' bridge's model id: value -1 shows the "_unreachable" image and 255 shows the normal image.
	''' It returns False when the serial or model id is empty, so the caller leaves the version
	''' unchanged. Non-bridge devices return True.
	''' </summary>
	Private Function UpgradeToVer8(ByRef dv As DeviceClass, ByVal PED As clsPlugExtraData) As Boolean

		Dim dtinf As DeviceTypeInfo = dv.DeviceType_Get(hs)
		Dim RefDev As Integer = dv.Ref(hs)

		If dtinf.Device_SubType = ApiSubTypes.Bridge Then
			Dim Bridgeserial As String = PEDGet(PED, "BridgeSerial")
			If Bridgeserial = "" Then Return False

			'get modelid
			Dim modelid As String = MyBridgesTable.FindByBridgeSerial(Bridgeserial).modelid
			If modelid = "" Then Return False

			' All existing graphic pairs are cleared first, so the two pairs added below are the
			' device's only ones.
			hs.DeviceVGP_ClearAll(dv.Ref(Nothing), True)

			Dim vg As New VSVGPairs.VGPair
			vg.PairType = VSVGPairs.VSVGPairType.SingleValue
			vg.Set_Value = -1
			vg.Graphic = "images/LanvalinHue/" & modelid & "_unreachable.png"
			hs.DeviceVGP_AddPair(RefDev, vg)

			vg = New VSVGPairs.VGPair

			vg.PairType = VSVGPairs.VSVGPairType.SingleValue
			vg.Set_Value = 255
			vg.Graphic = "images/LanvalinHue/" & modelid & ".png"
			hs.DeviceVGP_AddPair(RefDev, vg)

		End If
		Return True
	End Function

	''' <summary>
	''' The check reads the control pair at value -1 on the first light's hue device. If that pair
	''' exists, the whole method is skipped; otherwise a color picker pair at -1 is added to every
	''' light and group hue device.
	''' </summary>
	Public Sub AddColorPicker()

		Dim LightrowA() As HueDataSet.MyLightsTableRow = MyLightsTable.Select("RefHue > 0")
		Dim GrouprowA() As HueDataSet.MyGroupsTableRow = MyGroupsTable.Select("RefHue > 0")
		Dim vscp As VSVGPairs.VSPair = Nothing

		If LightrowA.Count > 0 Then vscp = hs.DeviceVSP_Get(LightrowA(0).RefHue, -1, ePairStatusControl.Control)

		Try
			If vscp Is Nothing Then

				'light pair
				If LightrowA.Count > 0 Then
					For Each lightrow As HueDataSet.MyLightsTableRow In LightrowA

						vscp = New VSVGPairs.VSPair(ePairStatusControl.Control)
						vscp.PairType = VSVGPairs.VSVGPairType.SingleValue
						vscp.Value = -1
						vscp.Status = "color picker"
						vscp.Render = Enums.CAPIControlType.Color_Picker

						hs.DeviceVSP_AddPair(lightrow.RefHue, vscp)

					Next
				End If

				'group pair
				For Each Grouprow In GrouprowA

					vscp = New VSVGPairs.VSPair(ePairStatusControl.Control)
					vscp.PairType = VSVGPairs.VSVGPairType.SingleValue
					vscp.Value = -1
					vscp.Status = "color picker"
					vscp.Render = Enums.CAPIControlType.Color_Picker

					hs.DeviceVSP_AddPair(Grouprow.RefHue, vscp)

				Next

			End If
		Catch ex As Exception
			Log(ex.Message, LogLevel._Error)
		End Try

	End Sub

	''' <summary>
	''' Clears any status/control pair at value -1 from each light and group hue device. Errors are
	''' logged only when verbose tracing is on.
	''' </summary>
	Public Sub RemoveColorPicker()

		Dim LightrowA() As HueDataSet.MyLightsTableRow = MyLightsTable.Select("RefHue > 0")
		Dim GrouprowA() As HueDataSet.MyGroupsTableRow = MyGroupsTable.Select("RefHue > 0")

		Try
			'light pair
			If LightrowA.Count > 0 Then
				For Each lightrow As HueDataSet.MyLightsTableRow In LightrowA
					hs.DeviceVSP_ClearAny(lightrow.RefHue, -1)
				Next
			End If

			'group pair
			For Each Grouprow In GrouprowA
				hs.DeviceVSP_ClearAny(Grouprow.RefHue, -1)
			Next

		Catch ex As Exception
			If TrSwitchAll.TraceVerbose Then Log(ex.Message, LogLevel.Verbose)
		End Try

	End Sub

	''' <summary>
	''' The new device ref is written back into the row, which is passed ByRef. AcceptChanges then
	''' commits that change to the dataset. The PlugExtraData keys stored here, such as
	''' "BridgeSerial", are the ones the upgrade steps later read back. "IpAddress" holds
	''' "address:port".
	''' </summary>
	Public Sub CreateBridge(ByRef BridgeRow As HueDataSet.MyBridgesTableRow)

		Dim dv As DeviceClass
		Dim ped As clsPlugExtraData = Nothing

		If TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)

		BridgeRow.Ref = hs.NewDeviceRef(BridgeRow.Name)

		dv = hs.GetDeviceByRef(BridgeRow.Ref)

		ped = New clsPlugExtraData

		InitHSDevice(dv, BridgeRow.Name, 0)
		dv.Device_Type_String(hs) = "LanvalinHueBridge"

		If TrSwitchAll.TraceVerbose Then Log("registering bridge on device " & BridgeRow.Name & " on IP " & BridgeRow.IPAddress & ":" & BridgeRow.Port, LogLevel.Verbose)

		PEDAdd(ped, "IpAddress", BridgeRow.IPAddress & ":" & BridgeRow.Port)
		PEDAdd(ped, "Version", DeviceVersion)
		PEDAdd(ped, "BridgeSerial", BridgeRow.BridgeSerial)
		PEDAdd(ped, "User", BridgeRow.User)
		dv.PlugExtraData_Set(hs) = ped

		dv.Image(hs) = "images/LanvalinHue/LanvalinHueBridge.png"
		dv.ImageLarge(hs) = "images/LanvalinHue/LanvalinHueBridgeLarge.png"

		' The device is saved before its pairs are created. Only after that is its value set to
		' Available.
		hs.SaveEventsDevices()

		CreatePairs(BridgeRow.Ref, LanvalinEnums.ApiSubTypes.Bridge, BridgeRow.modelid, False)
		hs.SetDeviceValueByRef(BridgeRow.Ref, BridgeValues.Available, True)

		BridgeRow.AcceptChanges()

		If TrSwitchAll.TraceVerbose Then Log("Created bridgedevice " & BridgeRow.Name & " on ipaddress " & BridgeRow.IPAddress & ":" & BridgeRow.Port, LogLevel.Verbose)

	End Sub

	''' <summary>
	''' The parameter is untyped, so its members are resolved late-bound at run time. The cache flag
	''' is set only in the cache that matches the bridge's kind.
	''' </summary>
	Public Sub BridgeBecameUnregistered(ByRef bridgerow)

		'all lights go to not reachable

		bridgerow.Registered = False

		If bridgerow.philips Then HueBridgeCaches(bridgerow.BridgeSerial).BecameUnregistered = True
		If bridgerow.deconz Then DeConzBridgeCaches(bridgerow.BridgeSerial).BecameUnregistered = True

		bridgerow.AcceptChanges()

		Mylights.SetLightSuspected(bridgerow.BridgeSerial)

		'set timer
		If RefreshTimer IsNot Nothing Then RefreshTimer.Change(60, 900000)

	End Sub

	''' <summary>
	''' Returns a supplier name for the two bridge kinds. Otherwise the Boolean False is converted
	''' to the string "False".
	''' </summary>
	Friend Function BridgeSupplier(ByVal Bridgeserial As String) As String
		If MyBridgesTable.FindByBridgeSerial(Bridgeserial).Philips Then Return "Philips"
		If MyBridgesTable.FindByBridgeSerial(Bridgeserial).deCONZ Then Return "Dresden"
		Return False
	End Function

	''' <summary>
	''' Fetches the bridge's BaseURL, re-serializes the JSON indented and overwrites
	''' "Logs\LanvalinBridge-&lt;serial&gt;.log". It then writes one line per sensor row of that
	''' bridge, in ascending ID order, into "Sensors-&lt;serial&gt;.txt".
	''' </summary>
	Friend Sub DumpBridge(ByVal bridgeSerial As String)

		'dump bridge settings to JSON file
		Dim data As Byte() = Encoding.UTF8.GetBytes("")
		Dim uri As New Uri(MyBridgesTable.FindByBridgeSerial(bridgeSerial).BaseURL)
		Dim val As Object
		Dim respstring As String

		' These proxy and ServicePointManager settings are process-wide, so they also apply to
		' every later web request in the plugin.
		WebRequest.DefaultWebProxy = Nothing

		ServicePointManager.DefaultConnectionLimit = 20
		ServicePointManager.Expect100Continue = False
		Dim request As System.Net.WebRequest
		request = WebRequest.Create(uri)
		request.ContentType = "application/json"
		request.Method = "GET"
		request.Proxy = WebRequest.DefaultWebProxy
		' The body is empty, so ContentLength is 0.
		request.ContentLength = data.Length

		Dim responseFromServer As String
		Using response As WebResponse = request.GetResponse()
			Dim dataStream As Stream = response.GetResponseStream()
			Using reader As New StreamReader(dataStream)
				responseFromServer = reader.ReadToEnd()
			End Using
		End Using

		val = JsonConvert.DeserializeObject(responseFromServer)

		respstring = JsonConvert.SerializeObject(val, Formatting.Indented)

		Dim dbgpath As String = hs.GetAppPath & "\Logs\LanvalinBridge-" & bridgeSerial & ".log"
		My.Computer.FileSystem.WriteAllText(dbgpath, respstring, False)

		Dim writer2 = My.Computer.FileSystem.OpenTextFileWriter(hs.GetAppPath & "/Logs/Sensors-" & bridgeSerial & ".txt", False)

		Dim sensorsrows() As DataRow = MySensorsTable.Select("bridgeserial='" & bridgeSerial & "'", "ID ASC")
		For Each row As HueDataSet.MySensorsTableRow In sensorsrows
			Dim jsonconfig = JsonConvert.SerializeObject(row.sensorconfig)
			Dim jsonstate = JsonConvert.SerializeObject(row.sensorstate)
			' The placeholders are out of order: {5} is the ref, while {3} and {4} are the JSON
			' config and state.
			writer2.WriteLine("BridgeSerial:{0} ID:{1} name:{2} ref:{5} config:{3} state:{4}", bridgeSerial, row.ID, row.name, jsonconfig, jsonstate, row.ref)
			writer2.WriteLine(vbCrLf)
		Next

		writer2.Close()

	End Sub

	''' <summary>
	''' The main timer fires at once and then every 120000 ms (2 minutes). The refresh timer first
	''' fires after 900000 ms and then every 15 minutes.
	''' </summary>
	Public Sub StartMainTimers()

		If TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)

		Dim MainTimeCallback As New TimerCallback(AddressOf MainWatchTimer)
		MainTimer = New Timer(MainTimeCallback, Nothing, 0, 120000)
		Dim RefreshTimeCallback As New TimerCallback(AddressOf RefreshWatchTimer)
		RefreshTimer = New Timer(RefreshTimeCallback, Nothing, 900000, 900000)

	End Sub

	''' <summary>
	''' The Static flag is shared by every call, whatever the bridge, so a second refresh arriving
	''' while one is running returns immediately. That early exit also skips resetting NewDevices at
	''' the end.
	''' </summary>
	Friend Sub RefreshDevices(ByRef BridgeRow As HueDataSet.MyBridgesTableRow)

		'function refreshes devices to check for new items

		Static running As Boolean

		Dim dv As DeviceClass
		Dim devicename As String
		Dim Bridgser As String = BridgeRow.BridgeSerial

		Dim LightRow As HueDataSet.MyLightsTableRow = Nothing
		Dim Grouprow As HueDataSet.MyGroupsTableRow = Nothing

		If TrSwitchAll.TraceVerbose Then Log("starting for " & BridgeRow.Name, LogLevel.Verbose)

		Try

			If running Then
				If TrSwitchAll.TraceVerbose Then Log("running already, exiting", LogLevel.Verbose)
				Exit Sub
			End If

			running = True

			' A bridge with no HomeSeer device yet gets one created before its lights and groups
			' are checked.
			If BridgeRow.Ref = 0 Then CreateBridge(BridgeRow)

			dv = hs.GetDeviceByRef(BridgeRow.Ref())
			If dv.Name(hs) <> BridgeRow.Name Then
				dv.Name(hs) = BridgeRow.Name
				hs.SaveEventsDevices()
			End If

			Dim lightsrows() As DataRow = MyLightsTable.Select("BridgeSerial='" & Bridgser & "'")

			'check existence lights
			For Each LightRow In lightsrows

				Dim lightid As String

				lightid = LightRow.ID

				If LightRow.Ref = 0 Then
					' A light is created unless it has a luminaire unique id while LimitLuminairs
					' is on. Groups are re-checked after each new light once the plugin is
					' initialised.
					If LightRow.LuminaireUniqueID = "" Or Not LimitLuminairs Then CreateNewDevice(lightid, Bridgser, ApiSubTypes.Light, LightRow, Nothing)
					If PluginInited Then Groupscheck()
					Continue For
				End If

				dv = hs.GetDeviceByRef(LightRow.Ref)

				'name
				devicename = LightRow.Name
				If dv.Name(hs) <> devicename Then
					RenameDevice(dv, devicename)
					If TrSwitchAll.TraceVerbose Then Log("Device renamed: " & devicename & " ref:" & LightRow.Ref, LogLevel.Verbose)
				End If

			Next

			'check existence groups
			For Each Grouprow In MyGroupsTable.Select("BridgeSerial='" & Bridgser & "'")

				Dim groupID As String = Grouprow.ID

				' Rows with ID "new" are never turned into devices. When HideSensorGroups is on,
				' groups with any device membership text are skipped.
				If Not Grouprow.ID = "new" AndAlso Grouprow.Ref = 0 Then

					If HideSensorGroups AndAlso Grouprow.devicemembership > "" Then
						Continue For
					End If

					CreateNewDevice(groupID, Bridgser, ApiSubTypes.Group, Nothing, Grouprow)

				ElseIf Not Grouprow.ID = "new" And Not Grouprow.Ref = 0 Then
					'check name
					dv = hs.GetDeviceByRef(Grouprow.Ref)
					devicename = Grouprow.Name
					If dv.Name(hs) <> devicename Then
						RenameDevice(dv, devicename)
						If TrSwitchAll.TraceVerbose Then Log("Device renamed: " & devicename & " ref:" & Grouprow.Ref, LogLevel.Verbose)
					End If
				End If

			Next

			Log("RefreshDevices finished succesfully for bridge " & BridgeRow.Name, LogLevel.Debug)

			running = False

		Catch ex As Exception
			' The flag is cleared here as well, so one failure does not block every later refresh.
			' At verbose level, the bridge name and the light or group being processed are logged.
			running = False
			Log(ex.Message, LogLevel._Error)
			If TrSwitchAll.TraceVerbose Then
				Log(GetExceptionInfo(ex), LogLevel.Verbose)
				Log(BridgeRow.Name, LogLevel.Verbose)
				If Grouprow Is Nothing Then
					If LightRow Is Nothing Then
					Else
						Log("Light " & LightRow.Name & "ID=" & LightRow.ID, LogLevel.Verbose)
					End If

				Else
					'groupscall
					Log("Group " & Grouprow.Name & " ID=" & Grouprow.ID, LogLevel.Verbose)
				End If
			End If
		End Try

		NewDevices = False

	End Sub

	''' <summary>
	''' Renames the parent, then each associated child by subtype: "Kitchen" becomes "Kitchen
	''' (bri)", "Kitchen (hue)", "Kitchen (sat)" or "Kitchen (CT)". Children of other subtypes keep
	''' their names, and one save covers all changes.
	''' </summary>
	Friend Sub RenameDevice(ByVal dv As DeviceClass, ByVal name As String)

		Dim dvassociated As DeviceClass
		Dim dtinf As New DeviceTypeInfo

		If dv Is Nothing Then Exit Sub
		dv.Name(hs) = name

		For Each pdRef As Integer In dv.AssociatedDevices(hs)
			dvassociated = hs.GetDeviceByRef(pdRef)
			dtinf = dvassociated.DeviceType_Get(hs)
			Select Case dtinf.Device_SubType
				Case LanvalinEnums.ApiSubTypes.Brightness
					dvassociated.Name(hs) = name & " (bri)"
				Case LanvalinEnums.ApiSubTypes.Hue
					dvassociated.Name(hs) = name & " (hue)"
				Case LanvalinEnums.ApiSubTypes.Sat
					dvassociated.Name(hs) = name & " (sat)"
				Case LanvalinEnums.ApiSubTypes.CT
					dvassociated.Name(hs) = name & " (CT)"
			End Select
		Next

		hs.SaveEventsDevices()

	End Sub

End Module
