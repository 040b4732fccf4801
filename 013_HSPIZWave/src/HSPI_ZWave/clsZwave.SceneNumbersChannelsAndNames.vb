' Resolves scene numbers for scene-controller devices, probes and caches each node's multi-channel
' support, builds display labels for node IDs, erases saved scenes from controllers, writes
' HomeSeer names and locations into nodes, and builds location dropdown lists. Several methods
' share per-network state held in MyNetwork: the Multi_Channel status cache filled by the channel
' probes, and the named scenes read by Get_Controller_SceneNumber. Scene numbers are kept in the
' range 1 to 255. When a device or scene has no number in that range, one is taken from
' FindFreeSceneID and persisted. De-programming also shares the last-controller ID and timestamp
' fields, so back-to-back operations on one controller are spaced out.
Imports System.IO.Ports
Imports System.Web.UI.WebControls
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Zensys.ZWave


Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Functions - Config - Scenes"

    ''' <summary>
    ''' Returns a controller scene ID from 1 to 255, or -1 on any failure. A non-manual device with
    ''' a scene name is first resolved through MyNetwork.Scene_Get. If that named scene exists, is
    ''' not manual and has entries, its own ID is returned. Otherwise control falls through to the
    ''' ID stored on the device's scene data.
    ''' </summary>
    Friend Function Get_Controller_SceneNumber(ByRef zd As clsZWaveDevice) As Integer
        If zd Is Nothing Then
            Return -1
        Else
            If zd.ZWData Is Nothing Then
                Return -1
            Else
                If zd.ZWData.Scene Is Nothing Then
                    Return -1
                Else
                    If Not zd.ZWData.Scene.IsManual Then
                        ' A blank scene name means there is no named scene to look up, so the
                        ' device's own scene ID is used below.
                        If String.IsNullOrEmpty(zd.ZWData.Scene.SceneName.Trim) Then
                            '   manual scene - fall through do not try to load from config
                        Else
                            Try
                                Dim ZWScene As clsZWScene = Nothing
                                Dim SceneDevData As clsZWSceneData = Nothing
                                Try
                                    ' A lookup that throws is treated like a missing scene, which
                                    ' sends control to the device-level ID below.
                                    ZWScene = Me.MyNetwork.Scene_Get(zd.ZWData.Scene.SceneName.Trim)
                                Catch ex As Exception
                                    ZWScene = Nothing
                                End Try
                                If Not ZWScene Is Nothing Then
                                    If ZWScene.IsManual Then
                                        '   manual scene - fall through do not do scene from config
                                    Else
                                        ' A named scene with no entries is handled like a manual
                                        ' scene and falls through to the device's ID.
                                        If ZWScene.Count < 1 Then
                                            '   manual scene - fall through do not do scene from config
                                        Else
                                            '   program saved scene, return scene id for config and NOT the number on the device
                                            Dim intSceneID As Integer = -1
                                            ' HomeScene takes priority over AspireScene. For
                                            ' example, HomeScene 0 and AspireScene 12 give 12. If
                                            ' neither is within 1 to 255, a new ID is allocated.
                                            If ZWScene.HomeScene > 0 And ZWScene.HomeScene < 256 Then
                                                intSceneID = ZWScene.HomeScene
                                            ElseIf ZWScene.AspireScene > 0 And ZWScene.AspireScene < 256 Then
                                                intSceneID = ZWScene.AspireScene
                                            Else
                                                ' The allocated ID is saved with the named scene, so
                                                ' later calls reuse it instead of allocating again.
                                                ZWScene.HomeScene = FindFreeSceneID()
                                                intSceneID = ZWScene.HomeScene
                                                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWScene, ZWScene, 0)
                                            End If
                                            ' This range check catches an allocation that produced
                                            ' no usable ID.
                                            If intSceneID < 1 Or intSceneID > 255 Then
                                                '   error - return -1
                                                Util.LogError("Could not activate saved scene " & ZWScene.SceneName & ", the Scene ID is invalid.", Nothing, "")
                                                Return -1
                                            Else
                                                Return intSceneID
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception in the named-scene path returns -1 directly and
                                ' does not fall through to the device-level path.
                                Util.LogError("Getting scene number for " & Util.DeviceName(zd) & " : " & ex.Message, Nothing, "")
                                Return -1
                            End Try
                        End If
                    End If
                    '   === Manual Scene - return ID on device
                    Try
                        ' Manual path: uses the same HomeScene-then-AspireScene priority, but on
                        ' the device's own scene data.
                        Dim intSceneID As Integer = -1
                        If zd.ZWData.Scene.HomeScene > 0 And zd.ZWData.Scene.HomeScene < 256 Then
                            intSceneID = zd.ZWData.Scene.HomeScene
                        ElseIf zd.ZWData.Scene.AspireScene > 0 And zd.ZWData.Scene.AspireScene < 256 Then
                            intSceneID = zd.ZWData.Scene.AspireScene
                        Else
                            zd.ZWData.Scene.HomeScene = FindFreeSceneID()
                            intSceneID = zd.ZWData.Scene.HomeScene
                            ' A newly allocated ID is persisted on the device record, keyed by its
                            ' dvRef.
                            Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                        End If
                        If intSceneID < 1 Or intSceneID > 255 Then
                            '   error - return -1
                            Util.LogError("Could not activate manual scene from " & Util.DeviceName(zd) & ", the Scene ID is invalid.", Nothing, "")
                            Return -1
                        Else
                            Return intSceneID
                        End If
                    Catch ex As Exception
                        Util.LogError("Getting scene ID for manual Z-Wave scene for " & Util.DeviceName(zd) & " (" & Util.Erl.ToString & "): " & ex.Message, Nothing, "")
                        Return -1
                    End Try
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reports whether the node supports the multi-channel class, caching the answer per node in
    ''' MyNetwork.Multi_Channel. The device is only queried while the cache says Unknown. A reported
    ''' class version above 1 is cached as Channel and returns True. Version 1 is cached as Instance
    ''' and returns False. Any other result stays Unknown, so the next call queries again.
    ''' </summary>
    Friend Function Get_Channel_Supported(ByRef zd As clsZWaveDevice, Optional ByVal NoQueue As Boolean = False) As Boolean
        If zd Is Nothing Then
            Return False
        Else
            If zd.API Is Nothing Then
                Return False
            Else
                If InvalidNode(zd.Node_ID) Then
                    Return False
                Else
                    If Me.MyNetwork.Multi_Channel(zd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown Then
                        ' NoQueue is passed through to control whether the version request skips
                        ' the send queue.
                        Dim result As Byte = zd.API.App.VERSION_VERSION_CLASS_GET_Device(zd, Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_V3, NoQueue)
                        If result > 1 Then
                            ' On the query path the result is set by assigning to the function
                            ' name, and the method exits at End Function.
                            Get_Channel_Supported = True
                            Me.MyNetwork.Multi_Channel(zd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel
                        ElseIf result = 1 Then
                            Get_Channel_Supported = False
                            Me.MyNetwork.Multi_Channel(zd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                        Else
                            ' A zero or failed reply leaves the status Unknown rather than caching
                            ' a negative answer.
                            Get_Channel_Supported = False
                            Me.MyNetwork.Multi_Channel(zd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown
                        End If
                    Else
                        ' Cached path: only a Channel status counts as supported, and Instance
                        ' counts as not supported.
                        If Me.MyNetwork.Multi_Channel(zd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Node-ID variant of the probe. It needs some device on the node only to reach its API object,
    ''' and returns False when the node has no device. It uses the same version-to-status mapping
    ''' and cache as the device variant.
    ''' </summary>
    Friend Function Get_Channel_Supported(ByVal NodeID As Byte, Optional ByVal NoQueue As Boolean = False) As Boolean
        If InvalidNode(NodeID) Then
            Return False
        Else
            If Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown Then
                Dim zd As clsZWaveDevice = Nothing
                Try
                    zd = Me.Find_First_Device_Using_ZWave_NodeID(NodeID)
                Catch ex As Exception
                    zd = Nothing
                End Try
                If zd Is Nothing Then
                    Return False
                Else
                    ' This variant queries by node ID rather than by device object.
                    Dim result As Byte = zd.API.App.VERSION_VERSION_COMMAND_CLASS_GET(NodeID, Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_V3, False)
                    If result > 1 Then
                        Get_Channel_Supported = True
                        Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel
                    ElseIf result = 1 Then
                        Get_Channel_Supported = False
                        Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                    Else
                        Get_Channel_Supported = False
                        Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown
                    End If
                End If
            Else
                If Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Int32 node-ID variant. It finds the first device on the node and then follows the same
    ''' probe-and-cache rules as the device variant, passing NoQueue through.
    ''' </summary>
    Friend Function Get_Channel_Supported(ByVal NodeID As Int32, Optional ByVal NoQueue As Boolean = False) As Boolean
        If InvalidNode(NodeID) Then
            Return False
        Else
            If Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown Then
                If Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown Then
                    Dim zd As clsZWaveDevice = Nothing
                    Try
                        zd = Me.Find_First_Device_Using_ZWave_NodeID(NodeID)
                    Catch ex As Exception
                        zd = Nothing
                    End Try
                    If zd Is Nothing Then
                        Return False
                    Else
                        ' Returned version above 1 means Channel, 1 means Instance, and anything
                        ' else leaves Unknown for a later retry.
                        Dim result As Byte = zd.API.App.VERSION_VERSION_CLASS_GET_Device(zd, Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_V3, NoQueue)
                        If result > 1 Then
                            Get_Channel_Supported = True
                            Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel
                        ElseIf result = 1 Then
                            Get_Channel_Supported = False
                            Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                        Else
                            Get_Channel_Supported = False
                            Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown
                        End If
                    End If
                Else
                    If Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                If Me.MyNetwork.Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a human-readable label for a node ID, trying sources in order. The first is a device
    ''' on that node, giving its device name followed by " (Node 5)" for node 5. Next is the local
    ''' controller interface, then a remote interface whose controller node matches. If all fail, a
    ''' red HTML "INVALID/MISSING NODE" marker is returned.
    ''' </summary>
    Friend Function Get_ZWave_Node_Reference(ByVal iNode As Byte) As String
        If InvalidNode(iNode) Then
            Return "INVALID NODE"
        Else
            Get_ZWave_Node_Reference = ""
            Dim zd As clsZWaveDevice = Nothing
            Dim API As ZWaveAPI = Nothing
            Try
                zd = Nothing
                Try
                    zd = Me.Find_First_Device_Using_ZWave_NodeID(iNode)
                Catch ex As Exception
                    zd = Nothing
                End Try
                If zd Is Nothing Then
                    Get_ZWave_Node_Reference = ""
                    ' Nodes that are this network's own controller interface get a fixed label
                    ' instead of a device name.
                    If Me.MyNetwork.gZWave.IsControllerInterface(iNode) Then
                        Get_ZWave_Node_Reference = "HomeSeer (Node " & iNode.ToString & ")"
                    Else
                        Dim ifstuff As clsZWDataManager.clsZWStuff = Nothing
                        Try
                            ' Interface data is kept per network and looked up by this network's
                            ' HomeID.
                            ifstuff = Globals.DM.IFStuff_Get(Me.MyNetwork.HomeID)
                        Catch ex As Exception
                            ifstuff = Nothing
                        End Try
                        Try
                            ' If no interface data was found, the call throws and is caught here,
                            ' leaving API Nothing.
                            API = ifstuff.IFace_Get(iNode, False)
                        Catch ex As Exception
                            API = Nothing
                        End Try
                        If Not API Is Nothing Then
                            ' An interface is only used when its controller node is the node being
                            ' labelled. Its friendly name is used, with a generic label when that
                            ' name is empty.
                            If API.CTRL_Node = iNode Then
                                Get_ZWave_Node_Reference = API.gFriendlyName
                                If String.IsNullOrEmpty(Get_ZWave_Node_Reference) Then
                                    Get_ZWave_Node_Reference = "Remote Interface Node " & API.CTRL_Node.ToString
                                End If
                            End If
                        End If
                    End If
                    If String.IsNullOrEmpty(Get_ZWave_Node_Reference) Then
                        ' The result can contain font markup, so callers should render it as HTML.
                        Get_ZWave_Node_Reference = HTML_StartFont("#FF0000") & "INVALID/MISSING NODE " & iNode.ToString & "</font>"
                    End If
                Else
                    Get_ZWave_Node_Reference = Util.DeviceName(zd) & " (Node " & iNode.ToString & ")"
                End If
            Catch ex As Exception
                ' Errors come back as label text, so this method does not throw to its callers.
                Get_ZWave_Node_Reference = "Exception retrieving node " & iNode & " reference: " & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Erases a saved scene, given either a device or a scene object. In device mode it spaces out
    ''' calls per root controller and checks the device is a scene-controller button. It then
    ''' ensures a scene number, removes the button's associations on the root, and clears the
    ''' button's scene setting. In scene mode it only checks the scene and its number and logs. It
    ''' returns True when the erase path completes or the scene is empty, and False on any
    ''' validation failure.
    ''' </summary>
    Friend Function DeProgram_Saved_ZWave_Scene(ByVal Device_or_Scene As Object) As Boolean
        If Device_or_Scene Is Nothing Then
            Return False
        Else
            Dim zd As clsZWaveDevice = Nothing
            Dim ZWScene As clsZWScene = Nothing
            Dim ProgramMode As ZW_ConstantsEnums.saved_zw_scene_mode = Nothing
            Try
                ' If the object is neither type, both references stay Nothing and the first check
                ' below returns False.
                If TypeOf (Device_or_Scene) Is clsZWaveDevice Then
                    zd = Device_or_Scene
                    ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device
                ElseIf TypeOf (Device_or_Scene) Is clsZWScene Then
                    ZWScene = Device_or_Scene
                    ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Scene
                End If
            Catch ex As Exception
            End Try
            If zd Is Nothing And ZWScene Is Nothing Then
                Return False
            ElseIf ProgramMode <> ZW_ConstantsEnums.saved_zw_scene_mode.Device And ProgramMode <> ZW_ConstantsEnums.saved_zw_scene_mode.Scene Then
                Return False
            ElseIf ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device And zd Is Nothing Then
                Return False
            ElseIf ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Scene And ZWScene Is Nothing Then
                Return False
            Else
                Dim zd_root_device As clsZWaveDevice = Nothing
                If ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                    zd_root_device = Nothing
                    Try
                        zd_root_device = zd.GetParent
                    Catch ex As Exception
                        zd_root_device = Nothing
                    End Try
                    If Not zd_root_device Is Nothing Then
                        ' Back-to-back operations on the same root controller are throttled. The
                        ' loop polls every 20 ms until more than 7 seconds have passed since the
                        ' last recorded operation.
                        If gLastControllerSceneProg_ID = zd_root_device.Node_ID Then
                            '   was the last operation for the same controller 
                            Util.LogInfo("Waiting for " & Util.DeviceName(zd_root_device) & " to complete saving of previous scene programming command...", Nothing, "")
                            Do
                                DoWait(20)
                            Loop Until Math.Abs(DateTime.Now.Subtract(gLastControllerSceneProg_Date).TotalSeconds) > 7
                        End If
                        ' The root node and time are recorded in shared fields that the next call
                        ' compares against, even when no wait happened.
                        gLastControllerSceneProg_ID = zd_root_device.Node_ID
                        gLastControllerSceneProg_Date = DateTime.Now
                    End If
                    If zd.ZWData.Scene.IsManual Then
                        Util.LogDebug("An attempt was made to program a saved scene for a device that indicates it is a manual scene: " & Util.DeviceName(zd), Nothing, "")
                        Return False
                    Else
                        '   get scene list
                        ZWScene = Nothing
                        ' The scene comes from the device's own data, not from a lookup by name.
                        ZWScene = zd.ZWData.Scene
                        If ZWScene Is Nothing Then
                            Util.LogWarning(Util.DeviceName(zd) & " references a Z-Wave scene named " & zd.ZWData.Scene.SceneName & " which cannot be found in the system.", Nothing, "")
                            Return False
                        End If
                    End If
                End If
                Dim gList As clsZWSceneData = Nothing
                ' An empty scene has nothing to erase, so it is reported as success.
                If ZWScene.Count < 1 Then
                    If ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                        Util.LogWarning(Util.DeviceName(zd) & " references a Z-Wave scene named " & zd.ZWData.Scene.SceneName & " which contains no scene information.", Nothing, "")
                        Return True
                    Else
                        Util.LogWarning("Cannot de-program saved scene " & ZWScene.SceneName & ", as there is no scene information in the scene.", Nothing, "")
                        Return True
                    End If
                Else
                    If ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                        ' A button device needs a HomeScene from 1 to 256 here. A value of 256
                        ' passes this check but is replaced by the range check further down.
                        If Me.IsSceneControllerButton(zd) And Not ZWScene Is Nothing Then
                            '   === SCENE ID CONTROLLER DEVICE - PROGRAM BY SCENE ID
                            If zd.ZWData.Scene.HomeScene < 1 Or zd.ZWData.Scene.HomeScene > 256 Then
                                '   error - no scene number for config
                                Util.LogError("Device " & Util.DeviceName(zd) & " is missing a Scene ID in the named scene being programmed: " & ZWScene.SceneName, Nothing, "")
                                Return False
                            End If
                        ElseIf Me.IsSceneControllerButton(zd) And zd.ZWData.Scene_Button > 0 Then
                            ' A button identified by Scene_Button needs its parent controller,
                            ' because the commands below go to the root device.
                            If Not zd_root_device Is Nothing Then
                                '   === Remote Button Controller Device - program by scene ID on parent device
                            Else
                                Util.LogWarning("Could not find the parent controller device for button device " & Util.DeviceName(zd), Nothing, "")
                                Return False
                            End If
                        Else
                            Util.LogWarning("Device " & Util.DeviceName(zd) & " is not a Z-Wave Scene Controller Button Device or is missing a Scene ID.", Nothing, "")
                            Return False
                        End If
                    End If
                    Dim controller_scene_number As Integer = 0
                    If ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                        If Not ZWScene Is Nothing Then
                            ' A device without a valid HomeScene gets a free ID. The config is
                            ' only flagged for a later save through gSaveConfigPending, not saved
                            ' immediately.
                            If zd.ZWData.Scene.HomeScene < 1 Or zd.ZWData.Scene.HomeScene > 255 Then
                                zd.ZWData.Scene.HomeScene = FindFreeSceneID()
                                Util.LogWarning("Warning, device " & Util.DeviceName(zd) & " did not have a scene number assigned - scene number " & zd.ZWData.Scene.HomeScene.ToString & " was found and assigned.", Nothing, "")
                                Globals.gSaveConfigPending = True
                            End If
                            controller_scene_number = zd.ZWData.Scene.HomeScene
                        End If
                    Else
                        ' Scene mode allocates nothing. If neither HomeScene nor AspireScene is
                        ' within 1 to 255, the number stays 0 and the check below fails.
                        If ZWScene.HomeScene > 0 And ZWScene.HomeScene < 256 Then
                            controller_scene_number = ZWScene.HomeScene
                        ElseIf ZWScene.AspireScene > 0 And ZWScene.AspireScene < 256 Then
                            controller_scene_number = ZWScene.AspireScene
                        End If
                    End If
                    If controller_scene_number < 1 Or controller_scene_number > 255 Then
                        Util.LogError("Could not get a Z-Wave Scene Number - programming of the saved Z-Wave scene cannot continue.", Nothing, "")
                        Return False
                    Else
                        ' Association removal only runs in device mode with a known root. It uses
                        ' the button number as the association group on the root controller.
                        If Not zd_root_device Is Nothing And Not zd Is Nothing Then
                            '   === First, remove all associations for the button.
                            Util.LogDebug("Removing all associations for " & Util.DeviceName(zd) & " (" & zd_root_device.Node_ID.ToString & ")", Nothing, "")
                            Dim strFailReason As String = ""
                            ' Dim empty_payload(0) creates a one-element byte array, which is
                            ' passed as the node list for the removal.
                            Dim empty_payload(0) As Byte
                            zd_root_device.API.App.ASSOCIATION_ASSOCIATION_REMOVE(zd_root_device, zd.ZWData.Scene_Button, empty_payload, strFailReason)
                        End If
                        Dim dwell As Integer = ZWScene.RampRate
                        '   === erase the saved scene
                        If ProgramMode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                            Util.LogInfo("Erasing scene in controller " & Util.DeviceName(zd_root_device) & " for device " & Util.DeviceName(zd) & ", Scene ID " & controller_scene_number.ToString & ", Button " & zd.ZWData.Scene_Button.ToString, Nothing, "")
                            Try
                                ' The scene setting for this button is sent with zero values to
                                ' clear it. A failure is only logged, and the method still returns
                                ' True.
                                zd_root_device.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(zd_root_device.Node_ID, 0, 0, zd.ZWData.Scene_Button)
                            Catch ex As Exception
                                Util.LogWarning("Erasing scene for device " & Util.DeviceName(zd) & ", scene " & zd.ZWData.Scene_Button.ToString & " failed.  Continuing process.  Error is:" & ex.Message, Nothing, "")
                            End Try
                        Else
                            ' In scene mode no command is sent to any controller, so the erase is
                            ' only logged.
                            Util.LogInfo("Erasing Scene " & ZWScene.SceneName & ", Scene ID " & controller_scene_number.ToString, Nothing, "")
                        End If
                        Return True
                    End If
                End If
            End If
        End If
    End Function

#End Region

#Region "Functions - Config - Node Naming"

    ''' <summary>
    ''' Writes the HomeSeer device's location, name, or both into a root node through the
    ''' node-naming class. It returns a status string instead of throwing. Validation errors start
    ''' with "ERROR" or "Error". Otherwise the result is "Return: Success" or "Return: Failed". With
    ''' Both, the result is Success only when both writes succeeded.
    ''' </summary>
    Friend Function Program_NodeName(ByRef zd As clsZWaveDevice, ByVal Which As ZW_ConstantsEnums.Program_NodeName_Function, ByVal DoNotQueueCommand As Boolean) As String
        If zd Is Nothing Then
            Return "ERROR: Device reference provided is Nothing."
        ElseIf InvalidNode(zd.Node_ID) Then
            Return "ERROR: Device " & Util.DeviceName(zd) & " does not have a valid Z-Wave Node ID."
        ElseIf Not zd.PARENT Then
            Return "ERROR: Device " & Util.DeviceName(zd) & " is not the parent/root device.  Node naming was not done."
        ElseIf Me.MyNetwork Is Nothing Then
            ' A missing network object returns the same message as an unsupported class.
            Return "ERROR: Device " & Util.DeviceName(zd) & " does not support the Z-Wave Node Naming Class"
        ElseIf Not Me.MyNetwork.NodeSupportsClass(zd, Zensys.ZWave.CommandClasses.Types.Node_Naming) Then
            Return "ERROR: Device " & Util.DeviceName(zd) & " does not support the Z-Wave Node Naming Class"
        End If
        Dim bLocOK As Boolean = True
        If Which = ZW_ConstantsEnums.Program_NodeName_Function.Both Or Which = ZW_ConstantsEnums.Program_NodeName_Function.Location Then
            Dim sLoc As String = ""
            If zd.HSDV Is Nothing Then
                Return "Error, Node Location cannot be programmed because the HomeSeer device reference is invalid."
            Else
                ' With bUseLocation2 set, bLocationFirst selects Location and its absence selects
                ' Location2. Without bUseLocation2, Location is always used.
                If bUseLocation2 Then
                    If bLocationFirst Then
                        sLoc = zd.HSDV.Location(hs).Trim
                    Else
                        sLoc = zd.HSDV.Location2(hs).Trim
                    End If
                Else
                    sLoc = zd.HSDV.Location(hs).Trim
                End If
                ' Locations are cut to 16 characters. For example, a 20-character location keeps
                ' only its first 16 characters before sending.
                If sLoc.Length > 16 Then
                    sLoc = Left(sLoc, 16)
                End If
                bLocOK = zd.API.App.NODE_NAMING_NODE_LOCATION_SET(zd.Node_ID, sLoc, True)
                ' A location-only request returns here. For Both, the location result is kept and
                ' combined with the name result below.
                If Which = ZW_ConstantsEnums.Program_NodeName_Function.Location Then
                    Return "Return: " & Util.IIf(bLocOK, "Success", "Failed")
                End If
            End If
        End If
        If Which = ZW_ConstantsEnums.Program_NodeName_Function.Both Or Which = ZW_ConstantsEnums.Program_NodeName_Function.Name Then
            Dim sName As String = ""
            If zd.HSDV Is Nothing Then
                Return "Error, Node Name cannot be programmed because the HomeSeer device reference is invalid."
            Else
                sName = zd.HSDV.Name(hs)
                If sName Is Nothing Then
                    sName = ""
                End If
                ' A blank name becomes a placeholder such as "_____ Node 12" for node 12. The
                ' placeholder is also written back to the HomeSeer device, so the two names match.
                If sName.Trim = "" Then
                    sName = "_____ Node " & zd.Node_ID.ToString
                    zd.HSDV.Name(hs) = sName
                End If
                ' VB's And evaluates both operands, so the name is always sent even if the
                ' location write already failed.
                Return "Return: " & Util.IIf(zd.API.App.NODE_NAMING_NODE_NAME_SET(zd.Node_ID, sName.Trim, True) And bLocOK, "Success", "Failed")
            End If
        Else
            ' Reached when Which is neither Name nor Both. A location-only request has already
            ' returned above.
            Return "ERROR: Invalid function provided."
        End If
    End Function

#End Region

#Region "Functions - Web Config - UI Elements"

    ''' <summary>
    ''' Builds a sorted, de-duplicated list of HomeSeer locations for root Z-Wave devices with valid
    ''' nodes, optionally limited to nodes supporting ClassMatch. Optional blank and "All" entries
    ''' are placed at the front. Entries are keyed by upper-cased text, so "Kitchen" and "KITCHEN"
    ''' collapse to one. The casing seen first in the name-sorted device list is kept.
    ''' </summary>
    Friend Function LocationList_ZWave(ByVal ANN As ZW_ConstantsEnums.All_None_Nothing, Optional ByVal ClassMatch As Zensys.ZWave.CommandClasses.Types = Nothing) As Pair()
        Dim zd As clsZWaveDevice = Nothing
        Dim sl As New SortedList
        Dim tmp As String = ""
        Dim newval As String = ""
        If Globals.DM.Device_Count() < 1 Then
        ElseIf Me.MyNetwork Is Nothing Then
        Else
            Dim lst As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevicesSortedName(True)
            If Not lst Is Nothing Then
                If lst.Count > 0 Then
                    For Each zd In lst
                        If zd Is Nothing Then
                        Else
                            If Not zd.PARENT Then Continue For
                            If zd.HSDV Is Nothing Then Continue For
                            If InvalidNode(zd.Node_ID) Then Continue For
                            ' And binds tighter than Or, so this reads as (ClassMatch set and node
                            ' supports it) or no ClassMatch. The default Nothing is 0 and means no
                            ' filter.
                            If ClassMatch <> 0 And Me.MyNetwork.NodeSupportsClass(zd, ClassMatch) Or ClassMatch = 0 Then
                                tmp = zd.HSDV.Location(hs)
                                If tmp Is Nothing Then
                                Else
                                    If String.IsNullOrEmpty(tmp.Trim) Then Continue For
                                    newval = tmp.Trim
                                    tmp = newval.ToUpper
                                    Try
                                        ' SortedList.Add throws on a duplicate key, and the empty
                                        ' catch simply drops that duplicate.
                                        sl.Add(tmp, newval)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' addl counts the fixed entries at the front. For example, three locations with
        ' Add_Blank_and_All give five entries: "", "All", then the three sorted locations.
        Dim addl As Integer = 0
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_All Or ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank Then
            addl = 1
        ElseIf ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank_and_All Then
            addl = 2
        End If
        ' With no locations and no extra entries, the upper bound is -1, which yields an empty
        ' array.
        Dim nl(sl.Count - 1 + addl) As Pair
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank Or ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank_and_All Then
            nl(0).Name = ""
            nl(0).Value = ""
        End If
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_All Then
            nl(0).Name = "All"
            nl(0).Value = "All"
        End If
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank_and_All Then
            nl(1).Name = "All"
            nl(1).Value = "All"
        End If
        If sl.Count = 0 Then
            Return nl
        Else
            Dim ptr As Integer = 0
            For ptr = 0 To sl.Count - 1
                ' GetByIndex returns the trimmed original-case text, while ordering follows the
                ' upper-cased keys.
                tmp = sl.GetByIndex(ptr)
                nl(ptr + addl).Name = tmp
                nl(ptr + addl).Value = tmp
            Next
            Return nl
        End If
    End Function

    ''' <summary>
    ''' Same list-building rules as LocationList_ZWave, but reads each device's Location2 instead of
    ''' Location.
    ''' </summary>
    Friend Function Location2List_ZWave(ByVal ANN As ZW_ConstantsEnums.All_None_Nothing, Optional ByVal ClassMatch As Zensys.ZWave.CommandClasses.Types = Nothing) As Pair()
        Dim zd As clsZWaveDevice = Nothing
        Dim sl As New SortedList
        Dim tmp As String = ""
        Dim newval As String = ""
        If Globals.DM.Device_Count() < 1 Then
        ElseIf Me.MyNetwork Is Nothing Then
        Else
            Dim lst As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevicesSortedName(True)
            If Not lst Is Nothing Then
                If lst.Count > 0 Then
                    For Each zd In lst
                        If zd Is Nothing Then
                        Else
                            If Not zd.PARENT Then Continue For
                            If zd.HSDV Is Nothing Then Continue For
                            If InvalidNode(zd.Node_ID) Then Continue For
                            ' Same precedence as the Location list: the class filter applies only
                            ' when ClassMatch is nonzero.
                            If ClassMatch <> 0 And Me.MyNetwork.NodeSupportsClass(zd, ClassMatch) Or ClassMatch = 0 Then
                                tmp = zd.HSDV.Location2(hs)
                                If tmp Is Nothing Then
                                Else
                                    If String.IsNullOrEmpty(tmp.Trim) Then Continue For
                                    newval = tmp.Trim
                                    tmp = newval.ToUpper
                                    Try
                                        ' Duplicate Location2 values that differ only in case are
                                        ' dropped by the swallowed Add exception.
                                        sl.Add(tmp, newval)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Dim addl As Integer = 0
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_All Or ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank Then
            addl = 1
        ElseIf ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank_and_All Then
            addl = 2
        End If
        ' The array holds the sorted Location2 values plus the addl leading blank and "All" slots.
        Dim nl(sl.Count - 1 + addl) As Pair
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank Or ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank_and_All Then
            nl(0).Name = ""
            nl(0).Value = ""
        End If
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_All Then
            nl(0).Name = "All"
            nl(0).Value = "All"
        End If
        If ANN = ZW_ConstantsEnums.All_None_Nothing.Add_Blank_and_All Then
            nl(1).Name = "All"
            nl(1).Value = "All"
        End If
        If sl.Count = 0 Then
            Return nl
        Else
            Dim ptr As Integer = 0
            For ptr = 0 To sl.Count - 1
                tmp = sl.GetByIndex(ptr)
                nl(ptr + addl).Name = tmp
                nl(ptr + addl).Value = tmp
            Next
            Return nl
        End If
    End Function

#End Region

#Region "Functions - Misc"

    ''' <summary>
    ''' Calls the object's Finalize directly so cleanup can be started on demand, and discards any
    ''' exception it raises.
    ''' </summary>
    Friend Sub Final()
        Try
            Finalize()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Pairs one Z-Wave API interface with a list of node IDs.
    ''' </summary>
    Private Structure API_and_Nodes
        Dim API As ZWaveAPI
        Dim Nodes As List(Of Byte)
    End Structure

    ''' <summary>
    ''' Holds the details of one received command for later handling: source node, command class,
    ''' receiving interface node, instance, raw payload bytes, and receive flags.
    ''' </summary>
    Private Structure strNodeChangeEvent
        Dim NodeID As Byte
        Dim Command_Class As Zensys.ZWave.CommandClasses.Types
        Dim InterfaceNode As Byte
        Dim Instance As Byte
        Dim Payload() As Byte
        Dim ReceiveFlags As ReceiveFlags
    End Structure

End Class
End Namespace
