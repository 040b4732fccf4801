' Stores the settings of one Z-Wave event action and carries it out when the event runs.
' Handle_Real first finds the target network from ZA_HomeIDRaw. When ZA_ref is positive it also
' finds the target device. It then branches on ZA_subtype to configure HSWX200 LEDs and modes,
' send AV keys, write configuration parameters or user codes, reset meters, poll nodes, suspend or
' resume polling, or send all-on, scene, indicator, panic and protection commands. The HSWX200
' branches, and IsHSWX200NodeInStatusMode which serves them, read the settings page's cached
' parameter values to decide which writes are needed. Failures are logged and reported as False,
' and exceptions raised inside an action are caught and logged with the event name.
Imports System.Text
Imports Scheduler

Namespace HSPI_ZWave
''' <summary>
''' Marked Serializable so instances can pass through .NET serialization, which covers every field,
''' private ones included. Renaming, retyping or removing a field therefore changes the serialized
''' shape.
''' </summary>
<Serializable()> _
Friend Class EvACT_ZWAVE
    ''' <summary>
    ''' Reference of the owning event. Handle_Real uses it to look up the event name for log text
    ''' and to ask hs.EventNoLog whether event-action log entries are suppressed.
    ''' </summary>
    Public evRef As Integer
    ''' <summary>
    ''' Stored with the action but not read by Handle_Real.
    ''' </summary>
    Public ActionUID As Integer

    ''' <summary>
    ''' Chooses the branch that Handle_Real runs. It starts at -1, and any value that matches no
    ''' Case there falls through to the final Return True.
    ''' </summary>
    Friend ZA_subtype As ZW_ConstantsEnums.ZWave_EventAction_Type = -1
    ''' <summary>
    ''' Device reference. Positive values are looked up through DM.Device_Get. For the HSWX200
    ''' actions, 0 instead means every HSWX200 node on the network. The user code actions also pass
    ''' it to hs.DeviceName for their log text.
    ''' </summary>
    Friend ZA_ref As Integer
    ''' <summary>
    ''' Multi-purpose integer whose meaning depends on ZA_subtype. It is the AV command code for
    ''' infrared sends, the user code slot for user code actions, and the button or LED number for
    ''' LED actions, where 0 means the device's own indicator. For protection actions it is the
    ''' protection state plus one.
    ''' </summary>
    Friend ZA_int As Integer
    ''' <summary>
    ''' Name of a saved scene. The scene actions use it only when no device was found, and a Nothing
    ''' value is replaced by an empty string before use.
    ''' </summary>
    Friend ZA_string As String
    ''' <summary>
    ''' For infrared sends this is the key attribute: 170 triggers a down/up pair, and any other
    ''' value is sent as a single byte. For LED On on plain indicator devices it is the indicator
    ''' level, where 0 or a value that does not fit a Byte becomes 99.
    ''' </summary>
    Friend ZA_Level As Integer
    ''' <summary>
    ''' Four-byte network identifier passed to DM.Network_Get. If no network is found, Handle_Real
    ''' returns False before any action runs.
    ''' </summary>
    Friend ZA_HomeIDRaw(3) As Byte
    ''' <summary>
    ''' Rate copied into the device's ZWData.Meter_Energy_Rate by the Set Meter Rate action. No
    ''' command is sent to the device.
    ''' </summary>
    Friend ZA_Meter_Rate As Single
    ''' <summary>
    ''' Code bytes for Set User Code. They must be non-null and at least four bytes long, or the
    ''' action is refused.
    ''' </summary>
    Friend ZA_UserCode() As Byte

    ''' <summary>
    ''' Configuration parameter number for Set Configuration, where 0 is rejected as unset. Because
    ''' it is a Byte, it cannot be negative.
    ''' </summary>
    Friend ZA_Config_Parm As Byte
    Friend ZA_Config_Size As Byte
    Friend ZA_Config_Value As Integer
    ''' <summary>
    ''' Size and value can legitimately be 0, so these flags, not the values, record whether they
    ''' were supplied. Set Configuration refuses to run while either flag is False.
    ''' </summary>
    Friend ZA_Config_Size_Set As Boolean = False
    Friend ZA_Config_Value_Set As Boolean = False

    ''' <summary>
    ''' HSWX200 action settings, each starting at -1. ActionType picks Color, LED_Color or Mode, and
    ''' LedNumber 99 addresses every LED. Color 0 is the off case. BlinkEnable 0 turns blinking off,
    ''' and any other value turns it on.
    ''' </summary>
    Friend ZA_HSWX200_ActionType As Integer = -1
    Friend ZA_HSWX200_Color As Integer = -1
    Friend ZA_HSWX200_LedNumber As Integer = -1
    Friend ZA_HSWX200_Mode As Integer = -1
    Friend ZA_HSWX200_BlinkEnable As Integer = -1

    ''' <summary>
    ''' Backing value for ZA_SuspendPollClear. The flag declared just below records whether the
    ''' property was ever assigned, so a default False can be told apart from an explicitly assigned
    ''' False.
    ''' </summary>
    Private mvarSuspendPollClear As Boolean = False
    Friend mvarSuspendPollClearSet As Boolean = False

    Friend Location1 As String = ""
    Friend Location2 As String = ""

    ''' <summary>
    ''' Whether Suspend Polling also empties the pending poll queues. The setter always raises
    ''' mvarSuspendPollClearSet, even when the value assigned is False.
    ''' </summary>
    Friend Property ZA_SuspendPollClear As Boolean
        Get
            Return mvarSuspendPollClear
        End Get
        Set(value As Boolean)
            mvarSuspendPollClearSet = True
            mvarSuspendPollClear = value
        End Set
    End Property

    ''' <summary>
    ''' Binds the action to its event. Every action setting keeps its field default until it is
    ''' filled in, which must happen before Handle_Real is called.
    ''' </summary>
    Public Sub New(event_ref As Integer)
        evRef = event_ref
    End Sub

    ''' <summary>
    ''' Reports whether any cached value for parameters 21 through 27 of the node is above zero. The
    ''' values come from the settings page's recorded parameter writes, not from the device. A node
    ''' with no cache entry gives False. Any exception during the scan also gives False, including a
    ''' key that does not parse as an integer, which stops the scan at that point.
    ''' </summary>
    Private Function IsHSWX200NodeInStatusMode(ByVal nodeid As Integer) As Boolean

        Try
            ' Keys in parm_nodes are node IDs held as strings, so the integer ID is converted
            ' before the lookup.
            If (Client.plugin.SettingsPage.ParmWritesAll.parm_nodes.ContainsKey(nodeid.ToString)) Then

                Dim dic_parms As Dictionary(Of String, Integer)
                dic_parms = Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(nodeid.ToString).parm_values

                For Each item As KeyValuePair(Of String, Integer) In dic_parms
                    ' Dictionary keys are parameter numbers held as strings. Example: the entries
                    ' {"13":1, "22":0, "24":3} return True because parameter 24 holds 3.
                    If Convert.ToInt32(item.Key) >= 21 And Convert.ToInt32(item.Key) <= 27 Then
                        If item.Value > 0 Then Return True
                    End If
                Next
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function
    ''' <summary>
    ''' Carries out the configured action once and reports whether it succeeded. Every action needs
    ''' the network. The device is looked up only when ZA_ref is positive and is Nothing otherwise,
    ''' so the branches that need it check for it. Branches without their own Return reach the final
    ''' Return True. Any exception that escapes a branch is logged with the action and device and
    ''' turned into False.
    ''' </summary>
    Friend Function Handle_Real() As Boolean
        Dim dv As clsZWaveDevice = Nothing
        Dim ename As String = ""
        Dim net As clsZWNetwork_V3dot0 = Nothing

        Try
            ' A Network_Get failure is treated as "no network", so the guard below returns False
            ' instead of letting the exception escape.
            net = DM.Network_Get(ZA_HomeIDRaw)
        Catch ex As Exception
            net = Nothing
        End Try
        Try
            ' Even actions that only touch a device need the network, so a missing network fails
            ' the action before the event name is fetched or anything is logged.
            If (net Is Nothing) Then Return False

            ' A ZA_ref of 0 or below leaves dv as Nothing. The HSWX200 actions read 0 as "all
            ' nodes", and the scene actions read a missing device as "use the saved scene named by
            ' ZA_string".
            If (ZA_ref > 0) Then
                Try
                    ' ZA_ref goes through a string round-trip that leaves its value unchanged. A
                    ' failed lookup leaves dv as Nothing rather than stopping the action.
                    dv = DM.Device_Get(CInt(ZA_ref.ToString))
                Catch ex As Exception
                    dv = Nothing
                End Try
            End If

            ' The event name is fetched once and reused in every log line below. It is read inside
            ' the outer Try, so a failure here is caught and logged.
            ename = EventName(evRef)

            ' Each Case either returns its own result or drops out of the Select to the final
            ' Return True.
            Select Case ZA_subtype
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions
                    ' An ActionType that matches none of the three cases falls out to the final
                    ' Return True without touching any device.
                    Select Case ZA_HSWX200_ActionType
                        Case ZW_ConstantsEnums.HSWX200_Action_Types.Color
                            Dim res As String = ""
                            ' ZA_ref 0 applies the colour to every HSWX200 node on the network by
                            ' writing parameter 14 with size 1. A failure on one node is only
                            ' logged and the loop goes on, so this path returns True even if every
                            ' write failed.
                            If (ZA_ref = 0) Then
                                Dim devlist As List(Of clsZWaveDevice) = net.gZWave.NodeList_HSWX200()
                                For Each d As clsZWaveDevice In devlist
                                    res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 14, ZA_HSWX200_Color, 1)
                                    ' CONFIGURATION_CONFIGURATION_SET returns an empty or blank
                                    ' string on success. Throughout this method, Nothing or any
                                    ' non-blank text is treated as failure.
                                    If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set HSWX200 action for event " & ename & " failed for device node " & d.Node_ID.ToString)
                                Next
                                Return True
                            Else
                                ' In the single-device form, a failed write makes the action
                                ' return False, unlike the all-nodes loop.
                                res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 14, ZA_HSWX200_Color, 1)
                                If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                    LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                                    Return False
                                Else
                                    Return True
                                End If
                            End If

                        Case ZW_ConstantsEnums.HSWX200_Action_Types.LED_Color
                            Dim res As String = ""
                            ' Base for the per-LED parameter numbers: LED n is written to
                            ' parameter base + n.
                            Dim indicator_start_param As Integer

                            If (ZA_ref = 0) Then
                                Dim devlist As List(Of clsZWaveDevice) = net.gZWave.NodeList_HSWX200()
                                For Each d As clsZWaveDevice In devlist
                                    ' The all-nodes path always uses base 20, so LED 1 maps to
                                    ' parameter 21 and LED 7 to parameter 27.
                                    indicator_start_param = 20

                                    ' A non-zero colour first makes sure parameter 13 holds 1; the
                                    ' log text calls this status mode. The cached value is checked
                                    ' first, so no write is sent when the cache already records 1.
                                    If (ZA_HSWX200_Color > 0) Then

                                        Dim current_indicator_value As Byte
                                        Try
                                            ' A node missing from the cache, or a cached value
                                            ' that does not fit a Byte, falls back to 99. That
                                            ' differs from 1 and so forces the write.
                                            current_indicator_value = CByte(Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(d.Node_ID.ToString).parm_values("13"))
                                        Catch ex As Exception
                                            current_indicator_value = 99
                                        End Try
                                        If (current_indicator_value = 1) Then
                                            'don't change device
                                        Else
                                            Dim isLEDspecific As Boolean = False

                                            ' HSWS200 nodes get parameter 13 written only when the
                                            ' target is LED 1 or all LEDs (99), the only LED
                                            ' numbers this loop writes for them. Every other model
                                            ' always gets it.
                                            If (clsZwave.IsHSWS200(d)) Then
                                                If (ZA_HSWX200_LedNumber = 99 Or ZA_HSWX200_LedNumber = 1) Then isLEDspecific = True
                                            Else
                                                isLEDspecific = True
                                            End If

                                            If (isLEDspecific) Then
                                                res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 13, 1, 1)
                                                ' A failure to set parameter 13 is logged but does
                                                ' not stop the LED writes that follow.
                                                If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set Configuration Parameter to enable status mode failed in Event " & ename & " node: " & d.Node_ID.ToString)
                                            End If
                                        End If
                                    End If

                                    'Now set LED state
                                    If (ZA_HSWX200_LedNumber = 99) Then
                                        ' LedNumber 99 writes every LED in turn: seven on most
                                        ' models, one on HSWS200 and four on HSFC200. Example: an
                                        ' HSFC200 gets parameters 21, 22, 23 and 24 set to the
                                        ' colour. The first failed write returns False and skips
                                        ' the remaining devices in the list.
                                        Dim led_max As Integer = 7
                                        If (clsZwave.IsHSWS200(d)) Then
                                            led_max = 1
                                        ElseIf (clsZwave.IsHSFC200(d)) Then
                                            led_max = 4
                                        End If
                                        For i As Integer = 1 To led_max
                                            res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, CByte(indicator_start_param + i), ZA_HSWX200_Color, 1)
                                            If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                                LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                                                Return False
                                            End If
                                        Next
                                    Else
                                        ' For a single LED number, HSWS200 nodes accept only LED
                                        ' 1. Other models write parameter 20 + LedNumber, so
                                        ' LedNumber 5 writes parameter 25.
                                        If (clsZwave.IsHSWS200(d) And ZA_HSWX200_LedNumber <> 1) Then
                                            'dont set - will error - device doesn't support.
                                        Else
                                            res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, CByte(indicator_start_param + ZA_HSWX200_LedNumber), ZA_HSWX200_Color, 1)
                                            If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set HSWX200 action for event " & ename & " failed for device node " & d.Node_ID.ToString)
                                        End If
                                    End If

                                    ' Colour 0 is the off case and may also clear parameter 13. An
                                    ' HSWS200 always gets 13 set to 0. Other models keep 13 when
                                    ' IsHSWX200NodeInStatusMode finds any of parameters 21 to 27
                                    ' still above zero in the cache.
                                    If (ZA_HSWX200_Color = 0) Then
                                        'Turn off/Disable
                                        If (clsZwave.IsHSWS200(d)) Then
                                            res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 13, 0, 1)
                                            If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set Configuration Parameter to enable status mode failed in Event " & ename & " node: " & d.Node_ID.ToString)
                                        Else
                                            'Check if a LED state is set and if so, disable status mode

                                            Dim isinstatusmode As Boolean = IsHSWX200NodeInStatusMode(d.Node_ID)
                                            ' Nothing is done in the Then branch. Parameter 13 is
                                            ' written only when no LED parameter is recorded as
                                            ' non-zero.
                                            If (isinstatusmode) Then
                                            Else
                                                res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 13, 0, 1)
                                                If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set Configuration Parameter to enable status mode failed in Event " & ename & " node: " & d.Node_ID.ToString)
                                            End If
                                        End If
                                    End If

                                Next
                            Else
                                ' For an HSWS200 in the single-device form, the base becomes 21
                                ' and LedNumber is overwritten with 0, so its one LED is still
                                ' parameter 21. The field keeps that 0 after this call, and the
                                ' blink stage further down also sees it.
                                If (clsZwave.IsHSWS200(dv)) Then
                                    indicator_start_param = 21
                                    ZA_HSWX200_LedNumber = 0
                                Else
                                    indicator_start_param = 20
                                End If
                                ' Same parameter 13 check as the all-nodes loop, except that a
                                ' failed write here ends the action with False.
                                If (ZA_HSWX200_Color > 0) Then
                                    Dim current_indicator_value As Byte
                                    Try
                                        current_indicator_value = CByte(Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(dv.Node_ID.ToString).parm_values("13"))
                                    Catch ex As Exception
                                        current_indicator_value = 99
                                    End Try
                                    If (current_indicator_value = 1) Then
                                        'don't change device
                                    Else
                                        Dim isLEDspecific As Boolean = False

                                        If (clsZwave.IsHSWS200(dv)) Then
                                            ' LedNumber is already 0 for an HSWS200 at this point,
                                            ' so the test holds for it.
                                            If (ZA_HSWX200_LedNumber = 99 Or ZA_HSWX200_LedNumber = 0) Then isLEDspecific = True
                                        Else
                                            isLEDspecific = True
                                        End If

                                        If (isLEDspecific) Then
                                            res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 13, 1, 1)
                                            If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                                LogError("Event Action Set Configuration Parameter to enable status mode failed in Event " & ename & " node: " & dv.Node_ID.ToString)
                                                Return False
                                            End If
                                        End If
                                    End If
                                End If

                                'Now set LED state
                                If (ZA_HSWX200_LedNumber = 99) Then
                                    ' An HSWS200 had LedNumber set to 0 above, so only other
                                    ' models take this branch. Example: an HSFC200 with base 20
                                    ' gets parameters 21 to 24.
                                    Dim led_max As Integer = 7
                                    If (clsZwave.IsHSWS200(dv)) Then
                                        led_max = 1
                                    ElseIf (clsZwave.IsHSFC200(dv)) Then
                                        led_max = 4
                                    End If
                                    For i As Integer = 1 To led_max
                                        res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, CByte(indicator_start_param + i), ZA_HSWX200_Color, 1)
                                        If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                            LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                                            Return False
                                        End If
                                    Next
                                Else
                                    ' For an HSWS200, LedNumber is 0 here, so parameter 21 + 0 =
                                    ' 21 is written. Other models write parameter 20 + LedNumber,
                                    ' and a failure returns False.
                                    If (clsZwave.IsHSWS200(dv) And ZA_HSWX200_LedNumber <> 0) Then
                                        'dont set - will error - device doesn't support.
                                    Else
                                        res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, CByte(indicator_start_param + ZA_HSWX200_LedNumber), ZA_HSWX200_Color, 1)
                                        If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                            LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                                            Return False
                                        End If
                                    End If
                                End If

                                ' Off handling mirrors the all-nodes loop, and failures to clear
                                ' parameter 13 are only logged, even in this single-device path.
                                If (ZA_HSWX200_Color = 0) Then
                                    'Turn off/Disable
                                    If (clsZwave.IsHSWS200(dv)) Then
                                        res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 13, 0, 1)
                                        If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set Configuration Parameter to enable status mode failed in Event " & ename & " node: " & dv.Node_ID.ToString)
                                    Else

                                        Dim isinstatusmode As Boolean = IsHSWX200NodeInStatusMode(dv.Node_ID)
                                        If (isinstatusmode) Then
                                        Else
                                            res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 13, 0, 1)
                                            If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set Configuration Parameter to enable status mode failed in Event " & ename & " node: " & dv.Node_ID.ToString)
                                        End If
                                    End If
                                End If

                            End If


                            ' Second stage of LED_Color: the blink setting, which the code keeps
                            ' in parameter 31. It runs after the colour stage for both targeting
                            ' forms. The all-nodes form walks the HSWX200 list again and returns
                            ' True whatever the per-node results.
                            If (ZA_ref = 0) Then
                                Dim devlist As List(Of clsZWaveDevice) = net.gZWave.NodeList_HSWX200()
                                For Each d As clsZWaveDevice In devlist
                                    If (clsZwave.IsHSWS200(d)) Then
                                        ' HSWS200 nodes take part only for LED numbers 0, 1 or 99;
                                        ' any other number skips the node.
                                        If (ZA_HSWX200_LedNumber = 0 Or ZA_HSWX200_LedNumber = 1 Or ZA_HSWX200_LedNumber = 99) Then
                                            'ok
                                        Else
                                            Continue For
                                        End If
                                        ' On an HSWS200, parameter 31 is written as a plain value:
                                        ' 0 when BlinkEnable is 0, otherwise 5. There is no cache
                                        ' comparison for this model, so the write is sent every
                                        ' time.
                                        If (ZA_HSWX200_BlinkEnable = 0) Then
                                            'disable blink
                                            res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 31, 0, 1)
                                        Else
                                            'enable blink
                                            res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 31, 5, 1)
                                        End If
                                        If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set HSWX200 action for event " & ename & " failed for device node " & d.Node_ID.ToString)

                                    Else
                                        'HSM200 and HSFC200 use 31 for config
                                        Dim current_indicator_value As Byte
                                        ' The other models treat parameter 31 as a bitmask, with
                                        ' LED n on bit 2^(n-1). The cached value is the starting
                                        ' point, and a copy of it is kept so that a write that
                                        ' would change nothing can be skipped.
                                        Dim original_indicator_value As Byte

                                        Try
                                            current_indicator_value = CByte(Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(d.Node_ID.ToString).parm_values("31"))
                                            original_indicator_value = current_indicator_value
                                        Catch ex As Exception
                                            ' If the node has no cached parameter 31, the mask is
                                            ' built up from 0.
                                            current_indicator_value = 0
                                        End Try


                                        ' LedNumber picks the bit to change. The bit is cleared
                                        ' when blinking is disabled or the colour is 0, and set
                                        ' otherwise. Example: a cached value of 5 (the bits for
                                        ' LEDs 1 and 3) with LedNumber 2 and blinking on gives 5
                                        ' Or 2 = 7. With LedNumber 3 and blinking off it gives 5
                                        ' And Not 4 = 1.
                                        Select Case ZA_HSWX200_LedNumber
                                            ' LedNumber 99 rewrites the whole mask. It becomes 0
                                            ' to stop every LED, or else all the bits for the
                                            ' model's LEDs: 15 for the four on an HSFC200 and 127
                                            ' for the seven on the others.
                                            Case 99
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = 0
                                                Else
                                                    If (clsZwave.IsHSFC200(d)) Then
                                                        current_indicator_value = 15
                                                    Else
                                                        current_indicator_value = 127
                                                    End If
                                                End If
                                            Case 1
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 1)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(1)
                                                End If
                                            Case 2
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 2)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(2)
                                                End If
                                            Case 3
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 4)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(4)
                                                End If
                                            Case 4
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 8)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(8)
                                                End If
                                            Case 5
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 16)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(16)
                                                End If
                                            Case 6
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 32)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(32)
                                                End If
                                            Case 7
                                                If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                    current_indicator_value = CByte(current_indicator_value And Not 64)
                                                Else
                                                    current_indicator_value = current_indicator_value Or CByte(64)
                                                End If
                                        End Select

                                        ' An unchanged mask skips the write and moves on to the
                                        ' next node. That includes a LedNumber with no Case, such
                                        ' as 0.
                                        If (current_indicator_value = original_indicator_value) Then
                                            Continue For
                                        End If
                                        ' Only changed masks reach the device. A failed write is
                                        ' logged and the loop continues.
                                        res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 31, current_indicator_value, 1)
                                        If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set HSWX200 action for event " & ename & " failed for device node " & d.Node_ID.ToString)

                                    End If

                                Next
                                Return True
                            Else
                                ' Single-device blink stage. An HSWS200 gets parameter 31 set to 0
                                ' or 5 as in the loop. A failure is logged, and the path then
                                ' falls out to the final Return True.
                                If (clsZwave.IsHSWS200(dv)) Then
                                    If (ZA_HSWX200_BlinkEnable = 0) Then
                                        'disable blink
                                        res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 31, 0, 1)
                                    Else
                                        'enable blink
                                        res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 31, 5, 1)
                                    End If
                                    If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                        LogError("Event Action Set HSWX200 action for event " & ename & " failed for device node " & dv.Node_ID.ToString)
                                    End If

                                Else
                                    'HSM200 and HSFC200 use 31 for config
                                    Dim current_indicator_value As Byte
                                    Dim original_indicator_value As Byte
                                    Try
                                        ' Same bitmask update as the loop, starting from this
                                        ' device's cached parameter 31.
                                        current_indicator_value = CByte(Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(dv.Node_ID.ToString).parm_values("31"))
                                        original_indicator_value = current_indicator_value
                                    Catch ex As Exception
                                        ' With no cached value, both the current and the original
                                        ' mask remain 0. The mask therefore starts empty and is
                                        ' written only if a bit gets set.
                                        current_indicator_value = 0
                                    End Try

                                    Select Case ZA_HSWX200_LedNumber
                                        Case 99
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = 0
                                            Else
                                                If (clsZwave.IsHSFC200(dv)) Then
                                                    current_indicator_value = 15
                                                Else
                                                    current_indicator_value = 127
                                                End If
                                            End If
                                        Case 1
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 1)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(1)
                                            End If
                                        Case 2
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 2)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(2)
                                            End If
                                        Case 3
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 4)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(4)
                                            End If
                                        Case 4
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 8)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(8)
                                            End If
                                        Case 5
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 16)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(16)
                                            End If
                                        Case 6
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 32)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(32)
                                            End If
                                        Case 7
                                            If (ZA_HSWX200_BlinkEnable = 0 Or ZA_HSWX200_Color = 0) Then
                                                current_indicator_value = CByte(current_indicator_value And Not 64)
                                            Else
                                                current_indicator_value = current_indicator_value Or CByte(64)
                                            End If
                                    End Select

                                    ' Equal masks skip the write. A changed mask that fails to
                                    ' write returns False; otherwise the action returns True.
                                    If (current_indicator_value = original_indicator_value) Then
                                    Else
                                        res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 31, current_indicator_value, 1)
                                        If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then
                                            LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                                            Return False
                                        End If
                                    End If
                                    Return True
                                End If

                            End If

                        ' Mode writes ZA_HSWX200_Mode straight into parameter 13, with size 1. It
                        ' targets one device, or every HSWX200 node when ZA_ref is 0.
                        Case ZW_ConstantsEnums.HSWX200_Action_Types.Mode
                            Dim res As String = ""
                            If (ZA_ref = 0) Then
                                Dim devlist As List(Of clsZWaveDevice) = net.gZWave.NodeList_HSWX200()
                                For Each d As clsZWaveDevice In devlist
                                    res = d.API.App.CONFIGURATION_CONFIGURATION_SET(d, 13, ZA_HSWX200_Mode, 1)
                                    ' In the all-devices Mode path a result of Nothing or a
                                    ' non-empty error string is logged, and the loop goes on.
                                    If (res Is Nothing) OrElse (Not String.IsNullOrEmpty(res.Trim)) Then LogError("Event Action Set HSWX200 action for event " & ename & " failed for device node " & d.Node_ID.ToString)
                                Next
                                Return True
                            Else
                                ' In the single-device form, a Nothing result returns False
                                ' without a log entry, while a non-blank error string is logged
                                ' before returning False.
                                res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, 13, ZA_HSWX200_Mode, 1)
                                If (res Is Nothing) Then
                                    Return False
                                ElseIf (Not String.IsNullOrEmpty(res.Trim)) Then
                                    LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                                    Return False
                                Else
                                    Return True
                                End If
                            End If

                    End Select

                ' Infrared sends require a device, a command code of at least 1 and a key
                ' attribute of at least 0. Each missing piece is logged to both the debug and the
                ' error log and returns False.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                    If dv Is Nothing Then
                        LogDebug("ERROR: Cannot execute Send Simple AV Command event action in event " & ename & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & ename & " cannot Send Simple AV Command because the device specified was not found.")
                        Return False
                    ElseIf ZA_int < 1 Then
                        LogDebug("ERROR: Cannot execute Send Simple AV Command event action in event " & ename & " because the Command has not been set.")
                        LogError("Event Action Error: Event " & ename & " cannot Send Simple AV Command because the Command has not been set.")
                        Return False
                    ElseIf ZA_Level < 0 Then
                        LogDebug("ERROR: Cannot execute Send Simple AV Command event action in event " & ename & " because the Command Key was not set.")
                        LogError("Event Action Error: Event " & ename & " cannot Send Simple AV Command because the Command Key was not set.")
                        Return False
                    End If

                    ' The AV call takes an array of command codes, and this action always sends
                    ' exactly one.
                    Dim Cmds(0) As UInt16

                    Try
                        ' ZA_int is already known to be at least 1, so only codes above 65535 make
                        ' the conversion throw, which fails the action with a logged message.
                        Cmds(0) = Convert.ToUInt16(ZA_int)
                    Catch ex As Exception
                        LogDebug("Exception converting integer Simple AV Command to Unsigned Short Integer (" & ZA_int.ToString & ") ex=" & ex.Message)
                        LogError("Event Action Error: Event " & ename & " failed to send AV Command due to value conversion exception.")
                        Return False
                    End Try

                    Dim suc As Boolean
                    ' ZA_Level 170 sends KEY_DOWN, calls DoWait(200), then sends KEY_UP, and only
                    ' the second call's result is kept in suc. Any other level is passed as the
                    ' key attribute byte, so a level above 255 throws and ends in the outer Catch.
                    If (ZA_Level = 170) Then
                        suc = dv.API.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(dv, ZW_ConstantsEnums.SimpleAVKeyCommands.KEY_DOWN, 0, Cmds)
                        DoWait(200)
                        suc = dv.API.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(dv, ZW_ConstantsEnums.SimpleAVKeyCommands.KEY_UP, 0, Cmds)
                    Else
                        suc = dv.API.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(dv, Convert.ToByte(ZA_Level), 0, Cmds)
                    End If
                    If Not suc Then
                        LogError("Event Action Send Simple AV Command failed in Event " & ename)

                        Return False
                    Else
                        Return True
                    End If
                ' Set Configuration requires a device, a parameter number of at least 1, and both
                ' the size and the value flags. Each missing requirement is logged and returns
                ' False before anything is sent.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                    If dv Is Nothing Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & ename & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & ename & " cannot Set Configuration Parameter because the device specified to set the config value to was not found.")
                        Return False
                    ElseIf ZA_Config_Parm < 1 Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & ename & " because the configuration parameter has not been set.")
                        LogError("Event Action Error: Event " & ename & " cannot Set Configuration Parameter because the configuration parameter has not been set.")
                        Return False
                    ElseIf (Not ZA_Config_Size_Set) Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & ename & " because the configuration parameter size was not set.")
                        LogError("Event Action Error: Event " & ename & " cannot Set Configuration Parameter because the configuration parameter size was not set.")
                        Return False
                    ElseIf (Not ZA_Config_Value_Set) Then
                        LogDebug("ERROR: Cannot execute Set Configuration Parameter event action in event " & ename & " because the configuration value was not set.")
                        LogError("Event Action Error: Event " & ename & " cannot Set Configuration Parameter because the configuration value was not set.")
                        Return False
                    End If
                    Dim res As String = ""
                    ' ZA_Config_Value is sent with ZA_Config_Size as the parameter size. A Nothing
                    ' result returns False without logging, and non-blank text is logged as a
                    ' failure.
                    res = dv.API.App.CONFIGURATION_CONFIGURATION_SET(dv, ZA_Config_Parm, ZA_Config_Value, ZA_Config_Size)
                    If (res Is Nothing) Then
                        Return False
                    ElseIf (Not String.IsNullOrEmpty(res.Trim)) Then
                        LogError("Event Action Set Configuration Parameter failed in Event " & ename)
                        Return False
                    Else
                        Return True
                    End If

                ' Set User Code accepts slots 1 through the device's User_Codes_Count. Example:
                ' with 30 slots, ZA_int 31 and ZA_int 0 are both refused.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                    If (dv Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Set User Code event action in event " & ename & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & ename & " cannot Set User Code because the device specified to set the code to was not found.")
                        Return False
                    ElseIf (ZA_int < 1) OrElse (ZA_int > dv.ZWData.User_Codes_Count) Then
                        LogDebug("ERROR: Cannot execute Set User Code event action in event " & ename & " because the specified user code location is invalid.")
                        LogError("Event Action Error: Event " & ename & " cannot Set User Code because the specified user code location is invalid.")
                        Return False
                    End If

                    Dim s As String = ""
                    Dim UserCode() As Byte = Nothing
                    Try
                        UserCode = ZA_UserCode
                        ' The ASCII decode only checks the code. A Nothing array makes GetString
                        ' throw, which leaves s empty and leads to the refusal below. The raw
                        ' bytes, not s, are what get sent.
                        s = Encoding.ASCII.GetString(UserCode)
                    Catch ex As Exception
                        s = ""
                    End Try

                    ' Both the decoded text and the byte array must be at least four long. With
                    ' ASCII they have the same length, so a three-byte code is refused.
                    If Not s Is Nothing AndAlso s.Length >= 4 AndAlso Not UserCode Is Nothing AndAlso UserCode.Length >= 4 Then
                        Dim suc As Boolean = False
                        Try
                            ' The slot is marked Occupied with the given bytes. An exception from
                            ' the call counts as failure, and the case returns the call's result
                            ' directly.
                            suc = dv.API.App.USER_CODE_USER_CODE_SET(dv.Node_ID, Convert.ToByte(ZA_int), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied, UserCode, dv.ZWData.CommandClass_Instance, "EventAction", dv.HomeID)
                        Catch ex As Exception
                            suc = False
                        End Try

                        If (suc) Then
                            LogInfo("A new user code was set at location " & ZA_int.ToString & " on device " & hs.DeviceName(ZA_ref) & ".")
                        Else
                            LogError("Event " & ename & " FAILED to set the provided user code at location " & ZA_int.ToString & " on device " & hs.DeviceName(ZA_ref) & ".")
                        End If

                        Return suc
                    Else
                        LogDebug("ERROR: Cannot execute Set User Code event action in event " & ename & " because the specified user code is invalid.")
                        LogError("Event Action Error: Event " & ename & " cannot Set User Code because the specified user code is invalid.")
                        Return False
                    End If

                ' Remove User Code checks the device and the slot the same way as Set User Code,
                ' then overwrites the slot.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                    If (dv Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Remove User Code event action in event " & ename & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & ename & " cannot Remove User Code because the device specified to remove the code from was not found.")
                        Return False
                    ElseIf (ZA_int < 1) OrElse (ZA_int > dv.ZWData.User_Codes_Count) Then
                        LogDebug("ERROR: Cannot execute Remove User Code event action in event " & ename & " because the specified user code location is invalid.")
                        LogError("Event Action Error: Event " & ename & " cannot Remove User Code because the specified user code location is invalid.")
                        Return False
                    End If

                    Dim suc As Boolean = False
                    ' Removal sends four zero bytes with status Available_not_set. The result is
                    ' logged and returned.
                    Dim UserCode(3) As Byte
                    For i As Integer = 0 To 3 : UserCode(i) = 0 : Next
                    Try
                        suc = dv.API.App.USER_CODE_USER_CODE_SET(dv.Node_ID, Convert.ToByte(ZA_int), ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set, UserCode, dv.ZWData.CommandClass_Instance, "EventAction", dv.HomeID)
                    Catch ex As Exception
                        suc = False
                    End Try

                    If (suc) Then
                        LogInfo("The user code at location " & ZA_int.ToString & " on device " & hs.DeviceName(ZA_ref) & " was removed.")
                    Else
                        LogError("Event " & ename & " FAILED to remove the user code at location " & ZA_int.ToString & " on device " & hs.DeviceName(ZA_ref) & ".")
                    End If

                    Return suc

                ' Reset Meter needs a device that reports METER_V1. The reset's outcome is only
                ' written to the event log, and only when the event allows logging. Either way the
                ' case reaches the final Return True.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                    If (dv Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Reset Meter event action in event " & ename & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & ename & " cannot Reset Accumulated Meter data because the device specified to reset was not found.")
                        Return False
                    ElseIf (Not dv.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.METER_V1)) Then
                        LogDebug("ERROR: Cannot execute Reset Meter event action in event " & ename & " because the specified device does not support the METER command class.")
                        LogError("Event Action Error: Event " & ename & " cannot Reset Accumulated Meter data because the device specified to reset does not support the METER command class.")
                        Return False
                    End If

                    If (dv.API.App.METER_METER_RESET(dv)) Then
                        If (Not (hs.EventNoLog(evRef))) Then LogEventAct(dv, ename, "had its accumulated meter data RESET", "#000080", "#008000")
                    Else
                        If (Not (hs.EventNoLog(evRef))) Then LogEventAct(dv, ename, "FAILED to have its accumulated meter data RESET", "#000080", "#FF0000")
                    End If

                ' Set Meter Rate checks the device and its METER_V1 support, then only stores the
                ' rate in the device's ZWData. Nothing is sent over the network, and the case ends
                ' at the final Return True.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                    If (dv Is Nothing) Then
                        LogDebug("ERROR: Cannot execute Set Meter Rate event action in event " & ename & " because the specified device was not found.")
                        LogError("Event Action Error: Event " & ename & " cannot Set Meter Rate because the device specified to reset was not found.")
                        Return False
                    ElseIf (Not dv.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.METER_V1)) Then
                        LogDebug("ERROR: Cannot execute Set Meter Rate event action in event " & ename & " because the specified device does not support the METER command class.")
                        LogError("Event Action Error: Event " & ename & " cannot Set Meter Rate because the device specified to reset does not support the METER command class.")
                        Return False
                    ElseIf (dv.ZWData Is Nothing) Then
                        Return False
                    End If


                    dv.ZWData.Meter_Energy_Rate = ZA_Meter_Rate
                    If (Not (hs.EventNoLog(evRef))) Then LogEventAct(dv, ename, "had its Meter Rate set to " & ZA_Meter_Rate.ToString, "#000080", "#008000")

                ' Poll Node checks, in order, that the device was found, that ZWData and the API
                ' are present, and that the node ID is valid. Each failure is logged and returns
                ' False.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode
                    If (dv Is Nothing) Then
                        LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled was not found.")
                        Return False
                    ElseIf (dv.ZWData Is Nothing) Then
                        LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled has in invalid Z-Wave data object.")
                        Return False
                    ElseIf (dv.API Is Nothing) Then
                        LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled does not have a valid/working interface for it.")
                        Return False
                    ElseIf (InvalidNode(CInt(dv.Node_ID))) Then
                        LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled does not have a valid Node ID associated with it.")
                        Return False
                    End If

                    ' A node that is not a listener must support WAKEUP_V1, because it can only be
                    ' polled through the wake-up queue below.
                    If Not (IsListener(dv)) Then
                        If Not (dv.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WAKEUP_V1)) Then
                            LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled is a sleeping node and does NOT support the Wake-Up command class.")
                            Return False
                        End If
                    End If

                    ' A parent that net.gZWave.IsListener reports as not listening is accepted
                    ' only if Find_Associated_Devices_Device returns at least one child with both
                    ' ZWData and HSDV. A lookup that throws or finds nothing is refused with the
                    ' "not listening" message.
                    If dv.PARENT Then
                        If Not (net.gZWave.IsListener(dv)) Then
                            Dim CHILDREN() As clsZWaveDevice
                            Try
                                CHILDREN = Find_Associated_Devices_Device(dv.Node_ID, dv)
                            Catch ex As Exception
                                CHILDREN = Nothing
                            End Try
                            Dim bad As Boolean = False
                            If (CHILDREN Is Nothing) Then
                                bad = True
                            ElseIf (CHILDREN.Length < 1) Then
                                bad = True
                            End If
                            Dim hasachild As Boolean = False
                            If (bad = True) Then
                                LogDebug("ERROR: Cannot execute POLL NODE event action in event " & ename & " because the specified device is not a listening (always awake) Z-Wave node.")
                                LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled is not a listening (always awake) Z-Wave node.")
                                Return False
                            Else
                                For Each cd As clsZWaveDevice In CHILDREN
                                    If (cd IsNot Nothing) Then
                                        If (cd.ZWData IsNot Nothing) Then
                                            If (cd.HSDV IsNot Nothing) Then
                                                hasachild = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            If Not (hasachild) Then
                                LogError("Event Action Error: Event " & ename & " cannot POLL NODE because none of the specified device's children can be polled at this time.")
                                Return False
                            End If
                        End If
                    ElseIf Not dv.CHILD Then
                        LogDebug("ERROR: Cannot execute POLL NODE event action in event " & ename & " because the specified device is not a Z-Wave parent or child device.")
                        LogError("Event Action Error: Event " & ename & " cannot POLL NODE because the device specified to be polled is not a Z-Wave parent or child device.")
                        Return False
                    End If

                    ' Listening devices are polled directly: a parent through GetAllLevels, a
                    ' child through GetAllLevels_Process with Wait. The log entry needs evRef
                    ' above 0 as well as logging enabled for the event.
                    If (IsListener(dv)) Then
                        If (dv.PARENT) Then
                            If evRef > 0 AndAlso Not (hs.EventNoLog(evRef)) Then LogEventAct(dv, ename, " is being polled.", "#000080", "#008000")
                            dv.API.App.GetAllLevels(dv)
                        ElseIf (dv.CHILD) Then
                            If evRef > 0 AndAlso Not (hs.EventNoLog(evRef)) Then LogEventAct(dv, ename, " is being polled.", "#000080", "#008000")
                            dv.API.App.GetAllLevels_Process(dv, ZW_ConstantsEnums.eWaitOrNot.Wait, False)
                        End If
                    Else
                        'prevent polls from clogging up the queue
                        Dim poll_notq As Boolean = False
                        ' Sleeping devices get a POLL_NODE item on their root's WakeUp_CQ. A
                        ' missing queue is created, and an empty queue counts as "nothing queued".
                        ' In both cases the item is added without scanning.
                        If (dv.ZWRoot.WakeUp_CQ Is Nothing) Then
                            dv.ZWRoot.WakeUp_CQ = New Queue
                            poll_notq = True
                        ElseIf (dv.ZWRoot.WakeUp_CQ.Count) < 1 Then
                            poll_notq = True
                        End If

                        Dim wakeup_qitem As clsWakeUp_Queue_Item = Nothing
                        Dim poll_alreadyq As Boolean = False
                        If Not (poll_notq = True) Then
                            poll_alreadyq = False
                            If (dv.ZWRoot.WakeUp_CQ.Count > 0) Then
                                ' The queue is copied into an array before the scan, so changes to
                                ' the live queue cannot break the enumeration. Any POLL_NODE item
                                ' already present, whichever device it names, stops another from
                                ' being added.
                                Dim wakeup_array(dv.ZWRoot.WakeUp_CQ.Count - 1) As clsWakeUp_Queue_Item
                                dv.ZWRoot.WakeUp_CQ.CopyTo(wakeup_array, 0)
                                If (wakeup_array IsNot Nothing) Then
                                    If (wakeup_array.Length > 0) Then
                                        For Each qitem As clsWakeUp_Queue_Item In wakeup_array
                                            If (qitem Is Nothing) Then
                                                Continue For
                                            Else
                                                If (qitem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE) Then
                                                    poll_alreadyq = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If

                        ' poll_ref records dv.dvRef, so when a child was targeted, the child's
                        ' reference is queued rather than the parent's.
                        If (poll_notq = True) Or Not (poll_alreadyq = True) Then
                            wakeup_qitem = New clsWakeUp_Queue_Item
                            wakeup_qitem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
                            wakeup_qitem.poll_ref = dv.dvRef
                            dv.ZWRoot.WakeUp_CQ.Enqueue(wakeup_qitem)
                        End If

                        ' A parent gets a message that also mentions its children.
                        If Not (hs.EventNoLog(evRef)) Then
                            If (dv.PARENT) Then
                                LogEventAct(dv, ename, " and any child devices are being queued to be polled the next time it wakes up.", "#000080", "#008000")
                            Else
                                LogEventAct(dv, ename, " is being queued to be polled the next time it wakes up.", "#000080", "#008000")
                            End If
                        End If

                    End If


                ' Suspend Polling sets PollingSuspended on the network. When ZA_SuspendPollClear
                ' is True it also calls ClearPollQueues; otherwise the queues are left as they
                ' are.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling
                    Try
                        net.gZWave.PollingSuspended = True
                        If (ZA_SuspendPollClear = True) Then
                            net.gZWave.ClearPollQueues()
                        End If
                        ' HSVerCheck chooses between log text with HTML font colouring and plain
                        ' text; the message content is the same.
                        If HSVerCheck() Then
                            If (ZA_SuspendPollClear = True) Then
                                LogInfo("Automatic Polling was " & HTML_StartFont("#FF0000") & "SUSPENDED</font> for the " & DM.GetFriendly(net.HomeID) & " network, and the devices already queued for polling were " & HTML_StartFont("#FF0000") & "REMOVED</font> from the queue.")
                            Else
                                LogInfo("Automatic Polling was " & HTML_StartFont("#FF0000") & "SUSPENDED</font> for the " & DM.GetFriendly(net.HomeID) & " network. Devices already queued to be polled will be processed.")
                            End If
                        Else
                            If (ZA_SuspendPollClear = True) Then
                                LogInfo("Automatic Polling was SUSPENDED for the " & DM.GetFriendly(net.HomeID) & " network, and the devices already queued for polling were REMOVED from the queue.")
                            Else
                                LogInfo("Automatic Polling was SUSPENDED for the " & DM.GetFriendly(net.HomeID) & " network. Devices already queued to be polled will be processed.")
                            End If
                        End If
                        Return True
                    Catch ex As Exception
                        LogError("There was an exception trying to suspend polling on network " & DM.GetFriendly(net.HomeID) & ":=" & ex.Message)
                        Return False
                    End Try

                ' Resume only clears PollingSuspended. It does not restore anything that a
                ' clearing suspend removed.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                    Try
                        net.gZWave.PollingSuspended = False
                        If HSVerCheck() Then
                            LogInfo("Automatic Polling was " & HTML_StartFont("#008000") & "RESUMED</font> for the " & DM.GetFriendly(net.HomeID) & " network.")
                        Else
                            LogInfo("Automatic Polling was RESUMED for the " & DM.GetFriendly(net.HomeID) & " network.")
                        End If
                        Return True
                    Catch ex As Exception
                        LogError("There was an exception trying to resume polling on network " & DM.GetFriendly(net.HomeID) & ":=" & ex.Message)
                        Return False
                    End Try

                ' All On and All Off share this code, and cOn carries the direction into
                ' DS_Set_SwitchAll_Real.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off
                    Dim cOn As Boolean
                    If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On Then
                        cOn = True
                    Else
                        cOn = False
                    End If

                    Dim NODES() As Byte = Nothing

                    ' Nothing is replaced by an empty string before the locations are compared and
                    ' passed to NodeList_ClassMatch. The replacement is stored back in the fields.
                    If (Location1 Is Nothing) Then Location1 = ""
                    If (Location2 Is Nothing) Then Location2 = ""

                    ' The third argument is True only when both locations are "All". Any other
                    ' pair, including one "All" and one specific location, passes the location
                    ' filters with False. An empty or Nothing node list sends nothing.
                    If (Location1 = "All") And (Location2 = "All") Then
                        NODES = net.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SWITCH_ALL, "All", "All")
                        If Not NODES Is Nothing Then
                            If NODES.Length > 0 Then
                                net.gZWave.DS_Set_SwitchAll_Real(NODES, cOn, True)
                            End If
                        End If
                    Else
                        NODES = net.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.SWITCH_ALL, Location1, Location2)
                        If Not NODES Is Nothing Then
                            If (NODES.Length > 0) Then
                                net.gZWave.DS_Set_SwitchAll_Real(NODES, cOn, False)
                            End If
                        End If
                    End If


                ' With a device found, the scene runs only if the device is a scene controller
                ' button. Other devices are left alone, and the case still ends at Return True.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                    If Not (dv Is Nothing) Then
                        LogDebug("Scene On/Off: Valid DVA")
                        If (clsZwave.IsSceneControllerButton(dv)) Then
                            LogDebug("Scene On/Off: IsSceneController")
                            Dim sceneType As ZW_ConstantsEnums.ZWave_Scene_Type = net.gZWave.GetDeviceZWaveSceneType(dv)
                            LogDebug("Scene On/Off: SceneType=" & sceneType.ToString)
                            ' DoesNotExist logs a warning, and the four listed types run the
                            ' controller scene. Any other type is reported as missing event data.
                            Select Case sceneType
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.DoesNotExist
                                    Dim sTmp As String = "Scene specified for Z-Wave Scene action is invalid: Type could not be determined."
                                    LogWarning(sTmp)
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.AspireInHS, ZW_ConstantsEnums.ZWave_Scene_Type.CentralScene, ZW_ConstantsEnums.ZWave_Scene_Type.Unknown, ZW_ConstantsEnums.ZWave_Scene_Type.ZWConfigured
                                    Dim sceneResult As Integer = 0
                                    Dim isSuccess As Boolean
                                    LogDebug("Scene On/Off: Execute Controller Scene")
                                    ' The Boolean argument is True for Scene On. sceneResult
                                    ' receives a code, and either a non-zero code or a False
                                    ' return is logged as unsuccessful.
                                    isSuccess = net.gZWave.Execute_ZWave_Controller_Scene(dv, ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, 5, sceneResult)
                                    If sceneResult <> 0 Or Not isSuccess Then
                                        LogWarning("Executing Controller scene for " & DeviceName(dv.dvRef) & " was unsuccessful - return is " & sceneResult.ToString)
                                    End If

                                    ' The device value follows isSuccess only: 255 with "Scene
                                    ' On", 0 with "Scene Off", or marked invalid on failure. A
                                    ' non-zero sceneResult with isSuccess True still updates the
                                    ' value.
                                    If (isSuccess) Then
                                        If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On) Then
                                            UpdateValueMarkChange(dv, 255, "Scene On")
                                        Else
                                            UpdateValueMarkChange(dv, 0, "Scene Off")
                                        End If
                                    Else
                                        SetDeviceInvalidValue(dv.dvRef)
                                    End If
                                Case Else
                                    LogWarning("Could not execute Controller scene for " & DeviceName(dv.dvRef) & ": Information is missing in the event data.")
                            End Select
                        End If

                    Else
                        'Saved scene
                        LogDebug("Scene On/Off: No DVA")
                        ' Without a device, ZA_string names a saved scene on this network. A blank
                        ' name, a lookup that throws or returns Nothing, or a failed execution
                        ' only logs a warning and does not change the action's result.
                        If (ZA_string Is Nothing) Then ZA_string = ""
                        If (ZA_string.Trim <> "") Then
                            Dim ss As clsZWScene = Nothing
                            Try
                                ss = net.Scene_Get(ZA_string)
                            Catch ex As Exception
                                ss = Nothing
                            End Try

                            If (ss IsNot Nothing) Then
                                LogDebug("Scene On/Off: Got a Scene, Execute Saved Scene")
                                Dim isSuccess As Boolean = net.gZWave.Execute_ZWave_Saved_Scene(ss, ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, 5)
                                If Not isSuccess Then
                                    LogWarning("Failed to execute saved/Aspire scene: " & ZA_string & ", Unknown error - please check the log for more details.")
                                End If
                            Else
                                Dim sTmp As String = "Could not activate Aspire or Saved Scene: " & ZA_string & ", Could not find the saved scene."
                                LogWarning(sTmp)
                            End If
                        Else
                            Dim sTmp As String = "Could not activate Aspire or Saved Scene: Could not find the saved scene, event data is empty."
                            LogWarning(sTmp)
                        End If

                    End If
                ' LED On/Off acts on the indicator of the device that was found. A missing device
                ' is only warned about, and a negative ZA_int on a scene controller returns False.
                ' ZA_int 0 targets the device's own indicator or its scene button bit, and any
                ' other value goes to the second branch below.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off
                    If (dv Is Nothing) Then
                        LogWarning("Could not find the device referenced for Cooper AspireRF Controller LED operation - event action was not carried out.")
                    Else
                        If (ZA_int < 0 AndAlso clsZwave.IsSceneController(dv)) Then
                            Return False
                        End If

                        ' Changes are made only when the device supports COMMAND_CLASS_INDICATOR.
                        ' Otherwise nothing is sent and the case returns True.
                        If (ZA_int = 0) Then
                            'Indicator button
                            If (net.NodeSupportsClass(dv, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_INDICATOR)) Then
                                If (clsZwave.IsSceneControllerButton(dv)) Then
                                    ' A scene controller button shares one indicator byte on its
                                    ' root node, with button n on bit 2^(n-1). Example:
                                    ' Scene_Button 3 gives _add 4, so a reading of 1 becomes 5 for
                                    ' On and stays 1 for Off. A negative reading marks the device
                                    ' value invalid and writes nothing.
                                    Dim gets As Integer = dv.API.App.INDICATOR_INDICATOR_GET_queued(dv.ZWRoot.NodeID, ZW_ConstantsEnums.eWaitOrNot.Wait)
                                    If (gets < 0) Then
                                        SetDeviceInvalidValue(dv.dvRef)
                                    Else
                                        Dim vget As Byte = Convert.ToByte(gets)
                                        Dim _add As UInt16
                                        Try
                                            _add = Convert.ToUInt16(Math.Pow(2, dv.ZWData.Scene_Button - 1))
                                        Catch ex As Exception
                                            _add = 0
                                        End Try
                                        If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                            vget = Convert.ToByte(vget Or _add)
                                        Else
                                            vget = Convert.ToByte(vget And Not _add)
                                        End If
                                        Dim suc As Boolean = dv.API.App.INDICATOR_INDICATOR_SET_Queued(dv.ZWRoot.NodeID, vget)
                                        If (suc) Then
                                            If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                                UpdateValueMarkChange(dv, 255, "Indicator On")
                                            Else
                                                UpdateValueMarkChange(dv, 0, "Indicator Off")
                                            End If
                                        Else
                                            SetDeviceInvalidValue(dv.dvRef)
                                        End If
                                    End If
                                ElseIf (clsZwave.IsCooperSceneController(dv)) Then
                                    ' For a device matched by IsCooperSceneController with ZA_int
                                    ' 0, the low five bits (31) are all set for On or all cleared
                                    ' for Off. Example: a reading of 2 becomes 31 for On and 0 for
                                    ' Off.
                                    Dim gets As Integer = dv.API.App.INDICATOR_INDICATOR_GET_queued(dv.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait)
                                    If (gets < 0) Then
                                        LogEventAct(dv, EventName(evRef), "Could not complete an Indicator Action because the current state of the indicator could not be determined.", "#000080", "#D58000")
                                    Else
                                        Dim vget As Byte = Convert.ToByte(gets)

                                        If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                            vget = Convert.ToByte(vget Or 31)
                                        Else
                                            vget = Convert.ToByte(vget And Not 31)
                                        End If
                                        Dim suc As Boolean = dv.API.App.INDICATOR_INDICATOR_SET_Queued(dv.Node_ID, vget)
                                        ' After the write, every associated child whose command
                                        ' class is COMMAND_CLASS_SCENE_CONTROLLER_CONF gets its
                                        ' value set to match (255 or 0), or is marked invalid if
                                        ' the write failed. A failed lookup leaves the children
                                        ' untouched.
                                        Dim ds() As clsZWaveDevice = Nothing
                                        Try
                                            ds = Find_Associated_Devices_Device(dv.Node_ID, dv)
                                        Catch ex As Exception
                                            ds = Nothing
                                        End Try
                                        If Not (ds Is Nothing) Then
                                            If (ds.Length > 0) Then
                                                For Each dv2 As clsZWaveDevice In ds
                                                    If (dv2.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                                                        If (suc) Then
                                                            If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                                                UpdateValueMarkChange(dv2, 255, "Indicator On")
                                                            Else
                                                                UpdateValueMarkChange(dv2, 0, "Indicator Off")
                                                            End If
                                                        Else
                                                            SetDeviceInvalidValue(dv2.dvRef)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Plain indicator devices get a level. For On it is ZA_Level,
                                    ' with 0 or a value outside 0 to 255 becoming 99; for Off it
                                    ' is 0. Example: ZA_Level 40 sends 40, and ZA_Level 300 sends
                                    ' 99.
                                    Dim _on As Byte
                                    If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                        Try
                                            _on = Convert.ToByte(ZA_Level)
                                        Catch ex As Exception
                                            _on = 99
                                        End Try
                                        If (_on = 0) Then
                                            _on = 99
                                        End If
                                    Else
                                        _on = 0
                                    End If

                                    Dim suc2 As Boolean = dv.API.App.INDICATOR_INDICATOR_SET_Queued(dv.Node_ID, _on)
                                    If (suc2) Then
                                        If (_on = 0) Then
                                            UpdateValueMarkChange(dv, 0, "Indicator Off")
                                        Else
                                            ' A dimmable device shows the level itself with a
                                            ' percent label. A device that cannot dim, or that has
                                            ' no HSDV, is shown as 255.
                                            If Not dv.HSDV Is Nothing Then
                                                If dv.HSDV.Can_Dim(Nothing) Then
                                                    UpdateValueMarkChange(dv, _on, "Indicator " & _on.ToString & "%")
                                                Else
                                                    UpdateValueMarkChange(dv, 255, "Indicator On")
                                                End If
                                            Else
                                                UpdateValueMarkChange(dv, 255, "Indicator On")
                                            End If
                                        End If
                                    Else
                                        SetDeviceInvalidValue(dv.dvRef)
                                    End If
                                End If
                            End If
                        Else
                            ' Non-zero ZA_int. For a scene controller button the bit still comes
                            ' from the device's own Scene_Button, not from ZA_int. Here the mask
                            ' goes through ToByte, so a Scene_Button above 8 overflows, leaves
                            ' _add at 0 and writes the indicator back unchanged.
                            If (net.NodeSupportsClass(dv, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_INDICATOR)) Then
                                If (clsZwave.IsSceneControllerButton(dv)) Then
                                    Dim gets As Integer = dv.API.App.INDICATOR_INDICATOR_GET_queued(dv.ZWRoot.NodeID, ZW_ConstantsEnums.eWaitOrNot.Wait)
                                    If (gets < 0) Then
                                        SetDeviceInvalidValue(dv.dvRef)
                                    Else
                                        Dim vget As Byte = Convert.ToByte(gets)

                                        Dim _add As UInt16
                                        Try
                                            _add = Convert.ToByte(Math.Pow(2, dv.ZWData.Scene_Button - 1))
                                        Catch ex As Exception
                                            _add = 0
                                        End Try
                                        If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                            vget = Convert.ToByte(vget Or _add)
                                        Else
                                            vget = Convert.ToByte(vget And Not _add)
                                        End If
                                        Dim suc As Boolean
                                        suc = dv.API.App.INDICATOR_INDICATOR_SET_Queued(dv.Node_ID, vget)

                                        If (suc) Then
                                            If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                                UpdateValueMarkChange(dv, 255, "Indicator On")
                                            Else
                                                UpdateValueMarkChange(dv, 0, "Indicator Off")
                                            End If
                                        Else
                                            SetDeviceInvalidValue(dv.dvRef)
                                        End If
                                    End If
                                ElseIf (clsZwave.IsCooperSceneController(dv)) Then
                                    ' With a positive ZA_int on a device matched by
                                    ' IsCooperSceneController, only bit 2^(ZA_int-1) changes.
                                    ' Example: ZA_int 2 gives _add 2, so a reading of 5 becomes 7
                                    ' for On. A ZA_int above 8 overflows the conversion and leaves
                                    ' the byte as it was read.
                                    Dim gets As Integer = dv.API.App.INDICATOR_INDICATOR_GET_queued(dv.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait)
                                    If (gets < 0) Then
                                        LogEventAct(dv, EventName(evRef), "Could not complete an Indicator Action because the current state of the indicator could not be determined.", "#000080", "#D58000")
                                    Else
                                        Dim vget As Byte = Convert.ToByte(gets)
                                        Dim _add As UInt16
                                        Try
                                            _add = Convert.ToByte(Math.Pow(2, ZA_int - 1))
                                        Catch ex As Exception
                                            _add = 0
                                        End Try
                                        If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                            vget = Convert.ToByte(vget Or _add)
                                        Else
                                            vget = Convert.ToByte(vget And Not _add)
                                        End If
                                        Dim suc As Boolean = dv.API.App.INDICATOR_INDICATOR_SET_Queued(dv.Node_ID, vget)
                                        Dim ds() As clsZWaveDevice = Nothing
                                        Try
                                            ds = Find_Associated_Devices_Device(dv.Node_ID, dv)
                                        Catch ex As Exception
                                            ds = Nothing
                                        End Try
                                        If Not (ds Is Nothing) Then
                                            If (ds.Length > 0) Then
                                                For Each dv2 As clsZWaveDevice In ds
                                                    If (dv2.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                                                        If (suc) Then
                                                            ' On success, only the associated child whose
                                                            ' Scene_Button equals ZA_int is updated. On failure,
                                                            ' every scene-configuration child is marked invalid.
                                                            If (dv2.ZWData.Scene_Button = ZA_int) Then
                                                                If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                                                    UpdateValueMarkChange(dv2, 255, "Indicator On")
                                                                Else
                                                                    UpdateValueMarkChange(dv2, 0, "Indicator Off")
                                                                End If
                                                            End If
                                                        Else
                                                            SetDeviceInvalidValue(dv2.dvRef)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Same level handling as the ZA_int 0 branch: ZA_Level for On,
                                    ' with 0 or out-of-range values becoming 99, and 0 for Off.
                                    Dim _on As Byte
                                    If (ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On) Then
                                        Try
                                            _on = Convert.ToByte(ZA_Level)
                                        Catch ex As Exception
                                            _on = 99
                                        End Try
                                        If (_on = 0) Then
                                            _on = 99
                                        End If
                                    Else
                                        _on = 0
                                    End If

                                    Dim suc2 As Boolean
                                    suc2 = dv.API.App.INDICATOR_INDICATOR_SET_Queued(dv.Node_ID, _on)
                                    If (suc2) Then
                                        If (_on = 0) Then
                                            UpdateValueMarkChange(dv, 0, "Indicator Off")
                                        Else
                                            If Not dv.HSDV Is Nothing Then
                                                If dv.HSDV.Can_Dim(Nothing) Then
                                                    UpdateValueMarkChange(dv, _on, "Indicator " & _on.ToString & "%")
                                                Else
                                                    UpdateValueMarkChange(dv, 255, "Indicator On")
                                                End If
                                            Else
                                                UpdateValueMarkChange(dv, 255, "Indicator On")
                                            End If
                                        End If
                                    Else
                                        SetDeviceInvalidValue(dv.dvRef)
                                    End If
                                End If
                            End If
                        End If
                    End If

                ' Panic Mode On/Off sends an alarm report, with cOn as the state, to the
                ' ALARM-capable nodes that match the location filters. It uses the same
                ' "All"/"All" rule as All On/Off.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off

                    Dim cOn As Boolean
                    If ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On Then
                        cOn = True
                    Else
                        cOn = False
                    End If

                    Dim NODES() As Byte = Nothing

                    If (Location1 Is Nothing) Then Location1 = ""
                    If (Location2 Is Nothing) Then Location2 = ""

                    If (Location1 = "All") And (Location2 = "All") Then
                        NODES = net.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.ALARM, "All", "All")
                        If Not NODES Is Nothing Then
                            If NODES.Length > 0 Then
                                net.gZWave.ZWMain.App.DS_Send_Alarm_Report(NODES, cOn, True)
                            End If
                        End If
                    Else
                        NODES = net.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.ALARM, Location1, Location2)
                        If Not NODES Is Nothing Then
                            If (NODES.Length > 0) Then
                                net.gZWave.ZWMain.App.DS_Send_Alarm_Report(NODES, cOn, False)
                            End If
                        End If
                    End If


                ' Protection sends state ZA_int - 1 to PROTECTION_V2 nodes. Results above 2 become
                ' 0, and lower values are not adjusted. Example: ZA_int 3 sends 2, ZA_int 5 sends
                ' 0, and ZA_int 0 sends -1.
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                    Dim NODES() As Byte = Nothing

                    If (Location1 Is Nothing) Then Location1 = ""
                    If (Location2 Is Nothing) Then Location2 = ""

                    If (Location1 = "All") And (Location2 = "All") Then
                        NODES = net.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.PROTECTION_V2, "All", "All")
                        If Not NODES Is Nothing Then
                            If NODES.Length > 0 Then
                                Dim _nset As Integer = ZA_int - 1
                                If (_nset > 2) Then _nset = 0
                                net.gZWave.ZWMain.App.PROTECTION_PROTECTION_SET(NODES, _nset, True)
                            End If
                        End If
                    Else
                        NODES = net.gZWave.NodeList_ClassMatch(Zensys.ZWave.CommandClasses.Types.PROTECTION_V2, Location1, Location2)
                        If Not NODES Is Nothing Then
                            If (NODES.Length > 0) Then
                                Dim _nset As Integer = ZA_int - 1
                                If (_nset > 2) Then _nset = 0
                                net.gZWave.ZWMain.App.PROTECTION_PROTECTION_SET(NODES, _nset, False)
                            End If
                        End If
                    End If


            End Select

            ' Reached by every branch without its own Return, including some whose device calls
            ' failed and were only logged.
            Return True
        Catch ex As Exception
            ' The log entry adds the device name when a device was found, plus Util.Erl, and the
            ' action then reports False.
            If Not dv Is Nothing Then
                LogError("Exception in Z-Wave Event Action for event " & ename & ", action=" & ZA_subtype.ToString & " for device " & DeviceName(dv) & " (" & Util.Erl.ToString & "): " & ex.Message)
            Else
                LogError("Exception in Z-Wave Event Action for event " & ename & ", action=" & ZA_subtype.ToString & " (" & Util.Erl.ToString & "): " & ex.Message)
            End If
            Return False
        End Try
    End Function
End Class
End Namespace
