' Implements the event-engine side of the plug-in: it runs stored Z-Wave event actions and defines
' a single trigger, "Z-Wave Scene Activated". An action is deserialized from the event data and
' checked against a known network and ActionConfigured. It is then put on a shared synchronized
' queue, an AutoResetEvent is set, and a thread running Util.EventActionExec_Proc is started if
' none is alive. The trigger's settings travel as a serialized EvTrig_ZWAVE in DataIn and DataOut.
' TriggerBuildUI renders the network and scene drop lists, TriggerProcessPostUI reads the posted
' choices back and reserializes them, and TriggerConfigured and TriggerFormatUI validate and
' describe the stored object.
Imports Newtonsoft.Json

Imports Scheduler

Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HomeSeerAPI
Imports System
Imports System.Web
Imports System.Threading

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI


    ''' <summary>
    ''' Returns True only when the action was queued, not when it was executed. It returns False for
    ''' empty or short data, data that fails to decode, a missing or unknown network, an action that
    ''' is not configured, or a failed enqueue.
    ''' </summary>
    Public Function HandleAction(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.HandleAction

        Dim evx As EvACT_ZWAVE = Nothing
        Dim dv As clsZWaveDevice = Nothing
        Dim HomeNw As clsZWNetwork_V3dot0 = Nothing

        ' DataIn of 10 bytes or fewer is treated as having no stored action, so nothing is
        ' attempted.
        If ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10 Then
            Try
                ' Both a False result from DeSerializeObject and an exception leave evx as
                ' Nothing, which the next check turns into a False return.
                evx = New EvACT_ZWAVE(-1)
                If Util.DeSerializeObject(ActInfo.DataIn, evx, "[HandleA]", False) = False Then evx = Nothing
            Catch ex As Exception
                evx = Nothing
            End Try
        Else
            Return False
        End If

        If evx Is Nothing Then Return False


        ' The action's network is identified by a raw ID of exactly 4 bytes and looked up with
        ' Network_Get. The trigger code instead uses an 8-character HomeID string with
        ' Network_Get_30.
        If evx.ZA_HomeIDRaw IsNot Nothing AndAlso evx.ZA_HomeIDRaw.Length = 4 Then
            HomeNw = Nothing
            Try
                HomeNw = DM.Network_Get(evx.ZA_HomeIDRaw)
            Catch ex As Exception
                HomeNw = Nothing
            End Try
            If HomeNw Is Nothing Then Return False
        Else
            Return False
        End If

        Try
            ' The configuration check runs only after the network is known to exist. An exception
            ' here is logged and treated the same as an unconfigured action.
            If ActionConfigured(ActInfo) = False Then Return False
        Catch ex As Exception
            Util.LogError("Error checking the action configuration: " & ex.Message, Nothing, "")
            Return False
        End Try


        'Add the event action to the queue
        If Globals.zwEventActionQ Is Nothing Then Globals.zwEventActionQ = Queue.Synchronized(Globals.zwEventActionQ_real)
        ' The queue is created on first use as a synchronized wrapper over zwEventActionQ_real, so
        ' concurrent HandleAction calls enqueue through one thread-safe view. A failed enqueue
        ' logs the error and returns False before any signal is raised.
        Try
            Globals.zwEventActionQ.Enqueue(evx)
        Catch ex As Exception
            Util.LogDebug("Z-Wave Event action cannot be carried out because of an exception adding the command to the queue: " & ex.Message, Nothing, "")
            Return False
        End Try
        ' The event is created unsignaled on first use and set only after the item is in the
        ' queue, so the signal always follows the data it announces.
        If Globals.AREV_ZWEA Is Nothing Then Globals.AREV_ZWEA = New AutoResetEvent(False)
        Globals.AREV_ZWEA.Set()

        ' bskip here means a new worker is needed, either because no thread was ever created or
        ' because the previous one has finished. Each new thread's name gets a Util.GTS() suffix.
        Dim bskip As Boolean = False
        If Globals.ZWEA_Thread Is Nothing Then
            bskip = True
        Else
            If Globals.ZWEA_Thread.IsAlive = False Then bskip = True
        End If
        If bskip = True Then
            Globals.ZWEA_Thread = New Thread(AddressOf Util.EventActionExec_Proc)
            Globals.ZWEA_Thread.Name = "EventActionExec_ZWave_" & Util.GTS()
            Globals.ZWEA_Thread.Start()
        End If

        Return True

    End Function


    ''' <summary>
    ''' The plug-in offers no conditions: the getter always returns False and the setter ignores its
    ''' value.
    ''' </summary>
    Public Property Condition(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.Condition
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            'do nothing
        End Set
    End Property

    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.HasConditions
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Exactly one trigger is reported; TriggerName gives it a name only for number 1 and an empty
    ''' string for any other number.
    ''' </summary>
    Public ReadOnly Property HasTriggers() As Boolean Implements HomeSeerAPI.IPlugInAPI.HasTriggers
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property TriggerCount() As Integer Implements HomeSeerAPI.IPlugInAPI.TriggerCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.TriggerName
        Get
            If TriggerNumber = 1 Then Return "Z-Wave Scene Activated"
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The trigger has no sub-triggers, so the count is 0 and every sub-trigger name is empty.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements HomeSeerAPI.IPlugInAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.SubTriggerName
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Builds the HTML for the trigger editor. Control names are suffixed with sUnique so
    ''' TriggerProcessPostUI can decode the posted keys back to "Network" and "TrigSceneID". Changes
    ''' made to evx here only shape the rendered page; nothing is saved unless TriggerProcessPostUI
    ''' runs.
    ''' </summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerBuildUI
        Dim stb As New Text.StringBuilder
        Dim dv As clsZWaveDevice = Nothing
        Dim HomeNw As clsZWNetwork_V3dot0 = Nothing
        Dim HomeNw_this As clsZWNetwork_V3dot0 = Nothing

        Dim bskip As Boolean = False

        Try

            Update_Booleans()

            Dim evx As EvTrig_ZWAVE = Nothing
            If TrigInfo.DataIn IsNot Nothing AndAlso TrigInfo.DataIn.Length > 10 Then
                Try
                    evx = New EvTrig_ZWAVE()
                    If Util.DeSerializeObject(TrigInfo.DataIn, evx, "[TriggerBUI]", False) = False Then evx = Nothing
                Catch ex As Exception
                    evx = Nothing
                End Try
            End If
            ' Missing or undecodable data starts from a blank trigger, so the page still renders
            ' for a new event.
            If evx Is Nothing Then evx = New EvTrig_ZWAVE()
            evx.TriggerUID = TrigInfo.UID


            If DM.Network_Count() < 1 Then
                'no networks
                Return "There are no Z-Wave networks to work with."
            End If


            ' A HomeID counts as set only when it is exactly 8 characters. With no saved HomeID
            ' and exactly one network, that network is preselected.
            If evx.HomeID IsNot Nothing AndAlso evx.HomeID.Length = 8 Then
                'they were already configured for a specified network
            Else
                If DM.Network_Count() = 1 Then
                    'only 1 network so use that one
                    Try
                        HomeNw_this = DM.Network_Get_One()
                    Catch ex As Exception
                        HomeNw_this = Nothing
                    End Try
                    If HomeNw_this Is Nothing Then
                        Return "There is one Z-Wave network in the system but it is currently not in a valid state.  Cannot continue."
                    End If

                    evx.HomeID = HomeNw_this.HomeID
                    evx.Unique = sUnique
                    evx.evRef = TrigInfo.evRef
                End If
            End If


            'Now, find the right device configs.
            If evx.HomeID IsNot Nothing AndAlso evx.HomeID.Length = 8 Then

                HomeNw = Nothing
                Try
                    ' If the lookup fails, HomeNw stays Nothing, and the network list below is
                    ' then labelled "Choose A Network" with no real network marked.
                    HomeNw = DM.Network_Get_30(evx.HomeID)
                Catch ex As Exception
                    HomeNw = Nothing
                End Try

            End If

            If DM.Network_Count() < 1 Then
                Return "There are no valid Z-Wave networks currently in the system.  Cannot continue."
            End If


            'list of controllers that can read this device
            Dim nNw As Integer = 0
            Dim NwFirst As clsZWNetwork_V3dot0 = Nothing
            ' The list's id is "Network" plus sUnique, which is the key the post-back handler
            ' decodes as "Network".
            Dim dl_Nw As New Scheduler.clsJQuery.jqDropList("Network" & sUnique, "Events", True)
            Dim ScanNwAll() As clsZWNetwork_V3dot0 = Nothing

            dl_Nw.AddItem(" ", "", True)

            ScanNwAll = DM.Network_Get_All()
            If ScanNwAll IsNot Nothing AndAlso ScanNwAll.Count > 0 Then
                ' Each non-null network becomes one item and is marked selected when its HomeID
                ' matches the network found above. nNw counts the items and NwFirst keeps the
                ' first one.
                For Each HomeNw2 As clsZWNetwork_V3dot0 In ScanNwAll
                    bskip = False
                    If HomeNw2 Is Nothing Then Continue For
                    If HomeNw IsNot Nothing Then
                        If HomeNw.HomeID = HomeNw2.HomeID Then
                            bskip = True
                        End If
                    End If

                    nNw += 1
                    If NwFirst Is Nothing Then NwFirst = HomeNw2
                    dl_Nw.AddItem(HomeNw2.HomeID, HomeNw2.HomeID, bskip)
                Next
            End If
            ' With only one usable network no list is shown. Its HomeID goes into a hidden field
            ' of the same name so the post-back still carries it. For example, networks {A} give
            ' hidden A, while {A, B} give a drop list.
            If nNw < 2 AndAlso NwFirst IsNot Nothing Then
                stb.Append(Web_UI_Util.AddHidden("Network" & sUnique, NwFirst.HomeID))
                HomeNw = NwFirst
                evx.HomeID = HomeNw.HomeID
                evx.Unique = sUnique
                evx.evRef = TrigInfo.evRef

            Else
                If HomeNw Is Nothing Then
                    stb.Append("Choose A Network: " & dl_Nw.Build() & "<br>" & vbCrLf & vbCrLf)
                Else
                    stb.Append("Network: " & dl_Nw.Build() & "<br>" & vbCrLf & vbCrLf)
                End If
            End If


            ' The scene list appears only once a network is resolved. Otherwise only the network
            ' chooser is returned, and the scenes show after the choice is posted and the page is
            ' rebuilt.
            If HomeNw Is Nothing Then Return stb.ToString

            ' SceneListTrigger supplies Name/Value pairs. Each Value is compared through
            ' Convert.ToByte, so a value outside 0–255 or a non-numeric one throws and falls into
            ' the catch below.
            Dim ScnList As Pair() = SceneListTrigger(HomeNw)
            If ScnList Is Nothing Then Return stb.ToString
            If ScnList.Length < 1 Then Return stb.ToString

            Dim dl_Scn As New Scheduler.clsJQuery.jqDropList("TrigSceneID" & sUnique, "Events", True)

            ' The "(Select Scene ID)" placeholder is added, and marked selected, only when no
            ' scene is stored yet (SceneID 0). Otherwise the stored scene's own item carries the
            ' selection.
            If evx IsNot Nothing AndAlso evx.SceneID > 0 Then
            Else
                dl_Scn.AddItem("(Select Scene ID)", "", True)
            End If

            For Each pr As Pair In ScnList
                If evx IsNot Nothing AndAlso evx.SceneID > 0 Then
                    If evx.SceneID = Convert.ToByte(pr.Value) Then
                        dl_Scn.AddItem(pr.Name, pr.Value, True)
                    Else
                        dl_Scn.AddItem(pr.Name, pr.Value, False)
                    End If
                Else
                    dl_Scn.AddItem(pr.Name, pr.Value, False)
                End If
            Next

            stb.Append("Scene: " & dl_Scn.Build & vbCrLf)

        Catch ex As Exception
            ' Clearing the builder first means the caller sees only the error text, not half-built
            ' HTML.
            stb.Length = 0
            stb.Append("Exception creating Z-Wave Trigger UI...")
            stb.Append("<br>" & vbCrLf)
            stb.Append(ex.Message)
            Util.LogError("Exception creating the Z-Wave Trigger UI: " & ex.Message, Nothing, "")
        End Try

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Every check must pass: the data decodes, evRef and TriggerUID match this event, the HomeID
    ''' has 8 characters, its network is currently present, and SceneID is at least 1. Because the
    ''' network must exist now, a trigger whose network has been removed reports as unconfigured.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerConfigured
        'called after the trigger has been setup by the user & after each save from the add action or edit trigger pages.  used just for your own validation, returns true/false.  if returns false, the user is not allowed to save and an error is logged for them.
        Get

            Dim evx As EvTrig_ZWAVE = Nothing
            Dim HomeNw As clsZWNetwork_V3dot0 = Nothing

            If TrigInfo.DataIn IsNot Nothing AndAlso TrigInfo.DataIn.Length > 10 Then
                Try
                    evx = New EvTrig_ZWAVE()
                    If Util.DeSerializeObject(TrigInfo.DataIn, evx, "[TriggerC]", False) = False Then evx = Nothing
                Catch ex As Exception
                    evx = Nothing
                End Try
            End If
            If evx Is Nothing Then Return False


            ' Comparing evRef and TriggerUID with the event ties the stored data to this event and
            ' trigger. Data carried over from a different event fails here.
            If evx.evRef <> TrigInfo.evRef Then Return False

            If evx.HomeID Is Nothing Then Return False
            If evx.HomeID.Length <> 8 Then Return False

            HomeNw = Nothing
            Try
                HomeNw = DM.Network_Get_30(evx.HomeID)
            Catch ex As Exception
                HomeNw = Nothing
            End Try
            If HomeNw Is Nothing Then Return False

            If evx.SceneID < 1 Then Return False

            If evx.TriggerUID <> TrigInfo.UID Then Return False

            Return True

        End Get
    End Property

    ''' <summary>
    ''' No device is ever reported as referenced by this trigger.
    ''' </summary>
    Public Function TriggerReferencesDevice(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function

    ''' <summary>
    ''' Runs the same checks in the same order as TriggerConfigured, but each failure returns a
    ''' readable message instead of False. On success it describes the scene, using its name when
    ''' one can be found.
    ''' </summary>
    Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerFormatUI

        Dim evx As EvTrig_ZWAVE = Nothing
        Dim HomeNw As clsZWNetwork_V3dot0 = Nothing

        If TrigInfo.DataIn IsNot Nothing AndAlso TrigInfo.DataIn.Length > 10 Then
            Try
                evx = New EvTrig_ZWAVE()
                If Util.DeSerializeObject(TrigInfo.DataIn, evx, "[TriggerFUI]", False) = False Then evx = Nothing
            Catch ex As Exception
                evx = Nothing
            End Try
        End If
        If evx Is Nothing Then Return "Z-Wave Trigger is not configured."


        If evx.evRef <> TrigInfo.evRef Then Return "Z-Wave Trigger info does not match the event information."

        If evx.HomeID Is Nothing Then Return "Z-Wave Trigger is not configured."
        If evx.HomeID.Length <> 8 Then Return "Z-Wave Trigger has an invalid Network ID."

        HomeNw = Nothing
        Try
            HomeNw = DM.Network_Get_30(evx.HomeID)
        Catch ex As Exception
            HomeNw = Nothing
        End Try
        If HomeNw Is Nothing Then Return "Z-Wave Trigger references a Z-Wave network that was not found (" & evx.HomeID & ")."


        If evx.SceneID < 1 Then Return "Z-Wave Trigger Scene ID has not been set."


        If evx.TriggerUID <> TrigInfo.UID Then Return "Z-Wave Trigger info does not match the event information."

        Dim ScnList As Pair() = SceneListTrigger(HomeNw)
        If ScnList Is Nothing Then Return "Z-Wave Trigger encountered an error building a list of Scene IDs on Network " & evx.HomeID & "."
        If ScnList.Length < 1 Then Return "Z-Wave Trigger encountered an error building a list of Scene IDs on Network " & evx.HomeID & "."


        ' The first pair whose Value equals the stored SceneID supplies the name. The network is
        ' mentioned only when more than one network exists. For example, SceneID 5 with the pair
        ' ("Evening", "5") on a single network gives "Scene Evening (5) is ACTIVATED."
        For Each pr As Pair In ScnList
            If evx IsNot Nothing AndAlso evx.SceneID > 0 Then
                If evx.SceneID = Convert.ToByte(pr.Value) Then
                    If DM.Network_Count() > 1 Then
                        Return "Scene " & pr.Name & " (" & pr.Value & ") on Network " & evx.HomeID & " is ACTIVATED."
                    Else
                        Return "Scene " & pr.Name & " (" & pr.Value & ") is ACTIVATED."
                    End If
                End If
            End If
        Next
        ' When no pair matches, the numeric SceneID is shown instead of a name.
        If DM.Network_Count() > 1 Then
            Return "Scene " & evx.SceneID.ToString & " on Network " & evx.HomeID & " is ACTIVATED."
        Else
            Return "Scene " & evx.SceneID.ToString & " is ACTIVATED."
        End If

    End Function

    Public Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.TriggerProcessPostUI

        'return the TrigInfoIn object as it was passed to this function (unless you need to change something, you can modify the Trigger name if you need to.
        '  You shouldn't have to.  Most of the time, you will just modify the DataOut property
        '  to save whatever you marshalled down in the TriggerBuildUI() sub.
        '
        'The datain was given in the built UI, so you should have all the field names
        ' there that you need to decode the postback data you are now being given.


        Dim TrigInfoRet As IPlugInAPI.strMultiReturn
        ' The return value starts as an echo of the input, so every early return leaves the saved
        ' data unchanged.
        TrigInfoRet = New IPlugInAPI.strMultiReturn
        TrigInfoRet.sResult = ""
        TrigInfoRet.DataOut = TrigInfoIn.DataIn
        TrigInfoRet.TrigActInfo = TrigInfoIn

        Dim evx As EvTrig_ZWAVE = Nothing

        If TrigInfoIn.DataIn IsNot Nothing AndAlso TrigInfoIn.DataIn.Length > 10 Then
            Try
                evx = New EvTrig_ZWAVE()
                If Util.DeSerializeObject(TrigInfoIn.DataIn, evx, "[TriggerPP]", False) = False Then evx = Nothing
            Catch ex As Exception
                evx = Nothing
            End Try
        End If

        ' Data that cannot be decoded is replaced by a new object with the event's evRef and UID,
        ' so the match checks in TriggerConfigured can pass after saving.
        If evx Is Nothing Then
            evx = New EvTrig_ZWAVE()
            evx.evRef = TrigInfoIn.evRef
            evx.TriggerUID = TrigInfoIn.UID
        End If


        Dim pKey As String = ""

        ' An empty post returns the original data untouched.
        If PostData Is Nothing Then Return TrigInfoRet
        If PostData.Count < 1 Then Return TrigInfoRet
        Dim stb1 As New Text.StringBuilder


        Dim strValName As String

        Dim dv As clsZWaveDevice = Nothing
        Dim HomeNw As clsZWNetwork_V3dot0 = Nothing

        ' The stored network is resolved first so that a posted value equal to it needs no second
        ' lookup.
        If evx.HomeID IsNot Nothing AndAlso evx.HomeID.Length = 8 Then
            HomeNw = Nothing
            Try
                HomeNw = DM.Network_Get_30(evx.HomeID)
            Catch ex As Exception
                HomeNw = Nothing
            End Try
        End If


        Try
            Dim bytSceneID As Byte
            If PostData IsNot Nothing Then

                If PostData.Count > 0 Then
                    ' Two passes are made over the post. This first pass settles the network and
                    ' the second reads the scene. The stored network is replaced only by a
                    ' different 8-character value; a blank posted value keeps the stored one.
                    For ictr = 0 To PostData.Count - 1
                        pKey = PostData.GetKey(ictr)
                        strValName = PostData(pKey).Trim
                        If Util.StringIsNullOrEmpty(pKey) = True Then Continue For
                        If pKey.Trim = "id" Then Continue For

                        ' Decodes the posted key, which carries the sUnique suffix, back into the
                        ' base control name compared below.
                        Dim ctlInfo As Web_UI_Util.EventWebControlInfo = Web_UI_Util.U_Get_Control_Info(pKey.Trim)
                        If ctlInfo.Decoded = True Then
                            Select Case ctlInfo.Name_or_ID

                                Case "Network"

                                    If HomeNw Is Nothing Then
                                        If strValName.Trim <> "" AndAlso strValName.Trim.Length = 8 Then
                                            HomeNw = Nothing
                                            Try
                                                HomeNw = DM.Network_Get_30(strValName.Trim)
                                            Catch ex As Exception
                                                HomeNw = Nothing
                                            End Try
                                        End If
                                    Else
                                        If HomeNw.HomeID = strValName.Trim Then
                                        Else
                                            If strValName.Trim <> "" AndAlso strValName.Trim.Length = 8 Then
                                                HomeNw = Nothing
                                                Try
                                                    HomeNw = DM.Network_Get_30(strValName.Trim)
                                                Catch ex As Exception
                                                    HomeNw = Nothing
                                                End Try
                                            End If
                                        End If
                                    End If

                            End Select
                        End If
                    Next
                End If

                ' A failed lookup leaves HomeNw Nothing, and evx.HomeID then keeps its previous
                ' value. For example, stored A with posted unknown B still saves A.
                If HomeNw Is Nothing Then
                Else
                    evx.HomeID = HomeNw.HomeID
                End If


                If PostData IsNot Nothing Then
                    If PostData.Count > 0 Then
                        For ictr = 0 To PostData.Count - 1
                            pKey = PostData.GetKey(ictr)
                            strValName = PostData(pKey).Trim
                            If Util.StringIsNullOrEmpty(pKey) = True Then Continue For
                            If pKey.Trim = "id" Then Continue For

                            Dim ctlInfo As Web_UI_Util.EventWebControlInfo = Web_UI_Util.U_Get_Control_Info(pKey.Trim)
                            If ctlInfo.Decoded = True Then
                                Select Case ctlInfo.Name_or_ID

                                    ' Any text that does not convert to a Byte becomes 0, and 0
                                    ' leaves the stored SceneID unchanged. For example, "12"
                                    ' stores 12, while "300" overflows to 0 and the old scene is
                                    ' kept.
                                    Case "TrigSceneID"

                                        If strValName Is Nothing Then strValName = "0"
                                        Try
                                            bytSceneID = Convert.ToByte(strValName.Trim)
                                        Catch
                                            bytSceneID = 0
                                        End Try

                                        If bytSceneID > 0 Then
                                            evx.SceneID = bytSceneID
                                        End If

                                End Select
                            End If
                        Next
                    End If
                End If


                ' The updated trigger is reserialized into DataOut. On failure the error goes into
                ' sResult and DataOut still holds the original input.
                Dim dataOut() As Byte = Nothing

                Try
                    If Util.SerializeObject(evx, dataOut) = False Then
                        Util.LogError("Serialization of the event trigger failed! ", Nothing, "")
                        TrigInfoRet.sResult = "Error, Trigger Serialization Failed."
                        Return TrigInfoRet
                    Else
                        TrigInfoRet.DataOut = dataOut
                    End If
                Catch exS As Exception
                    Util.LogError("Serialization of the event trigger failed, error= " & exS.Message, Nothing, "")
                    TrigInfoRet.sResult = "Error, Trigger Serialization Failed. Ex=" & exS.Message
                    Return TrigInfoRet
                End Try


                Try
                    ' The key has the form K{evRef}_{TANumber}_{UID}; for example, evRef 42,
                    ' TANumber 1 and UID 3 give "K42_1_3". When colTrigs is absent or lacks this
                    ' key, the trigger-list event is set. Any exception here is ignored, so the
                    ' save still succeeds.
                    pKey = "K" & TrigInfoIn.evRef.ToString & "_" & TrigInfoIn.TANumber.ToString & "_" & TrigInfoIn.UID.ToString

                    If Util.colTrigs Is Nothing Then
                        UpdateTriggerList_ARE.Set()
                    Else
                        If Util.colTrigs.ContainsKey(pKey) = False Then
                            UpdateTriggerList_ARE.Set()
                        End If
                    End If
                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception
            ' An exception reports its message in sResult.
            TrigInfoRet.sResult = "ERROR, Exception in Trigger Post UI of Z-Wave: " & ex.Message
            Return TrigInfoRet
        End Try

        ' An empty sResult tells the caller the post was accepted.
        TrigInfoRet.sResult = ""

        Return TrigInfoRet


    End Function

    ''' <summary>
    ''' Always returns False for this trigger.
    ''' </summary>
    Public Function TriggerTrue(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerTrue
        Return False
    End Function

    ''' <summary>
    ''' Creates the trigger-list event if needed, initially signaled, unlike the unsignaled action
    ''' event. A new updater thread is started only when none exists or the previous one has ended.
    ''' </summary>
    Friend Sub UpdateTriggerList_Start()

        Dim bskip As Boolean = False
        If UpdateTriggerList_Thread Is Nothing Then
            bskip = True
        Else
            If UpdateTriggerList_Thread.IsAlive = False Then bskip = True
        End If
        If UpdateTriggerList_ARE Is Nothing Then UpdateTriggerList_ARE = New AutoResetEvent(True)
        If bskip = True Then
            UpdateTriggerList_Thread = New Thread(AddressOf UpdateTriggerList_Proc)
            UpdateTriggerList_Thread.Name = "Z-Wave_Trigger_List_Updater"
            UpdateTriggerList_Thread.Start()
        End If

    End Sub

End Class
End Namespace
