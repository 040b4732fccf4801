' Handles event triggers, on-time tracking for lights, version checks, and the dispatch of device
' commands, scenes and delayed state changes. CheckTriggers asks the host for this plugin's
' triggers and fires each one whose stored group meets its on or off condition.
' SetDeviceByUserRequest finds the light or group behind a device and calls the light-setting
' helpers. On and off commands for lights also queue an Energy record through EnergyProcess.
' EnergyProcess starts one background worker, EnergyProcessThread, which drains the shared
' EnergyQueue, updates each light's usage row and saves usage until EndAllThreads is set.
' WaitEventThread sleeps, then starts a scene or applies a StateSet to one device.
Imports HomeSeerAPI
Imports System.Threading

Partial Module HueTools

    ''' <summary>
    ''' Guards the started flag in EnergyProcess, so concurrent first calls start only one worker
    ''' thread.
    ''' </summary>
    Private ReadOnly EnergyStartLock As New Object

    ''' <summary>
    ''' Returns True when at least one trigger fired in this pass. Each trigger's serialized data is
    ''' read into a key/value entry, and keys that contain "Group_" plus the trigger UID hold the
    ''' name of the group to test. Sub-trigger 1 fires when any light of the group is on; any other
    ''' sub-trigger fires when not all lights are on. Groups that are unknown, have no lights or no
    ''' state, or sit on a bridge not flagged Philips or below API version 1.13 never fire.
    ''' </summary>
    Private Function CheckTriggers() As Boolean
        Dim ActInfAr() As IPlugInAPI.strTrigActInfo = Nothing
        Dim UniqueID As String
        Dim TrigEntry As New classes.trigger
        CheckTriggers = False

        Try
            ' If the host call throws, the exception is swallowed and the array stays Nothing,
            ' which the next line turns into a False result.
            ActInfAr = callback.TriggerMatches(IFACE_NAME, 1, -1)
        Catch ex As Exception

        End Try
        If ActInfAr Is Nothing Then Return False

        Dim AnyFired As Boolean = False
        Try
            For Each TrigAct As IPlugInAPI.strTrigActInfo In ActInfAr
                CheckTriggers = False
                Try
                UniqueID = TrigAct.UID.ToString
                DeSerializeObject(TrigAct.DataIn, TrigEntry)

                For Each key As Object In TrigEntry.Keys
                    ' InStr returns a 1-based position or 0, so a key matches when it contains the
                    ' prefix anywhere; for example, UID 7 matches keys containing "Group_7".
                    If InStr(key, "Group_" & UniqueID) > 0 Then
                        Dim comparetype As Boolean = (TrigAct.SubTANumber = 1)
                        Dim Groupname As String = TrigEntry(key)
                        Dim thisgroup As HueDataSet.MyGroupsTableRow = MyGroups.GetGroupByName(Groupname)
                        If thisgroup Is Nothing Then Continue For
                        If thisgroup.Lights Is Nothing Then Continue For
                        ' The any_on/all_on fields are read only for Philips-flagged bridges whose
                        ' cached config reports API version 1.13 or later, as judged by VersionOK.
                        If thisgroup.MyBridgesTableRow.Philips AndAlso VersionOK("1.13", LanvalinProperties.HueBridgeCaches(thisgroup.BridgeSerial).config.apiversion) Then
                            'only For Hue bridges
                            If thisgroup.state Is Nothing Then Continue For
                            ' all_on is accepted alongside any_on, so a fully-on group also counts
                            ' as any on.
                            If comparetype Then
                                'any on
                                If thisgroup.state.any_on OrElse thisgroup.state.all_on Then CheckTriggers = True
                            Else
                                'all off
                                If Not thisgroup.state.all_on Then CheckTriggers = True
                            End If
                        End If
                    End If
                    ' The first matching key decides, and the remaining keys of this trigger are
                    ' not examined.
                    If CheckTriggers Then Exit For
                Next
                ' CheckTriggers is reset for each trigger, so only triggers whose own group
                ' condition is met are fired.
                If CheckTriggers Then
                    ' Firing happens per trigger inside the inner Try, so an exception in one
                    ' trigger only skips that trigger and is logged.
                    callback.TriggerFire(IFACE_NAME, TrigAct)
                    AnyFired = True
                End If
                Catch ex As Exception
                    Log("CheckTriggers: " & ex.Message, LogLevel._Error)
                End Try
            Next
        Catch ex As Exception

        End Try
        ' The result is replaced by AnyFired, so the value left over from the last trigger does
        ' not decide the return.
        CheckTriggers = AnyFired

    End Function

    ''' <summary>
    ''' Producer side of the usage queue. StateOn says whether the light is now on, and switch marks
    ''' an explicit on/off command that counts as a switch. The record is queued before the worker
    ''' is checked, so the worker picks it up once it runs. The Static flag is never reset, so the
    ''' worker is started at most once per process, even after it exits on EndAllThreads.
    ''' </summary>
    Sub EnergyProcess(ByVal ID As String, ByVal BridgeSerial As String, ByVal StateOn As Boolean, Optional ByVal switch As Boolean = False)
        Static bStarted As Boolean = False
        Dim EnergyData As New Energy
        EnergyData.BridgeSerial = BridgeSerial
        EnergyData.ID = ID
        EnergyData.StateOn = StateOn
        EnergyData.Switch = switch
        EnergyQueue.Enqueue(EnergyData)
        SyncLock EnergyStartLock
            If bStarted = False Then
                ' A new Thread is a foreground thread by default; it keeps looping until
                ' EndAllThreads is set.
                Dim demon As New System.Threading.Thread(AddressOf EnergyProcessThread)
                demon.Start()
                bStarted = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Consumer loop that polls EnergyQueue every 200 ms and handles every queued record in one
    ''' burst. For each record it finds the light by bridge serial and ID and creates a usage row on
    ''' first use. It keeps TotalTimeOn as the sum in seconds of closed on-periods. A period runs
    ''' from LastOn until an off record arrives, or until a non-switch on record arrives while
    ''' CurrentState is true, which adds the elapsed time and restarts LastOn. Records for unknown
    ''' lights change nothing but are still followed by a usage save.
    ''' </summary>
    Sub EnergyProcessThread()
        Dim EnergyData As New Energy
        Dim ID As String
        Dim BridgeSerial As String
        Dim switch As Boolean
        Dim on_or_off As Boolean
        Dim seconds As Integer = 0
        Dim therow As HueDataSet.UsageTableRow = Nothing
        Dim existing_seconds As TimeSpan = TimeSpan.Zero

        If TrSwitchAll.TraceVerbose Then Log("Starting", LogLevel.Verbose)
        Do Until EndAllThreads
            If Not EnergyQueue.IsEmpty Then
                Do Until EnergyQueue.IsEmpty
                    EnergyQueue.TryDequeue(EnergyData)
                    ' Fields are copied into locals and the per-record totals are reset just
                    ' above, so values from the previous record do not carry over.
                    ID = EnergyData.ID
                    BridgeSerial = EnergyData.BridgeSerial
                    switch = EnergyData.Switch
                    on_or_off = EnergyData.StateOn
                    seconds = 0
                    therow = Nothing
                    existing_seconds = TimeSpan.Zero
                    Dim lightrow As HueDataSet.MyLightsTableRow = MyLightsTable.FindByBridgeSerialID(BridgeSerial, ID)

                    Try
                        If lightrow IsNot Nothing Then
                            therow = lightrow.UsageTableRow


                            ' A new row starts with zero switches and zero time, and all three
                            ' timestamps are set to now as strings via CStr.
                            If therow Is Nothing Then
                                'create new usage row
                                If TrSwitchAll.TraceVerbose Then Log("initiating new usage row for " & MyLightsTable.FindByBridgeSerialID(BridgeSerial, ID).Name, LogLevel.Verbose)
                                therow = UsageTable.NewUsageTableRow
                                therow.UniqueId = lightrow.Uniqueid
                                therow.TotalSwitches = 0
                                therow.TotalTimeOn = 0
                                therow.PurchaseDate = CStr(Now)
                                therow.LastOn = CStr(Now)
                                therow.LastOff = CStr(Now)
                                UsageTable.AddUsageTableRow(therow)
                                If TrSwitchAll.TraceVerbose Then Log("new usage row added " & MyLightsTable.FindByBridgeSerialID(BridgeSerial, ID).Name, LogLevel.Verbose)
                            End If
                            ' existing_seconds starts from the stored total; any period closed
                            ' below is added to it, and the sum is written back to TotalTimeOn.
                            existing_seconds = existing_seconds.Add(TimeSpan.FromSeconds(therow.TotalTimeOn))
                            ' If incrementing TotalSwitches throws, the count is set to 1 instead.
                            Try
                                If switch Then therow.TotalSwitches += 1
                            Catch
                                therow.TotalSwitches = 1
                            End Try
                            ' For an on record, an explicit switch only logs, because the new
                            ' period begins at the LastOn set below. A status update while already
                            ' on closes the running period; for example, LastOn 10:00:00 and now
                            ' 10:05:30 adds 330 seconds. A status update while marked off only
                            ' logs. In every case the row ends marked on, with LastOn set to now.
                            If on_or_off Then
                                If switch Then
                                    If TrSwitchAll.TraceVerbose Then Log(Now & " Started usage for " & lightrow.Name, LogLevel.Verbose)
                                ElseIf therow.CurrentState Then
                                    seconds = DateDiff(DateInterval.Second, CDate(therow.LastOn), Now)
                                    existing_seconds = existing_seconds.Add(TimeSpan.FromSeconds(seconds))
                                    Log("Total usage of " & lightrow.Name & " is now " & GetUsage(therow, False), LogLevel.Debug)
                                Else
                                    Log("EnergyProcessThread: Unexpected state of light ", LogLevel.Debug)
                                End If
                                therow.CurrentState = True
                                therow.LastOn = CStr(Now)
                                therow.TotalTimeOn = existing_seconds.TotalSeconds.ToString
                            Else
                                ' For an off record, a running period is closed the same way; for
                                ' example, a LastOn 21 minutes ago adds 1260 seconds. An off
                                ' record while already off only updates LastOff and leaves the
                                ' total unchanged.
                                If therow.CurrentState Then
                                    seconds = DateDiff(DateInterval.Second, CDate(therow.LastOn), Now)
                                    existing_seconds = existing_seconds.Add(TimeSpan.FromSeconds(seconds))
                                    Log("EnergyProcessThread: Switched off - Total usage of " & lightrow.Name & " is now " & GetUsage(therow, True) & "(" & therow.TotalTimeOn & " seconds)", LogLevel.Debug)
                                End If
                                therow.LastOff = CStr(Now)
                                therow.CurrentState = False
                                therow.TotalTimeOn = existing_seconds.TotalSeconds.ToString
                            End If
                        End If
                    Catch ex As System.Data.ConstraintException
                        Log(ex.Message, LogLevel._Error)
                        Log(GetExceptionInfo(ex), LogLevel._Error)
                    Catch ex As OverflowException
                        Log("Overflow error occurred in energythread at " & Now, LogLevel.Normal)
                        If TrSwitchAll.TraceVerbose Then
                            Log(GetExceptionInfo(ex), LogLevel.Verbose)
                            Log("Usage last on was " & therow.LastOn, LogLevel.Verbose)
                            Log("Usage last off was " & therow.LastOff, LogLevel.Verbose)
                            Log("value seconds=" & seconds, LogLevel.Verbose)
                            Log("value TotalTimeOn=" & therow.TotalTimeOn & " trying to add " & existing_seconds.TotalSeconds.ToString, LogLevel.Verbose)
                        End If
                    Catch ex As Exception
                        Log(ex.Message, LogLevel._Error)
                    End Try
                    ' Usage is saved after every record, including those skipped or failed above.
                    SQLiteFunctions.UpdateUsage()
                Loop
            End If
            ' Delay between queue checks; it also bounds how quickly the loop notices
            ' EndAllThreads.
            Thread.Sleep(200)
        Loop


    End Sub

    ''' <summary>
    ''' Returns True when compareversion, or the host's own version if compareversion is empty, is
    ''' at least MinimumVersion. Extra parts on either side are ignored; for example, "1.13" against
    ''' "1" compares only the first parts (1 and 1) and gives True.
    ''' </summary>
    Friend Function VersionOK(ByVal MinimumVersion As String, Optional ByVal compareversion As String = "") As Boolean
        Dim minarr As String()
        Dim comparearray As String()
        minarr = MinimumVersion.Split(".")
        If compareversion = "" Then
            comparearray = hs.Version.Split(".")
        Else
            comparearray = compareversion.Split(".")
        End If
        ' Only the parts both versions have are compared in order, each as an integer; the first
        ' differing part decides. Example: minimum
        ' "1.13" against "1.16.0" checks 1>=1 and 16>=13, giving True. A non-numeric part makes
        ' CInt throw.
        Dim count As Integer = IIf(minarr.Count > comparearray.Count, comparearray.Count, minarr.Count)

        ' If every compared part is equal, the default True stands, so equal versions pass.
        VersionOK = True
        For i As Integer = 0 To count - 1
            If CInt(comparearray(i)) > CInt(minarr(i)) Then Exit For
            If CInt(comparearray(i)) < CInt(minarr(i)) Then
                VersionOK = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Handles a control request from the host for one device. The device's extra data supplies
    ''' BridgeSerial, ID and Lamptype, and nothing runs before the plugin is initialised. The device
    ''' subtype selects a light or group row; when it is neither, CheckRefLight or CheckRefGroup
    ''' finds one and records the kind only in the local subtype. Color picker requests carry the
    ''' colour in ControlString and return early, while the others branch on subtype and Action.
    ''' Errors are logged with the ref, the device name and the action.
    ''' </summary>
    Public Sub SetDeviceByUserRequest(ByVal Ref As Integer, ByVal Action As Integer, ByVal controltype As HomeSeerAPI.Enums.CAPIControlType, ByVal ControlString As String)

        Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(Ref)
        Dim ePed As PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(hs)
        Dim chapi As Boolean = True
        Dim mID As New IDKey
        Dim DeviceRef As Integer = Ref
        Dim subtype As Integer
        Dim st As DeviceTypeInfo_m.DeviceTypeInfo = dv.DeviceType_Get(hs)
        Dim needstrans As Integer
        Dim therow As HueDataSet.MyLightsTableRow = Nothing
        Dim thegrouprow As HueDataSet.MyGroupsTableRow = Nothing
        Dim URL As String = Nothing

        Dim strBridgeSerial As String = PEDGet(ePed, "BridgeSerial")
        Dim strID As String = PEDGet(ePed, "ID")
        Dim strLamptype As String = PEDGet(ePed, "Lamptype")
        ' The early exit needs all three at once: an empty serial, an empty ID and a Lamptype of
        ' Nothing.
        If strBridgeSerial = "" AndAlso strID = "" AndAlso strLamptype Is Nothing Then
            Exit Sub
        End If
        Log("SetDeviceByUserRequest:Start ref=" & Ref & " Action:" & Action, LogLevel.Debug)
        Try
            If Not PluginInited Then
                Log("LanvalinHue Plugin is not yet in ready state. Command not executed, please resend after initialisation finished", LogLevel.Warning)
                Exit Sub
            End If

            mID.BridgeSerial = strBridgeSerial
            mID.ID = strID
            ' If no bridge row matches the serial, reading BaseURL throws and the request ends in
            ' the Catch below.
            URL = MyBridgesTable.FindByBridgeSerial(strBridgeSerial).BaseURL
            If st.Device_SubType = ApiSubTypes.Light Then
                therow = Mylights.GetLightByRef(Ref, True)
            End If
            If st.Device_SubType = ApiSubTypes.Group Then
                thegrouprow = MyGroups.GetGroupRowByRef(Ref)
            End If

            ' The local subtype keeps its default 0 unless one of these lookups succeeds; the
            ' color, hue, saturation and CT branches pass this local value, not st.Device_SubType.
            If st.Device_SubType <> ApiSubTypes.Light AndAlso st.Device_SubType <> ApiSubTypes.Group Then
                If Mylights.CheckRefLight(Ref) > 0 Then
                    'control value set but subtype not. fix it now
                    subtype = ApiSubTypes.Light
                    therow = Mylights.GetLightByRef(Mylights.CheckRefLight(Ref), True)
                    If therow Is Nothing Then Exit Sub

                ElseIf MyGroups.CheckRefGroup(Ref) > 0 Then
                    'control value set but subtype not. fix it now
                    subtype = ApiSubTypes.Group
                    thegrouprow = MyGroups.GetGroupRowByRef(MyGroups.CheckRefGroup(Ref))

                Else
                    Log("Unknown subtype for device " & dv.Name(hs), LogLevel.Warning)
                End If
            End If
            ' The colour is converted to xy and brightness using gamut "C", or the lamp type's
            ' gamut when the fallback path found a light; any running effect is cleared with
            ' "none".
            If controltype = Enums.CAPIControlType.Color_Picker Then
                'this comes from a toggle switch with multiple possible color values
                'value is not passed by action, but in ControlString
                Dim coloc As New ConvertColor
                Dim state As New StateSet
                Dim gamuttype As String = "C"

                If subtype = ApiSubTypes.Light Then gamuttype = MyLightsTable.FindByBridgeSerialID(mID.BridgeSerial, mID.ID).LampTypesTableRow.GamutType

                coloc.Gamut = gamuttype
                coloc.HexColor = ControlString 'this one should not be converted passed as html_format "#eeeeee"
                state.xy = coloc.xy
                state.bri = coloc.Bri
                state.effect = "none"
                ' A group is always sent on; a light only when its state is unknown or off, so a
                ' light that is already on gets no on flag.
                If subtype = ApiSubTypes.Group Then
                    state.on = True
                ElseIf therow.state Is Nothing OrElse Not therow.state.on Then
                    state.on = True
                End If
                StopAnimations(False)
                SetState(subtype, mID, state)
                Exit Sub
            End If
            ' Default transition for an off command; it is set to 0 below when a lamp type
            ' requires that.
            needstrans = TransitionOn_Off

            Select Case st.Device_SubType
                Case ApiSubTypes.Light, ApiSubTypes.Group
                    'On and off
                    If Action = LightsValues.[On] Then
                        'ON
                        StopAnimations(False)
                        ' Bridges flagged deCONZ get the on command without a level, while others
                        ' also get 254.
                        If (st.Device_SubType = ApiSubTypes.Light AndAlso therow.MyBridgesTableRow.deCONZ) OrElse (st.Device_SubType = ApiSubTypes.Group AndAlso thegrouprow.MyBridgesTableRow.deCONZ) Then
                            SetLights(st.Device_SubType, mID, True, TransitionOn_Off)
                        Else
                            'hue
                            SetLights(st.Device_SubType, mID, True, TransitionOn_Off, 254)
                        End If

                        ' The device value is set to the action after the command, and for lights
                        ' the switch-on is queued as a switch for usage tracking.
                        hs.SetDeviceValueByRef(Ref, Action, True)
                        If st.Device_SubType = ApiSubTypes.Light Then
                            EnergyProcess(mID.ID, mID.BridgeSerial, True, True)
                        End If
                    ElseIf Action = LightsValues.Off Then
                        StopAnimations(False)
                        'OFF
                        If st.Device_SubType = ApiSubTypes.Light Then
                            If therow.LampTypesTableRow Is Nothing Then
                                Log("Light " & therow.Name & " seems to have an unknown type " & therow.Type, LogLevel.Normal)
                            End If
                            ' An unknown lamp type, or one flagged OffNoTransition, forces an off
                            ' with no transition.
                            If therow.LampTypesTableRow Is Nothing OrElse therow.LampTypesTableRow.OffNoTransition Then needstrans = 0
                        Else
                            ' For a group, one member light that needs no transition is enough to
                            ' switch the whole group off without one; the loop reuses strID and
                            ' therow.
                            thegrouprow = MyGroupsTable.FindByBridgeSerialID(mID.BridgeSerial, mID.ID)
                            For Each strID In thegrouprow.Lights
                                therow = MyLightsTable.FindByBridgeSerialID(mID.BridgeSerial, strID)
                                If therow.LampTypesTableRow Is Nothing OrElse therow.LampTypesTableRow.OffNoTransition Then needstrans = 0
                            Next
                        End If
                        SetLights(st.Device_SubType, mID, False, needstrans)

                        hs.SetDeviceValueByRef(Ref, Action, True)

                        If st.Device_SubType = ApiSubTypes.Light Then
                            EnergyProcess(mID.ID, mID.BridgeSerial, False, True)
                        End If
                    ElseIf Action = LightsValues.Alert Then
                        'toggle
                        SetLights(st.Device_SubType, mID, , , , , , , "lselect")

                    ElseIf Action = LightsValues.Colourloop Then
                        'colour loop
                        StopAnimations(False)
                        ' The colour loop is sent as the effect argument, and the alert above as
                        ' "lselect"; any other action is taken as a level, converted by
                        ' FromPercentage when DimPercentage is set.
                        SetLights(st.Device_SubType, mID, , , , , , , , "colorloop")

                    Else
                        'set Level
                        SetLights(st.Device_SubType, mID, , , If(DimPercentage, FromPercentage(Action), Action))

                    End If

                Case ApiSubTypes.LightBri
                    ' Separate brightness devices only get this warning; no command is sent.
                    Log("Warning!!! goto the configuration page to convert the dimdevice, Separate device fro bright is not supported anymore", LogLevel.Normal)

                ' Dim_Up and Dim_Down call DimLights with the hue flag set, and the seventh
                ' argument True for up. Any other action is used as the hue value itself and
                ' stored as the device value.
                Case ApiSubTypes.LightHue
                    'RGB and other
                    'X This works, since 2016-07-05 hue adds support for bri together with XY http://www.developers.meethue.com/documentation/core-concepts
                    If Action = LightsValues.Dim_Down Then
                        'dim
                        DimLights(subtype, mID, False, True, False, False, False, 0)

                    ElseIf Action = LightsValues.Dim_Up Then
                        'toggle
                        DimLights(subtype, mID, False, True, False, False, True, 0)
                    Else
                        StopAnimations(False)
                        SetLights(subtype, mID, , , , Action)
                        hs.SetDeviceValueByRef(Ref, Action, True)
                    End If

                ' Same pattern as hue, with the saturation flag set in DimLights and the action
                ' passed as saturation.
                Case ApiSubTypes.LightSat
                    If Action = LightsValues.Dim_Down Then
                        'dim
                        DimLights(subtype, mID, False, False, True, False, False, 0)
                    ElseIf Action = LightsValues.Dim_Up Then
                        'toggle
                        DimLights(subtype, mID, False, False, True, False, True, 0)
                    Else
                        StopAnimations(False)
                        SetLights(subtype, mID, , , , , Action)
                        hs.SetDeviceValueByRef(Ref, Action, True)
                    End If

                ' With ShowKelvin on, the action is a Kelvin value converted by Kelvin2CT before
                ' sending, while the device keeps the Kelvin number.
                Case ApiSubTypes.LightCT
                    'Color Temp
                    If Action = LightsValues.Dim_Down Then
                        'dim
                        DimLights(subtype, mID, False, False, False, True, False, 0)
                    ElseIf Action = LightsValues.Dim_Up Then
                        'toggle
                        DimLights(subtype, mID, False, False, False, True, True, 0)
                    Else
                        SetLights(subtype, mID, , , , , , If(ShowKelvin = True, ConvertColor.Kelvin2CT(Action), Action))
                        hs.SetDeviceValueByRef(Ref, Action, True)
                    End If

                Case ApiSubTypes.Bridge
                    ' A bridge device only stops animations, and is the only branch that passes
                    ' True.
                    StopAnimations(True)
            End Select
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            Log(" Ref: " & Ref & " " & dv.Name(Nothing) & ", on action :" & Action, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        Log(":End", LogLevel.Debug)
    End Sub

    ''' <summary>
    ''' Runs a delayed scene start or device state change. It sleeps WaitTime milliseconds, then
    ''' starts SceneName if one is given, otherwise applies StateSet to device ref. Before sending,
    ''' it adds on=True when the target is off or unknown and no alert is set. For lights with
    ''' RefHue it also sets effect "none" unless an effect is given. The device path needs a
    ''' StateSet that is not Nothing, and it ends by aborting the current thread, swallowing any
    ''' exception from that.
    ''' </summary>
    Friend Sub WaitEventThread(ByVal WaitTime As Integer, Optional ByVal SceneName As String = "", Optional ByVal ref As Integer? = Nothing, Optional ByVal StateSet As StateSet = Nothing)
        If Not PluginInited Then
            Log("LanvalinHue Plugin is not yet in ready state. Activating scene " & SceneName & " is skipped", LogLevel.Warning)
            Exit Sub
        End If
        If WaitTime > 0 Then
            Log("Start Sleeping for " & WaitTime & " milliseconds", LogLevel.Debug)
        End If
        Thread.Sleep(WaitTime)

        If SceneName <> "" Then
            SceneStart(SceneName)
        Else
            ' A Nothing ref makes this comparison Nothing, which If treats as False, so it reaches
            ' the error log below.
            If ref > 0 Then
                'So is must be a device and params must be given for this to work
                'check the device subtype
                Try
                    Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(ref)
                    Dim ePed As PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(hs)
                    Dim mID As New IDKey
                    Dim strID As String = PEDGet(ePed, "ID")
                    Dim strBridgeSerial As String = PEDGet(ePed, "BridgeSerial")
                    mID.BridgeSerial = strBridgeSerial
                    mID.ID = strID
                    Dim st As DeviceTypeInfo_m.DeviceTypeInfo = dv.DeviceType_Get(hs)
                    If st.Device_SubType = ApiSubTypes.Group Then
                        Dim thegroup As HueDataSet.MyGroupsTableRow = MyGroups.GetGroupRowByRef(ref)
                        'If the state is off(go to function off)
                        If thegroup.state Is Nothing OrElse Not thegroup.state.on Then
                            'if alert is given we skip the on
                            If StateSet.alert Is Nothing Then StateSet.on = True
                        End If
                    Else
                        ' Any subtype other than Group is looked up as a light; if no light row is
                        ' found, StateSet is sent unchanged.
                        Dim therow As HueDataSet.MyLightsTableRow = Mylights.GetLightByRef(ref, True)
                        If therow IsNot Nothing Then
                            'so a light
                            'If an alert is given we skip the on
                            If StateSet.alert Is Nothing Then
                                ' A light is only sent on when its on state is unknown or off.
                                If therow.state Is Nothing OrElse therow.state.on Is Nothing OrElse Not therow.state.on Then
                                    StateSet.on = True
                                End If
                            End If

                            'Now the hue issue when an effect is currently active we must reset it otherwise it does not change bri or color.
                            If therow.RefHue Then
                                If StateSet.effect Is Nothing Then
                                    StateSet.effect = "none"
                                End If
                            End If
                        End If
                    End If
                    ' The device's own subtype is passed through, and any failure in lookup or
                    ' sending is logged as an invalid reference.
                    SetState(st.Device_SubType, mID, StateSet)

                Catch ex As Exception
                    Log("Invalid reference passed through an event ref=" & If(ref.HasValue, ref, Nothing) & " please check your events?", LogLevel._Error)
                End Try
            Else
                Log("Empty scene AND reference passed for waitevent, please check your events", LogLevel._Error)
            End If

            Log("WaitEventThread:End", LogLevel.Debug)
            Try
                ' The thread aborts itself only on the device and error paths; a scene start
                ' returns normally.
                Thread.CurrentThread.Abort()
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Looks up a scene by name and runs it with argument 0; unknown names are only logged.
    ''' </summary>
    Public Sub SceneStart(ByVal Name As String)
        Dim hscene As Scene = MyScenes.RowtoScene(Name)
        If hscene IsNot Nothing Then
            hscene.Execute(0)
        Else
            Log("Scene " & Name & " is unknown, command ignored", LogLevel.Warning)
        End If

    End Sub


End Module
