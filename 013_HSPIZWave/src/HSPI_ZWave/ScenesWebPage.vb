Option Explicit On
Imports System.Text
Imports System.Web
Imports System.Web.HttpUtility
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports System.Threading
Imports System.Web.UI.HtmlControls
Imports System.Collections.Concurrent
Imports HSPI_ZWave.Web_UI_Util


Namespace HSPI_ZWave
''' <summary>
''' Server-side page for creating, editing, deleting and deploying Z-Wave scenes. postBackProc
''' applies posted form changes and leaves messages in gLastSceneError. GetPagePlugin then renders
''' the form and shows and clears those messages. The form field names that GetPagePlugin emits
''' (scene_level_&lt;ref&gt;, delete_device_&lt;ref&gt;, FanMode_&lt;ref&gt;, Mode_&lt;ref&gt;,
''' Setpoint_&lt;ref&gt;, got_incontroller and so on) are the same keys postBackProc parses, so a
''' rename on one side must be matched on the other.
''' </summary>
Public Class ScenesWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' Keyed by the user name passed to both page methods, holding the last home ID that resolved
    ''' to a network for that user. GetPagePlugin falls back to it when its query string carries no
    ''' network. Entries are replaced by Remove followed by Add, because SortedList.Add throws on a
    ''' key that is already present.
    ''' </summary>
    Dim UserHomeIDs As New SortedList
    ''' <summary>
    ''' Keyed by user name, holding the last scene name that user selected or created. GetPagePlugin
    ''' uses it to reselect that scene when the query string has no Select_Scene. It is replaced the
    ''' same way as UserHomeIDs.
    ''' </summary>
    Dim UserSceneNames As New SortedList

    ''' <summary>
    ''' One message buffer per page object, not per user. postBackProc either replaces it with a
    ''' single validation error or appends HTML fragments (device, event and deploy results) to it.
    ''' The next GetPagePlugin call renders it inside an error div and then resets it to empty, so
    ''' each message is shown once.
    ''' </summary>
    Dim gLastSceneError As String = ""

    Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Handles every form post for the page. It makes several ordered passes over the posted pairs:
    ''' first the network, then names and action flags, then per-device level and delete keys, then
    ''' thermostat fields. It then validates the combination of flags, looks up the scene, runs at
    ''' most one of add, rename or delete, applies device-level changes, and optionally redeploys.
    ''' Every path after the network is found converges on the SceneEnd label, which persists the
    ''' scene and may run a test. The result of the base postBackProc is always returned.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Dim parts As Collections.Specialized.NameValueCollection
        ' ParseQueryString decodes the URL-encoded body into a NameValueCollection. Repeated keys
        ' come back as one comma-joined value, so a name posted twice reaches the code below as
        ' "a,b".
        parts = HttpUtility.ParseQueryString(data)
        ' The periodic time-update post is passed straight to the base class, and none of the
        ' scene logic runs for it.
        If parts("action") = "updatetime" Then
            Return MyBase.postBackProc(page, data, user, userRights)
        End If
        Dim key As String = ""
        Dim value As String = ""


        Dim theNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim homeID As String = ""

        Dim theDevices As List(Of clsZWaveDevice) = Nothing

        Dim selectSceneName As String = ""
        Dim addSceneName As String = ""

        ' Collects one entry per scene_level_<ref> key in posting order. The queue is drained only
        ' after the target scene has been looked up, so levels for devices not in that scene are
        ' dropped at that point.
        Dim queue_ZWChange As New ConcurrentQueue(Of ZWSChangeDevice)
        ' Merges the three thermostat fields of one device into a single ZWSChangeTherm under the
        ' key "K" plus the device reference. For example, FanMode_42=1 and Setpoint_42=70 both
        ' update the entry under "K42", which ends up holding fan mode 1 and setpoint 70.
        Dim hash_ZWChangeTherm As New SortedList
        Dim one_ZWChangeTherm As ZWSChangeDevice = Nothing


        ' Default ramp value 255 matches the "Device Default" entry of the ramp drop list. The
        ' Save branch copies ZW_Ramp and ZW_IncludeHS onto the scene without checking whether they
        ' were posted, so a save whose post lacks scene_ramprate or scene_includehs stores these
        ' defaults (255 and True).
        Dim ZW_Ramp As Integer = 255
        Dim ZW_IncludeHS As Boolean = True

        ' Action flags set by the parsing passes. The validation chain and the add, rename, delete
        ' and device branches below test them in a fixed order, and each of those branches ends
        ' with a jump to SceneEnd once it has acted.
        Dim SCENE_Add As Boolean = False
        Dim SCENE_Save As Boolean = False
        Dim SCENE_Rename As Boolean = False
        Dim DEVICE_Add As Boolean = False
        Dim DEVICESC_Level As Boolean = False
        Dim SCENET_Therm As Boolean = False
        Dim DEVICE_Delete As Boolean = False
        Dim SCENE_rename_Del As Boolean = False
        ' The device reference parsed from a delete_device_<ref> key. If several such keys arrive,
        ' the last one parsed is the one removed.
        Dim SCENE_Delete_dvRef As Integer = 0
        Dim ZW_dvRef As Integer = 0
        Dim ZW_Level_Add As Integer = 0
        Dim ZW_Modify As Boolean = False
        Dim SCENE_Save_Prog As Boolean = False
        ' Scene numbers from the home_scene_number and aspire_scene_number drop lists. A value of
        ' 0, which is also what a failed conversion produces, means "not supplied": every later
        ' write is guarded by a greater-than-zero test.
        Dim ZW_SceneNum As Integer = 0
        Dim ZW_SceneNum_Aspire As Integer = 0
        Dim SCENE_IncludeHS As Boolean = False
        Dim SCENE_Ramp As Boolean = False
        Dim DeviceIsInScene As Boolean = False

        Dim updateEvent As EvACT_ZWAVE = Nothing
        Dim trigActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo
        Dim data_out As Byte() = Nothing
        Dim ret_out As String = ""

        ' Starts True before the rename's event scan and drops to False when any matching event
        ' action fails to update. Only while it stays True is the scene itself removed and
        ' re-added under the new name.
        Dim EPAU_OK As Boolean = False

        Dim theScene As clsZWScene = Nothing
        Dim theSceneData As clsZWSceneData = Nothing

        '******************************************************************************************************
        '*********************************************** Global Options ***************************************
        '******************************************************************************************************

        For t As Integer = 0 To parts.Count - 1
            ' First pass: only the network key matters. It must resolve before anything else,
            ' because every later step needs a network object. If several network keys resolve,
            ' the last one wins.
            key = parts.GetKey(t)
            value = parts(key).Trim
            If key Is Nothing Then Continue For
            If String.IsNullOrEmpty(key.Trim) Then Continue For
            If (key = "action" And value = "updatetime") Then Continue For

            If Util.StringIsNullOrEmpty(key) = False Then
                Select Case key.Trim.ToLower
                    Case "network", "homeid"
                        homeID = value.Trim.ToUpper
                        If homeID Is Nothing Then homeID = ""
                        If String.IsNullOrEmpty(homeID.Trim) = False Then
                            ' Only an eight-character ID is looked up. Any other length leaves
                            ' theNetwork as it was, so a bad value never clears a network already
                            ' found by an earlier key.
                            If homeID.Trim.Length = 8 Then
                                theNetwork = Nothing
                                Try
                                    theNetwork = DM.Network_Get_30(homeID)
                                Catch ex As Exception
                                    theNetwork = Nothing
                                End Try
                                If theNetwork IsNot Nothing Then
                                    ' The network is remembered per user for later page renders,
                                    ' and a REFRESH page command is queued so the page reloads
                                    ' with the new network.
                                    Try : UserHomeIDs.Remove(user) : Catch : End Try
                                    Try : UserHomeIDs.Add(user, homeID) : Catch : End Try
                                    Me.pageCommands.Add("REFRESH", "TRUE")
                                End If
                            End If
                        End If
                End Select
            End If
        Next
        ' When no posted key names a resolvable network, no scene work is done. Unlike
        ' GetPagePlugin, this method does not fall back to UserHomeIDs, so every scene post has to
        ' carry the network field.
        If (theNetwork Is Nothing) Then
            Return MyBase.postBackProc(page, data, user, userRights)
        End If

        selectSceneName = ""
        ' Second pass: scene names, scene numbers and button flags. The order of keys in the post
        ' matters. scene_name and select_scene are taken only while no name has been set yet, so
        ' the first one wins; scene_name_add and delete_scene_name overwrite unconditionally.
        For t As Integer = 0 To parts.Count - 1
            key = parts.GetKey(t)
            value = parts(key).Trim
            If Not key Is Nothing Then
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                Select Case key.Trim.ToLower
                    Case "scene_name", "select_scene"
                        If (selectSceneName.Trim = "") Then
                            'take the scense name provided.
                            If (value.Trim <> "") Then
                                selectSceneName = value.Trim
                                ' Single and double quotes are stripped from every accepted scene
                                ' name, so stored names never contain either character.
                                selectSceneName = selectSceneName.Replace("'", "")
                                Dim quoter As Byte = 34
                                selectSceneName = selectSceneName.Replace("""", "")
                                If Not String.IsNullOrEmpty(selectSceneName.Trim) Then
                                    ' Remembers the chosen scene per user so the next render
                                    ' reselects it.
                                    Try : UserSceneNames.Remove(user) : Catch : End Try
                                    Try : UserSceneNames.Add(user, selectSceneName) : Catch : End Try
                                End If
                            End If
                        End If
                    Case "home_scene_number"
                        Try
                            ' A non-numeric value becomes 0, which later code treats as "no scene
                            ' number chosen".
                            ZW_SceneNum = Convert.ToInt32(value.Trim)
                        Catch ex As Exception
                            ZW_SceneNum = 0
                        End Try
                    Case "aspire_scene_number"
                        Try
                            ZW_SceneNum_Aspire = Convert.ToInt32(value.Trim)
                        Catch ex As Exception
                            ZW_SceneNum_Aspire = 0
                        End Try
                    Case "scene_device_add"
                        Try
                            ' DEVICE_Add is raised only when the posted value is a number. The
                            ' blank first entry of the device drop list therefore adds nothing.
                            If Integer.TryParse(value, ZW_dvRef) = True Then DEVICE_Add = True
                        Catch ex As Exception

                        End Try
                    ' Raises DEVICE_Add without a reference. The add step still needs ZW_dvRef
                    ' greater than zero, so this key alone adds no device.
                    Case "add_device"
                        DEVICE_Add = True
                    Case "scene_level_add"
                        ' Level given to a newly added device; it stays 0 unless posted.
                        ZW_Level_Add = Convert.ToInt32(value.Trim)
                    ' A non-empty value in the create box both selects that name and requests
                    ' creation. The name is also remembered for the user even if creation later
                    ' fails validation.
                    Case "scene_name_add"
                        If value.Trim <> "" Then
                            selectSceneName = value.Trim
                            selectSceneName = selectSceneName.Replace("'", "")
                            selectSceneName = selectSceneName.Replace("""", "")
                            If Not String.IsNullOrEmpty(selectSceneName.Trim) Then
                                Try : UserSceneNames.Remove(user) : Catch : End Try
                                Try : UserSceneNames.Add(user, selectSceneName) : Catch : End Try
                            End If
                            SCENE_Add = True
                        End If
                    ' The new name for a rename is kept separately in addSceneName, while
                    ' selectSceneName keeps the old name. Both are needed later to find the scene
                    ' and to update references to it.
                    Case "scene_name_rename"
                        If (value.Trim <> "") Then
                            addSceneName = value.Trim
                            addSceneName = addSceneName.Replace("'", "")
                            addSceneName = addSceneName.Replace("""", "")
                            SCENE_Rename = True
                        End If
                    ' The delete button carries no name itself. The scene to delete comes from the
                    ' hidden delete_scene_name field that GetPagePlugin writes next to the button.
                    Case "delete"
                        SCENE_rename_Del = True
                    Case "delete_scene_name"
                        selectSceneName = value.Trim
                    ' SCENE_Ramp marks an explicit ramp choice so it can be applied to the found
                    ' scene before any other branch runs.
                    Case "scene_ramprate"
                        ZW_Ramp = Convert.ToInt32(value.Trim)
                        SCENE_Ramp = True
                    ' Only the literal values "checked" and "unchecked" change ZW_IncludeHS. Any
                    ' other value leaves the default True, although SCENE_IncludeHS is still
                    ' raised.
                    Case "scene_includehs"
                        If (value = "unchecked") Then ZW_IncludeHS = False
                        If (value = "checked") Then ZW_IncludeHS = True
                        SCENE_IncludeHS = True
                    Case "add"
                        SCENE_Add = True
                    Case "rename"
                        SCENE_Rename = True
                    ' A plain save also queues a popup reminding the user that device membership
                    ' changes take effect on devices only through Save and Deploy.
                    Case "save"
                        SCENE_Save = True
                        Me.pageCommands.Add("popmessage", "If you added/removed any devices from this scene, use the ""Save and Deploy"" button to program the scene to the devices")
                    ' Both deploy buttons set the same flag. "saveandtest" is detected again at
                    ' the end of the method to run the scene after saving.
                    Case "savereprogram", "saveandtest"
                        SCENE_Save_Prog = True
                End Select
            End If
        Next

        '******************************************************************************************************
        '*********************************************** Fetch Scene Device List ******************************
        '******************************************************************************************************
        For t As Integer = 0 To parts.Count - 1
            ' Third pass: per-device keys whose device reference GetPagePlugin appended after the
            ' prefix (delete_device_<ref>, scene_level_<ref>). Util.MidString extracts that
            ' reference from the key.
            key = parts.GetKey(t)
            value = parts(key).Trim
            If Not key Is Nothing Then
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                If key.ToLower.Trim.StartsWith("delete_device_") Then
                    SCENE_Delete_dvRef = Convert.ToInt32(Util.MidString(key, 3, "_").Trim)
                    DEVICE_Delete = True
                ElseIf key.ToLower.Trim.StartsWith("scene_level_") Then
                    ' Each posted level becomes one queued entry. If the same device appears
                    ' twice, both entries are applied in order, so the later value is the one
                    ' kept.
                    one_ZWChangeTherm = New ZWSChangeDevice
                    one_ZWChangeTherm.dvRef = Convert.ToInt32(Util.MidString(key, 3, "_").Trim)
                    one_ZWChangeTherm.level = Convert.ToInt32(value.Trim)
                    queue_ZWChange.Enqueue(one_ZWChangeTherm)
                    DEVICESC_Level = True
                End If
            End If
        Next
        '******************************************************************************************************
        '************************************************* Fetch Thermostat Scene Data ************************
        '******************************************************************************************************
        For t As Integer = 0 To parts.Count - 1
            ' Fourth pass: thermostat fields. The prefix tests are case-sensitive here, unlike the
            ' earlier passes. Mid is one-based, so Mid(key, 9) on "FanMode_57" skips the eight
            ' prefix characters and yields "57". The same holds for Mode_ (start 6) and Setpoint_
            ' (start 10).
            key = parts.GetKey(t)
            value = parts(key).Trim
            If Not key Is Nothing Then
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                If key.Trim.StartsWith("FanMode_") Then
                    Try
                        Dim dvRef As Integer = Convert.ToInt32(Mid(key, 9))
                        If dvRef > 0 Then
                            Dim Therm As ZWSChangeTherm = Nothing
                            ' A SortedList indexer returns Nothing for a missing key, so the first
                            ' field seen for a device creates the entry and later fields for that
                            ' device update the same object.
                            Try : Therm = DirectCast(hash_ZWChangeTherm.Item("K" & dvRef.ToString), ZWSChangeTherm) : Catch : Therm = Nothing : End Try
                            If Therm Is Nothing Then Therm = New ZWSChangeTherm


                            'new style value                                    
                            Try
                                ' A blank value comes from the empty first entry of the fan drop
                                ' list and is stored as not-supported. A value that does not fit a
                                ' Byte is stored the same way.
                                If String.IsNullOrEmpty(value.Trim) Then
                                    Therm.FanMode = ZW_ConstantsEnums.ZW_Therm_Fan_Modes.Mode_Not_Supported
                                ElseIf Byte.TryParse(value.Trim, Therm.FanMode) = False Then
                                    Therm.FanMode = ZW_ConstantsEnums.ZW_Therm_Fan_Modes.Mode_Not_Supported
                                End If
                            Catch ex As Exception
                                Therm.FanMode = ZW_ConstantsEnums.ZW_Therm_Fan_Modes.Mode_Not_Supported
                            End Try


                            Therm.dvRef = dvRef
                            ' Remove and then Add replaces the entry. SCENET_Therm is raised only
                            ' when the Add succeeds, so a device whose reference parsed to zero or
                            ' less never triggers thermostat work.
                            Try : hash_ZWChangeTherm.Remove("K" & dvRef.ToString) : Catch : End Try
                            Try : hash_ZWChangeTherm.Add("K" & dvRef.ToString, Therm) : SCENET_Therm = True : Catch : End Try
                        End If
                    Catch : End Try
                ElseIf key.Trim.StartsWith("Mode_") Then
                    Try
                        Dim dvRef As Integer = Convert.ToInt32(Mid(key, 6))
                        If dvRef > 0 Then
                            Dim Therm As ZWSChangeTherm = Nothing
                            Try : Therm = DirectCast(hash_ZWChangeTherm.Item("K" & dvRef.ToString), ZWSChangeTherm) : Catch : Therm = Nothing : End Try
                            If Therm Is Nothing Then Therm = New ZWSChangeTherm
                            Try
                                ' The blank first option of the mode drop list fails the
                                ' conversion and is stored as not-supported.
                                Therm.Mode = Convert.ToInt32(value.Trim)
                            Catch : Therm.Mode = ZW_ConstantsEnums.ZW_Therm_Modes.mode_not_supported : End Try
                            Therm.dvRef = dvRef
                            Try : hash_ZWChangeTherm.Remove("K" & dvRef.ToString) : Catch : End Try
                            Try : hash_ZWChangeTherm.Add("K" & dvRef.ToString, Therm) : SCENET_Therm = True : Catch : End Try
                        End If
                    Catch : End Try
                ElseIf key.Trim.StartsWith("Setpoint_") Then
                    Try
                        Dim dvRef As Integer = Convert.ToInt32(Mid(key, 10))
                        If dvRef > 0 Then
                            Dim Therm As ZWSChangeTherm = Nothing
                            Try : Therm = DirectCast(hash_ZWChangeTherm.Item("K" & dvRef.ToString), ZWSChangeTherm) : Catch : Therm = Nothing : End Try
                            If Therm Is Nothing Then Therm = New ZWSChangeTherm
                            ' An unparseable or blank setpoint is stored as 65535. GetPagePlugin
                            ' shows a setpoint only when it lies strictly between 0 and 200, so
                            ' that value is rendered as an empty box.
                            If Double.TryParse(value.Trim, Therm.SetPoint) = False Then
                                Therm.SetPoint = 65535
                            Else
                                Try
                                    Therm.SetPoint = Convert.ToDouble(value.Trim)
                                Catch
                                    Therm.SetPoint = 65535
                                End Try
                            End If
                            Therm.dvRef = dvRef
                            Try : hash_ZWChangeTherm.Remove("K" & dvRef.ToString) : Catch : End Try
                            Try : hash_ZWChangeTherm.Add("K" & dvRef.ToString, Therm) : SCENET_Therm = True : Catch : End Try
                        End If
                    Catch : End Try
                End If
            End If
        Next
        '******************************************************************************************************
        '************************************************* Fetch Scene Name ***********************************
        '******************************************************************************************************
        If (SCENE_Add Or SCENE_rename_Del) = True Then
            For t As Integer = 0 To parts.Count - 1
                key = parts.GetKey(t)
                value = parts(key).Trim
                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                Select Case key.ToLower.Trim
                    Case "scene_name_add"
                        If SCENE_Add = True Then
                            'take the scense name provided along with add button.
                            selectSceneName = value.Trim
                            selectSceneName = selectSceneName.Replace("'", "")
                            selectSceneName = selectSceneName.Replace("""", "")
                            Exit For
                        End If
                    Case "delete_scene_name"
                        If SCENE_rename_Del = True Then
                            'take the scense name provided along with delete button.
                            selectSceneName = value.Trim
                            selectSceneName = selectSceneName.Replace("'", "")
                            selectSceneName = selectSceneName.Replace("""", "")
                            Exit For
                        End If
                End Select
            Next
        End If
        If (selectSceneName Is Nothing) Then selectSceneName = ""
        If (addSceneName Is Nothing) Then addSceneName = ""
        If selectSceneName.Trim <> "" Then
            ' Names are cut to 50 characters before any lookup. A 60-character entry is stored,
            ' and checked for duplicates, as its first 50 characters.
            If selectSceneName.Length > 50 Then
                selectSceneName = Left$(selectSceneName, 50)
            End If
        End If
        '****************************************************************************************************************************************
        '****************************************************************************************************************************************
        '****************************************************************************************************************************************
        If (SCENE_Add = True And DEVICE_Add = True) = True Then
            gLastSceneError = "You cannot add a scene and add a device to a scene at the same time."
            GoTo SceneEnd
        ElseIf ((SCENE_Add = True Or SCENE_Save = True Or SCENE_Save_Prog = True) = True And selectSceneName.Trim = "") = True Then
            gLastSceneError = "You cannot add a new scene or make changes without providing a scene name (limit 50 characters)."
            GoTo SceneEnd
        ElseIf ((SCENE_rename_Del = True) And (selectSceneName.Trim = "")) = True Then
            gLastSceneError = "You cannot remove a scene without providing a scene name by selecting a scene."
            GoTo SceneEnd
        ElseIf ((SCENE_Rename = True) And ((selectSceneName.Trim = "") Or (addSceneName.Trim = "")) = True) = True Then
            gLastSceneError = "You cannot rename a scene without providing a scene to rename and a new scene name."
            GoTo SceneEnd
        End If

        '********************************************************************************************************
        '********************************************************************************************************
        '********************************************* Testing for invalid item or add Scene ********************
        '********************************************************************************************************
        '********************************************************************************************************
        Try
            ' The scene is looked up by name. A lookup exception is treated the same as "not
            ' found".
            theScene = theNetwork.Scene_Get(selectSceneName)
        Catch
            theScene = Nothing
        End Try

        ' Ramp and Include-HS changes are applied to the scene object as soon as it is found,
        ' before the requested action is known. They are persisted only if a later step sets
        ' ZW_Modify.
        If (theScene IsNot Nothing) Then
            If (SCENE_Ramp = True) Then theScene.RampRate = ZW_Ramp
            If (SCENE_IncludeHS = True) Then theScene.IncludeHS = ZW_IncludeHS
            ' GetPagePlugin writes the hidden got_incontroller field only when the Aspire checkbox
            ' was on the form. An unchecked box posts nothing, so when that marker is present a
            ' missing aspire_incontroller key has to mean unchecked. That is why InController is
            ' first cleared and then set only on "checked".
            Dim OrigAspire As Boolean = theScene.InController
            Dim SavedInController As Boolean = False
            For t As Integer = 0 To parts.Count - 1
                key = parts.GetKey(t)
                value = parts(key).Trim
                If Not key Is Nothing Then
                    If String.IsNullOrEmpty(key.Trim) Then Continue For
                    If (key.ToLower.Trim = "got_incontroller") Then
                        SavedInController = True
                        Exit For
                    End If
                End If
            Next
            If SavedInController Then
                theScene.InController = False
                For t As Integer = 0 To parts.Count - 1
                    key = parts.GetKey(t)
                    value = parts(key).Trim
                    If Not key Is Nothing Then
                        If String.IsNullOrEmpty(key.Trim) Then Continue For
                        If (key.ToLower.Trim = "aspire_incontroller") Then
                            If (value = "checked") Then theScene.InController = True
                            Exit For
                        End If
                    End If
                Next
                ' Toggling the Aspire flag forces a save. A scene kept in the controller gets its
                ' home scene number cleared, and ZW_SceneNum is zeroed so that later
                ' greater-than-zero guards cannot set it again.
                If OrigAspire <> theScene.InController Then
                    ZW_Modify = True
                    SCENE_Save = True
                End If
                If theScene.InController = True Then
                    ZW_SceneNum = 0
                    theScene.HomeScene = 0
                End If
            End If
        End If

        '**************************************************************************************************************************************************************************************
        '******************************************************************* If deleting/updating a scene then there must be a valid scene at this point **************************************
        '**************************************************************************************************************************************************************************************
        If ((SCENE_Add = True Or SCENE_rename_Del = True Or SCENE_Save = True Or SCENE_Save_Prog = True Or SCENE_Rename = True) = True) Then
            If (theScene Is Nothing) = True Then
                If (SCENE_rename_Del = True) Then
                    gLastSceneError = "The scene to be deleted could not be found in the system."
                    GoTo SceneEnd
                ElseIf (SCENE_Rename = True) Then
                    gLastSceneError = "The scene to be renamed could not be found in the system."
                    GoTo SceneEnd
                ElseIf (SCENE_Save = True Or SCENE_Save_Prog = True) Then
                    gLastSceneError = "The scene to be changed could not be found in the system."
                    GoTo SceneEnd
                End If
            Else
                If SCENE_Add = True Then
                    gLastSceneError = "The scene name to be added already exists: " & HttpUtility.HtmlEncode(selectSceneName)
                    GoTo SceneEnd
                End If
            End If

            '******************************************************************************************************************************************************************************************
            '******************************************************************** Adding a new scene **************************************************************************************************
            '******************************************************************************************************************************************************************************************
            If (SCENE_Add = True) = True Then
                ' The new scene is bound to this network's raw home ID. A failure inside Scene_Add
                ' is ignored here; SceneEnd adds the scene again if the network still does not
                ' report it as existing.
                theScene = New clsZWScene(theNetwork.HomeIDRaw)
                theScene.SceneName = selectSceneName
                theScene.RampRate = ZW_Ramp
                theScene.IncludeHS = ZW_IncludeHS
                Try
                    theNetwork.Scene_Add(theScene)
                Catch
                End Try
                Try
                    ' The scene is written to the database now. Because ZW_Modify is also set,
                    ' SceneEnd writes it a second time.
                    Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWScene, theScene, 0)
                Catch Ex As Exception
                    gLastSceneError = "Exception saving Z-Wave Scene(A): " & Ex.Message
                End Try
                ZW_Modify = True
                GoTo SceneEnd
            End If
            '************************************************************************************************************************************************************************************************
            '************************************************************************ Updating scene ********************************************************************************************************
            '************************************************************************************************************************************************************************************************
            If (SCENE_Save = True Or SCENE_Save_Prog = True) Then
                ' Save copies the parsed ramp and Include-HS values, then the scene number that
                ' matches the scene's mode: the Aspire number for a scene held in the controller,
                ' otherwise the home number. There is no jump here, so level, thermostat and
                ' device changes posted with the same save are applied below.
                theScene.RampRate = ZW_Ramp
                theScene.IncludeHS = ZW_IncludeHS
                If theScene.InController Then
                    If (ZW_SceneNum_Aspire > 0) Then theScene.AspireScene = ZW_SceneNum_Aspire
                Else
                    If (ZW_SceneNum > 0) Then theScene.HomeScene = ZW_SceneNum
                End If
                ZW_Modify = True
            End If

            '******************************************************************************************************************************************************************************************
            '********************************************** Checking if Scene is being renamed ********************************************************************************************************
            '******************************************************************************************************************************************************************************************
            If (SCENE_Rename = True) Then
                ' A rename is refused if any scene already uses the new name. The REFRESH command
                ' is queued first, so the page reloads even when the rename is refused.
                pageCommands.Add("REFRESH", "TRUE")
                Dim sceneAdded As clsZWScene = Nothing

                Try
                    sceneAdded = theNetwork.Scene_Get(addSceneName)
                Catch
                    sceneAdded = Nothing
                End Try

                If (sceneAdded IsNot Nothing) Then
                    gLastSceneError = "<br>Scene: " & HttpUtility.HtmlEncode(selectSceneName) & " cannot be renamed " & HttpUtility.HtmlEncode(addSceneName) & " because the new name is already in use."
                    GoTo SceneEnd
                End If

                '*****************************************************************************************************************************************************************************
                '*****************************************************************************************************************************************************************************
                '******************************* Checking for devices using old scene name ****************************************************************************************************
                '*****************************************************************************************************************************************************************************
                '*****************************************************************************************************************************************************************************
                theDevices = theNetwork.MyDevices
                DeviceIsInScene = False
                If (theDevices IsNot Nothing) = True AndAlso (theDevices.Count > 0) = True Then
                    For Each one_device As clsZWaveDevice In theDevices
                        If (one_device Is Nothing) = True Then Continue For
                        If (one_device.ZWData.Scene.SceneName.Trim.ToLower = selectSceneName.Trim.ToLower) = True Then
                            one_device.ZWData.Scene.SceneName = addSceneName.Trim
                            one_device.ZWData.SceneName = addSceneName.Trim
                            Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, one_device, one_device.dvRef)
                            DeviceIsInScene = True
                            gLastSceneError &= "<br>Device " & Util.DeviceName(one_device) & " has been updated to reference new scene name: " & HttpUtility.HtmlEncode(addSceneName)
                        End If
                    Next
                End If

                '*****************************************************************************************************************************************************************************
                '*****************************************************************************************************************************************************************************
                '******************************* Checking for events using old scene name     ************************************************************************************************
                '*****************************************************************************************************************************************************************************
                '*****************************************************************************************************************************************************************************
                'entry point for only Z-Wave interaction with EVENTS .. none others should be done, unless they need to stay sync with HS
                If HSPI.ActionsListTime = #12:00:00 AM# Then
                    HSPI.UpdateActionsList_ARE.Set()         'kick off actions reload thread .. it will check first for a lock outside of the main lock area
                Else
                    Dim rightNow As Date = DateTime.Now
                    Dim ts As TimeSpan = rightNow.Subtract(HSPI.ActionsListTime)
                    If ts.TotalSeconds > 120 Then HSPI.UpdateActionsList_ARE.Set()         'kick off actions reload thread .. it will check first for a lock outside of the main lock area
                End If

                EPAU_OK = True
                If Util.colActs IsNot Nothing AndAlso Util.colActs.Count > 0 Then
                    ' Only Z-Wave Scene On and Scene Off actions whose stored scene name matches
                    ' the old name, trimmed and case-insensitive, are rewritten. Entries with a
                    ' UID or event reference below 1, or payloads under 10 bytes, are skipped
                    ' before deserialization is attempted.
                    For i As Integer = 0 To Util.colActs.Count - 1
                        trigActInfo = DirectCast(Util.colActs.GetByIndex(i), HomeSeerAPI.IPlugInAPI.strTrigActInfo)
                        If trigActInfo.UID < 1 Then Continue For

                        If trigActInfo.evRef < 1 Then Continue For

                        updateEvent = Nothing
                        If trigActInfo.DataIn Is Nothing Then Continue For
                        If trigActInfo.DataIn.Length < 10 Then Continue For
                        Try
                            updateEvent = New EvACT_ZWAVE(-1)
                            If Util.DeSerializeObject(trigActInfo.DataIn, updateEvent, "[SceneWebPP(A)]", False) = False Then
                                updateEvent = Nothing
                            End If
                        Catch ex As Exception
                            updateEvent = Nothing
                        End Try
                        If updateEvent Is Nothing Then Continue For
                        If (updateEvent.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Or updateEvent.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off) = False Then Continue For
                        If (updateEvent.ZA_string Is Nothing) = True Then Continue For
                        If (updateEvent.ZA_string.Trim.ToLower = selectSceneName.Trim.ToLower) = True Then
                            updateEvent.ZA_string = addSceneName.Trim
                            data_out = Nothing
                            ret_out = ""
                            Try
                                If Util.SerializeObject(updateEvent, data_out) Then
                                    trigActInfo.DataIn = data_out
                                    ' UpdatePlugAction signals success with an empty or null
                                    ' result. Any other text is treated as an error, shown to the
                                    ' user, and clears EPAU_OK.
                                    ret_out = callback.UpdatePlugAction("Z-Wave", trigActInfo.evRef, trigActInfo)
                                    If ret_out Is Nothing Then ret_out = ""
                                    If String.IsNullOrEmpty(ret_out.Trim) = False Then
                                        gLastSceneError &= HTML_StartFont("#FF0000") & "<br>Event " & Util.EventName(trigActInfo.evRef) & " failed to be updated to reference new scene name: " & HttpUtility.HtmlEncode(addSceneName) & ", error info is " & ret_out & "</font>"
                                        EPAU_OK = False
                                    Else
                                        gLastSceneError &= "<br>Event " & Util.EventName(trigActInfo.evRef) & " has been updated to reference new scene name: " & HttpUtility.HtmlEncode(addSceneName)
                                    End If
                                Else
                                    gLastSceneError &= HTML_StartFont("#FF0000") & "<br>Event " & Util.EventName(trigActInfo.evRef) & " failed to be updated to reference new scene name: " & HttpUtility.HtmlEncode(addSceneName) & ".  The serialization failed.</font>"
                                    EPAU_OK = False
                                End If
                            Catch ex As Exception
                                gLastSceneError &= HTML_StartFont("#FF0000") & "<br>Event " & Util.EventName(trigActInfo.evRef) & " failed to be updated to reference new scene name: " & HttpUtility.HtmlEncode(addSceneName) & ", exception is " & ex.Message & "</font>"
                                EPAU_OK = False
                            End Try
                        End If
                    Next
                End If
                'if I update the event actions successfuly, maybe I can change the rest here
                If EPAU_OK = True Then
                    ' The scene is removed under its old name and the same object is re-added
                    ' under the new name. A failed removal is only reported, and the rename still
                    ' proceeds.
                    If theNetwork.Scene_Remove(selectSceneName) = False Then
                        gLastSceneError &= "<br>Scene: " & HttpUtility.HtmlEncode(selectSceneName) & " failed to be removed from the database.  Check the HomeSeer log for possible details."
                    End If
                    Try
                        theScene.SceneName = addSceneName.Trim
                        ' If the re-add fails, the error is logged and reported, and control jumps
                        ' to SceneEnd with ZW_Modify set. SceneEnd then tries to add the scene
                        ' again if it is missing and saves it.
                        If theNetwork.Scene_Add(theScene) = False Then
                            Util.LogError("Exception (A) saving Z-Wave Scene " & selectSceneName & " which was renamed " & addSceneName & ".", Nothing, "")
                            gLastSceneError &= "<br><br>" & HTML_StartFont("#FF0000")
                            gLastSceneError &= "Exception saving Z-Wave Scene " & HttpUtility.HtmlEncode(selectSceneName) & " which was renamed " & HttpUtility.HtmlEncode(addSceneName) & "."
                            gLastSceneError &= "</font>"
                            ZW_Modify = True
                            GoTo SceneEnd
                        End If
                        Try
                            Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWScene, theScene, 0)
                        Catch Ex As Exception
                            gLastSceneError &= "<br>Exception saving Z-Wave Scene(B): " & Ex.Message
                        End Try
                        ZW_Modify = True
                    Catch ex As Exception
                        Util.LogError("Exception (B) saving Z-Wave Scene " & selectSceneName & " which was renamed " & addSceneName & " : " & ex.Message, Nothing, "")
                        gLastSceneError &= "<br><br>" & HTML_StartFont("#FF0000")
                        gLastSceneError &= "Exception saving Z-Wave Scene " & HttpUtility.HtmlEncode(selectSceneName) & " which was renamed " & HttpUtility.HtmlEncode(addSceneName) & " : " & ex.Message
                        gLastSceneError &= "</font>"
                        ZW_Modify = True
                        GoTo SceneEnd
                    End Try

                End If
                'revisit all post test value that was PROBABLY message using the VALUE which is the selectSceneName
                'now I need to serialize the other stuf AFTER posting the event changes
                For t As Integer = 0 To parts.Count - 1
                    key = parts.GetKey(t)
                    value = parts(key).Trim
                    If key Is Nothing Then Continue For
                    If String.IsNullOrEmpty(key.Trim) Then Continue For

                    Select Case key.ToLower.Trim
                        Case "scene_name"
                            value = addSceneName.Trim
                        Case "scene_name_add"
                            value = ""
                        Case "scene_name_delete"
                            value = ""
                    End Select
                Next
                ZW_Modify = True

                GoTo SceneEnd
            End If

            '******************************************************************************************************************************************************************************************
            '********************************************** Checking if Scene is being removed and not in use with a Z-Wave Device ********************************************************************
            '******************************************************************************************************************************************************************************************
            If SCENE_rename_Del = True Then
                DeviceIsInScene = False
                theDevices = theNetwork.MyDevices
                If (theDevices IsNot Nothing) = True AndAlso (theDevices.Count > 0) = True Then
                    For Each one_device As clsZWaveDevice In theDevices
                        If (one_device Is Nothing) = True Then Continue For
                        If one_device.ZWData Is Nothing Then Continue For
                        If (one_device.ZWData.SceneName.Trim.ToLower = selectSceneName.Trim.ToLower) = True Then
                            DeviceIsInScene = True
                            gLastSceneError &= "<br>Scene: " & HttpUtility.HtmlEncode(selectSceneName) & " cannot be removed because it is still in use by " & Util.DeviceName(one_device)
                        End If
                    Next
                    If DeviceIsInScene = True Then GoTo SceneEnd
                End If
                '*****************************************************************************************************************************************************************************
                '*****************************************************************************************************************************************************************************
                '******************************* Checking for events using old scene name     ************************************************************************************************
                '*****************************************************************************************************************************************************************************
                '*****************************************************************************************************************************************************************************
                'entry point for only Z-Wave interaction with EVENTS .. none others should be done, unless they need to stay sync with HS
                If HSPI.ActionsListTime = #12:00:00 AM# Then
                    HSPI.UpdateActionsList_ARE.Set()         'kick off actions reload thread .. it will check first for a lock outside of the main lock area
                Else
                    Dim rightNow As Date = DateTime.Now
                    Dim ts As TimeSpan = rightNow.Subtract(HSPI.ActionsListTime)
                    If ts.TotalSeconds > 120 Then HSPI.UpdateActionsList_ARE.Set()         'kick off actions reload thread .. it will check first for a lock outside of the main lock area
                End If

                DeviceIsInScene = False
                If Util.colActs IsNot Nothing AndAlso Util.colActs.Count > 0 Then
                    For i As Integer = 0 To Util.colActs.Count - 1
                        trigActInfo = DirectCast(Util.colActs.GetByIndex(i), HomeSeerAPI.IPlugInAPI.strTrigActInfo)

                        If trigActInfo.UID < 1 Then Continue For
                        If trigActInfo.evRef < 1 Then Continue For
                        updateEvent = Nothing
                        If trigActInfo.DataIn Is Nothing Then Continue For
                        If trigActInfo.DataIn.Length < 10 Then Continue For
                        Try
                            updateEvent = New EvACT_ZWAVE(-1)
                            If Util.DeSerializeObject(trigActInfo.DataIn, updateEvent, "[SceneWebPP(B)]", False) = False Then
                                updateEvent = Nothing
                            End If
                        Catch ex As Exception
                            updateEvent = Nothing
                        End Try
                        If updateEvent Is Nothing Then Continue For
                        If (updateEvent.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On Or updateEvent.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off) = False Then Continue For
                        If (updateEvent.ZA_string Is Nothing) = True Then Continue For
                        ' A single Scene On or Scene Off event that references the scene is enough
                        ' to block deletion. DeviceIsInScene is reused here as the blocking flag.
                        If (updateEvent.ZA_string.Trim.ToLower = selectSceneName.Trim.ToLower) = True Then
                            DeviceIsInScene = True
                            gLastSceneError &= "<br>Scene: " & HttpUtility.HtmlEncode(selectSceneName) & " cannot be removed because it is still in use by " & Util.EventName(trigActInfo.evRef)
                            Exit For
                        End If
                    Next
                End If
                If DeviceIsInScene = True Then GoTo SceneEnd


                '************************************************************************************************************************************************
                '************************************************************************************************************************************************
                '************************************* Completely removing scene ********************************************************************************
                '************************************************************************************************************************************************
                '************************************************************************************************************************************************
                Dim someScene As clsZWScene = Nothing

                ' Before the scene is removed from the network and the database, any scene with
                ' stored device data is deprogrammed from its devices; errors there are ignored.
                ' Clearing theScene after a successful database delete is what keeps SceneEnd from
                ' re-adding and saving it. If the delete fails, theScene stays set and SceneEnd
                ' puts the scene back into the network and saves it.
                someScene = theNetwork.Scene_Get(selectSceneName)
                If someScene IsNot Nothing Then
                    '******************************************************************************************************************************************
                    '******************************************************************************************************************************************
                    '******************** Targeted entries complete list of devices with some value in a scene  ***********************************************
                    '******************************************************************************************************************************************
                    '******************************************************************************************************************************************
                    If (someScene.AllSceneData_Array Is Nothing) OrElse (someScene.AllSceneData_Array.Length < 1) Then
                    Else
                        Try
                            theNetwork.gZWave.DeProgram_Saved_ZWave_Scene(someScene)
                        Catch ex As Exception
                        End Try
                    End If
                    theNetwork.Scene_Remove(selectSceneName)
                    If HSDB.DeleteZWScene(someScene.SceneName, someScene.HomeID) = False Then
                        gLastSceneError &= "<br>Scene: " & HttpUtility.HtmlEncode(selectSceneName) & " failed to be removed from the database.  Check the HomeSeer log for possible details."
                    Else
                        theScene = Nothing
                    End If
                End If
                someScene = Nothing
                ZW_Modify = True

                GoTo SceneEnd
            End If
        End If
        '**********************************************************************************************************************************************************************************************************
        '********************************************* Adding device/ramp/level to scene ************************************************************************************************************************
        '**********************************************************************************************************************************************************************************************************
        If ((DEVICE_Add = True Or DEVICESC_Level = True Or DEVICE_Delete = True Or SCENET_Therm = True) And selectSceneName.Trim = "") = True Then
            gLastSceneError = "You cannot add a new device or make changes without first adding or selecting a scene."
            GoTo SceneEnd
        End If
        If (DEVICE_Add = True Or DEVICESC_Level = True Or SCENET_Therm = True Or DEVICE_Delete = True) = True Then
            Try
                ' The scene is fetched again because the earlier lookup may have been skipped or
                ' cleared. Unlike the Save branch, both scene numbers are applied here whenever
                ' they are greater than zero, regardless of InController.
                theScene = theNetwork.Scene_Get(selectSceneName)
            Catch ex As Exception
                theScene = Nothing
            End Try
            If (theScene Is Nothing) = True Then
                gLastSceneError = "A change to a scene device was requested, but the referenced scene could not be found."
                GoTo SceneEnd
            End If
            If (ZW_SceneNum > 0) Then theScene.HomeScene = ZW_SceneNum
            If (ZW_SceneNum_Aspire > 0) Then theScene.AspireScene = ZW_SceneNum_Aspire
            If DEVICE_Delete Then
                If (SCENE_Delete_dvRef > 0) Then
                    ' The scene's default indexer is used to confirm the device is a member before
                    ' deleting it. A successful delete jumps straight to SceneEnd, so level,
                    ' thermostat and add changes posted together with a delete are not applied.
                    theSceneData = theScene(SCENE_Delete_dvRef)
                    If (theSceneData Is Nothing) = False Then
                        theSceneData = Nothing
                        If theScene.DeleteSceneDevice(SCENE_Delete_dvRef) = True Then
                            ZW_Modify = True
                            GoTo SceneEnd
                        End If
                        gLastSceneError &= "<br>Failed to delete the device specified for the delete operation."

                    Else
                        gLastSceneError &= "<br>The device specified for the delete operation was not found in the scene."
                    End If
                End If
            End If
            If DEVICESC_Level = True Then
                If queue_ZWChange.Count > 0 Then
                    ' Levels are applied only to devices already in the scene, and each one's node
                    ' ID is refreshed from the device manager. A queued entry for a non-member is
                    ' discarded silently.
                    Do While queue_ZWChange.Count > 0
                        If queue_ZWChange.TryDequeue(one_ZWChangeTherm) = False Then
                            one_ZWChangeTherm = Nothing
                        End If
                        If (one_ZWChangeTherm IsNot Nothing) Then
                            theSceneData = theScene(one_ZWChangeTherm.dvRef)
                            If (theSceneData IsNot Nothing) Then
                                ZW_Modify = True
                                theSceneData.Level = CShort(one_ZWChangeTherm.level)
                                Dim one_device As clsZWaveDevice = Nothing
                                Try
                                    one_device = DM.Device_Get(one_ZWChangeTherm.dvRef)
                                Catch ex As Exception
                                    one_device = Nothing
                                End Try
                                If (one_device IsNot Nothing) Then
                                    theSceneData.NodeID = one_device.Node_ID
                                End If
                            End If
                        End If
                    Loop
                End If
            End If

            If (SCENET_Therm = True) Then
                If (hash_ZWChangeTherm.Count > 0) Then

                    For t As Integer = 0 To hash_ZWChangeTherm.Count - 1
                        Dim Therm As ZWSChangeTherm = DirectCast(hash_ZWChangeTherm.GetByIndex(t), ZWSChangeTherm)
                        If (Therm IsNot Nothing) Then
                            theSceneData = theScene(Therm.dvRef)
                            If (theSceneData IsNot Nothing) = True Then
                                ZW_Modify = True
                                If theSceneData.ThermScene Is Nothing Then theSceneData.ThermScene = New Cooper_Therm_Scene
                                theSceneData.ThermScene.dvRef = Therm.dvRef
                                ' The thermostat scene ID starts as the Aspire number and is
                                ' replaced by the number that fits the scene's mode when that
                                ' number is in 1..255. For example, with InController False,
                                ' AspireScene 0 and HomeScene 12, the ID becomes 12; with
                                ' HomeScene 0 it stays 0.
                                theSceneData.ThermScene.SceneID = theScene.AspireScene
                                If theScene.InController = True Then
                                    If (theScene.AspireScene > 0 And theScene.AspireScene < 256) Then theSceneData.ThermScene.SceneID = theScene.AspireScene
                                Else
                                    If (theScene.HomeScene > 0 And theScene.HomeScene < 256) Then theSceneData.ThermScene.SceneID = theScene.HomeScene
                                End If
                                theSceneData.ThermScene.ThermFanMode = DirectCast(Therm.FanMode, ZW_ConstantsEnums.ZW_Therm_Fan_Modes)
                                theSceneData.ThermScene.ThermMode = DirectCast(Therm.Mode, ZW_ConstantsEnums.ZW_Therm_Modes)
                                theSceneData.ThermScene.ThermSetpoint = Therm.SetPoint
                                ' ThermScale is always set to True here, whatever the device
                                ' reports.
                                theSceneData.ThermScene.ThermScale = True 'in US mode, isFahrenheit is true
                                Dim one_device As clsZWaveDevice = Nothing
                                Try
                                    one_device = DM.Device_Get(Therm.dvRef)
                                Catch ex As Exception
                                    one_device = Nothing
                                End Try
                                If (one_device IsNot Nothing) Then
                                    theSceneData.ThermScene.ZWNodeID = one_device.Node_ID
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            If (DEVICE_Add = True) Then
                Dim one_device As clsZWaveDevice = Nothing
                ' A device is added only when the posted reference resolves to a device. Its node
                ' ID is narrowed with CByte, and its level comes from scene_level_add, which
                ' defaults to 0.
                If (ZW_dvRef > 0) Then
                    one_device = Nothing
                    Try
                        one_device = DM.Device_Get(ZW_dvRef)
                    Catch ex As Exception
                        one_device = Nothing
                    End Try
                    If (one_device IsNot Nothing) Then
                        Dim TheNodeID As Integer = one_device.Node_ID
                        theSceneData = New clsZWSceneData
                        theSceneData.dvRef = ZW_dvRef
                        theSceneData.Level = CShort(ZW_Level_Add)
                        theSceneData.NodeID = CByte(TheNodeID)
                        ' Thermostat nodes and setpoint devices get an empty thermostat scene
                        ' record so their mode and setpoint fields appear on the next render.
                        ' Devices matched by either radiator check do not get one.
                        If one_device.ZWRoot.Node_Type = ZW_ConstantsEnums.ZWave_Node_Types.NODE_THERMOSTAT Or one_device.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_SETPOINT Then
                            If clsZwave.IsDanfossRadiator(one_device) = False And theNetwork.gZWave.IsEUROtronicsStellaRadiator(one_device) = False Then
                                theSceneData.ThermScene = New Cooper_Therm_Scene
                            End If
                        End If
                        If theScene.AddDevice(theSceneData) = False Then
                            gLastSceneError &= "<br>There was a problem adding the device to the scene."
                        Else
                            ZW_Modify = True
                        End If
                    End If
                End If
            End If
        End If
        ' Deployment runs only when something in this post set ZW_Modify. Branches that jumped to
        ' SceneEnd earlier never reach this point, but the Save path falls through to it.
        If SCENE_Save_Prog = True Then
            If ZW_Modify = True Then
                Try
                    gLastSceneError &= "<br><b>Z-Wave Scene Re-Programming Status:</b>"
                    Dim one_device As clsZWaveDevice = Nothing
                    theDevices = theNetwork.MyDevices
                    If (theDevices IsNot Nothing) = True AndAlso (theDevices.Count > 0) = True Then
                        For Each one_device In theDevices
                            If (one_device Is Nothing) = True Then Continue For
                            'check here what type of device
                            If clsZwave.IsSceneControllerButton(one_device) Then
                                If one_device.ZWData.Scene.IsManual = False Then
                                    If selectSceneName.Trim.ToLower = one_device.ZWData.Scene.SceneName.Trim.ToLower Then
                                        gLastSceneError &= "<br>&nbsp;&nbsp;Referenced by: " & Util.DeviceName(one_device) & "."
                                    End If
                                Else
                                    If selectSceneName.Trim.ToLower = one_device.ZWData.Scene.SceneName.Trim.ToLower Then
                                        If theNetwork.gZWave.Program_Saved_ZWave_Scene(one_device) = True Then
                                            gLastSceneError &= "<br>&nbsp;&nbsp;&nbsp;&nbsp;Succeeded: " & Util.DeviceName(one_device)
                                        Else
                                            gLastSceneError &= "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<b>Failed:</b> " & Util.DeviceName(one_device)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' The scene itself is programmed only when it has a home or Aspire number,
                    ' since a scene with neither has no ID to send.
                    If (theScene IsNot Nothing) = True Then
                        If (theScene.HomeScene > 0 Or theScene.AspireScene > 0) = True Then
                            If theNetwork.gZWave.Program_Saved_ZWave_Scene(theScene) = True Then
                                gLastSceneError &= "<br>&nbsp;&nbsp;&nbsp;&nbsp;Succeeded: " & HttpUtility.HtmlEncode(theScene.SceneName)
                            Else
                                gLastSceneError &= "<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<b>Failed:</b> " & HttpUtility.HtmlEncode(theScene.SceneName)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Util.LogError("During the re-programming of scene controllers (HomeSeer Z-Wave Scenes) and exception occurred: " & ex.Message, Nothing, "")
                    gLastSceneError &= "<br><b>There was an error re-programming the controllers - some may not have received the new scene configuration.</b>"
                End Try
            End If
        End If
' Every path through the method after the network check ends here. A scene object still held is
' returned to the network if the network no longer lists it, and it is saved to the database only
' when some step set ZW_Modify.
SceneEnd:
        If (theScene IsNot Nothing And theNetwork IsNot Nothing) = True Then
            If theNetwork.Scene_Exists(theScene.SceneName) = False Then theNetwork.Scene_Add(theScene)
        End If
        If (theScene IsNot Nothing And ZW_Modify = True) = True Then
            Try
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWScene, theScene, 0)
            Catch ex As Exception
                Util.LogError("Exception saving Z-Wave Scene " & theScene.SceneName & " : " & ex.Message, Nothing, "")
                gLastSceneError &= "<br>Exception saving Z-Wave Scene: " & HttpUtility.HtmlEncode(theScene.SceneName) & " : " & ex.Message
            End Try
        End If

        '******************************************************************************************************************************************************************************************************************
        '***** Testing the scene if necessary *****************************************************************************************************************************************************************************
        '******************************************************************************************************************************************************************************************************************
        Try
            ' The test runs only for the "saveandtest" button and only when a scene object
            ' survives. The Aspire number is preferred over the home number, and each must lie in
            ' 1..255.
            For t As Integer = 0 To parts.Count - 1
                key = parts.GetKey(t)
                value = parts(key).Trim
                If key Is Nothing Then Continue For
                If String.IsNullOrEmpty(key.Trim) Then Continue For
                If (key.Trim.ToLower = "saveandtest") Then
                    If theScene IsNot Nothing Then
                        Dim SceneNumber As Integer = -1
                        If (theScene.AspireScene > 0 And theScene.AspireScene < 256) Then
                            SceneNumber = theScene.AspireScene
                        ElseIf (theScene.HomeScene > 0 And theScene.HomeScene < 256) Then
                            SceneNumber = theScene.HomeScene
                        Else
                            Util.LogWarning("Could not execute saved scene " & theScene.SceneName & ", Could not resolve Aspire or Home Scene ID Number.", Nothing, "")
                        End If
                        If SceneNumber > 0 Then
                            ' The network keeps one on/off state per scene number, and each test
                            ' flips it. For example, for scene 12 the first test runs with True
                            ' and the next with False, so repeated tests alternate between
                            ' activating and deactivating the scene.
                            theNetwork.ZWSceneTest(SceneNumber) = Not theNetwork.ZWSceneTest(SceneNumber)
                            theNetwork.gZWave.Execute_ZWave_Saved_Scene(theScene, theNetwork.ZWSceneTest(SceneNumber), 5, False, True)
                        End If
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        Return MyBase.postBackProc(page, data, user, userRights)
    End Function
    ''' <summary>
    ''' Renders the whole scene editor as one table inside one form. The network and scene come from
    ''' the query string, or else from the per-user memory that postBackProc fills. The sections
    ''' are: the pending message, the network selector, the create box, the scene selector with
    ''' rename and delete, the scene settings row, the member rows with level or thermostat controls
    ''' and remove buttons, the add-device list, a warning row and the save buttons. Any exception
    ''' replaces the page with a one-line error text.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        '***************************************************************************************************************************************************************************************************************
        'Everything on the page is encapsulated by a table
        'A form is started and ended for the top level table
        'The top level table is encapsulated by a Div
        'All buttons and arrows are within tables nested within the cells of this table
        '***************************************************************************************************************************************************************************************************************
        Dim stb As New StringBuilder
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        Dim SCENE_Selected As clsZWScene = Nothing
        Dim selectSceneName As String = ""
        Dim theNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim homeID As String = ""
        Dim OriginalAspire As Boolean = False
        Dim scenedata As clsZWSceneData = Nothing
        Dim SceneControllerSet As Boolean = False
        Dim theSceneButton As jqButton = Nothing

        ' These base-class flags are set before the page is assembled: the checkbox flag is turned
        ' on and the all-in-one flag off.
        UsesJqAll = False
        UsesjqCheckBox = True
        Try

            '************************************************************************************************************************************
            '**************************************************** Parsing the query string ******************************************************
            '************************************************************************************************************************************

            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
                If Not parts Is Nothing Then
                    Dim key As String = ""
                    Dim value As String = ""
                    For t As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(t)
                        ' Keys and values are checked for empty before use. A missing value
                        ' becomes "" so the Trim calls below cannot fail.
                        If String.IsNullOrEmpty(key) Then Continue For
                        value = parts(key)
                        If String.IsNullOrEmpty(value) Then value = ""
                        If Util.StringIsNullOrEmpty(key) = False Then
                            If key.Trim.ToLower = "network" Or key.Trim.ToLower = "homeid" Then
                                homeID = value.Trim.ToUpper
                                If homeID Is Nothing Then homeID = ""
                                If String.IsNullOrEmpty(homeID.Trim) = False Then
                                    ' Only an eight-character home ID that resolves to a network
                                    ' is remembered for the user, matching the rule in
                                    ' postBackProc.
                                    If homeID.Trim.Length = 8 Then
                                        theNetwork = Nothing
                                        Try
                                            theNetwork = DM.Network_Get_30(homeID)
                                        Catch ex As Exception
                                            theNetwork = Nothing
                                        End Try
                                        If theNetwork IsNot Nothing Then
                                            Try : UserHomeIDs.Remove(user) : Catch : End Try
                                            Try : UserHomeIDs.Add(user, homeID) : Catch : End Try
                                        End If
                                    End If
                                End If
                            ElseIf key.Trim = "Select_Scene" Then
                                selectSceneName = value.Trim
                                selectSceneName = selectSceneName.Replace("'", "")
                                selectSceneName = selectSceneName.Replace("'", "")
                                selectSceneName = selectSceneName.Replace("""", "")
                                Try : UserSceneNames.Remove(user) : Catch : End Try
                                Try : UserSceneNames.Add(user, selectSceneName) : Catch : End Try
                            End If
                        End If
                    Next
                End If
            End If

            ' Without a network in the query string, the home ID last remembered for this user is
            ' used. A missing entry ends up as an empty ID and leaves theNetwork unset.
            If theNetwork Is Nothing Then
                Try
                    homeID = UserHomeIDs.Item(user).ToString
                Catch
                    homeID = ""
                End Try
                If homeID Is Nothing Then homeID = ""
                If String.IsNullOrEmpty(homeID.Trim) = False Then
                    If homeID.Length = 8 Then
                        Try
                            theNetwork = DM.Network_Get_30(homeID)
                        Catch ex As Exception
                            theNetwork = Nothing
                        End Try
                    End If
                End If
            End If
            If selectSceneName Is Nothing Then selectSceneName = ""
            If theNetwork IsNot Nothing Then
                ' The remembered scene name is used only when the query string did not name one.
                ' It is looked up only after a network is known.
                If String.IsNullOrEmpty(selectSceneName.Trim) = True Then
                    Try
                        selectSceneName = UserSceneNames.Item(user).ToString
                    Catch
                        selectSceneName = ""
                    End Try
                    If selectSceneName Is Nothing Then selectSceneName = ""
                End If
                If String.IsNullOrEmpty(selectSceneName.Trim) = False Then
                    SCENE_Selected = Nothing
                    Try
                        SCENE_Selected = theNetwork.Scene_Get(selectSceneName)
                    Catch ex As Exception
                        SCENE_Selected = Nothing
                    End Try
                    ' OriginalAspire records whether the stored scene is held in the controller.
                    ' It decides which scene-number list is shown and whether the Aspire checkbox
                    ' and its got_incontroller marker are emitted at all.
                    If SCENE_Selected IsNot Nothing Then OriginalAspire = SCENE_Selected.InController
                End If
            End If
            MyBase.reset()
            MyBase.AddHeader(hs.GetPageHeader(pageName, "Z-Wave Scene Configuration", "", "", False, False, False, False, False))

            stb.Append(clsPageBuilder.DivStart(pageName, ""))
            '************************************************************************************************************************************
            '****************************************************** Last error from Page Post *************************************************
            '************************************************************************************************************************************
            If gLastSceneError Is Nothing Then gLastSceneError = ""
            ' The pending message is wrapped in an error div, emitted unescaped because it already
            ' holds HTML fragments, and then cleared so it appears on one render only.
            If String.IsNullOrEmpty(gLastSceneError.Trim) = False Then
                stb.Append(clsPageBuilder.DivStart("zwave_errormessage", "class='errormessage'"))
                stb.Append(HTML_StartFont("#D58000") & "<b>")
                stb.Append(gLastSceneError)
                gLastSceneError = ""
                stb.Append("</b></font>" + vbCrLf)
                stb.Append("<br>" + vbCrLf)
                stb.Append(clsPageBuilder.DivEnd)
            End If

            '************************************************************************************************************************************
            '****************************************** Second Header creates the beginning of a new form *************************************
            '************************************************************************************************************************************
            Dim SceneIsSelected As Boolean = False
            Dim HomeIDSelected As Boolean = False
            ' The form ID and name get the current millisecond (0 to 999) appended, so successive
            ' renders usually carry different form identifiers.
            stb.Append(clsPageBuilder.FormStart("SceneSettings_" & System.DateTime.Now.Millisecond.ToString, "SceneSettingsName_" & System.DateTime.Now.Millisecond.ToString, "Post", ""))
            stb.Append(HTML_StartTable(1, -1, -1, "", "full_width_table", HTML_TableAlign.NotSet, -1, -1) & vbCrLf)

            '************************************************************************************************************************
            '******************************************* Network name list **********************************************************
            '************************************************************************************************************************

            stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet))
            ' With no networks there is nothing to choose. The row closes here, and later sections
            ' are skipped because theNetwork stays Nothing.
            If (DM.Network_Count < 1) = True Then
                stb.Append(HTML_StartCell("tablecell", 5, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                stb.Append("There are no networks in the system, so no Z-Wave scenes may be created.")
                stb.Append("</td>")
                stb.Append("</tr>" + vbCrLf)
            Else
                Dim analyzeOneNetwork As clsZWNetwork_V3dot0 = Nothing
                Dim LboxN As Integer = 0
                Dim LName As clsZWNetwork_V3dot0 = Nothing
                Dim drop_networks As jqDropList = Nothing
                Dim OneIsSelected As Boolean = False
                Dim homeID_txt As String = ""

                If (DM.Network_Count > 0) = True Then
                    ' The network list starts with a blank entry. Each network is labelled with
                    ' its friendly name, or with the raw home ID when that name is empty, and the
                    ' one matching theNetwork is preselected.
                    drop_networks = New jqDropList("Network", Me.PageName, True)
                    drop_networks.AddItem(" ", " ", True)
                    If (DM.Network_Get_All IsNot Nothing) = True Then
                        For Each analyzeOneNetwork In DM.Network_Get_All
                            If (analyzeOneNetwork Is Nothing) = True Then Continue For
                            OneIsSelected = False
                            If theNetwork IsNot Nothing Then
                                If analyzeOneNetwork.HomeID = theNetwork.HomeID Then
                                    OneIsSelected = True
                                    HomeIDSelected = True
                                End If
                            End If
                            LboxN += 1
                            If LName Is Nothing Then LName = analyzeOneNetwork
                            homeID_txt = DM.GetFriendly(analyzeOneNetwork.HomeID)
                            If (homeID_txt Is Nothing) Then homeID_txt = ""
                            If String.IsNullOrEmpty(homeID_txt.Trim) Then homeID_txt = analyzeOneNetwork.HomeID
                            drop_networks.AddItem(homeID_txt, analyzeOneNetwork.HomeID, OneIsSelected)
                        Next
                    End If
                    ' With exactly one network there is no choice to make. A hidden Network field
                    ' is written instead of the drop list, and theNetwork is forced to that
                    ' network even if nothing was selected before. For example, a fresh visit with
                    ' one network still shows the scene list.
                    If LboxN = 1 And (LName IsNot Nothing) = True Then
                        stb.Append(Web_UI_Util.AddHidden("Network", LName.HomeID))
                        theNetwork = LName
                    Else
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Network:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append(drop_networks.Build)
                        stb.Append("</td>")
                    End If
                End If
                stb.Append("</tr>" + vbCrLf)

                stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet))
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                ' The create box posts as scene_name_add, which postBackProc treats as both the
                ' name and the request to create.
                Dim button_text As jqTextBox = New jqTextBox("scene_name_add", "text", "", PageName, 20, True)
                stb.Append("Create a New Scene:")
                stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                stb.Append(button_text.Build)
                stb.Append("</td>")
                stb.Append("</tr>" + vbCrLf)

                '************************************************************************************************************************
                '*********************************************** Scene list drop menu ***************************************************
                '************************************************************************************************************************

                stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet))
                ' Scenes flagged IsManual are left out of the selectable list. The current scene
                ' is matched by exact name, so SceneIsSelected stays False when the remembered
                ' scene is a manual one or no longer exists.
                SceneIsSelected = False
                If theNetwork IsNot Nothing Then
                    If (theNetwork.Scene_Count > 0) Then
                        Dim LScene As clsZWScene = Nothing
                        Dim LBoxSceneName As jqDropList = New jqDropList("Select_Scene", PageName, True)
                        LBoxSceneName.AddItem(" ", " ", True)
                        For I As Integer = 0 To theNetwork.Scene_Count_MinusOne
                            OneIsSelected = False
                            LScene = theNetwork.Scene_Get_ByIndex(I)
                            If LScene Is Nothing Then Continue For
                            If (LScene.IsManual) Then Continue For
                            If SCENE_Selected IsNot Nothing Then
                                If LScene.SceneName = SCENE_Selected.SceneName Then
                                    OneIsSelected = True
                                    SceneIsSelected = True
                                End If
                            End If
                            LBoxSceneName.AddItem(LScene.SceneName, LScene.SceneName, OneIsSelected)
                        Next

                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Or Choose an Existing Scene:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append(LBoxSceneName.Build)
                        stb.Append("</td>")
                    End If
                    ' Rename and delete are offered only when the selected scene appeared in the
                    ' list. The hidden delete_scene_name field carries the scene's name for the
                    ' delete button, because the button posts no name itself.
                    If SceneIsSelected = True Then
                        Dim button_rename As jqTextBox = New jqTextBox("scene_name_rename", "text", "", PageName, 20, True)
                        button_rename.editable = False
                        stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Rename To:")
                        stb.Append(button_rename.Build)
                        stb.Append("</td>")

                        '****************************************************
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append(Web_UI_Util.AddHidden("delete_scene_name", SCENE_Selected.SceneName))
                        Dim theButon As jqButton = New jqButton("delete", HTML_StartFont("#FF0000") & "Delete Scene</font>", PageName, True)
                        theButon.style = "vertical-align: middle;"
                        theButon.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                        theButon.ToolTip = "Delete Scene"
                        stb.Append(theButon.Build & vbCrLf)
                    End If
                End If
                stb.Append("</td>")
                stb.Append("</tr>" + vbCrLf)
                ' Everything from the settings row down needs a network, so without one the
                ' rendering jumps to the form end.
                If theNetwork Is Nothing Then GoTo SkipOverAspire

                '*******************************************************************************************************************************************************************************************************
                '**** New row entry for Scene Number/Include HS/Ramp Rate/aspire in controller
                '*******************************************************************************************************************************************************************************************************
                Try
                    stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    '****************************************************************************
                    '**** Scene Number column
                    '****************************************************************************
                    If (SCENE_Selected IsNot Nothing) = True Then
                        ' The scene-number list posts as aspire_scene_number when the scene is
                        ' held in the controller now and in storage, and as home_scene_number
                        ' otherwise. A valid current number (1..255) is listed first, marked
                        ' "(Current)", followed by every free number. Otherwise the first free
                        ' number is preselected: with HomeScene 0 and free numbers 3, 4 and 7, the
                        ' list shows 3 selected, then 4 and 7.
                        Dim Free_Scenes() As Integer = theNetwork.gZWave.FreeSceneList
                        If (Free_Scenes Is Nothing) = True Then
                            stb.Append("No Available Scene IDs")
                        Else
                            Dim LBoxSceneNum As jqDropList = Nothing
                            Dim H As Integer = 0
                            If (SCENE_Selected.InController) And OriginalAspire Then
                                LBoxSceneNum = New jqDropList("aspire_scene_number", PageName, False)
                                If (SCENE_Selected.AspireScene > 0 And SCENE_Selected.AspireScene < 256) Then
                                    LBoxSceneNum.AddItem(SCENE_Selected.AspireScene.ToString & " (Current)", SCENE_Selected.AspireScene.ToString, True)
                                    For H = 0 To Free_Scenes.Length - 1
                                        LBoxSceneNum.AddItem(Free_Scenes(H).ToString, Free_Scenes(H).ToString, False)
                                    Next
                                Else
                                    LBoxSceneNum.AddItem(Free_Scenes(0).ToString, Free_Scenes(0).ToString, True)
                                    For H = 1 To Free_Scenes.Length - 1
                                        LBoxSceneNum.AddItem(Free_Scenes(H).ToString, Free_Scenes(H).ToString, False)
                                    Next
                                End If
                                stb.Append("Scene Number:" & LBoxSceneNum.Build)
                            Else
                                LBoxSceneNum = New jqDropList("home_scene_number", PageName, False)
                                If (SCENE_Selected.HomeScene > 0 And SCENE_Selected.HomeScene < 256) Then
                                    LBoxSceneNum.AddItem(SCENE_Selected.HomeScene.ToString & " (Current)", SCENE_Selected.HomeScene.ToString, True)
                                    For H = 0 To Free_Scenes.Length - 1
                                        LBoxSceneNum.AddItem(Free_Scenes(H).ToString, Free_Scenes(H).ToString, False)
                                    Next
                                Else
                                    LBoxSceneNum.AddItem(Free_Scenes(0).ToString, Free_Scenes(0).ToString, True)
                                    For H = 1 To Free_Scenes.Length - 1
                                        LBoxSceneNum.AddItem(Free_Scenes(H).ToString, Free_Scenes(H).ToString, False)
                                    Next
                                End If
                                stb.Append("Scene Number:" & LBoxSceneNum.Build)
                            End If
                        End If
                    End If
                    stb.Append("</td>" + vbCrLf)

                    '****************************************************************************
                    '**** Ramp Rate Column
                    '****************************************************************************
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    If (SCENE_Selected IsNot Nothing) Then
                        Dim LBRampRate As jqDropList = New jqDropList("scene_ramprate", PageName, True)
                        Dim ZW_Re_timeSpan As TimeSpan
                        Try
                            ' Ramp values are encoded as follows: 0 is instant, 1 to 127 are
                            ' seconds formatted as a time span, 128 to 254 are minutes computed as
                            ' the value minus 127, and 255 is the device default. For example, 130
                            ' is shown as "3 Minutes". The scene's stored value is marked
                            ' selected.
                            LBRampRate.AddItem("Instant", "0", True)
                            LBRampRate.AddItem("Device Default", "255", SCENE_Selected.RampRate = 255)
                            For RR As Integer = 1 To 127
                                ZW_Re_timeSpan = New TimeSpan(0, 0, RR)
                                LBRampRate.AddItem(Util.FormatTimeSpan(ZW_Re_timeSpan, True, True, False), RR.ToString, SCENE_Selected.RampRate = RR)
                            Next
                            For RR As Integer = 128 To 254
                                LBRampRate.AddItem((RR - 127).ToString + " Minutes", RR.ToString, SCENE_Selected.RampRate = RR)
                            Next
                        Catch ex As Exception
                            Util.LogError("In Manage Z-Wave Scenes, building Ramp list: " & ex.Message, Nothing, "")
                        End Try
                        stb.Append("Scene Ramp Rate" & LBRampRate.Build & vbCrLf)
                    End If
                    stb.Append("</td>" + vbCrLf)

                    '****************************************************************************
                    '**** Include HS
                    '****************************************************************************
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    Dim ZW_IncludeHS As jqCheckBox = New jqCheckBox("scene_includehs", "Include HomeSeer", PageName, True, True)
                    ' The Include HomeSeer checkbox is replaced by a blank cell when no scene is
                    ' selected or when the network's gNoHSZWave flag is set.
                    If (SCENE_Selected Is Nothing) = True Or theNetwork.gNoHSZWave = True Then
                        stb.Append(AddNBSP(1))
                    Else
                        If SCENE_Selected.IncludeHS = True Then ZW_IncludeHS.checked = True
                        stb.Append(ZW_IncludeHS.Build)
                    End If
                    stb.Append("</td>" + vbCrLf)

                    '****************************************************************************
                    '**** In Aspire Controller Checkbox
                    '****************************************************************************
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    Dim ZW_IncludeAspire As jqCheckBox = New jqCheckBox("aspire_incontroller", "Aspire Remote Scene", PageName, True, True)
                    ' The Aspire checkbox appears only for scenes already stored as held in the
                    ' controller. The hidden got_incontroller marker is written alongside it so
                    ' postBackProc can read a missing checkbox value as unchecked. After the box
                    ' is unchecked and saved, OriginalAspire is False on the next render and the
                    ' box no longer appears.
                    If (SCENE_Selected Is Nothing) Then
                        stb.Append(AddNBSP(1))
                    ElseIf OriginalAspire = False Then
                        stb.Append(AddNBSP(1))
                    Else
                        stb.Append(AddHidden("got_incontroller", "True"))
                        If SCENE_Selected.InController = True Then ZW_IncludeAspire.checked = True
                        stb.Append(ZW_IncludeAspire.Build)
                    End If
                    stb.Append("</td>" + vbCrLf)
                    stb.Append("</tr>" + vbCrLf + vbCrLf)
                Catch ex As Exception
                    Util.LogError("In Manage Z-Wave Scenes, Displaying Settings: " & ex.Message, Nothing, "")
                End Try


                '************************************************************************************************************************
                '**************************************************** Scene member list *************************************************
                '************************************************************************************************************************
                Dim EvenAction As Boolean = True
                Dim oneDevice As clsZWaveDevice = Nothing

                If SCENE_Selected IsNot Nothing Then
                    '********************************************************************
                    '****Add a row to select a device
                    '****Name, Node ID that will take up a row for each device selected
                    '****Name, Node ID will take only 1 cell
                    '[Device Name: name][delete]
                    '********************************************************************

                    '********************************************************************
                    '**** Header
                    '********************************************************************
                    Try
                        stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Edit Scene Devices:")
                        stb.Append("</td>" + vbCrLf)
                        stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Device Name")
                        stb.Append("</td>" + vbCrLf)
                        stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Z-Wave Node")
                        stb.Append("</td>" + vbCrLf)
                        stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Scene Level")
                        stb.Append("</td>" + vbCrLf)
                        stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("Remove Device")
                        stb.Append("</td>" + vbCrLf)
                        stb.Append("</tr>" + vbCrLf + vbCrLf)
                        '********************************************************************
                        '********************************************************************
                        '**** List of all devices
                        '********************************************************************
                        '********************************************************************
                        If SCENE_Selected.AllSceneData_Array IsNot Nothing Then
                            ' One row per scene member, made of a spacer cell, the device name,
                            ' the node ID, a level or thermostat editor, and a remove button.
                            ' Members whose device reference is zero or cannot be resolved are
                            ' shown as "(No Device)" and get no level editor.
                            For J As Integer = 0 To SCENE_Selected.AllSceneData_Array.Length - 1
                                scenedata = SCENE_Selected.AllSceneData_Array(J)
                                If (scenedata Is Nothing) = True Then Continue For
                                stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) + vbCrLf)
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0))
                                stb.Append("</td>" + vbCrLf)

                                '****************************************************************************
                                '**** Device Name column
                                '****************************************************************************
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0))
                                oneDevice = Nothing
                                If (scenedata.dvRef > 0) Then
                                    Try
                                        oneDevice = DM.Device_Get(scenedata.dvRef)
                                    Catch ex As Exception
                                        oneDevice = Nothing
                                    End Try
                                    If (oneDevice Is Nothing) Then
                                        stb.Append("(No Device)")
                                    Else
                                        stb.Append(Util.DeviceName(oneDevice))
                                        ' A member whose root lacks the scene activation command
                                        ' class sets SceneControllerSet, which adds the warning
                                        ' row below the member list.
                                        If (oneDevice.ZWRoot.CheckClass(ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_SCENE_ACTIVATION) = False) Then SceneControllerSet = True
                                    End If
                                Else
                                    stb.Append("(No Device)")
                                End If

                                stb.Append("</td>" + vbCrLf)
                                '****************************************************************************
                                '**** Z-Wave Node ID
                                '****************************************************************************
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0))
                                stb.Append(scenedata.NodeID.ToString)
                                stb.Append("</td>" + vbCrLf)

                                '****************************************************************************
                                '**** Scene Level Changes
                                '****************************************************************************
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER, False, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                                If (oneDevice Is Nothing) = True Then
                                    stb.Append("&nbsp;")
                                Else
                                    ' Thermostat mode, fan and setpoint members get thermostat
                                    ' editors instead of a level list, except devices matched by
                                    ' the Danfoss check. A member without a thermostat record gets
                                    ' one in memory, with mode and fan at -1 so no option is
                                    ' preselected and a setpoint of 0 so the box is blank. That
                                    ' record is not saved here.
                                    If ((oneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_MODE Or oneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_SETPOINT Or oneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_FAN_MODE)) And Not clsZwave.IsDanfossANYTHING(oneDevice) Then
                                        If (scenedata.ThermScene Is Nothing) = True Then
                                            scenedata.ThermScene = New Cooper_Therm_Scene
                                            scenedata.ThermScene.dvRef = oneDevice.dvRef
                                            If SCENE_Selected.InController And OriginalAspire Then
                                                If (SCENE_Selected.AspireScene > 0 And SCENE_Selected.AspireScene < 256) Then scenedata.ThermScene.SceneID = SCENE_Selected.AspireScene
                                            Else
                                                If (SCENE_Selected.HomeScene > 0 And SCENE_Selected.HomeScene < 256) Then scenedata.ThermScene.SceneID = SCENE_Selected.HomeScene
                                            End If
                                            scenedata.ThermScene.ThermFanMode = CType(-1, ZW_ConstantsEnums.ZW_Therm_Fan_Modes)
                                            scenedata.ThermScene.ThermMode = CType(-1, ZW_ConstantsEnums.ZW_Therm_Modes)
                                            scenedata.ThermScene.ThermSetpoint = 0
                                            scenedata.ThermScene.ZWNodeID = oneDevice.Node_ID
                                        End If

                                        If oneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_FAN_MODE Then
                                            '****************************************************************************
                                            '**** Second sub column for Thermostat setback - fan mode
                                            '****************************************************************************
                                            Dim ControlPairsFan() As Global.HomeSeerAPI.CAPI.CAPIControl = Nothing
                                            Dim TheFanDrop As jqDropList = Nothing
                                            ControlPairsFan = hs.CAPIGetControlEx(oneDevice.dvRef, False)
                                            If (ControlPairsFan IsNot Nothing) AndAlso (ControlPairsFan.Count > 0) Then
                                                ' The fan list posts as FanMode_<ref> and its
                                                ' options come from the device's controls. The blank
                                                ' first option posts an empty value, which
                                                ' postBackProc stores as not-supported, and the
                                                ' option whose control value equals the stored fan
                                                ' mode is preselected.
                                                TheFanDrop = New jqDropList("FanMode_" & oneDevice.dvRef.ToString, PageName, True)
                                                TheFanDrop.AddItem(" ", "", True)
                                                For Each thecontrol As HomeSeerAPI.CAPI.CAPIControl In ControlPairsFan
                                                    OneIsSelected = False
                                                    If thecontrol Is Nothing Then Continue For
                                                    If Convert.ToInt32(CInt(scenedata.ThermScene.ThermFanMode)) = Convert.ToInt32(thecontrol.ControlValue) Then
                                                        OneIsSelected = True
                                                    End If
                                                    TheFanDrop.AddItem(thecontrol.Label, thecontrol.ControlValue.ToString, OneIsSelected)
                                                Next
                                                stb.Append("Set Fan to " & TheFanDrop.Build & "<br>" + vbCrLf)
                                            End If
                                        End If
                                        If oneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_MODE Then
                                            '****************************************************************************
                                            '**** Second sub column for Thermostat setback - mode
                                            '****************************************************************************
                                            Dim ControlPairs() As Global.HomeSeerAPI.CAPI.CAPIControl = Nothing
                                            Dim TheDrop As jqDropList = Nothing
                                            ControlPairs = hs.CAPIGetControlEx(oneDevice.dvRef, False)
                                            If (ControlPairs IsNot Nothing) AndAlso (ControlPairs.Count > 0) Then
                                                ' The mode list posts as Mode_<ref> and works like
                                                ' the fan list, matching the stored mode against
                                                ' each control value.
                                                TheDrop = New jqDropList("Mode_" & oneDevice.dvRef.ToString, PageName, True)
                                                TheDrop.AddItem(" ", "", True)
                                                For Each thecontrol As HomeSeerAPI.CAPI.CAPIControl In ControlPairs
                                                    OneIsSelected = False
                                                    If thecontrol Is Nothing Then Continue For
                                                    If Convert.ToInt32(CInt(scenedata.ThermScene.ThermMode)) = Convert.ToInt32(thecontrol.ControlValue) Then
                                                        OneIsSelected = True
                                                    End If
                                                    TheDrop.AddItem(thecontrol.Label, thecontrol.ControlValue.ToString, OneIsSelected)
                                                Next
                                                stb.Append("Set Mode to " & TheDrop.Build & "<br>" + vbCrLf)
                                            End If
                                        End If
                                        If oneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_SETPOINT Then

                                            '****************************************************************************
                                            '**** Third sub column for Thermostat setback - setpoint
                                            '****************************************************************************
                                            Dim ControlPairs() As Global.HomeSeerAPI.CAPI.CAPIControl = Nothing
                                            Dim TheDrop = Nothing
                                            ControlPairs = hs.CAPIGetControlEx(oneDevice.dvRef, True)
                                            Dim RStrValue As String = "N/A"
                                            Dim RangeString As String = ""
                                            If (ControlPairs IsNot Nothing) AndAlso (ControlPairs.Count > 0) Then
                                                ' The first control with a range, whose start and
                                                ' end both have status pairs, supplies the
                                                ' allowed-range text and the Setpoint_<ref> box. The
                                                ' box shows the stored setpoint only when it lies
                                                ' strictly between 0 and 200.
                                                For Each thecontrol As HomeSeerAPI.CAPI.CAPIControl In ControlPairs
                                                    If (thecontrol Is Nothing) Then Continue For
                                                    If (thecontrol.Range Is Nothing) Then Continue For
                                                    Dim RplsStr As VSVGPairs.VSPair = hs.DeviceVSP_Get(oneDevice.dvRef, thecontrol.Range.RangeStart, ePairStatusControl.Control)
                                                    Dim RpleStr As VSVGPairs.VSPair = hs.DeviceVSP_Get(oneDevice.dvRef, thecontrol.Range.RangeEnd, ePairStatusControl.Control)
                                                    If RplsStr IsNot Nothing AndAlso RpleStr IsNot Nothing Then
                                                        RangeString = "(" & RplsStr.GetRangePairString(thecontrol.Range.RangeStart, oneDevice.HSDV.ScaleText(hs), oneDevice.HSDV.AdditionalDisplayData(hs))
                                                        RangeString &= "..."
                                                        RangeString &= RpleStr.GetRangePairString(thecontrol.Range.RangeEnd, oneDevice.HSDV.ScaleText(hs), oneDevice.HSDV.AdditionalDisplayData(hs)) & ")"
                                                        If (scenedata.ThermScene.ThermSetpoint > 0) And (scenedata.ThermScene.ThermSetpoint < 200) Then
                                                            RStrValue = scenedata.ThermScene.ThermSetpoint.ToString
                                                        Else
                                                            RStrValue = ""
                                                        End If
                                                        Dim value_textbox As jqTextBox = New jqTextBox("Setpoint_" & oneDevice.dvRef.ToString, "text", RStrValue, PageName, 4, True)
                                                        stb.Append("Set Mode Setpoint to " & RangeString & ":" & value_textbox.Build)
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Else
                                        ' The level list posts as scene_level_<ref>. Dimmers offer
                                        ' On (99), Off (0), Dim 1% to 98%, and On Last Level
                                        ' (255), with a note shown when 255 is stored. Other
                                        ' devices offer only On (255) and Off (0), and the stored
                                        ' level is marked selected.
                                        Dim TheDrop As jqDropList = New jqDropList("scene_level_" & oneDevice.dvRef.ToString, PageName, True)
                                        If oneDevice.Can_Dim Then
                                            TheDrop.AddItem("On", "99", True)
                                            For I As Integer = 0 To 98
                                                If I = 0 Then
                                                    TheDrop.AddItem("Off", "0", scenedata.Level = 0)
                                                Else
                                                    TheDrop.AddItem("Dim " & I.ToString & "%", I.ToString, scenedata.Level = I)
                                                End If
                                            Next
                                            TheDrop.AddItem("On Last Level", "255", scenedata.Level = 255)
                                            stb.Append(TheDrop.Build)
                                            If (scenedata.Level = 255) Then stb.Append("&nbsp;*&nbsp;255&nbsp;is&nbsp;a&nbsp;special value for dimmers not supported by all devices.")
                                        Else
                                            TheDrop.AddItem("On", "255", True)
                                            TheDrop.AddItem("Off", "0", scenedata.Level = 0)
                                            stb.Append(TheDrop.Build)
                                        End If
                                    End If
                                End If
                                stb.Append("</td>" + vbCrLf)

                                '****************************************************************************
                                '**** Remove Checkbox
                                '****************************************************************************
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NotSet, 0))
                                ' The remove button's name carries the member's device reference.
                                ' postBackProc extracts that reference and deletes that member.
                                If (oneDevice Is Nothing) Then
                                    Dim remove_buton As jqButton = New jqButton("delete_device_" & scenedata.dvRef.ToString, "Remove from Scene", PageName, True)
                                    remove_buton.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                    stb.Append(remove_buton.Build)
                                Else
                                    Dim remove_buton As jqButton = New jqButton("delete_device_" & oneDevice.dvRef.ToString, "Remove from Scene", PageName, True)
                                    remove_buton.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                    stb.Append(remove_buton.Build)
                                End If
                                stb.Append("</td>")
                                stb.Append("</tr>" + vbCrLf)
                                EvenAction = EvenAction Xor True
                            Next
                        Else
                            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                            stb.Append("</td>")
                            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                            stb.Append("(No Devices)")
                            stb.Append("</td>")
                        End If
                    Catch ex As Exception
                        Util.LogError("In Manage Z-Wave Scenes, Displaying current members: " & ex.Message, Nothing, "")
                    End Try
                    Try
                        '********************************************************************
                        '****Device Selection Drop Box
                        '********************************************************************
                        '********************************************************************
                        '****Add Device
                        '********************************************************************
                        stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) & vbCrLf)
                        '****************************************************************************
                        '**** White space
                        '****************************************************************************
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        stb.Append("</td>")
                        '****************************************************************************
                        '**** Drop down list of scene devices
                        '**** Filtered to exclude all Root devices and radiator devices
                        '****************************************************************************
                        stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                        'Object for each name and number
                        Dim LPair As NodeStuff
                        'List of device names:Devices
                        Dim LNameList As New SortedList
                        'Drop down list of scene devices
                        Dim LBoxName As jqDropList = Nothing
                        Dim oneSceneDevice As clsZWaveDevice = Nothing
                        ' The add-device list posts as scene_device_add. It leaves out
                        ' controllers, devices matched by the listed manufacturer checks or either
                        ' radiator check, devices reporting no controls, and devices already in
                        ' the scene. Of the rest, it keeps those with a qualifying command class,
                        ' or all of them when the network allows non-scene devices. If counting
                        ' controls throws, the device is kept.
                        LBoxName = New jqDropList("scene_device_add", PageName, True)
                        LBoxName.style = "width: 300px"
                        LBoxName.AddItem(" ", "", True)
                        Dim theScenedevices As List(Of clsZWaveDevice) = theNetwork.MyDevices
                        If (theScenedevices IsNot Nothing) = True AndAlso (theScenedevices.Count > 0) = True Then
                            For Each oneSceneDevice In theScenedevices
                                If oneSceneDevice Is Nothing Then Continue For
                                If oneSceneDevice.ZWRoot Is Nothing Then Continue For
                                If oneSceneDevice.ZWRoot.Node_Type = ZW_ConstantsEnums.ZWave_Node_Types.NODE_GENERIC_CONTROLLER Then Continue For
                                If oneSceneDevice.ZWRoot.Node_Type = ZW_ConstantsEnums.ZWave_Node_Types.NODE_STATIC_CONTROLLER Then Continue For
                                If oneSceneDevice.ZWRoot.Manufacturer_ID < 1 And oneSceneDevice.ZWRoot.Manufacturer_Prod_ID = 0 And oneSceneDevice.ZWRoot.Manufacturer_Prod_Type = 0 And oneSceneDevice.ZWRoot.CheckClass(ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_MARK) Then Continue For
                                If oneSceneDevice.ZWRoot.Manufacturer_ID = 26 And oneSceneDevice.ZWRoot.Manufacturer_Prod_Type = 21314 Then Continue For
                                If clsZwave.IsDanfossRadiator(oneSceneDevice) = True Then Continue For
                                If theNetwork.gZWave.IsEUROtronicsStellaRadiator(oneSceneDevice) = True Then Continue For
                                Try
                                    If hs.DeviceVSP_CountControl(oneSceneDevice.dvRef) < 1 Then Continue For
                                Catch ex As Exception
                                End Try
                                If (oneSceneDevice.ZWRoot.CheckClass(ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_BASIC) Or oneSceneDevice.ZWRoot.CheckClass(ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_SCENE_ACTIVATION) Or oneSceneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_MODE Or oneSceneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_FAN_MODE Or oneSceneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_THERMOSTAT_SETPOINT Or oneSceneDevice.ZWData.CommandClass = ZW_ConstantsEnums.ZWave_Command_Classes.COMMAND_CLASS_SWITCH_BINARY Or theNetwork.AlwaysAllowNonSceneDevices = True) = True Then
                                    OneIsSelected = False
                                    If (SCENE_Selected Is Nothing) = False Then
                                        If (SCENE_Selected.AllSceneData_Array Is Nothing) = False Then
                                            For J As Integer = 0 To SCENE_Selected.AllSceneData_Array.Length - 1
                                                If SCENE_Selected.AllSceneData_Array(J).dvRef = oneSceneDevice.dvRef Then
                                                    OneIsSelected = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    If OneIsSelected = False Then
                                        'Create name and number object
                                        LPair = New NodeStuff
                                        'Put name in object
                                        LPair.NName = Util.DeviceName(oneSceneDevice)
                                        'Put number in object
                                        LPair.NNum = oneSceneDevice.dvRef.ToString
                                        'Put name and number object into sorted list
                                        Try
                                            ' Entries are sorted by device name. A repeated name
                                            ' is stored with "_" and the device reference appended
                                            ' to its key, so both devices are listed. For example,
                                            ' two devices named Lamp become the keys "Lamp" and
                                            ' "Lamp_57", while both entries still display "Lamp".
                                            LNameList.Add(LPair.NName, LPair)
                                        Catch ex As Exception
                                            LNameList.Add(LPair.NName & "_" & oneSceneDevice.dvRef.ToString, LPair)
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                        '******************************************************************************************************
                        '********** Adding a device to the scene list
                        '********** only insert the name portion into the LBoxName scene control
                        '******************************************************************************************************
                        For I As Integer = 0 To LNameList.Count - 1
                            LPair = DirectCast(LNameList.GetByIndex(I), NodeStuff)
                            If LPair IsNot Nothing Then LBoxName.AddItem(LPair.NName, LPair.NNum, False)
                        Next
                        stb.Append(LBoxName.Build)
                        stb.Append("</td>" + vbCrLf)
                        stb.Append("</tr>" + vbCrLf + vbCrLf)
                    Catch ex As Exception
                        Util.LogError("In Manage Z-Wave Scenes, displaying new member list(): " & ex.Message, Nothing, "")
                    End Try
                End If

                '********************************************
                'non-scene capable device exists in the scene
                '********************************************
                If SceneControllerSet = True Then
                    stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0) & vbCrLf)
                    stb.Append(HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                    stb.Append("Warning:&nbsp;")
                    stb.Append("</b>" & vbCrLf)
                    stb.Append("A non-scene capable device exists in the above scene properties.<br>If this scene is used with a Leviton scene controller, it may not be controlled.")
                    stb.Append("</font>" & vbCrLf)
                    stb.Append("</td></tr>" + vbCrLf + vbCrLf)
                    EvenAction = EvenAction Xor True
                End If

                '********************************************************************
                '****add Save button
                '********************************************************************
                stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSet, 0))
                ' The three buttons post as "Save", "savereprogram" and "saveandtest".
                ' postBackProc lowercases keys, so "Save" matches its "save" case.
                Dim ButtonSave As jqButton = New jqButton("Save", "Save Changes", PageName, True)
                stb.Append(ButtonSave.Build)
                stb.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                ButtonSave = New jqButton("savereprogram", "Save & Deploy Scene", PageName, True)
                stb.Append(ButtonSave.Build)
                stb.Append("&nbsp;&nbsp;&nbsp;&nbsp;")

                ButtonSave = New jqButton("saveandtest", "Save & Test Deployed Scene", PageName, True)
                stb.Append(ButtonSave.Build)
                stb.Append("<br>" & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" + vbCrLf)
            End If
' Reached directly when no network is available, so the table, form and div are still closed
' properly.
SkipOverAspire:


            '*******************************************
            'End form - complete the parse of the form
            '*******************************************

            stb.Append("</table>" + vbCrLf + vbCrLf)
            stb.Append(clsPageBuilder.FormEnd)
            stb.Append(clsPageBuilder.DivEnd)
            stb.Append(vbCrLf & "<br>" & vbCrLf & "<br>" & vbCrLf + vbCrLf)

            ' The finished body and the host's footer are handed to the base builder, with the
            ' default footer suppressed so that only the host footer appears.
            Me.AddBody(stb.ToString)
            Me.AddFooter(hs.GetPageFooter(False))
            suppressDefaultFooter = True

            Return MyBase.BuildPage
        Catch ex As Exception
            ' Any unexpected error during rendering replaces the whole page with this single line
            ' of text.
            Return "Exception generating Scenes web page: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed value of the first posted key that matches KeyName, skipping the
    ''' time-update pair. Empty or missing input returns "", as does a miss. In prefix mode KeyName
    ''' is used untrimmed. Lowered lowercases only the posted key, so KeyName must already be
    ''' lowercase to match. For example, GetValue("scene_level_", True, True, parts) with the key
    ''' "Scene_Level_42=50" returns "50".
    ''' </summary>
    Public Function GetValue(ByVal KeyName As String, ByVal BeginsWith As Boolean, ByVal Lowered As Boolean, ByRef parts As Collections.Specialized.NameValueCollection) As String
        GetValue = ""
        Dim key As String = ""
        Dim value As String = ""
        If (KeyName Is Nothing) Then
            Return ""
        ElseIf (String.IsNullOrEmpty(KeyName.Trim)) Then
            Return ""
        ElseIf parts Is Nothing Then
            Return ""
        ElseIf (parts.Count < 1) Then
            Return ""
        End If
        For t As Integer = 0 To parts.Count - 1
            key = parts.GetKey(t)
            value = parts(key).Trim
            If (key Is Nothing) Then Continue For
            If (String.IsNullOrEmpty(key.Trim)) Then Continue For

            ' The periodic time-update pair is ignored, as in postBackProc, so it can never be
            ' returned for a loose prefix.
            If (key = "action" And value = "updatetime") Then Continue For
            If (BeginsWith) Then
                If (Lowered) Then
                    If (key.ToLower.StartsWith(KeyName)) Then Return value
                Else
                    If (key.StartsWith(KeyName)) Then Return value
                End If
            Else
                If (Lowered) Then
                    ' In exact mode both sides are trimmed before comparing, so " save " matches
                    ' "save" when Lowered is set.
                    If (key.Trim.ToLower = KeyName.Trim) Then Return value
                Else
                    If (key.Trim = KeyName.Trim) Then Return value
                End If

            End If
        Next
        Return ""
    End Function
End Class
End Namespace
