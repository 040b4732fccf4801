' Holds the plugin's page state flags and small data shapes, and builds option lists for the event
' UI and Z-Wave controller pages. SceneListTrigger rebuilds a network's colMD from two sources:
' scene-controller button devices and the network's own scenes. It then expands colMD into
' value/name pairs for scene IDs 1 to 255, or falls back to GenericSceneList when nothing was
' collected. LocationDrops renders one or two location drop lists, in an order and number set by
' the bLocationFirst and bUseLocation2 settings. Update_Booleans_Real scans each network's devices
' for supported command classes, sets per-network capability flags, and saves a network whose
' flags newly turned on.
Imports System.Xml.Serialization
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.clsJQuery
Imports System.IO.Ports
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI

    Public ZwaveFunctionStatus As String = ""
    Private AuditResult As String = ""

    Friend SpinnerSpinning As Boolean = False

    Friend OptionsSpinnerSpinning As Boolean = False

    Friend NodeSettingsPostData As String = ""
    Friend NodeSettingsDisplayed As Boolean = False
    Friend NodeAssociationsDisplayed As Boolean = False
    Friend NodeFirmwareUpdateDisplayed As Boolean = False
    Friend NodeFirmwareUpdatePostData As String = ""
    Private RFNSpinner As Boolean = False
    Private ShowAddNewPollRate As Boolean = False

    ''' <summary>
    ''' Builds a fresh empty settings list and wraps it. Any exception is swallowed, and MyHSPI is
    ''' assigned to this instance either way, because that assignment sits after the Try block.
    ''' </summary>
    Public Sub New()
        Try
            gInterfaceSettings_Sync = New SortedList
            ' SortedList.Synchronized returns a thread-safe wrapper over the same storage, so code
            ' on several threads should read and write through gInterfaceSettings rather than the
            ' unwrapped list.
            gInterfaceSettings = SortedList.Synchronized(gInterfaceSettings_Sync)
        Catch ex As Exception

        End Try
        MyHSPI = Me
    End Sub

