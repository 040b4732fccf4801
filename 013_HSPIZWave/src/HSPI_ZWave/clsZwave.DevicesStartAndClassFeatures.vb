' Runs Z-Wave device synchronization and creation as a fixed series of stages over the shared
' colDevicesCreate list. The first stage fills that list, either from a single newly added node or
' from a wider sync. Later stages read and update its entries in place and end with root-device
' creation. After every stage the shared ControllerFunction is checked for Abort, and an exception
' in any stage logs which stage failed and ends the run. The node-class-features stage walks each
' entry, settles multi-channel or multi-instance handling and wake-up data, then creates child
' devices per command class and writes each entry back to the list.
Option Strict Off
Option Explicit On
Imports System.Threading
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave

Partial Friend Class clsZwave

    ''' <summary>
    ''' Entry point for one synchronization or creation run. Res may be Nothing, in which case no
    ''' abort check can fire and every stage runs to completion unless one throws. The stage numbers
    ''' in method names and log text do not match the order of execution: the security stage runs
    ''' before both manufacturer passes.
    ''' </summary>
    Friend Sub Devices_00_Start(ByVal NoQueue As Boolean, ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef ThisOne As clsZWaveDevice = Nothing, Optional NewNodeAdded As Byte = 0)
        Try
            ' Cleared at the start of each run so that any value seen afterwards comes from this
            ' run's stages.
            LastCreatedRootDeviceRef = 0
            Dim DeviceCount As Integer = 0
            ' The single-node import path is taken only when no ThisOne device is passed and
            ' NewNodeAdded is a valid node; with the default of 0 it depends on what ValidNode
            ' says for 0. Passing ThisOne always selects the general list builder, even if
            ' NewNodeAdded is also set.
            If ThisOne Is Nothing AndAlso ValidNode(CInt(NewNodeAdded)) Then
                DeviceCount = Devices_01_CreateList_ImportNewNode(Res, NewNodeAdded)
            Else
                DeviceCount = Devices_01_CreateList(Res, SyncScanType, ThisOne)
            End If
            ' With no list, or an empty list, nothing else runs. A zero DeviceCount stops the run
            ' only for From_Import; other sync types go on while the list has entries.
            If colDevicesCreate Is Nothing Then Return
            If colDevicesCreate.Count < 1 Then Return
            If DeviceCount < 1 AndAlso
                 SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then
                Return
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 1: " & ex.Message, Res)
            Return
        End Try

        ' This abort check sits outside the Try blocks because the first stage's Try has already
        ' closed; every later stage repeats the same check inside its own Try.
        If Res IsNot Nothing Then
            If Res.Abort Then
                LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                Return
            End If
        End If
        Try
            ' Class discovery has to fill in each entry before the security, manufacturer and
            ' detail stages that follow, since they work on the same colDevicesCreate entries.
            Devices_02_Classes(NoQueue, SyncScanType, Res, False)
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 2(A): " & ex.Message, Res)
            Return
        End Try
        Try
            ' The security stage runs here, ahead of both manufacturer passes, even though its
            ' name carries a higher step number.
            Devices_04_XDS_Security(NoQueue, SyncScanType, Res)
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 4: " & ex.Message, Res)
            Return
        End Try

        Try
            ' The manufacturer stage runs twice, first with True and then with False, as separate
            ' stages. Each pass has its own abort check and its own log label (3A, 3B), so a
            ' failure in the first pass prevents the second.
            Devices_03_Manufacturer(True, NoQueue, SyncScanType, Res)
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 3A: " & ex.Message, Res)
            Return
        End Try
        Try
            Devices_03_Manufacturer(False, NoQueue, SyncScanType, Res)
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 3B: " & ex.Message, Res)
            Return
        End Try
        Try
            ' Additional details run after both manufacturer passes and before node class
            ' features, which reads the class and version data gathered so far.
            Devices_05_XDS_AdditionalDetails(NoQueue, SyncScanType, Res)
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 5: " & ex.Message, Res)
            Return
        End Try
        Try
            Devices_06_XDS_NodeClassFeatures(NoQueue, SyncScanType, Res)
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 6: " & ex.Message, Res)
            Return
        End Try
        Try
            ' The dump runs only when debug logging is on, and its exceptions are swallowed so
            ' that a dump failure never prevents root-device creation.
            If gDebugLog Then Devices_XX_DumpInfo(Res)
        Catch ex As Exception
        End Try
        Try
            Devices_10_CreateRootDevice(NoQueue, SyncScanType, Res)
            ' The save flag is set whenever root creation returns without throwing, even if
            ' Res.Abort is then found to be set. An exception in that step skips the flag.
            gSaveConfigPending = True
            If Res IsNot Nothing Then
                If Res.Abort Then
                    LogWarning("Device synchronization/creation aborted by timeout or by the user.", Res)
                    Return
                End If
            End If
        Catch ex As Exception
            LogError("Exception (Error) in Device Synchronization/Creation, Step 10: " & ex.Message, Res)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' For each listed node that still needs work, this fetches its class list and resolves
    ''' multi-channel or multi-instance handling. It then settles wake-up data and creates child
    ''' devices by command class, writing changes back into colDevicesCreate. Association details
    ''' are gathered once after the loop. An abort returns at once and skips both the remaining
    ''' nodes and the association step.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        If colDevicesCreate Is Nothing Then Return
        If colDevicesCreate.Count < 1 Then Return
        Dim XDS_Text As String = ""
        ' These per-node working collections are created once and cleared at the start of each
        ' iteration rather than reallocated.
        Dim DeviceMCList As New System.Collections.SortedList
        Dim MultiDeviceFound As Boolean = False
        Dim uint8Classes As Zensys.ZWave.CommandClasses.Types() = Nothing
        Dim DMC As Integer
        Dim listMAD As New SortedList
        Dim colDevice As clsZWaveDataV3dot0 = Nothing
        Dim CmdClass As CommandClasses.Types = 0
        Dim cd As clsDevicesInfo = Nothing
        Dim DevIndex As Integer
        Dim MyNodeIF As ZWaveAPI = Nothing
        Dim Caption As String = "Devices_06_NodeClassFeatures"
        LogDebug(Caption, Nothing)
        Try
            For DevIndex = 0 To colDevicesCreate.Count - 1
                Try
                    ' A failed lookup is treated the same as a Nothing entry and the index is
                    ' skipped.
                    cd = colDevicesCreate.Item(DevIndex)
                Catch
                    cd = Nothing
                End Try
                If cd Is Nothing Then Continue For
                ' Wake-up sync is queued for sleeping nodes that were already found before any of
                ' the skip checks below. That way such nodes are queued even when a Light or
                ' From_Import sync then skips them.
                If cd.NotListening AndAlso cd.Found AndAlso cd.FoundDevice IsNot Nothing Then
                    If cd.FoundDevice.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
                        Devices_80_QueueWakeUpSync(cd.FoundDevice)
                    End If
                End If
                ' Already-found nodes are reprocessed only for sync types other than Light and
                ' From_Import, such as Full. Nodes marked StopCreate and sleeping nodes are never
                ' processed here.
                If cd.Found And SyncScanType = ZW_ConstantsEnums.SyncType.Light Then Continue For
                If cd.Found And SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then Continue For
                If cd.StopCreate Then Continue For
                If cd.NotListening Then Continue For
                Try
                    If DeviceMCList Is Nothing Then DeviceMCList = New System.Collections.SortedList() Else DeviceMCList.Clear()
                    MultiDeviceFound = False
                    uint8Classes = Nothing
                    If listMAD Is Nothing Then listMAD = New System.Collections.SortedList() Else listMAD.Clear()
                    colDevice = Nothing
                    CmdClass = 0
                    ' The returned class array may be Nothing; in that case the multi-channel
                    ' branch below is skipped, and the rest of the work continues from what cd
                    ' itself holds.
                    uint8Classes = Devices_06_NodeClassFeatures_GetClasses(cd, Res)
                    If Res IsNot Nothing Then
                        If Res.Abort Then
                            LogWarning("Z-Wave Sync, Node-Class-Features was aborted early by the user.", Res)
                            Return
                        End If
                    End If
                    ' OperationTime is refreshed after each exchange with the node while the run
                    ' is still live, so the timestamp stays current through a long scan of many
                    ' nodes.
                    If Res IsNot Nothing Then
                        If Res.Abort = False Then Res.OperationTime = Date.Now
                    End If
                    If cd.CheckClass(CommandClasses.Types.COMMAND_CLASS_FIRMWARE_UPDATE_MD) Then
                        MyNodeIF = DM.GetNodeIF(cd.Node_ID, MyNetwork.HomeID)
                        If MyNodeIF IsNot Nothing Then
                            Dim Ver As Byte = MyNodeIF.App.VERSION_VERSION_COMMAND_CLASS_GET(cd.Node_ID, CommandClasses.Types.COMMAND_CLASS_FIRMWARE_UPDATE_MD, False)
                        End If
                    End If
                    If cd.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_V2) Then
                        ' A node already set to Instance is not probed again unless this is a Full
                        ' sync.
                        If cd.ZWRoot IsNot Nothing AndAlso cd.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                            'Already done above. do not do again
                        Else
                            ' Probing needs the network to hold either plain or secure class data
                            ' for the node.
                            If MyNetwork IsNot Nothing AndAlso (MyNetwork.Classes_Present(cd.Node_ID) Or MyNetwork.Secure_Classes_Present(cd.Node_ID)) Then
                                If uint8Classes IsNot Nothing Then
                                    Dim bR As Boolean
                                    ' For an HSM100 that lacks command-class version support,
                                    ' Instance mode is forced without asking the node for a
                                    ' version.
                                    If IsHSM100WithoutCCVersion(cd) Then
                                        cd.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                                        MyNetwork.Multi_Channel(cd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Instance

                                        Try
                                            ' The helper receives only DevIndex, not cd, so the
                                            ' entry is stored first with its updated Multi_Channel
                                            ' value.
                                            colDevicesCreate.Item(DevIndex) = cd
                                        Catch ex As Exception
                                        End Try
                                        bR = Devices_06_XDS_NodeClassFeatures_Multi_INSTANCE(DevIndex, uint8Classes, MultiDeviceFound, NoQueue, SyncScanType, Res)
                                        If bR = False Then
                                            cd.StopCreate = True
                                            Try
                                                colDevicesCreate.Item(DevIndex) = cd
                                            Catch ex As Exception
                                            End Try
                                            LogDebug("Error getting multi-instance or multi-channel information from node " & cd.Node_ID.ToString)
                                            LogWarning("An error (A) was reported attempting to get multi-channel or multi-instance information from node " & cd.Node_ID.ToString, Res)
                                            Continue For
                                        End If
                                    Else
                                        Dim verMiltiChanInstInfo As Byte = 0
                                        Try
                                            MyNodeIF = DM.GetNodeIF(cd.Node_ID, MyNetwork.HomeID)
                                            ' If getting the node interface or the version request
                                            ' throws, 255 is used, which is the same value that is
                                            ' treated below as no response.
                                            verMiltiChanInstInfo = MyNodeIF.App.VERSION_VERSION_COMMAND_CLASS_GET(cd.Node_ID, CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_V2, False)
                                        Catch ex As Exception
                                            verMiltiChanInstInfo = 255
                                        End Try
                                        ' A node that gives no version cannot be classified, so it
                                        ' is marked StopCreate, stored, and skipped for the rest
                                        ' of this run.
                                        If verMiltiChanInstInfo = 255 Then
                                            cd.StopCreate = True
                                            Try
                                                colDevicesCreate.Item(DevIndex) = cd
                                            Catch ex As Exception
                                            End Try
                                            LogDebug("Node " & cd.Node_ID.ToString & " did not respond to a request for the Command Class Version for MULTI_INSTANCE/MULTI_CHANNEL")
                                            LogWarning("Node " & cd.Node_ID.ToString & " did not respond to a request for the Command Class Version for MULTI_INSTANCE/MULTI_CHANNEL", Res)
                                            Continue For
                                        End If
                                        ' Despite its name, this flag is True for version 2 and
                                        ' above. For example, version 1 (or 0) leads to Instance
                                        ' handling, while version 3 leads to Channel handling.
                                        Dim MultiChannelIsVersion1 As Boolean = verMiltiChanInstInfo > 1
                                        If MultiChannelIsVersion1 Then
                                            Try
                                                cd.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Channel
                                                MyNetwork.Multi_Channel(cd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel
                                            Catch ex As Exception
                                            End Try
                                            bR = Devices_06_XDS_NodeClassFeatures_Multi_CHANNEL(DevIndex, uint8Classes, MultiDeviceFound, NoQueue, SyncScanType, Res)
                                        Else

                                            Try
                                                cd.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                                                MyNetwork.Multi_Channel(cd.Node_ID) = ZW_ConstantsEnums.Multi_Channel_Status.Instance
                                            Catch ex As Exception
                                            End Try
                                            bR = Devices_06_XDS_NodeClassFeatures_Multi_INSTANCE(DevIndex, uint8Classes, MultiDeviceFound, NoQueue, SyncScanType, Res)
                                        End If
                                    End If
                                    ' This check covers both the Channel and Instance helpers.
                                    ' After the HSM100 branch, bR is already True by the time it
                                    ' gets here.
                                    If bR = False Then
                                        cd.StopCreate = True
                                        Try
                                            colDevicesCreate.Item(DevIndex) = cd
                                        Catch ex As Exception
                                        End Try
                                        LogDebug("Error getting multi-instance or multi-channel information from node " & cd.Node_ID.ToString)
                                        LogWarning("An error (B) was reported attempting to get multi-channel or multi-instance information from node " & cd.Node_ID.ToString, Res)
                                        Continue For
                                    End If
                                End If
                            End If
                        End If

                    End If
                    If Res IsNot Nothing Then
                        If Res.Abort Then
                            LogWarning("Z-Wave Sync, Node-Class-Features was aborted early by the user.", Res)
                            Return
                        End If
                    End If
                    If Res IsNot Nothing Then
                        If Res.Abort = False Then Res.OperationTime = Date.Now
                    End If

                    ' A Danfoss radiator thermostat gets exactly two fixed child devices,
                    ' climate-control schedule and battery. The node then skips the wake-up
                    ' handling and the class-count logic below.
                    If cd.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_THERMOSTAT Then
                        If IsDanfossRadiator(cd) Then
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            LogDebug("  Creating child device for Danfoss node " & cd.Node_ID.ToString & " of class COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE")
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")

                            ' The final -1 matches the endpoint placeholder used for non-multi
                            ' devices elsewhere in this loop.
                            Devices_06_NodeClassFeatures_ClassUtil_Main(DevIndex, CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, NoQueue, SyncScanType, Res, -1)
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            LogDebug("  Creating child device for Danfoss node " & cd.Node_ID.ToString & " of class COMMAND_CLASS_BATTERY")
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")

                            Devices_06_NodeClassFeatures_ClassUtil_Main(DevIndex, CommandClasses.Types.COMMAND_CLASS_BATTERY, NoQueue, SyncScanType, Res, -1)
                            Continue For
                        End If
                    End If

                    If Res IsNot Nothing Then
                        If Res.Abort Then
                            LogWarning("Z-Wave Sync, Node-Class-Features was aborted early by the user.", Res)
                            Return
                        End If
                    End If
                    If Res IsNot Nothing Then
                        If Res.Abort = False Then Res.OperationTime = Date.Now
                    End If
                    ' Wake-up data that is already valid is reused unless this is a Full sync.
                    If cd.CheckClass(CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
                        If cd.WakeUp_Support.ValidData = True And SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                            'Already done above. do not do again
                        Else
                            Try
                                Dim wakeup As ZW_ConstantsEnums.strWakeUp_Supported
                                wakeup = New ZW_ConstantsEnums.strWakeUp_Supported
                                MyNodeIF = DM.GetNodeIF(cd.Node_ID, MyNetwork.HomeID)
                                ' An HSM100 without command-class version support is given version
                                ' 0, which sends it down the version 1 interval path below.
                                If IsHSM100WithoutCCVersion(cd) Then
                                    wakeup.Version = 0
                                Else
                                    wakeup.Version = MyNodeIF.App.VERSION_VERSION_COMMAND_CLASS_GET(cd.Node_ID, CommandClasses.Types.COMMAND_CLASS_WAKE_UP, False)
                                End If
                                ' Version 2 and above fill the whole wake-up structure from a
                                ' capabilities request. If that request fails, the node is stopped
                                ' for this run.
                                If wakeup.Version > 1 Then
                                    If MyNodeIF.App.WAKE_UP_WAKE_UP_INTERVAL_CAPABILITIES_GET(cd.Node_ID, wakeup, NoQueue) Then
                                        LogInfo("Node " & cd.Node_ID.ToString & " supports the Wake-Up Command Class Version 2 - Capabilities were retrieved successfully.", Res)
                                        cd.WakeUp_Support = wakeup
                                        Try
                                            colDevicesCreate.Item(DevIndex) = cd
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        cd.StopCreate = True
                                        Try
                                            colDevicesCreate.Item(DevIndex) = cd
                                        Catch ex As Exception
                                        End Try
                                        LogError("Node " & cd.Node_ID.ToString & " did not provide Wake-Up Command Class information - it will not be processed further.", Res)
                                        Continue For
                                    End If
                                Else

                                    MyNodeIF = DM.GetNodeIF(cd.Node_ID, MyNetwork.HomeID)

                                    ' A negative interval is how the request signals failure. Any
                                    ' value of zero or more is stored as a version 1 interval with
                                    ' ValidData set.
                                    Dim i As Integer = MyNodeIF.App.WAKE_UP_WAKE_UP_INTERVAL_GET(cd.Node_ID, NoQueue)
                                    If i < 0 Then
                                        cd.StopCreate = True
                                        Try
                                            colDevicesCreate.Item(DevIndex) = cd
                                        Catch ex As Exception
                                        End Try
                                        LogError("Node " & cd.Node_ID.ToString & " did not provide Wake-Up Command Class information - it will not be processed further.", Res)
                                        Continue For
                                    End If
                                    wakeup.Version = 1
                                    wakeup.Interval_Time = i
                                    wakeup.ValidData = True
                                    ' No write-back happens here; the store at the end of the loop
                                    ' body saves this change.
                                    cd.WakeUp_Support = wakeup
                                End If
                            Catch ex As Exception
                                cd.StopCreate = True
                                Try
                                    colDevicesCreate.Item(DevIndex) = cd
                                Catch
                                End Try
                                LogError("Node " & cd.Node_ID.ToString & " did not provide Wake-Up Command Class information - it will not be processed further: " & ex.Message, Res)
                                Continue For
                            End Try
                        End If
                    End If
                    If Res IsNot Nothing Then
                        If Res.Abort = False Then Res.OperationTime = Date.Now
                    End If

                    ' When the multi helper found endpoints, they have already created the node's
                    ' child devices, so the per-class creation below is skipped and only the entry
                    ' is stored.
                    If MultiDeviceFound Then
                        Try
                            colDevicesCreate.Item(DevIndex) = cd
                        Catch
                        End Try
                        Continue For
                    End If
                    ' The number of device command classes picks the path: with 0 nothing is
                    ' created, with more than 1 the non-multi helper builds several children, and
                    ' with exactly 1 a single child is created below.
                    DMC = Count_Device_Command_Classes(cd)
                    If DMC = 0 Then
                        Continue For
                    ElseIf DMC > 1 Then
                        Devices_06_XDS_NodeClassFeatures_Util_NonMulti(DevIndex, uint8Classes, DeviceMCList, NoQueue, SyncScanType, Res)
                    Else
                        CmdClass = Get_Single_Device_Command_Class(cd)
                        ' MARK means no usable class was returned. A generic or static controller
                        ' with no class data on the network falls back to CONTROLLER_REPLICATION;
                        ' any other MARK result creates nothing.
                        If CmdClass = CommandClasses.Types.COMMAND_CLASS_MARK Then
                            If cd.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_GENERIC_CONTROLLER _
                                                Or cd.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_STATIC_CONTROLLER Then
                                If MyNetwork Is Nothing OrElse MyNetwork.Classes_Present(cd.Node_ID) = False Then
                                    CmdClass = CommandClasses.Types.COMMAND_CLASS_CONTROLLER_REPLICATION
                                End If
                            End If
                        End If
                        If CmdClass <> CommandClasses.Types.COMMAND_CLASS_MARK Then
                            ' The -1 arguments address the device entry with no endpoint or
                            ' instance. The entry is fetched, its CommandClass is filled in if it
                            ' was 0, and then it is stored back.
                            colDevice = cd.Device(CmdClass, -1, -1, -1, -1)
                            If colDevice.CommandClass = 0 Then
                                colDevice.CommandClass = CmdClass
                            End If
                            cd.Device(CmdClass, -1, -1, -1, -1) = colDevice
                            If IsHSM100WithoutCCVersion(cd) Then
                                colDevice.GotCCVersion = True
                                colDevice.CommandClass_Version = 0
                                cd.Device(colDevice.CommandClass, -1, -1, -1, -1) = colDevice
                            Else
                                If colDevice.CommandClass > 0 Then
                                    ' The version is requested only while none is known. A reply
                                    ' of 255 is stored but leaves GotCCVersion False so the node
                                    ' is asked again next time. For example, VV=3 stores version 3
                                    ' with GotCCVersion True, while VV=255 stores 255 with
                                    ' GotCCVersion False.
                                    If colDevice.CommandClass_Version < 1 And colDevice.GotCCVersion = False Then
                                        MyNodeIF = DM.GetNodeIF(cd.Node_ID, MyNetwork.HomeID)
                                        Dim VV As Byte = MyNodeIF.App.VERSION_VERSION_COMMAND_CLASS_GET(cd.Node_ID, colDevice.CommandClass, False)
                                        If VV <> 255 Then colDevice.GotCCVersion = True
                                        colDevice.CommandClass_Version = VV
                                        Try
                                            ' The network-level version cache is updated too; a
                                            ' failure there is ignored because the device entry
                                            ' already holds the value.
                                            MyNodeIF.MyNetwork.CCVersion(cd.Node_ID, colDevice.CommandClass) = VV
                                        Catch
                                        End Try

                                        cd.Device(colDevice.CommandClass, -1, -1, -1, -1) = colDevice
                                    End If
                                End If
                            End If
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            LogDebug("  Creating Non-MultiInstance (E) child device of node " & cd.Node_ID.ToString & " of class " & CmdClass.ToString)
                            LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            ' Nodes whose Manufacturer_ID is 139 get no child device for
                            ' COMMAND_CLASS_LOCK, although the creation log lines above have
                            ' already been written.
                            If CmdClass = CommandClasses.Types.COMMAND_CLASS_LOCK AndAlso cd.Manufacturer_ID = 139 Then Continue For
                            Devices_06_NodeClassFeatures_ClassUtil_Main(DevIndex, CmdClass, NoQueue, SyncScanType, Res, -1)

                        End If
                    End If
                Catch ex As Exception
                    ' An exception ends only this node's processing; the entry is still written
                    ' back below and the loop moves to the next node.
                    LogWarning("Exception processing Class Features (" & Erl().ToString & ") for node " & cd.Node_ID.ToString & ", Class=" & CmdClass.ToString & ":=" & ex.Message, Res)
                End Try
                If Res IsNot Nothing Then
                    If Res.Abort = False Then Res.OperationTime = Date.Now
                End If
                Try
                    ' Every processed node is stored back here, which keeps changes made without
                    ' their own write-back, such as version 1 wake-up data. Store failures are
                    ' ignored.
                    colDevicesCreate.Item(DevIndex) = cd
                Catch
                End Try
            Next
            ' Association details are collected once for the whole list after every node has been
            ' handled, with 0 as the first argument.
            Devices_05_XDS_AdditionalDetails_Util_Association(0, SyncScanType, Res, NoQueue)
        Catch ex As Exception
            LogError("Exception processing Class Features: " & ex.Message, Res)
        End Try

    End Sub
End Class
End Namespace
