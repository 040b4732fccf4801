' Keeps an in-memory copy of one deCONZ bridge's config, lights, groups, rules, sensors and
' scenes. A timer-driven poll fetches that state from the bridge's base URL, and a websocket feeds
' pushed messages once it is open. UpdateBridgeCache is the poll: it checks reachability through
' Bridgereachable, fetches the full state, copies it into the fields, syncs the bridge row through
' CompleteBridgeConfig, and then has each collection wrapper check for changes. Bridgereachable
' opens the websocket on its first call once config is known, and pings the bridge on later calls.
' The poll interval in RefreshRateThisBridge grows when polls overlap, shrinks back while the
' socket is down, and becomes connectedRefresh seconds once the socket is up.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Scheduler
Imports WebSocket4Net
Imports System.IO.Ports
Imports SuperSocket.ClientEngine
Imports System.Threading
<Serializable()> Public Class DeCONZCache

	Inherits BaseCache

	''' <summary>
	''' These collections and config hold the last full state fetched and stay Nothing until the
	''' first poll that returns data.
	''' </summary>
	Friend lights As Dictionary(Of String, DeCONZ.Light) = Nothing

	Friend groups As Dictionary(Of String, DeCONZ.Group) = Nothing
	Friend config As DeCONZ.BridgeConfig = Nothing
	Friend scenes As Dictionary(Of String, DeCONZ.BridgeScene) = Nothing

	Friend sensors As Dictionary(Of String, DeCONZ.Sensor) = Nothing

	''' <summary>
	''' Wraps one WebSocket4Net client; IPAddress, Port and Name must be set before Connect, and
	''' each text message received is passed to WebcommandQueue, which was built with the owning
	''' cache.
	''' </summary>
	Friend Class DeCONZWebsocket
		Private websocket As WebSocket4Net.WebSocket
		Friend Port As String
		Friend IPAddress As String
		Friend Connected As Boolean = False
		Friend Name As String
		Friend WebcommandQueue As WebCommander
		Private Mycache As DeCONZCache

		Sub New(Cache As DeCONZCache)
			WebcommandQueue = New WebCommander(Cache)
			Mycache = Cache
		End Sub

		Sub Connect()
			If websocket IsNot Nothing Then
				RemoveHandler websocket.Opened, AddressOf socketOpened
				RemoveHandler websocket.Error, AddressOf socketError
				RemoveHandler websocket.Closed, AddressOf socketClosed
				RemoveHandler websocket.MessageReceived, AddressOf socketMessage
				RemoveHandler websocket.DataReceived, AddressOf socketDataReceived
				websocket.Dispose()
			End If
			websocket = New WebSocket("ws://" & IPAddress & ":" & Port & "/")
			AddHandler websocket.Opened, AddressOf socketOpened
			AddHandler websocket.Error, AddressOf socketError
			AddHandler websocket.Closed, AddressOf socketClosed
			AddHandler websocket.MessageReceived, AddressOf socketMessage
			AddHandler websocket.DataReceived, AddressOf socketDataReceived
			websocket.Open()
		End Sub

		''' <summary>
		''' Close only starts the shutdown, and socketClosed clears Connected later; callers must
		''' have called Connect first, because websocket is Nothing until then.
		''' </summary>
		Sub Disconnect()
			Log("disconnecting brige " & Name, LogLevel.Normal)
			websocket.Close()
			Mycache.Reliable = False
		End Sub

		Sub socketOpened(ByVal s As Object, ByVal e As EventArgs)
			Connected = True
			Log("socket opened for " & Name & " on " & IPAddress & ":" & Port, LogLevel.Normal)
			' LanvalinProperties.timer is not per bridge, so each socket that opens replaces it
			' with a new 120-second timer.
			LanvalinProperties.timer = New Timers.Timer(120000)
			AddHandler LanvalinProperties.timer.Elapsed, AddressOf HueTools.ScanNewLightsNow
		End Sub

		Sub socketClosed(ByVal s As Object, ByVal e As EventArgs)
			' Logging only when it was connected keeps repeated failed opens quiet; clearing
			' Reachable makes the next Bridgereachable try to reconnect.
			If Connected Then Log("socket closed for bridge " & Name & " on " & IPAddress & ":" & Port, LogLevel.Normal)
			Connected = False
			Mycache.BridgeRow.Reachable = False
		End Sub

		Sub socketError(ByVal s As Object, ByVal e As SuperSocket.ClientEngine.ErrorEventArgs)
			Log(e.Exception.Message, LogLevel.Normal)
		End Sub

		Sub socketMessage(ByVal s As Object, e As MessageReceivedEventArgs)
			WebcommandQueue.EnQueue(e.Message)
		End Sub

		Sub socketDataReceived(ss As Object, ByVal e As WebSocket4Net.DataReceivedEventArgs)
		End Sub

		Sub TimerStopped
			LanvalinProperties.timer.Stop()
			' Reliable becomes True only while the socket is still open; Disconnect clears it.
			If Connected Then Mycache.Reliable = True
		End Sub

	End Class

	Friend Webconnection As New DeCONZWebsocket(Me)
	''' <summary>
	''' Poll interval in seconds while the websocket is open; UpdateBridgeCache multiplies it by
	''' 1000, so 30 gives 30000 ms.
	''' </summary>
	Friend connectedRefresh As Integer = 30

	Friend CacheStarted As Boolean = False

	Friend Reliable As Boolean = False

	Friend Sub New(serial As String)
		MyBase.New(serial)

	End Sub

	Friend Overrides Function StopTimers() As Boolean
		' Change with Infinite suspends the timer without disposing it; Disconnect runs only when
		' connected, since it needs a created socket.
		RefreshTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
		If Webconnection.Connected Then Webconnection.Disconnect
		Started = False
		If TrSwitchAll.TraceVerbose Then Log("BridgeCache: stopped for " & BridgeRow.Name, LogLevel.Verbose)
		Return True
	End Function

	Protected Overrides Sub CompleteBridgeConfig()
		If config Is Nothing Then Exit Sub
		Try
			' Only these six values are compared, so Reachable, Registered and devicename are
			' written only when one of them differs. AcceptChanges also runs after an exception so
			' that partial edits are committed, not left pending.
			If True = ((BridgeRow.IPAddress = config.ipaddress) AndAlso
(BridgeRow.macaddress = config.mac) AndAlso
(BridgeRow.modelid = config.modelid) AndAlso
(BridgeRow.Name = config.name) AndAlso
(BridgeRow.apiversion = config.apiversion) AndAlso
(BridgeRow.swversion = config.swversion)) Then Return
			BridgeRow.IPAddress = config.ipaddress
			BridgeRow.Reachable = True
			BridgeRow.macaddress = config.mac
			BridgeRow.modelid = config.modelid
			BridgeRow.Name = config.name
			BridgeRow.apiversion = config.apiversion
			BridgeRow.swversion = config.swversion
			BridgeRow.Registered = True
			BridgeRow.devicename = config.devicename
			BridgeRow.AcceptChanges()
		Catch ex As Exception
			Log(ex.Message,LogLevel._Error)
			If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex),LogLevel.Verbose)
			BridgeRow.AcceptChanges()
		End Try
	End Sub

	Protected Overrides Sub UpdateBridgeCache()
		' These Static locals belong to each instance because the method isn't Shared, so every
		' bridge has its own state. updating is True while a poll runs; a timer tick that arrives
		' meanwhile takes the throttle branch below.
		Static updating As Boolean = False
		Static throttleCount As Integer = 0
		Static slowReported As Boolean = False
		If disposed Then Exit Sub
		BridgeRow = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(Bridgeserial)
		If BridgeRow Is Nothing Then Exit Sub
		Dim BaseUrL As String = BridgeRow.BaseURL & "/"
		Dim bridgeupdate As New DeCONZ.BridgeCacheBase()
		If RefreshRateThisBridge < LanvalinProperties.RefreshRate Then RefreshRateThisBridge = LanvalinProperties.RefreshRate

		' Each overlapping tick adds 500 ms. With RefreshRate 2000, the warning fires when the
		' rate reaches 6000, 12000 and so on; resetting throttleCount restarts the step-down
		' count.
		If updating Then
			RefreshRateThisBridge += 500
			If TrSwitchAll.TraceVerbose Then Log("UpdateBridgeCache already running for bridge " & BridgeRow.Name & ". Throttling refresh to " & RefreshRateThisBridge / 1000.0R & " seconds",LogLevel.Verbose)
			If (RefreshRateThisBridge Mod (LanvalinProperties.RefreshRate * 3) = 0) And throttleCount = 0 Then
				Log("Bridge " & BridgeRow.Name & " is slow in responding. LanvalinHue temporary changed Refreshrate to " & RefreshRateThisBridge / 1000.0R & " seconds for this bridge",LogLevel.Warning)
				slowReported = True
			End If
			ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
			throttleCount = 0
			Exit Sub
		End If
		updating = True
		' The rate steps down only while the socket is down, because a connected bridge
		' deliberately sits at connectedRefresh. With 3000 against a configured 2000, eight polls
		' give 2500 and sixteen give 2000, and the recovery is logged if slowness had been
		' reported.
		If RefreshRateThisBridge > LanvalinProperties.RefreshRate And Not Webconnection.Connected Then
			throttleCount += 1
			If throttleCount Mod 8 = 0 Then
				RefreshRateThisBridge -= 500
				If TrSwitchAll.TraceVerbose Then	Log("Throttling refresh to " & RefreshRateThisBridge / 1000.0R & If(RefreshRateThisBridge = LanvalinProperties.RefreshRate, " (as configured) ", " ") & "seconds for bridge " & BridgeRow.Name,LogLevel.Verbose)
				ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
			End If
			If slowReported AndAlso (RefreshRateThisBridge = LanvalinProperties.RefreshRate) Then
				Log("Bridge " & BridgeRow.Name & " returned to configured Refreshrate: " & RefreshRateThisBridge / 1000.0R & " seconds for this bridge",LogLevel.Normal)
				slowReported = False
			End If
		Else
			throttleCount = 0
		End If
		Try

			' Every early exit must clear updating, or every later tick would be treated as an
			' overlap.
			If Not BridgeRow.Registered Then
				updating = False
				Exit Sub
			End If
			If BridgeRow.Reachable Then
				' Bridgereachable may change Reachable itself; on failure the throttled rate goes
				' back to the configured one, and on success the miss counter restarts.
				If Not Bridgereachable() Then

					If TrSwitchAll.TraceVerbose Then Log("-A- UpdateBridgeCache Bridge " & BridgeRow.Name & " unreachable " & counter,LogLevel.Verbose)
					updating = False
					RefreshRateThisBridge = LanvalinProperties.RefreshRate
					Exit Sub
				End If
				counter = 0
			Else
				If Not Bridgereachable() Then
					If TrSwitchAll.TraceVerbose Then Log("-B- UpdateBridgeCache Bridge " & BridgeRow.Name & " unreachable " & counter,LogLevel.Verbose)
					updating = False
					Exit Sub
				End If
				' The bridge answered, so the fetch goes ahead, but Reachable follows the socket
				' state.
				BridgeRow.Reachable = Webconnection.Connected
			End If


			' Nothing means the fetch failed; BecameUnregistered decides whether the bridge lost
			' its registration or just stopped answering.
			bridgeupdate = BridgeApi.GetJsonCommand(BaseUrL, bridgeupdate, False, "")
			If bridgeupdate Is Nothing Then
				If BecameUnregistered Then
					HueTools.BridgeBecameUnregistered(BridgeRow)
				Else
					BridgeRow.Reachable = False
					BridgeRow.AcceptChanges()
				End If
			Else
				config = bridgeupdate.config
				lights = bridgeupdate.lights
				groups = bridgeupdate.groups
				rules = bridgeupdate.rules
				sensors = bridgeupdate.sensors
				scenes = bridgeupdate.scenes
				' Not binds looser than =, so this reads as "rate differs from connectedRefresh ms
				' and socket is connected".
				If Not RefreshRateThisBridge = connectedRefresh * 1000 And Webconnection.Connected Then
					RefreshRateThisBridge = connectedRefresh * 1000
					Log("Refresh bridge " & BridgeRow.Name & " set to " & connectedRefresh & " seconds after establishing direct connection",LogLevel.Normal)
					ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
				End If

				' config is assigned above, before CompleteBridgeConfig reads it, and the wrappers
				' must exist before TriggerCheck uses them.
				CompleteBridgeConfig()
				If Not BridgeInited() Then InitBridge()
				MyLights.TriggerCheck(Me)
				MyGroups.TriggerCheck(Me)
				MyRules.TriggerCheck(Me)
				MySensors.TriggerCheck(Me)
				MyBridgeScenes.TriggerCheck(Me)
				CacheStarted = True
			End If
		Catch ex As Exception
			Log("Is Bridge " & BridgeRow.Name & " reachable? " & ex.Message,LogLevel._Error)
			If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex),LogLevel.Verbose)
			BridgeRow.Reachable = False
			BridgeRow.AcceptChanges()
		End Try
		updating = False
	End Sub

	''' <summary>
	''' Builds the five collection wrappers from the current BridgeRow; an exception is logged and
	''' not rethrown.
	''' </summary>
	Protected Overrides Sub InitBridge()
		Try
			MyLights = New Mylights(BridgeRow)
			MyGroups = New MyGroups(BridgeRow)
			MyRules = New MyRules(BridgeRow)
			MySensors = New MySensors(BridgeRow)
			MyBridgeScenes = New MyBridgeScenes(BridgeRow)
		Catch ex As Exception
			Log(ex.Message,LogLevel._Error)
			If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex),LogLevel.Verbose)
		End Try
	End Sub

	Protected Function Bridgereachable() As Boolean
	' first is per instance. While config is Nothing it returns True so the poll can fetch config,
	' which supplies the websocket address and port.
	Static first As Boolean = True
		Try
			If first Then
				If config Is Nothing Then Return True
				first = False
				Webconnection.IPAddress = config.ipaddress
				Webconnection.Port = config.websocketport
				Webconnection.Name = BridgeRow.Name
				Webconnection.Connect()
				' The one-second wait gives the asynchronous Opened event time to set Connected
				' before it is read.
				Thread.Sleep(1000)
				BridgeRow.Reachable = Webconnection.Connected
				Return BridgeRow.Reachable
			End If

			' If no network is available, Ping throws InvalidOperationException, which is handled
			' below.
			If My.Computer.Network.Ping(BridgeRow.IPAddress) Then
				If Not NetworkAvailable Then
	                    Log("Network connection restored, resuming operations", LogLevel.Normal)
	                    NetworkAvailable = True
	                End If
	                  
	                If Not BridgeRow.Reachable Then
				  ' If the socket is still open, the row is marked reachable without reconnecting.
				  If Not Webconnection.Connected Then
					Webconnection.Connect()
					Thread.Sleep(1000)
					BridgeRow.Reachable = Webconnection.Connected
					Log("Trying to reconnect to websocket for " & BridgeRow.Name & If(Webconnection.Connected," success"," failed"),LogLevel.Verbose)
				  Else
					BridgeRow.Reachable = True
				  End If 

				End If
			Else ' No ping reply
				Log("Ping misses, connection is " & Webconnection.Connected,LogLevel.Verbose)
				BridgeRow.Reachable = False
			End If

			' Each miss resets the rate and counts up, and the fifth consecutive miss logs a
			' warning and sets the bridge device to Unreachable.
			If Not BridgeRow.Reachable Then
				If Not RefreshRateThisBridge = LanvalinProperties.RefreshRate Then
					RefreshRateThisBridge = LanvalinProperties.RefreshRate
					ChangeTimer(RefreshRateThisBridge,RefreshRateThisBridge)
				End If
				counter += 1
				If counter = 5 Then
					Log("+ Bridge '" & BridgeRow.Name & "' is disconnected - IP " & BridgeRow.IPAddress,LogLevel.Warning)
					hs.SetDeviceValueByRef(BridgeRow.Ref, BridgeValues.Unreachable, True)
					BridgeRow.Reachable = False
					BridgeRow.AcceptChanges()
				End If 
				' With RefreshRate 2000 the limit is 900, so the count restarts at 901 and the
				' warning repeats about every 30 minutes of misses.
				If counter > 1800000 / LanvalinProperties.RefreshRate Then counter = 0          
			End If
			BridgeRow.AcceptChanges()
			Return BridgeRow.Reachable
		Catch ex As System.Net.NetworkInformation.PingException
			If TrSwitchAll.TraceVerbose Then Log("Ping resulted in unknown error",LogLevel.Verbose)
			If TrSwitchAll.TraceVerbose Then Log("Ping unknown error: " & GetExceptionInfo(ex),LogLevel.Verbose)
			Return False
		Catch ex As InvalidOperationException
			' counter is shared with the miss count. Loss is logged on the first failure while
			' NetworkAvailable is True, then again after 120000/RefreshRate failures, which is 60
			' at 2000 ms.
			If Not My.Computer.Network.IsAvailable Then
			    counter += 1
	            If NetworkAvailable OrElse counter > 120000 / LanvalinProperties.RefreshRate Then
	                Log("Lost network connection!! Stopping all operation until network is restored....",LogLevel._Error)
	                NetworkAvailable = False
	                counter = 0
	            End If
			Else
			    If TrSwitchAll.TraceVerbose Then Log("Ping bridge resulted in unknown error",LogLevel.Verbose)
			    If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex),LogLevel.Verbose)
			End If
			Return False
		Catch ex As Exception
			If TrSwitchAll.TraceVerbose Then 
				Log("Bridgereachable Error: " & ex.Message,LogLevel.Verbose)
				If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex),LogLevel.Verbose)
			End If
			Return False

		End Try
	End Function

End Class
