''' <summary>
''' Stores lighting scenes as rows of a shared scenes data table and turns them back into Scene
''' objects that can be run on the bridges. CheckSceneVersion reads the rows whose Version differs
''' from Sceneversion, rebuilds each through RowtoScene, upgrades older ones in place and writes
''' them back through SQLiteFunctions.UpdateSceneDB. AddScene, GetGroups, GetScenes and GetScene
''' work on that same table. A Scene holds a keyed collection of SceneDetail entries, and
''' Scene.Execute runs them in turn. SceneDetail.Execute builds one state set from a preset or from
''' its own stored values and sends it to each listed light or group through BridgeApi.SetState.
''' </summary>
Friend NotInheritable Class MyScenes
    ''' <summary>
    ''' Current scene format; CheckSceneVersion picks up rows stored with any other Version.
    ''' </summary>
    Friend Const Sceneversion As Integer = 3
    Friend Shared Sub CheckSceneVersion()
        Dim detail As New SceneDetail
        Dim Scenes As New Dictionary(Of String, Scene)
        ' Makes sure the upgrade notice is logged once, on the first scene that actually needs
        ' upgrading.
        Dim first As Boolean = False

        Try
            ' The filter compares Version as text, so rows stored as 3 are skipped and all lower
            ' or higher values are returned; the branch below decides what to do with each.
            Dim results As DataRow() = LanvalinProperties.MyScenesTable.Select("Version <>'" & Sceneversion & "'")
            For i As Integer = 0 To results.Length - 1 Step 1
                Dim MyRow As HueDataSet.MyScenesTableRow = results(i)
                Dim tmpscene As Scene = RowtoScene(MyRow.Name)
                ' Only older scenes are upgraded; a stored version above Sceneversion falls to the
                ' warning branch.
                If tmpscene.Version < Sceneversion Then
                    If Not first Then
                        utils.Log("Upgrading Scenes version to " & Sceneversion, utils.LogLevel.Normal)
                        first = True
                    End If
                    ' Scenes below version 2 that have an empty group get a fixed placeholder
                    ' group name.
                    If tmpscene.Group = "" And tmpscene.Version < 2 Then
                        tmpscene.Group = "Unknown group"
                    End If
                    ' Version 3 stores each target as a bridge serial plus ID, and plain IDs can
                    ' only be tied to a bridge when exactly one bridge is registered; with several
                    ' bridges the scene keeps its old version and an error is logged.
                    If tmpscene.Version < 3 And MyBridges.GetRegisteredBridges.Count = 1 Then
                        'code for multibridge version               
                        Dim brserial As String = MyBridges.GetRegisteredBridges(0).BridgeSerial
                        ' A new collection is built instead of editing SceneSet while its Keys are
                        ' being enumerated.
                        Dim hscoll As New classes.hsCollection
                        ' With an empty serial the ID sets stay as they are, but the version is
                        ' still raised to 3 below.
                        If brserial <> "" Then
                            For Each key As String In tmpscene.SceneSet.Keys
                                detail = tmpscene.SceneSet(key)
                                Dim myIDsets As New ArrayList
                                ' For example, a detail with IDs "1" and "4" on bridge serial S
                                ' becomes the two IDKey entries (S, "1") and (S, "4").
                                For Each ID As String In detail.IDSet
                                    Dim myidkey As New HueTools.IDKey
                                    myidkey.BridgeSerial = brserial
                                    myidkey.ID = ID
                                    myIDsets.Add(myidkey)
                                Next
                                ' Plain ID strings are replaced by IDKey values, which is the form
                                ' SceneDetail.Execute expects when it iterates IDSet.
                                detail.IDSet = myIDsets
                                hscoll.Add(detail, key)
                            Next
                            tmpscene.SceneSet = hscoll
                        End If
                        tmpscene.Version = 3
                    ElseIf tmpscene.Version < 3 Then
                        utils.Log("CheckSceneVersion Error: the plugin cannot upgrade scenes from version " & tmpscene.Version & " to " & 3 & " due to the presence of multiple bridges. Please contact plugin owner for help", utils.LogLevel._Error)
                    End If
                    ' Saved for every older scene, including the multi-bridge case, where at most
                    ' the group may have changed.
                    SQLiteFunctions.UpdateSceneDB(tmpscene, "", False)
                Else
                    ' Reached only for versions above Sceneversion, which are reported and left as
                    ' stored.
                    If tmpscene.Version <> Sceneversion Then utils.Log("Unhandled scene version upgrade discovered-old:" & tmpscene.Version & " for " & tmpscene.Name, utils.LogLevel.Warning)
                End If

            Next
        Catch ex As Exception
            ' An exception stops the check for all remaining scenes, and only its message is
            ' logged.
            utils.Log(ex.Message, utils.LogLevel._Error)
        End Try
    End Sub
    'update or create scene in sql
    Friend Shared Function AddScene(ByVal scene As Scene) As Boolean
        Dim Success As Boolean = False
        Try
            ' A new row is always added; any exception from the table, such as a rejected
            ' duplicate name, is caught and gives a False result.
            Dim NewRow As HueDataSet.MyScenesTableRow = LanvalinProperties.MyScenesTable.NewMyScenesTableRow
            NewRow.Name = scene.Name
            NewRow.Group = scene.Group
            NewRow.Version = scene.Version
            NewRow.SceneSet = scene.SceneSet
            LanvalinProperties.MyScenesTable.AddMyScenesTableRow(NewRow)

            ' AcceptChanges marks the new row as unchanged, so no pending insert is left in the
            ' table.
            LanvalinProperties.MyScenesTable.AcceptChanges()
            Success = True
        Catch ex As Exception
            ' The failure is only logged when verbose tracing is on.
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(ex.Message, utils.LogLevel.Verbose)
        End Try
        Return Success
    End Function
    'return a list of all groups
    Friend Shared Function GetGroups() As List(Of String)
        Dim GroupList As New List(Of String)

        ' ToTable with distinct set to True over the default view gives one row per distinct Group
        ' value.
        Dim myview As DataTable = LanvalinProperties.MyScenesTable.DefaultView.ToTable(True, "Group")
        For Each Row As DataRow In myview.Rows
            GroupList.Add(Row("Group"))
        Next
        ' Sorted with the default string comparer, so the result does not depend on the table's
        ' row order.
        GroupList.Sort()
        Return GroupList
    End Function
    'return all scene names of a group
    Friend Shared Function GetScenes(ByVal Group As String) As Array
        ' Single quotes are doubled so that a group name containing an apostrophe does not break
        ' the filter; the rows come back ordered by Name.
        Dim MySceneArray() As DataRow = LanvalinProperties.MyScenesTable.Select("Group='" & Replace(Group, "'", "''") & "'", "Name ASC").ToArray
        Return MySceneArray
    End Function
    'return scene
    Friend Shared Function GetScene(ByVal SceneName As String) As HueDataSet.MyScenesTableRow
        ' Gives Nothing when no row has that name.
        Return LanvalinProperties.MyScenesTable.FindByName(SceneName)
    End Function
    'load scene from db
    Friend Shared Function RowtoScene(ByVal SceneName As String) As Scene
        ' An unknown name gives Nothing, which the callers check for.
        Dim MyDataRow As HueDataSet.MyScenesTableRow = GetScene(SceneName)
        If MyDataRow Is Nothing Then Return Nothing
        Dim scene As New Scene
        scene.Group = MyDataRow.Group
        scene.Name = MyDataRow.Name
        scene.Version = MyDataRow.Version
        scene.BridgeScene = MyDataRow.BridgeScene
        scene.SceneSet = MyDataRow.SceneSet
        Return scene
    End Function