#Region "Drops For Event UI"


    ''' <summary>
    ''' Replaces both the raw list and its synchronized wrapper with new empty ones, discarding
    ''' every stored setting. Code still holding a reference to the old wrapper keeps seeing the old
    ''' data.
    ''' </summary>
    Public Shared Sub Reset_gInterfaceSettings()
        Try
            gInterfaceSettings_Sync = New SortedList
            gInterfaceSettings = SortedList.Synchronized(gInterfaceSettings_Sync)
        Catch ex As Exception

        End Try
    End Sub


#End Region


    Private Class top
        Public Name As String = ""
        Public Version As String = ""
        Public List As ArrayList
    End Class

    Private Class top_nets
        Public Name As String = ""
        Public Version As String = ""
        Public List As ArrayList
    End Class

    Private Class net_item
        Public FriendlyName As String = ""
        Public HomeID As String = ""
        Public Interfaces As ArrayList
    End Class

    Private Class interface_item
        Public NodeID As Integer
        Public NodeCount As Integer
        Public FriendlyName As String = ""
        Public IsMain As Boolean
        Public Unique As String = ""
    End Class

    Private Class controller_data
        Public num_nodes As Integer
        Public controller_nodeid As Integer
        Public is_primary As Boolean
    End Class

    Private Class jresponse
        Public Response As String = ""
    End Class

    ''' <summary>
    ''' Marked Serializable and given a parameterless constructor, so serializers that create an
    ''' empty instance and then fill its public fields can build it.
    ''' </summary>
    <Serializable>
    Public Class LiqDeviceItem
        Public ref As String = ""
        Public name As String = ""

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Stores both values as given; a Nothing argument is kept as Nothing rather than replaced
        ''' with an empty string.
        ''' </summary>
        Public Sub New(ByVal devRef As String, ByVal devName As String)
            ref = devRef
            name = devName
        End Sub
    End Class

    Private Class SetIOMultiExec
        Public col As List(Of HomeSeerAPI.CAPI.CAPIControl)
        Public API As ZWaveAPI = Nothing
    End Class

    ''' <summary>
    ''' Stored as a Byte, and Unknown is zero, so an uninitialised ConfigResult field reads as
    ''' Unknown.
    ''' </summary>
    <Serializable>
    Public Enum ConfigResult As Byte
        Unknown = 0
        Success = 1
        Queued = 2
        Failed = 3
    End Enum

#Region "Scene Config"
    ''' <summary>
    ''' One entry in a network's colMD. Entries from button devices fill dvRef, dvNode and dvButton.
    ''' Entries from network scenes leave those at zero and use the scene name as DeviceName.
    ''' </summary>
    <Serializable>
    Private Class MEEAScenes
        Public dvRef As Integer
        Public dvButton As Integer
        Public dvNode As Integer
        Public dvScene As String = ""
        Public DeviceName As String = ""
        Public SceneID As Integer
        Public SceneType As ZW_ConstantsEnums.ZWave_Scene_Type
    End Class

    ''' <summary>
    ''' Returns pairs whose Value is the scene ID as text and whose Name is a label. The network's
    ''' colMD is rebuilt on each call, so it only reflects the latest call.
    ''' </summary>
    Private Function SceneListTrigger(ByRef zNet As clsZWNetwork_V3dot0) As HomeSeerAPI.Pair()
        Dim pair As HomeSeerAPI.Pair
        Dim PList As New List(Of HomeSeerAPI.Pair)

        If zNet Is Nothing Then
            Return PList.ToArray
        End If

        Dim MD As MEEAScenes = Nothing
        Dim ZWS As clsZWScene
        Dim i As Integer = 0
        Dim zDev As clsZWaveDevice = Nothing
        ' colMD is created on first use and cleared afterwards, so entries from an earlier call
        ' never leak into this list.
        If zNet.colMD Is Nothing Then
            zNet.colMD = New SortedList
        Else
            zNet.colMD.Clear()
        End If
        Dim zDevices As List(Of clsZWaveDevice) = zNet.MyDevices
        If zDevices IsNot Nothing AndAlso zDevices.Count >= 1 Then
            For Each zDev In zDevices
                If zDev Is Nothing Then Continue For
                If zDev.ZWData Is Nothing Then Continue For
                If zDev.ZWData.Scene Is Nothing Then Continue For
                ' Only devices recognised as scene-controller buttons are considered.
                ' GetDeviceZWaveSceneType then decides where the scene name and ID come from, and
                ' NotAScene devices are skipped.
                If clsZwave.IsSceneControllerButton(zDev) Then

                    Dim SceneType As ZW_ConstantsEnums.ZWave_Scene_Type = zNet.gZWave.GetDeviceZWaveSceneType(zDev)
                    If SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.NotAScene Then Continue For

                    MD = New MEEAScenes
                    MD.dvRef = zDev.dvRef
                    MD.SceneType = SceneType
                    ' Aspire and Standalone buttons get the name "Unknown" and keep SceneID 0.
                    ' Because the later loop only matches IDs 1 to 255, these entries are stored
                    ' in colMD but never appear in the returned list.
                    If SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire Then
                        MD.dvScene = "Unknown"
                    ElseIf SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice Then
                        MD.dvScene = zDev.ZWData.Scene.SceneName
                        MD.SceneID = zDev.ZWData.Scene.HomeScene
                        Dim tScene As clsZWScene = Nothing
                        Try
                            tScene = zNet.Scene_Get(MD.dvScene.Trim)
                        Catch ex As Exception
                            tScene = Nothing
                        End Try
                        If tScene Is Nothing Then
                            MD.dvScene = "Unknown"
                            MD.SceneID = 0
                        End If
                    ElseIf SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Manual Then
                        MD.dvScene = zDev.ZWData.Scene.SceneName
                        ' Reading HomeScene is guarded so a failure yields ID 0, which again keeps
                        ' the entry out of the final list.
                        Try
                            MD.SceneID = zDev.ZWData.Scene.HomeScene
                        Catch ex As Exception
                            MD.SceneID = 0
                        End Try
                    ElseIf SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone Then
                        MD.dvScene = "Unknown"
                    End If

                    ' An entry with a blank name is dropped. That happens for a Manual button with
                    ' an empty SceneName, or for a scene type that none of the branches above
                    ' handles, because dvScene then keeps its "" default.
                    If MD.dvScene.Trim = "" Then Continue For

                    MD.dvNode = zDev.Node_ID
                    MD.dvButton = zDev.ZWData.Scene_Button
                    MD.DeviceName = Util.DeviceName(zDev.dvRef)
                    ' Keys are "K" plus a counter shared by both passes, so they stay unique.
                    ' SortedList orders them as text, so "K10" sorts before "K2", and that is the
                    ' order matching entries appear in for the same ID.
                    zNet.colMD.Add("K" & i.ToString, MD)
                    i += 1
                End If
            Next
        End If

        ' Adds the network's non-manual scenes. An AspireScene in 1 to 255 takes precedence over
        ' HomeScene. A scene with neither in range is not added.
        If zNet.Scene_Count > 0 Then
            For SceneIndex As Integer = 0 To zNet.Scene_Count_MinusOne
                ZWS = zNet.Scene_Get_ByIndex(SceneIndex)
                If ZWS Is Nothing Then Continue For
                If ZWS.IsManual Then Continue For
                If ZWS.AspireScene > 0 And ZWS.AspireScene < 256 Then
                    'Aspire Scene
                    MD = New MEEAScenes
                    MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire
                    MD.dvScene = ZWS.SceneName
                    MD.SceneID = ZWS.AspireScene
                    MD.DeviceName = ZWS.SceneName
                    zNet.colMD.Add("K" & i.ToString, MD)
                    i += 1
                ElseIf ZWS.HomeScene > 0 And ZWS.HomeScene < 256 Then
                    'Home Scene
                    MD = New MEEAScenes
                    MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone
                    MD.dvScene = ZWS.SceneName
                    MD.SceneID = ZWS.HomeScene
                    MD.DeviceName = ZWS.SceneName
                    zNet.colMD.Add("K" & i.ToString, MD)
                    i += 1
                End If
            Next
        End If

        Dim sAdd As String = ""
        Dim k As String = ""
        Dim FoundScene As Boolean = False
        ' With nothing collected from either pass, the caller gets the plain numbered list
        ' instead.
        If zNet.colMD.Count = 0 Then
            Return GenericSceneList()
        End If
        Dim sSelected As String = ""
        ' Each ID from 1 to 255 is checked against every colMD entry. Each match adds its own
        ' pair, so one ID can appear several times with different labels. For example, a
        ' Controller entry with ID 5 named "Evening" gives value "5" with name "Controller (5):
        ' Evening".
        For CurrentSceneID As Integer = 1 To 255
            pair = New HomeSeerAPI.Pair
            pair.Value = CurrentSceneID.ToString
            pair.Name = ""
            If zNet.colMD.Count > 0 Then
                ' Reuses i as the index into colMD; its role as a key counter ended with the two
                ' passes above.
                For i = 0 To zNet.colMD.Count - 1
                    MD = Nothing
                    MD = zNet.colMD.GetByIndex(i)
                    If MD Is Nothing Then Continue For
                    If MD.SceneID = CurrentSceneID Then
                        k = zNet.colMD.GetKey(i).ToString
                        If MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.NotAScene Then
                            sAdd = "Unknown (" & MD.SceneID.ToString & "): "
                        ElseIf MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire Then
                            sAdd = "Aspire (" & MD.SceneID.ToString & "): " & MD.dvScene
                        ElseIf MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Manual Then
                            sAdd = "Manual (" & MD.SceneID.ToString & "): " & MD.DeviceName
                        ElseIf MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice Then
                            sAdd = "Controller (" & MD.SceneID.ToString & "): " & MD.dvScene
                        ElseIf MD.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone Then
                            sAdd = "Named (" & MD.SceneID.ToString & "): " & MD.dvScene
                        End If
                        pair = New HomeSeerAPI.Pair
                        pair.Value = CurrentSceneID.ToString
                        pair.Name = sAdd
                        PList.Add(pair)
                    End If
                Next
            End If
            ' pair here is either the last matched pair, whose name is a non-empty label, or the
            ' blank starter pair. Only the blank one gets a placeholder, so an unmatched ID 6
            ' yields "Scene ID 006".
            If String.IsNullOrEmpty(pair.Name.Trim) Then
                pair.Name = "Scene ID " & CurrentSceneID.ToString("000")
                PList.Add(pair)
            End If
        Next
        Return PList.ToArray
    End Function

    ''' <summary>
    ''' Gives 255 pairs with values "1" to "255" and names zero-padded to three digits, e.g. value
    ''' "42" named "Scene ID 042".
    ''' </summary>
    Private Function GenericSceneList() As HomeSeerAPI.Pair()
        Dim pair As HomeSeerAPI.Pair
        Dim PList As New List(Of HomeSeerAPI.Pair)

        For CurrentSceneID As Integer = 1 To 255
            pair = New HomeSeerAPI.Pair
            pair.Name = "Scene ID " & CurrentSceneID.ToString("000")
            pair.Value = CurrentSceneID.ToString
            PList.Add(pair)
        Next
        Return PList.ToArray
    End Function
#End Region


    ''' <summary>
    ''' Returns HTML for location drop lists tied to sUnique, with the current Location1 and
    ''' Location2 preselected. It returns "" for a blank sUnique and when any exception occurs.
    ''' </summary>
    Private Function LocationDrops(ByVal sUnique As String, ByVal Location1 As String, ByVal Location2 As String) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""
        If Location1 Is Nothing Then Location1 = ""
        If Location2 Is Nothing Then Location2 = ""

        Dim i As Integer
        Dim index1 As Integer = -1
        Dim index2 As Integer = -1

        Dim sData As String = ""
        Dim locList1 As New List(Of String)
        Dim locList2 As New List(Of String)
        Dim Loc1Name As String = ""
        Dim Loc2Name As String = ""

        Dim locations As SortedList
        Dim locations_sorted As New SortedList
        Dim lTmp As String = ""

        Dim ReturnString As New System.Text.StringBuilder

        Try
            ' Labels come from the INI Display section, with "Room" and "Floor" used when the
            ' settings are absent.
            Loc1Name = hs.GetINISetting("Display", "gLocLabel", "Room", "").Trim
            Loc2Name = hs.GetINISetting("Display", "gLocLabel2", "Floor", "").Trim

            ' Names are copied into a SortedList keyed by themselves, which orders them
            ' alphabetically and skips blank ones. A name repeated in the source list makes Add
            ' throw, which the outer handler turns into an empty result.
            locations = callback.GetLocationsList
            Dim locations2 As SortedList = callback.GetLocations2List
            For i = 0 To locations.Count - 1
                lTmp = locations.GetByIndex(i)
                If lTmp.Trim.Length > 0 Then
                    locations_sorted.Add(lTmp, lTmp)
                End If
            Next

            Dim FoundLocation1 As Boolean = False

            ' A single-space first entry serves as the no-selection option, so the match index is
            ' i + 1. For sorted names "Kitchen" and "Office" with Location1 "Office", the list is
            ' " ", "Kitchen", "Office" and index1 is 2.
            locList1.Add(" ")
            For i = 0 To locations_sorted.Count - 1
                Try
                    sData = locations_sorted.GetByIndex(i)
                Catch ex As Exception
                    Continue For
                End Try
                locList1.Add(sData)
                If sData.Trim = Location1.Trim Then
                    FoundLocation1 = True
                    index1 = i + 1
                End If
            Next

            ' The second list is built only when bUseLocation2 is set. Its blank entry is two
            ' spaces, so its value differs from the first list's blank.
            If bUseLocation2 Then
                Dim FoundLocation2 As Boolean = False

                ' locations_sorted is cleared and refilled from the second source, so the first
                ' list's names are gone by now.
                locations_sorted.Clear()
                For i = 0 To locations2.Count - 1
                    lTmp = locations2.GetByIndex(i)
                    If lTmp.Trim.Length > 0 Then
                        locations_sorted.Add(lTmp, lTmp)
                    End If
                Next

                locList2.Add("  ")
                index2 = 0
                For i = 0 To locations_sorted.Count - 1
                    Try
                        sData = locations_sorted.GetByIndex(i)
                    Catch ex As Exception
                        Continue For
                    End Try
                    locList2.Add(sData)
                    If sData.Trim = Location2.Trim Then
                        FoundLocation2 = True
                        index2 = i + 1
                    End If
                Next
            End If

            ' An unmatched location leaves index -1, which is clamped to 0 so the blank entry is
            ' preselected.
            If index1 < 0 Then index1 = 0
            If index2 < 0 Then index2 = 0

            If Loc1Name Is Nothing Then Loc1Name = ""
            If Loc2Name Is Nothing Then Loc2Name = ""


            ' bLocationFirst puts the first location before the second. Two non-breaking spaces
            ' separate the lists on the side nearer the other list. Element ids are "Location1" or
            ' "Location2" followed by sUnique.
            If bLocationFirst Then
                ' In this path locList1 holds at least its blank entry, so this check passes
                ' whenever the code gets here.
                If locList1 IsNot Nothing AndAlso locList1.Count > 0 Then
                    Dim ddl1 As New jqDropList("Location1" & sUnique, "Events", True)
                    For i = 0 To locList1.Count - 1
                        sData = locList1(i)
                        If sData Is Nothing Then Continue For
                        ddl1.AddItem(sData, sData, i = index1)
                    Next
                    ReturnString.Append(Loc1Name & ":" & ddl1.Build)
                End If
                If bUseLocation2 Then
                    If locList2 IsNot Nothing AndAlso locList2.Count > 0 Then
                        Dim ddl2 As New jqDropList("Location2" & sUnique, "Events", True)
                        For i = 0 To locList2.Count - 1
                            sData = locList2(i)
                            If sData Is Nothing Then Continue For
                            ddl2.AddItem(sData, sData, i = index2)
                        Next
                        ReturnString.Append(Web_UI_Util.AddNBSP(2) & Loc2Name & ":" & ddl2.Build())
                    End If
                End If
            Else
                If bUseLocation2 Then
                    If locList2 IsNot Nothing AndAlso locList2.Count > 0 Then
                        Dim ddl2 As New jqDropList("Location2" & sUnique, "Events", True)
                        For i = 0 To locList2.Count - 1
                            sData = locList2(i)
                            If sData Is Nothing Then Continue For
                            ddl2.AddItem(sData, sData, i = index2)
                        Next
                        ReturnString.Append(Loc2Name & ":" & ddl2.Build() & Web_UI_Util.AddNBSP(2))
                    End If
                End If
                If locList1 IsNot Nothing AndAlso locList1.Count > 0 Then
                    Dim ddl1 As New jqDropList("Location1" & sUnique, "Events", True)
                    For i = 0 To locList1.Count - 1
                        sData = locList1(i)
                        If sData Is Nothing Then Continue For
                        ddl1.AddItem(sData, sData, i = index1)
                    Next
                    ReturnString.Append(Loc1Name & ":" & ddl1.Build)
                End If
            End If

        Catch ex As Exception
            ' Discards any partly built HTML so the caller receives "" rather than an incomplete
            ' control.
            ReturnString.Length = 0
            LogError("Exception creating location drop lists: " & ex.Message, Nothing, "")
        End Try

        If ReturnString.Length > 0 Then
            Return ReturnString.ToString()
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Maps an action type to its display label. A value not defined in the enum gives "", and a
    ''' defined value without a case here falls through to its enum member name.
    ''' </summary>
    Private Function ZW_Action_String(ByVal ZWA As ZW_ConstantsEnums.ZWave_EventAction_Type) As String
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), ZWA) Then Return ""
        Select Case ZWA
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off
                Return "Send All Lights Off"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On
                Return "Send All Lights On"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off
                Return "Turn OFF an Indicator"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On
                Return "Turn ON an Indicator"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off
                Return "Turn OFF Cooper-Wiring's Panic Mode"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On
                Return "Turn ON Cooper-Wiring's Panic Mode"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode
                Return "Poll A Node for Status"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling
                Return "Suspend Automatic Polling"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                Return "Resume Automatic Polling"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                Return "Change A Device's Protection Mode"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                Return "Reset Meter Accumulations"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                Return "Set the Meter Rate on a Meter Device"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                Return "Deactivate a Scene"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On
                Return "Activate a Scene"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                Return "Send a Simple AV IR Command"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                Return "Set a Security User Code"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                Return "Set a Configuration Parameter Value"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                Return "Remove a Security User Code"
            Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions
                Return "Set HomeSeer Switch RGB LEDs"
        End Select
        Return ZWA.ToString
    End Function

    <Serializable>
    Friend Enum CDReturnTo As Integer
        Nowhere = 0
        Options = 1
        Functions = 2
        Tabs = 3
    End Enum

#Region "Trigger"
    Friend Structure MyTrigInfo
        Public TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo
        Public evTrig As EvTrig_ZWAVE
    End Structure

#Region "Update Actions list"

    Friend ListRoot As Boolean = False
    Private InUpdateActionsList As Boolean = False
    Private UpdateActionsList_FirstTime As Boolean = False

    Private InUpdateTriggerList As Boolean = False
    Private UpdateTriggerList_FirstTime As Boolean = False

#End Region

#End Region

    Private Structure InfoList
        Public Description As String
        Public Info As String
    End Structure

    ''' <summary>
    ''' Nada is 0 and each later member counts up by one, ending with FirmwareUpdate at 11.
    ''' Inserting a member mid-list renumbers every member after it.
    ''' </summary>
    Friend Enum eConfigDeviceFunction
        Nada = 0
        Rescan
        Remove
        Optimize_Light
        Optimize_Regular
        Optimize_Full
        Audit
        Node_Options
        Node_Associations
        Find_Best
        Replace
        FirmwareUpdate
    End Enum

    Private Last_Controller_Change As DateTime = Date.MinValue

    Friend ZConfig_Location As String = ""
    Friend ZConfig_Location2 As String = ""

    ''' <summary>
    ''' Calls straight through to Update_Booleans_Real, with no locking or re-entry guard in
    ''' between.
    ''' </summary>
    Private Sub Update_Booleans()
        Update_Booleans_Real()
    End Sub

    ''' <summary>
    ''' Sets each network's capability flags from the command classes its devices report, and
    ''' persists a network when any flag changed from false to true during this pass.
    ''' </summary>
    Private Sub Update_Booleans_Real()
        ' With no networks there is nothing to scan or save.
        If DM.Network_Count() < 1 Then Exit Sub
        Dim zDev As clsZWaveDevice = Nothing
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Dim zDevices As List(Of clsZWaveDevice)
        Dim collNets() As clsZWNetwork_V3dot0 = Nothing

        Try
            collNets = DM.Network_Get_All()
            If Not collNets Is Nothing Then
                If collNets.Count > 0 Then
                    For Each zNet In collNets
                        If zNet Is Nothing Then Continue For
                        ' Modified is reset per network so that only transitions found in this
                        ' pass trigger a save.
                        zNet.Modified = False

                        zDevices = zNet.MyDevices
                        If zDevices IsNot Nothing AndAlso zDevices.Count > 0 Then
                            For Each zDev In zDevices
                                If zDev Is Nothing Then Continue For
                                ' Each device has its own Try, so an exception skips that device's
                                ' remaining checks but not the other devices.
                                Try
                                    ' Each check follows the same rule: set the flag, and raise
                                    ' Modified only if the flag was false before. While devices
                                    ' exist, flags are only ever set here, never cleared, so a
                                    ' flag stays on after its device goes away.
                                    If clsZwave.IsHSWX200(zDev) Then
                                        If Not zNet.bHasWX200Device Then zNet.Modified = True
                                        zNet.bHasWX200Device = True
                                    End If

                                    'Configuration Set 112
                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Configuration) Then
                                        If Not zNet.bConfigSet Then zNet.Modified = True
                                        zNet.bConfigSet = True
                                    End If

                                    'Protection Set 117
                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Protection) Then
                                        'Protection commands 117
                                        If Not zNet.bProtection Then zNet.Modified = True
                                        zNet.bProtection = True
                                    End If

                                    'Meter Set 50
                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Meter) Then
                                        'Meter Set 50
                                        If Not zNet.bMeter Then zNet.Modified = True
                                        zNet.bMeter = True
                                    End If

                                    'Cooper Panic Command 
                                    If zDev.ZWRoot.Manufacturer_ID = 26 Then
                                        If Not clsZwave.IsCooperSceneController(zDev) Then
                                            If Not zNet.bCooperPanic Then zNet.Modified = True
                                            zNet.bCooperPanic = True
                                        End If
                                    End If

                                    'SceneActivation 43 or SceneControllerConf 45
                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SceneActivation) Or zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SceneControllerConfiguration) Then
                                        If Not zNet.bScene Then zNet.Modified = True
                                        zNet.bScene = True
                                    End If

                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Indicator) Then
                                        If Not zNet.bIndicator Then zNet.Modified = True
                                        zNet.bIndicator = True
                                    End If

                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SwitchAll) Then
                                        If Not zNet.bSwitchAll Then zNet.Modified = True
                                        zNet.bSwitchAll = True
                                    End If

                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SimpleAVControl) Then
                                        If Not zNet.bSimpleAV Then zNet.Modified = True
                                        zNet.bSimpleAV = True
                                    End If

                                    'Security User Codes 99
                                    If zDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.UserCode) Then
                                        If Not zNet.bUserCodes Then zNet.Modified = True
                                        zNet.bUserCodes = True
                                    End If

                                    If zNet.bConfigSet AndAlso
                                            zNet.bCooperPanic AndAlso
                                            zNet.bProtection AndAlso
                                            zNet.bMeter AndAlso
                                            zNet.bScene AndAlso
                                           zNet.bIndicator AndAlso
                                           zNet.bSwitchAll AndAlso
                                           zNet.bSimpleAV AndAlso
                                           zNet.bUserCodes AndAlso
                                           zNet.bHasWX200Device Then

                                        ' All nine flags and bHasWX200Device are set now, so later
                                        ' devices cannot change them.
                                        Exit For
                                    End If

                                Catch ex As Exception

                                End Try
                            Next
                        Else
                            ' Without devices, the nine capability flags are cleared.
                            ' bHasWX200Device and Modified are left as they were by this branch.
                            zNet.bConfigSet = False
                            zNet.bCooperPanic = False
                            zNet.bProtection = False
                            zNet.bMeter = False
                            zNet.bScene = False
                            zNet.bIndicator = False
                            zNet.bSwitchAll = False
                            zNet.bSimpleAV = False
                            zNet.bUserCodes = False
                        End If
                        ' Saving happens only for networks where a flag newly became true in this
                        ' pass.
                        If zNet.Modified Then
                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, zNet, 0)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' An exception outside the per-device handler ends the whole scan, so later networks
            ' are left unprocessed. It is logged only when debug logging is on.
            If gDebugLog Then
                LogDebug("Exception in Update_Booleans_Real: " & ex.Message, Nothing, "")
            End If
        End Try

    End Sub

End Class
End Namespace
