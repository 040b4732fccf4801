''' <summary>
''' Keeps the plugin's group table rows for one bridge in step with that bridge's cached groups, and
''' pushes the state of a representative light into each group's devices. Each CheckGroups event is
''' raised through TriggerCheck with a bridge cache as sender. It runs UpdateGroups, which picks a
''' light for each usable row, refreshes the row's action and state, and writes device values. After
''' Maxcounter events, InitialGroups rebuilds the rows from the bridge, adding new groups and
''' deleting rows whose group has left the bridge cache. Shared helpers create, rename, look up and
''' delete rows and their devices.
''' </summary>
Public Class MyGroups
    Private bridgeserial As String = ""
    ''' <summary>
    ''' Counts CheckGroups events since the last full resync; TriggerCheckHandler sets it back to
    ''' zero once it passes Maxcounter.
    ''' </summary>
    Private Counter As Integer = 0
    ''' <summary>
    ''' Number of events between full resyncs by InitialGroups, e.g. RefreshRate 1000 gives 300000 /
    ''' 1000 = 300. InitialGroups later sets it again for each bridge type, and uses 2 before the
    ''' plugin is initialised.
    ''' </summary>
    Private Maxcounter = 300000 / LanvalinProperties.RefreshRate
    ''' <summary>
    ''' Stays True until the first UpdateGroups pass ends, so CheckGroupExists copies cached state
    ''' into every row once, even when all_on and any_on already agree.
    ''' </summary>
    Private firstrun As Boolean = True
    ''' <summary>
    ''' Selects the Hue cache over the deCONZ cache in CheckGroupExists; it is set from the bridge
    ''' row in the constructor.
    ''' </summary>
    Private Philips As Boolean = False
    Private dresden As Boolean = False
    ''' <summary>
    ''' Raised with the bridge cache as sender; the handler ignores the sender and works on this
    ''' instance's bridge serial.
    ''' </summary>
    Public Event CheckGroups As EventHandler
    ''' <summary>
    ''' The two overloads differ only in the cache type passed as sender, so either bridge type
    ''' drives the same refresh cycle.
    ''' </summary>
    Friend Sub TriggerCheck(bridgecache As HueCache)
        RaiseEvent CheckGroups(bridgecache, EventArgs.Empty)
    End Sub

    Friend Sub TriggerCheck(bridgecache As DeCONZCache)
        RaiseEvent CheckGroups(bridgecache, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads the bridge flags and loads the group rows once through InitialGroups before any event
    ''' can fire, then subscribes the handler.
    ''' </summary>
    Public Sub New(bridgerow As HueDataSet.MyBridgesTableRow)
        bridgeserial = bridgerow.BridgeSerial
        Philips = bridgerow.Philips
        dresden = bridgerow.deCONZ
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(bridgerow.Name & "  dresden: " & bridgerow.deCONZ & " Philips:" & bridgerow.Philips, LogLevel.Verbose)
        InitialGroups(bridgeserial)
        ' Checking the event's backing field keeps the handler from being attached twice, which
        ' would run each refresh twice per event.
        If CheckGroupsEvent Is Nothing Then AddHandler CheckGroups, AddressOf TriggerCheckHandler
    End Sub

    ''' <summary>
    ''' Because the test is Counter &gt; Maxcounter, a resync happens on the event after the count
    ''' reaches Maxcounter. With Maxcounter 2 that is every third event, and UpdateGroups always
    ''' runs before it.
    ''' </summary>
    Private Sub TriggerCheckHandler(bridgecache As Object, e As EventArgs)
        UpdateGroups()
        Counter += 1
        If Counter > Maxcounter Then
            Counter = 0
            InitialGroups(bridgeserial)
        End If
    End Sub

    ''' <summary>
    ''' Reads group 0 from the bridge, then reconciles the table rows against the bridge cache's
    ''' groups. The Philips block runs first and the deCONZ block second, so both run if both flags
    ''' are set. Returns False if group 0 cannot be read; otherwise it returns True when a row for
    ''' group 0 or for any Philips group was added.
    ''' </summary>
    Friend Function InitialGroups(BridgeSerial As String) As Boolean
        Dim bridgerow = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(BridgeSerial)
        Dim changes = False

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("starting for '" + bridgerow.Name + "'", LogLevel.Verbose)

        ' Group 0 is requested from the bridge on every resync instead of from the cache, and a
        ' null reply is treated as the bridge not responding.
        Dim groupdetails As String = bridgerow.BaseURL & "/groups/0"

        If bridgerow.Philips Then
            Dim Groups As New Dictionary(Of String, Hue.Group)
            Dim tempgroup As New Hue.Group
            ' Until the plugin has finished initialising, Maxcounter 2 brings the next resync
            ' after three events so groups fill in quickly; afterwards the interval based on
            ' RefreshRate is used.
            Maxcounter = If(LanvalinProperties.PluginInited, 300000 / LanvalinProperties.RefreshRate, 2)
            tempgroup = BridgeApi.GetJsonCommand(groupdetails, tempgroup, False, "")
            Try
                If tempgroup Is Nothing Then
                    Log("Problem checking group 0, bridge " + bridgerow.Name + " not responding", LogLevel.Debug)
                    Return False
                End If

                ' Group 0 gets a fixed id and name. When there is more than one bridge row, the
                ' bridge name is appended, e.g. "All Lights Upstairs", so group-0 rows from
                ' different bridges have distinct names.
                tempgroup.BridgeSerial = bridgerow.BridgeSerial
                tempgroup.id = 0
                tempgroup.name = "All Lights"
                If LanvalinProperties.MyBridgesTable.Rows.Count > 1 Then
                    tempgroup.name = tempgroup.name + " " + bridgerow.Name
                End If
                ' An existing row keeps its name and device refs; only lights, type, class, model
                ' id and state are refreshed, and AcceptChanges commits them so the row is not
                ' left marked as modified.
                Dim mygroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(tempgroup.BridgeSerial, 0)
                If mygroup Is Nothing Then
                    AddGroup(tempgroup)
                    changes = True
                Else
                    CompleteGroup(mygroup, tempgroup)
                    mygroup.AcceptChanges()
                End If

                ' Each cached group is stamped with the bridge serial and its dictionary key as id
                ' before it is matched to a row by the pair (BridgeSerial, ID).
                Groups = LanvalinProperties.HueBridgeCaches(bridgerow.BridgeSerial).groups
                For Each g In Groups.Keys
                    tempgroup = Groups(g)
                    ' add bridge serial to be able to retrieve flag

                    tempgroup.BridgeSerial = bridgerow.BridgeSerial


                    ' add id to be able to use ontological meaning
                    tempgroup.id = g
                    mygroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(tempgroup.BridgeSerial, g)
                    If mygroup Is Nothing Then
                        ' get the hue id
                        AddGroup(tempgroup)
                        changes = True
                    Else
                        ' Existing rows take the bridge's current name, so renames made on the
                        ' bridge reach the table.
                        mygroup.Name = tempgroup.name
                        CompleteGroup(mygroup, tempgroup)
                        mygroup.AcceptChanges()
                    End If
                Next
                ' check for additional groups on the bridge, e.g. manually setup groups in the app
                Dim grouprowscount = LanvalinProperties.MyGroupsTable.Select("bridgeserial ='" & BridgeSerial + "' and ID <> 'new'").Count - 1
                ' The row count leaves out the pending 'new' row and subtracts one for the group-0
                ' row; e.g. rows 0, 1, 2 and new give 2.
                Dim bridgegroupscount = LanvalinProperties.HueBridgeCaches(BridgeSerial).groups.Count
                ' When rows outnumber cached groups, every row whose ID is not 0, 'new' or a cache
                ' key is removed. For example, rows 0, 1, 2 and 5 with cache keys 1 and 2 give 3 >
                ' 2, and the filter ID NOT IN ('0','1','2','new') selects only row 5.
                If grouprowscount > bridgegroupscount Then
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("grouprows mismatch, ready to remove row(s). Grouprows are " + grouprowscount.ToString + " and bridge groups are " + bridgegroupscount.ToString, LogLevel.Verbose)
                    ' we have to delete row(s)
                    For Each MyGroupsTableRow As HueDataSet.MyGroupsTableRow In LanvalinProperties.MyGroupsTable.Select("ID NOT IN ('0','" + String.Join("','", LanvalinProperties.HueBridgeCaches(BridgeSerial).groups.Keys) + "','new')  AND BridgeSerial='" + bridgerow.BridgeSerial + "'")
                        Log("Group " + MyGroupsTableRow.Name + " was removed from bridge, clearing devices", LogLevel.Warning)
                        ' AlsoBridge False removes only the local devices and row, because the
                        ' group is no longer in the bridge cache.
                        DeleteGroup(MyGroupsTableRow.BridgeSerial, MyGroupsTableRow.ID, False)
                    Next
                End If
                ' Having fewer rows than cached groups is only logged; no rows are added in this
                ' branch.
                If grouprowscount < bridgegroupscount Then
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("grouprows mismatch, would need to add row(s)? Grouprows are " + grouprowscount.ToString + " and bridge groups are " + bridgegroupscount.ToString, LogLevel.Verbose)
                End If
            Catch ex As Exception
                ' A failure anywhere in the reconciliation is logged, and the method still goes on
                ' to return the current changes value.
                Log(ex.Message, LogLevel._Error)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(utils.DisplayObjectInfo(tempgroup), LogLevel.Verbose)
            End Try
        End If

        ' Mirrors the Philips path, but with a different refresh interval, a group-0 light list
        ' built from the table, and device membership copied to the rows.
        If bridgerow.deCONZ Then
            Dim Groups As New Dictionary(Of String, DeCONZ.Group)
            Dim tempgroup As New DeCONZ.Group
            ' While the bridge's web connection is up, resyncs come every 11 events once the
            ' plugin is initialised; while it is down, the interval based on RefreshRate is used.
            If LanvalinProperties.DeConzBridgeCaches(BridgeSerial).Webconnection.Connected Then
                Maxcounter = If(LanvalinProperties.PluginInited, 10, 2)
            Else
                Maxcounter = If(LanvalinProperties.PluginInited, 300000 / LanvalinProperties.RefreshRate, 2)
            End If
            tempgroup = BridgeApi.GetJsonCommand(groupdetails, tempgroup, False, "")
            Try
                If tempgroup Is Nothing Then
                    Log("Problem checking group 0, bridge " + bridgerow.Name + " not responding", LogLevel.Debug)
                    Return False
                End If

                tempgroup.BridgeSerial = bridgerow.BridgeSerial
                tempgroup.id = 0
                tempgroup.name = "All Lights"
                If LanvalinProperties.MyBridgesTable.Rows.Count > 1 Then
                    tempgroup.name = tempgroup.name + " " + bridgerow.Name
                End If
                Dim mygroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(tempgroup.BridgeSerial, 0)
                If mygroup Is Nothing Then
                    AddGroup(tempgroup)
                    changes = True
                Else
                    CompleteGroup(mygroup, tempgroup)
                    mygroup.AcceptChanges()
                End If

                ' The row is fetched again because AddGroup may have just created it, which leaves
                ' the earlier variable Nothing.
                mygroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(tempgroup.BridgeSerial, 0)
                ' Group 0's light list becomes the IDs of every light row with this bridge serial,
                ' e.g. light rows 1, 3 and 7 give "1","3","7", so UpdateGroup can choose among all
                ' of the bridge's lights.
                Dim lightsrows As HueDataSet.MyLightsTableRow() = LanvalinProperties.MyLightsTable.Select("bridgeserial='" + tempgroup.BridgeSerial + "'")
                Dim lights As New List(Of String)
                For Each lightrow In lightsrows
                    lights.Add(lightrow.ID)
                Next
                mygroup.Lights = lights

                Groups = LanvalinProperties.DeConzBridgeCaches(bridgerow.BridgeSerial).groups
                For Each g In Groups.Keys
                    tempgroup = Groups(g)
                    ' add bridge serial to be able to retrieve flag

                    tempgroup.BridgeSerial = bridgerow.BridgeSerial


                    ' add id to be able to use ontological meaning
                    tempgroup.id = g
                    Dim mygroup2 = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(tempgroup.BridgeSerial, g)
                    If mygroup2 Is Nothing Then
                        ' get the hue id
                        AddGroup(tempgroup)
                        ' A new deCONZ group sets the shared NewDevices flag instead of changes,
                        ' so in this path only a new group-0 row makes the method return True.
                        LanvalinProperties.NewDevices = True
                    Else
                        mygroup2.Name = tempgroup.name
                        ' Member device IDs are stored as one comma-joined string, e.g. "a" and
                        ' "b" become "a,b".
                        mygroup2.devicemembership = Join(tempgroup.devicemembership.ToArray, ",")
                        CompleteGroup(mygroup2, tempgroup)
                        mygroup2.AcceptChanges()
                    End If
                Next
                ' check for additional groups on the bridge, e.g. manually setup groups in the app
                Dim grouprowscount = LanvalinProperties.MyGroupsTable.Select("bridgeserial ='" & BridgeSerial + "' and ID <> 'new'").Count - 1
                ' Uses the same count comparison and cleanup as the Philips path, but against the
                ' deCONZ cache's groups.
                Dim bridgegroupscount = LanvalinProperties.DeConzBridgeCaches(BridgeSerial).groups.Count
                If grouprowscount > bridgegroupscount Then
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("grouprows mismatch, ready to remove row(s). Grouprows are " + grouprowscount.ToString + " and bridge groups are " + bridgegroupscount.ToString, LogLevel.Verbose)
                    ' we have to delete row(s)
                    For Each MyGroupsTableRow As HueDataSet.MyGroupsTableRow In LanvalinProperties.MyGroupsTable.Select("ID NOT IN ('0','" + String.Join("','", LanvalinProperties.DeConzBridgeCaches(BridgeSerial).groups.Keys) + "','new')  AND BridgeSerial='" + bridgerow.BridgeSerial + "'")
                        Log("Group " + MyGroupsTableRow.Name + " was removed from bridge, clearing devices", LogLevel.Warning)
                        DeleteGroup(MyGroupsTableRow.BridgeSerial, MyGroupsTableRow.ID, False)
                    Next
                End If
                If grouprowscount < bridgegroupscount Then
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("grouprows mismatch, would need to add row(s)? Grouprows are " + grouprowscount.ToString + " and bridge groups are " + bridgegroupscount.ToString, LogLevel.Verbose)
                End If
            Catch ex As Exception
                Log(ex.Message, LogLevel._Error)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(DisplayObjectInfo(tempgroup), LogLevel.Verbose)
            End Try
        End If
        Return changes
    End Function

    ''' <summary>
    ''' Walks every row for this bridge and refreshes only the ones that can be shown: not the
    ''' pending 'new' row, with a device Ref other than 0, and with at least one light. A missing
    ''' cache key ends the whole loop and is logged verbosely.
    ''' </summary>
    Private Sub UpdateGroups()
        Dim mygroups As HueDataSet.MyGroupsTableRow()
        mygroups = LanvalinProperties.MyGroupsTable.Select("Bridgeserial ='" & bridgeserial & "'")
        Dim mygrouprow As HueDataSet.MyGroupsTableRow = Nothing
        Try
            If mygroups Is Nothing Then
                Exit Sub
            End If
            For Each mygrouprow In mygroups
                If mygrouprow.ID = "new" Then
                    Continue For
                End If
                If mygrouprow.Ref = 0 Then
                    Continue For
                End If
                If mygrouprow.Lights Is Nothing OrElse mygrouprow.Lights.count = 0 Then
                    Continue For
                End If
                UpdateGroup(mygrouprow)
            Next
        Catch exception As KeyNotFoundException
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Issue finding group key for " + mygrouprow.Name, LogLevel.Verbose)
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        ' Cleared even when the pass failed, so only the first pass forces full state copies in
        ' CheckGroupExists.
        firstrun = False
    End Sub


    ''' <summary>
    ''' Picks one light whose state stands for the group. The first lit light with hue and
    ''' saturation support ends the search; failing that, the last lit colour-temperature light is
    ''' used; failing that, the last other lit light. When no light is on, the group's first listed
    ''' light is used, so hue, saturation and colour temperature still come from a real light.
    ''' </summary>
    Public Sub UpdateGroup(grouprow As HueDataSet.MyGroupsTableRow)
        ' update group state for kind of representative light in group, so we can use it to adjust
        ' state for group members
        Dim mylighttoused As HueDataSet.MyLightsTableRow = Nothing
        ' more importantly is if at least one light in the group is on
        Dim atleastonelighton = False
        Dim myhighestpreference As HueDataSet.MyLightsTableRow = Nothing
        Dim myhightedcttpreference As HueDataSet.MyLightsTableRow = Nothing
        Dim firstlightfound As HueDataSet.MyLightsTableRow = Nothing
        ' A row may have no action yet; a blank StateSet keeps the comparisons below from reading
        ' a null.
        If grouprow.action Is Nothing Then
            grouprow.action = New StateSet
        End If

        Dim lightid As String
        For Each l In grouprow.Lights
            lightid = l
            Try
                mylighttoused = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(grouprow.BridgeSerial, lightid)
                If mylighttoused IsNot Nothing AndAlso mylighttoused.state.on Then
                    atleastonelighton = True
                    ' we have the light found
                    Select Case True
                        ' Select Case True runs only the first matching case, so a light that
                        ' supports both hue/sat and CT is treated as hue/sat.
                        Case HueSatEnabled(mylighttoused.Type)
                            myhighestpreference = mylighttoused
                            Exit For
                            ' break out
                        Case CTEnabled(mylighttoused.Type)
                            ' Later lit CT lights overwrite earlier ones, so the last one found is
                            ' kept.
                            myhightedcttpreference = mylighttoused
                        Case Else
                            firstlightfound = mylighttoused
                    End Select
                End If
                mylighttoused = Nothing
            Catch ex As Exception
                ' A lookup or state failure for one light skips only that light.
                mylighttoused = Nothing
                'must have been deleted
                Continue For
            End Try
        Next
        If atleastonelighton Then
            ' we found a lamp that has at least one light
            ' we have the light to copy state from
            ' update group status
            Select Case True
                Case myhighestpreference IsNot Nothing

                    mylighttoused = myhighestpreference
                Case myhightedcttpreference IsNot Nothing
                    mylighttoused = myhightedcttpreference
                Case firstlightfound IsNot Nothing
                    mylighttoused = firstlightfound
            End Select
        Else
            ' none of the lights is on, but we prefer to get hgeu sat and/or ct status
            If grouprow.Lights IsNot Nothing Then
                ' Falls back to the first light ID in the group; if that light has no row, the
                ' lookup gives Nothing and nothing is synced.
                mylighttoused = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(grouprow.BridgeSerial, grouprow.Lights(0))
            End If
        End If
        'sync group state with group light state
        If mylighttoused IsNot Nothing Then
            ' A light without state ends the update and leaves the row and its devices untouched.
            If mylighttoused.state Is Nothing Then Return
            ' Group 0 skips CheckGroupExists, which looks only in the cache dictionaries; every
            ' other group must exist there before its action is copied.
            If grouprow.ID = 0 Then
                ' Action fields are copied only when hue, bri, sat or ct differ, so the verbose
                ' log line marks a real change; AcceptChanges runs either way.
                If mylighttoused IsNot Nothing AndAlso
                   ((mylighttoused.state.hue <> grouprow.action.hue OrElse
                    mylighttoused.state.bri <> grouprow.action.bri OrElse
                    mylighttoused.state.sat <> grouprow.action.sat) OrElse
                    mylighttoused.state.ct <> grouprow.action.ct) Then

                    grouprow.action.hue = mylighttoused.state.hue
                    grouprow.action.bri = mylighttoused.state.bri
                    grouprow.action.sat = mylighttoused.state.sat
                    grouprow.action.ct = mylighttoused.state.ct

                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Group " & grouprow.Name & " has been updated", LogLevel.Verbose)
                End If
                grouprow.AcceptChanges()


                ' if on - set grouprow details
            Else
                ' Besides confirming the group, CheckGroupExists refreshes the row's state from
                ' the cache, and UpdateGroupDevice then reads all_on from that state.
                If CheckGroupExists(grouprow) Then
                    If (mylighttoused.state.hue <> grouprow.action.hue OrElse
                    mylighttoused.state.bri <> grouprow.action.bri OrElse
                    mylighttoused.state.sat <> grouprow.action.sat) OrElse
                    mylighttoused.state.ct <> grouprow.action.ct Then

                        grouprow.action.hue = mylighttoused.state.hue
                        grouprow.action.bri = mylighttoused.state.bri
                        grouprow.action.sat = mylighttoused.state.sat
                        grouprow.action.ct = mylighttoused.state.ct

                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Group " & grouprow.Name & " has been updated", LogLevel.Verbose)
                    End If
                    grouprow.AcceptChanges()
                Else
                    ' add warning to bridge cache
                    If Not LanvalinProperties.HourlyMessages.ContainsKey("UpdateGroups " + grouprow.Name + grouprow.ID) Then
                        ' The message key combines name and ID, so each missing group is reported
                        ' once until HourlyMessages drops the key.
                        LanvalinProperties.HourlyMessages.Add("UpdateGroups " + grouprow.Name + grouprow.ID, "Cannot find key for group " + grouprow.Name + " (id=" + grouprow.ID + ") was it removed from the bridge?")
                    End If
                End If
            End If
            'sync group switches with group state
            UpdateGroupDevice(grouprow, mylighttoused)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the row's ID in this bridge's cache, chosen by the instance's Philips flag. A
    ''' non-null cached group gives True, after its state is copied into the row when the row has no
    ''' state, on the first pass, or when all_on or any_on differ. A null entry queues an hourly
    ''' message and returns False; a missing key returns False with no message.
    ''' </summary>
    Public Function CheckGroupExists(grouprow As HueDataSet.MyGroupsTableRow) As Boolean
        '
        ' Is the group still in the grouptable -- it might have been removed from the bridge
        '
        If Philips Then
            Dim groups As Dictionary(Of String, Hue.Group)
            groups = LanvalinProperties.HueBridgeCaches(grouprow.BridgeSerial).groups
            ' this group associated with this light still exists on the bridge.
            Dim group As Hue.Group = Nothing
            If groups.TryGetValue(grouprow.ID, group) Then
                ' get the group attributes
                If group Is Nothing Then
                    If Not LanvalinProperties.HourlyMessages.ContainsKey("UpdateGroups " + grouprow.Name + grouprow.ID) Then
                        LanvalinProperties.HourlyMessages.Add("UpdateGroups " + grouprow.Name + grouprow.ID, "Group " + grouprow.Name + " (id=" + grouprow.ID + ") cannot be found on the bridge...was it removed from the bridge?")
                    End If
                    Return False
                Else
                    ' OrElse short-circuits, so CompareGroupstate never receives a null row state.
                    If grouprow.state Is Nothing OrElse
                    firstrun OrElse
                    CompareGroupstate(group.state, grouprow.state) Then
                        grouprow.state = group.state
                        grouprow.AcceptChanges()
                    End If

                    Return True
                End If
            End If
        Else
            Dim groups As Dictionary(Of String, DeCONZ.Group)
            groups = LanvalinProperties.DeConzBridgeCaches(grouprow.BridgeSerial).groups
            ' this group associated with this light still exists on the bridge.
            Dim group As DeCONZ.Group = Nothing
            If groups.TryGetValue(grouprow.ID, group) Then
                ' get the group attributes
                If group Is Nothing Then
                    If Not LanvalinProperties.HourlyMessages.ContainsKey("UpdateGroups " + grouprow.Name + grouprow.ID) Then
                        LanvalinProperties.HourlyMessages.Add("UpdateGroups " + grouprow.Name + grouprow.ID, "Group " + grouprow.Name + " (id=" + grouprow.ID + ") cannot be found on the bridge...was it removed from the bridge?")
                    End If
                    Return False
                Else
                    If grouprow.state Is Nothing OrElse
                    firstrun OrElse
                    CompareGroupstate(group.state, grouprow.state) Then
                        grouprow.state = group.state
                        ' deCONZ rows also take the cached action, which UpdateGroup may then
                        ' overwrite from the chosen light.
                        grouprow.action = group.action
                        grouprow.AcceptChanges()
                    End If

                    Return True
                End If
            End If
        End If
        ' group was not found
        Return False
    End Function

    ''' <summary>
    ''' Writes the group's on/brightness, hue, saturation and colour temperature values to the refs
    ''' stored on the row. Each value is written only when the current one differs, so unchanged
    ''' values cause no writes. Errors, such as a light with no state, are logged and end the
    ''' update.
    ''' </summary>
    Public Sub UpdateGroupDevice(GroupRow As HueDataSet.MyGroupsTableRow, lightrow As HueDataSet.MyLightsTableRow)
        Try
            Dim refgroup As Integer = GroupRow.Ref
            Dim refhue As Integer = GroupRow.RefHue
            Dim refsat As Integer = GroupRow.RefSat
            Dim refct As Integer = GroupRow.RefCT
            If GroupRow.state IsNot Nothing Then
                ' For deCONZ, all_on is recomputed from the light rows whenever any light is on.
                ' It starts True and turns False for any member that is off or whose row lookup
                ' fails, e.g. member 1 on and member 2 off give False.
                If GroupRow.MyBridgesTableRow.deCONZ AndAlso GroupRow.state.any_on = True Then
                    GroupRow.state.all_on = True
                    For Each lightid In GroupRow.Lights
                        Try
                            If LanvalinProperties.MyLightsTable.FindByBridgeSerialID(GroupRow.BridgeSerial, lightid).state.on = False Then GroupRow.state.all_on = False
                        Catch ex As Exception
                            GroupRow.state.all_on = False
                        End Try

                    Next
                End If
                ' The main ref shows brightness only when all lights are on, and the Off value
                ' otherwise; with DimPercentage the raw bri goes through ToPercentage first. So a
                ' group with one light off shows Off even though other lights are lit.
                If hs.DeviceValue(refgroup) <> If(GroupRow.state.all_on, If(LanvalinProperties.DimPercentage, ToPercentage(lightrow.state.bri), lightrow.state.bri), LanvalinEnums.LightsValues.Off) Then hs.SetDeviceValueByRef(refgroup, If(GroupRow.state.all_on, If(LanvalinProperties.DimPercentage, ToPercentage(lightrow.state.bri), lightrow.state.bri), LanvalinEnums.LightsValues.Off), True)
            End If
            ' Hue and saturation are written only for light types that support them, and each is
            ' checked on its own.
            If HueSatEnabled(lightrow.Type) AndAlso (hs.DeviceValue(refhue) <> lightrow.state.hue OrElse hs.DeviceValue(refsat) <> lightrow.state.sat) Then
                ' refresh RefHue
                If hs.DeviceValue(refhue) <> lightrow.state.hue Then hs.SetDeviceValueByRef(refhue, lightrow.state.hue, True)
                If hs.DeviceValue(refsat) <> lightrow.state.sat Then hs.SetDeviceValueByRef(refsat, lightrow.state.sat, True)
            End If
            ' CT is compared in the unit it is shown in: Kelvin through CT2Kelvin when ShowKelvin
            ' is set, otherwise the raw ct value.
            If CTEnabled(lightrow.Type) AndAlso hs.DeviceValue(refct) <> If(LanvalinProperties.ShowKelvin, ConvertColor.CT2Kelvin(lightrow.state.ct), lightrow.state.ct) Then
                If LanvalinProperties.ShowKelvin Then
                    hs.SetDeviceValueByRef(refct, ConvertColor.CT2Kelvin(lightrow.state.ct), True)
                Else
                    hs.SetDeviceValueByRef(refct, lightrow.state.ct, True)

                End If
            End If
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then
                Log("causing group::  " & GroupRow.Name, LogLevel.Verbose)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The first matching case sets the result, e.g. any_on True against False gives True. Both
    ''' arguments must be non-null because their fields are read directly.
    ''' </summary>
    Friend Function CompareGroupstate(ByVal State1 As State, ByVal state2 As State) As Boolean
        ' return true if all_on or any_on are different
        ' return false if all_on and any_on are the same
        CompareGroupstate = False
        Select Case True
            Case State1.all_on = Not state2.all_on
                CompareGroupstate = True
            Case State1.any_on = Not state2.any_on
                CompareGroupstate = True
        End Select
    End Function

    ''' <summary>
    ''' Builds a row from a Hue group, turning null refs into 0 and a null action into a blank
    ''' StateSet, then fills the rest through CompleteGroup, adds the row and commits it. Returns
    ''' True on success; any failure is logged and gives False.
    ''' </summary>
    Friend Shared Function AddGroup(Group As Hue.Group) As Boolean
        Dim changes = False
        Try
            Dim MyGroupTable = LanvalinProperties.MyGroupsTable
            Dim newgroup = MyGroupTable.NewMyGroupsTableRow
            newgroup.ID = Group.id
            newgroup.BridgeSerial = Group.BridgeSerial
            newgroup.Name = Group.name
            newgroup.Ref = If(Group.ref, 0)
            newgroup.RefHue = If(Group.refHue, 0)
            newgroup.RefSat = If(Group.refSat, 0)
            newgroup.RefCT = If(Group.refCT, 0)
            ' Uniqueid is kept only for Hue groups, and GetLightSource matches light rows against
            ' it.
            newgroup.Uniqueid = Group.uniqueid
            newgroup.action = If(Group.action, New StateSet())
            CompleteGroup(newgroup, Group)
            MyGroupTable.AddMyGroupsTableRow(newgroup)
            newgroup.AcceptChanges()
            changes = True
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("hue Group Added: " & newgroup.Name, LogLevel.Verbose)
        Catch ex As Exception
            Log("AddGroup: Error " & ex.Message, LogLevel.Normal)
            Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        Return changes
    End Function

    ''' <summary>
    ''' Works like the Hue overload but sets no Uniqueid, so GetLightSource's Uniqueid filter does
    ''' not match deCONZ rows.
    ''' </summary>
    Friend Shared Function AddGroup(Group As DeCONZ.Group) As Boolean
        Dim changes = False
        Try
            Dim MyGroupTable = LanvalinProperties.MyGroupsTable
            Dim newgroup = MyGroupTable.NewMyGroupsTableRow
            newgroup.ID = Group.id
            newgroup.BridgeSerial = Group.BridgeSerial
            newgroup.Name = Group.name
            newgroup.Ref = If(Group.ref, 0)
            newgroup.RefHue = If(Group.refHue, 0)
            newgroup.RefSat = If(Group.refSat, 0)
            newgroup.RefCT = If(Group.refCT, 0)
            newgroup.action = If(Group.action, New StateSet())
            CompleteGroup(newgroup, Group)
            MyGroupTable.AddMyGroupsTableRow(newgroup)
            newgroup.AcceptChanges()
            changes = True
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("deCONZ Group Added: " & newgroup.Name, LogLevel.Verbose)
        Catch ex As Exception
            Log("AddGroup: Error " & ex.Message, LogLevel.Normal)
            Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        Return changes
    End Function

    ''' <summary>
    ''' Copies the fields the bridge can change; the name and device refs are left for callers to
    ''' set.
    ''' </summary>
    Friend Shared Sub CompleteGroup(ByRef GroupRow As HueDataSet.MyGroupsTableRow, group As Hue.Group)
        GroupRow.Lights = group.lights
        GroupRow.Type = group.type
        GroupRow._class = group.class
        GroupRow.Modelid = group.modelid
        GroupRow.state = group.state
    End Sub

    ''' <summary>
    ''' deCONZ groups carry no model id here, so only lights, type, class and state are copied.
    ''' </summary>
    Friend Shared Sub CompleteGroup(ByRef GroupRow As HueDataSet.MyGroupsTableRow, group As DeCONZ.Group)
        GroupRow.Lights = group.lights
        GroupRow.Type = group.type
        GroupRow._class = group.class
        GroupRow.state = group.state
    End Sub

    ''' <summary>
    ''' Maps any of a group's refs (main, brightness, hue, saturation or CT) to the group's main
    ''' Ref, e.g. passing a group's RefHue returns its Ref. Returns 0 when no row matches; with
    ''' several matches, the first row wins.
    ''' </summary>
    Friend Shared Function CheckRefGroup(ref) As Integer
        Dim RowsGroup As HueDataSet.MyGroupsTableRow() = LanvalinProperties.MyGroupsTable.Select("Ref=" & ref & " Or RefBri=" & ref & " Or RefHue=" & ref & " Or RefSat=" & ref & " OR RefCT=" & ref)
        If RowsGroup.Count > 0 Then
            Return RowsGroup(0).Ref
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' First throws when no row has this Ref, so callers must pass a Ref that belongs to a group.
    ''' </summary>
    Friend Shared Function GetGroupRowByRef(ref As Integer) As HueDataSet.MyGroupsTableRow
        Return LanvalinProperties.MyGroupsTable.Select("Ref=" & ref).First
    End Function

    Friend Shared Function GetGroupByName(name As String) As HueDataSet.MyGroupsTableRow
        ' Single quotes are doubled for the filter literal, e.g. Kid's Room becomes Kid''s Room,
        ' so an apostrophe does not end the string inside Select.
        Dim filtername = Replace(name, "'", "''")
        If LanvalinProperties.MyGroupsTable.Select("Name='" & filtername & "'").Count > 0 Then
            Return LanvalinProperties.MyGroupsTable.Select("Name='" & filtername & "'").First
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the group on the same bridge whose Uniqueid equals the first two dash-separated parts
    ''' of the light's LuminaireUniqueID, e.g. AA-BB-03 matches AA-BB. Returns Nothing when no row
    ''' matches, because the exception from First is caught.
    ''' </summary>
    Friend Shared Function GetLightSource(Lightrow As HueDataSet.MyLightsTableRow) As HueDataSet.MyGroupsTableRow
        Dim ids = Lightrow.LuminaireUniqueID.Split("-")
        Dim grouprow As HueDataSet.MyGroupsTableRow
        Dim uniqueid = ids(0) + "-" + ids(1)
        Try
            grouprow = LanvalinProperties.MyGroupsTable.Select("bridgeserial='" + Lightrow.BridgeSerial + "' AND Uniqueid = '" + uniqueid + "'").First()
        Catch ex As Exception
            grouprow = Nothing
        End Try
        Return grouprow
    End Function

    ''' <summary>
    ''' Adds a local placeholder row with ID 'new' for the bridge's supplier type; UpdateGroups and
    ''' the count in InitialGroups skip it. Only one placeholder may exist per bridge, so a second
    ''' call warns and returns False until the first one is completed.
    ''' </summary>
    Friend Shared Function CreateGroup(BridgeSerial As String, Name As String) As Boolean
        Dim hueGroup As New Hue.Group
        Dim deconzgroup As New DeCONZ.Group
        ' Any supplier other than "Philips" takes the deCONZ path.
        If BridgeSupplier(BridgeSerial) = "Philips" Then
            Dim grouprow As Hue.Group = New Hue.Group
            grouprow.BridgeSerial = BridgeSerial
            grouprow.name = Name
            grouprow.type = "Lightgroup"
            grouprow.id = "new"
            If LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(BridgeSerial, grouprow.id) IsNot Nothing Then
                Log("There is a new group still waiting to be completed, please complete this group first", LogLevel.Warning)
                Return False
            End If
            AddGroup(grouprow)
        Else
            Dim grouprow As DeCONZ.Group = New DeCONZ.Group
            grouprow.BridgeSerial = BridgeSerial
            grouprow.name = Name
            grouprow.type = "Lightgroup"
            grouprow.id = "new"
            If LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(BridgeSerial, grouprow.id) IsNot Nothing Then
                Log("There is a new group still waiting to be completed, please complete this group first", LogLevel.Warning)
                Return False
            End If
            AddGroup(grouprow)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Renames the row, cutting the name to 32 characters, e.g. a 40-character name keeps its first
    ''' 32. The device and the bridge are renamed only for a completed group with a device Ref;
    ''' group 0 is renamed on its device but not on the bridge.
    ''' </summary>
    Friend Shared Sub RenameGroup(idkey As IDKey, NewName As String)
        Dim mygroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(idkey.BridgeSerial, idkey.ID)
        If NewName.Length > 32 Then
            NewName = NewName.Substring(0, 32)
            Log("Length of new name for group is too long, using " + NewName, LogLevel.Normal)
        End If
        mygroup.Name = NewName

        ' Placeholder rows, and rows without a device, change only in the table.
        If mygroup.ID <> "new" And mygroup.Ref <> 0 Then
            ' update hs name
            Dim groupdevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(mygroup.Ref)
            RenameDevice(groupdevice, NewName)
            If mygroup.ID <> "0" Then BridgeApi.GroupRename(idkey, NewName)
        End If

        Log("Group " + idkey.ID + " renamed to " + NewName, LogLevel.Normal)
    End Sub


    ''' <summary>
    ''' Removes the associated devices before the group device itself. Any exception ends the
    ''' method and is logged.
    ''' </summary>
    Friend Shared Sub DeleteGroup(BridgeSerial As String, ID As String, Optional AlsoBridge As Boolean = True)
        ' delete in hue bridge

        ' deconstruct lights
        Dim mygroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(BridgeSerial, ID)


        Try
            If mygroup IsNot Nothing AndAlso mygroup.ID <> "new" Then

                ' When no device has this Ref, device removal is skipped, but the row is still
                ' deleted below.
                Dim groupdevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(mygroup.Ref)
                If groupdevice IsNot Nothing Then
                    Dim associatedlights() As Integer = groupdevice.AssociatedDevices(hs)
                    For Each associatedlight In associatedlights
                        hs.DeleteDevice(associatedlight)
                    Next
                    hs.DeleteDevice(mygroup.Ref)
                End If

            End If
            ' Reconciliation in InitialGroups passes False; the default True also deletes the
            ' group on the bridge.
            If AlsoBridge Then BridgeApi.GroupDelete(BridgeSerial, ID)
            Log("Group " + mygroup.Name + " devices have been cleared", LogLevel.Normal)


            ' Delete marks the row, and the following AcceptChanges removes it from the table for
            ' good.
            mygroup.Delete()

            ' delete from GroupsTable

            mygroup.AcceptChanges()
        Catch ex As Exception
            Log("DeleteGroup: Error " & ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
    End Sub


End Class