End Class

''' <summary>
''' One named scene, holding its group, format version, bridge scene string and the SceneDetail
''' entries that Execute runs.
''' </summary>
<Serializable()> Friend Class Scene
    Friend Name As String = ""
    Friend Group As String = ""
    Friend Version As Integer = 0
    ''' <summary>
    ''' Keyed collection of SceneDetail values; CheckSceneVersion rebuilds it under the same keys.
    ''' </summary>
    Friend SceneSet As New classes.hsCollection
    Friend BridgeScene As String = ""

    ''' <summary>
    ''' Runs the details one after another in the collection's key order; an exception stops the
    ''' remaining details and is logged, and True is returned either way.
    ''' </summary>
    Friend Function Execute(Optional ByVal TransitionTime As Integer = 0) As Boolean
        Dim mydetail As SceneDetail
        Try
            For Each scenesetting As String In SceneSet.Keys
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("Execute: scenesetting " & scenesetting & " " & TimeOfDay, utils.LogLevel.Verbose)
                mydetail = SceneSet(scenesetting)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("starting sceneset " & scenesetting & " " & TimeOfDay, utils.LogLevel.Verbose)
                mydetail.Execute(TransitionTime)
            Next
        Catch ex As Exception
            utils.Log("Scene: " & ex.Message, utils.LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
        End Try
        Return True
    End Function
End Class

''' <summary>
''' One part of a scene: a state sent to the lights or groups in IDSet, taken either from a named
''' preset or from the stored values selected by ColourMethod.
''' </summary>
<Serializable()> Friend Class SceneDetail
    ''' <summary>
    ''' True targets individual lights; False or Nothing targets groups, because a Nothing nullable
    ''' counts as False in an If test.
    ''' </summary>
    Friend LightAction As Boolean?
    ''' <summary>
    ''' From version 3 on it holds HueTools.IDKey values, and Execute casts each element to that
    ''' type.
    ''' </summary>
    Friend IDSet As New ArrayList
    Friend PresetName As String
    Friend ColourMethod As ColorMethod = ColorMethod.HueSat
    Friend StateSet As New StateSet

    Friend Function Execute(Optional ByVal TransitionTime As Integer = 0) As Boolean
        ' A fresh state set is used so that only the fields picked below are sent, not every field
        ' of the stored StateSet.
        Dim myStateSet As New StateSet
        Dim APISubType As LanvalinEnums.ApiSubTypes
        Dim Ok As Boolean = True
        Try
            'retrieve stateset
            If PresetName <> "" Then
                ' A preset supplies the colour; transition, effect, alert, bri and on are still
                ' set from the scene's own values below.
                myStateSet = MyPresets.PresetStateSet(PresetName)
            Else
                ' Only the fields of the chosen method are copied, so a scene set to Whites sends
                ' ct but not any stored hue or sat.
                Select Case ColourMethod
                    Case ColorMethod.CieColorSpace
                        myStateSet.xy = StateSet.xy
                    Case ColorMethod.Whites
                        myStateSet.ct = StateSet.ct
                    Case ColorMethod.HueSat
                        myStateSet.hue = StateSet.hue
                        myStateSet.sat = StateSet.sat
                    Case ColorMethod.BrightOnly
                        'nothing needs to happen :-)                       
                End Select
            End If

            ' A non-zero caller value wins; otherwise the stored value is used only if it is
            ' positive. For example, Execute(10) with a stored 4 sends 10, and Execute() with a
            ' stored 4 sends 4.
            If TransitionTime <> 0 Then
                myStateSet.transitiontime = TransitionTime
            Else
                If StateSet.transitiontime > 0 Then myStateSet.transitiontime = StateSet.transitiontime
            End If

            ' These lines overwrite whatever the preset gave for effect, alert and brightness.
            myStateSet.effect = StateSet.effect
            myStateSet.alert = StateSet.alert
            myStateSet.bri = StateSet.bri


            'apply to all selected lights 
            If LightAction Then
                APISubType = LanvalinEnums.ApiSubTypes.Light
            Else
                APISubType = LanvalinEnums.ApiSubTypes.Group
            End If
            ' myStateSet is shared across targets, so on, xy, hue and sat changes made for one
            ' target carry over to later ones.
            For Each TargetKey As HueTools.IDKey In IDSet
                Ok = True
                ' Targets on a bridge serial that is not in the bridges table are skipped with a
                ' warning.
                If LanvalinProperties.MyBridgesTable.FindByBridgeSerial(TargetKey.BridgeSerial) IsNot Nothing Then
                    ' When the scene stores no on value, on is forced to True for a target that is
                    ' off so the new state shows.
                    If IsNothing(StateSet.on) Then
                        Try
                            'when lightset is a group, we could have a situation in which the lights are off, but to retrieve the right
                            'color state we need to retrieve it from another light and calculate the xy
                            If LightAction Then
                                Dim myLamp As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(TargetKey.BridgeSerial, TargetKey.ID)
                                If myLamp.state.on = False Then myStateSet.on = True
                                ' Lamps that accept xy but not hue get hue and sat converted to
                                ' xy, with missing hue, sat or bri filled from the lamp's current
                                ' state; hue and sat are then cleared so that only xy is sent.
                                If Not myLamp.LampTypesTableRow.HueEnabled And myLamp.LampTypesTableRow.xyEnabled Then
                                    If myStateSet.hue IsNot Nothing OrElse myStateSet.sat IsNot Nothing Then
                                        Dim hue As Integer = If(myStateSet.hue, myLamp.state.hue)
                                        Dim sat As Integer = If(myStateSet.sat, myLamp.state.sat)
                                        Dim bri As Integer = If(myStateSet.bri, myLamp.state.bri)
                                        Dim conversion As New ConvertColor(hue, sat, bri, True, "C")
                                        myStateSet.xy = conversion.xy
                                        myStateSet.hue = Nothing
                                        myStateSet.sat = Nothing
                                    End If
                                End If
                            Else
                                Dim startgroup As HueDataSet.MyGroupsTableRow = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(TargetKey.BridgeSerial, TargetKey.ID)
                                If startgroup IsNot Nothing Then
                                    For Each lightid As Object In startgroup.Lights
                                        Dim myLamp As HueDataSet.MyLightsTableRow = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(TargetKey.BridgeSerial, CStr(lightid))
                                        ' A member lamp with no state yet gets an empty State, and
                                        ' the group is switched on.
                                        If myLamp.state Is Nothing Then
                                            myLamp.state = New State
                                            myStateSet.on = True
                                        End If
                                        If myLamp.state.on = False Then myStateSet.on = True
                                        ' Once one xy-only lamp has cleared hue and sat, later
                                        ' lamps in the same group skip the conversion because both
                                        ' values are Nothing.
                                        If Not myLamp.LampTypesTableRow.HueEnabled And myLamp.LampTypesTableRow.xyEnabled Then
                                            If myStateSet.hue IsNot Nothing OrElse myStateSet.sat IsNot Nothing Then
                                                Dim hue As Integer = If(myStateSet.hue, myLamp.state.hue)
                                                Dim sat As Integer = If(myStateSet.sat, myLamp.state.sat)
                                                Dim bri As Integer = If(myStateSet.bri, myLamp.state.bri)
                                                Dim conversion As New ConvertColor(hue, sat, bri, True, "C")
                                                myStateSet.xy = conversion.xy
                                                myStateSet.hue = Nothing
                                                myStateSet.sat = Nothing
                                            End If
                                        End If
                                    Next
                                Else
                                    utils.Log("Execute: Scene is containing invalid group references!! Please correct in the creativity pages?", utils.LogLevel.Warning)
                                    Ok = False
                                End If
                            End If
                        Catch ex As Exception
                            ' Any failure here, such as a light ID that is not found, skips only
                            ' this target, because Ok is False.
                            utils.Log("Execute: Scene is containing invalid light references!! Please correct in the creativity pages?", utils.LogLevel.Warning)
                            utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
                            Ok = False
                        End Try

                    Else
                        'copy on switch if it exists
                        myStateSet.on = StateSet.on
                    End If
                    If Ok Then
                        BridgeApi.SetState(APISubType, TargetKey, myStateSet)
                    End If
                Else
                    utils.Log("Scene is containing invalid references!! Please correct in the creativity pages?", utils.LogLevel.Warning)
                End If
            Next
        Catch ex As Exception
            ' An exception outside the inner handler stops all remaining targets.
            utils.Log("Scenedetail: " & ex.Message, utils.LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.DisplayObjectInfo(myStateSet), utils.LogLevel.Verbose)
        End Try
        myStateSet = Nothing
        ' Always True, whether or not targets were skipped.
        Return True
    End Function
End Class
