' Configures supported Z-Wave devices to report to HomeSeer on their own, with one routine each
' for Fibaro, First Alert and Vision nodes. Each routine checks product type and ID on zd.ZWRoot
' and then calls association or wake-up commands through zd.API.App. For Fibaro nodes that do not
' listen, a failed association or wake-up interval set becomes a clsWakeUp_Queue_Item on the
' node's WakeUp_CQ, so it can be sent when the node next wakes. That queue is created the first
' time it is needed. Every routine catches its own exceptions and logs them against the optional
' Res.
Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Class Command Devices_94_EnableNotifications Sub"

    ''' <summary>
    ''' Fibaro flow: apply one product-specific configuration, add HomeSeer to the device's
    ''' association groups, then program a wake-up interval for sleeping nodes. Each step's failure
    ''' is either logged or queued for the next wake-up.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Fibaro(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' ZWData is checked here as well as zd, because the wake-up interval set further down
        ' reads zd.ZWData.CommandClass_Instance.
        If zd Is Nothing OrElse zd.ZWData Is Nothing Then
            Call LogDebug("EnableNotifications_Fibaro called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim db As String = ""
        Dim report_CC_Meter As Boolean = False
        Dim device_CC_Battery As Boolean = False
        Dim Parent_Device As clsZWaveDevice = Nothing

        Try
            ' Product type &HD01 with ID &H2000 gets a configuration set with the arguments 10, 63
            ' and 1. This step has its own Try, so an exception here does not stop the association
            ' and wake-up steps.
            If zd.ZWRoot.Manufacturer_Prod_Type = &HD01S And zd.ZWRoot.Manufacturer_Prod_ID = &H2000S Then
                'FGSD002
                db = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 10, 63, 1)
            End If
        Catch ex As Exception
            'do nothing if we can not set this parameter, expected for some versions of Fibaro devices.
        End Try

        ' Two flags decide the rest of the routine. report_CC_Meter means the node supports
        ' Association or Multi Channel Association. device_CC_Battery means the node does not
        ' listen and supports Wake Up.
        Try
            'Get information we need
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Association) Or zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MultiChannelAssociation) Then
                report_CC_Meter = True
            End If
            If False = IsListener(zd) Then        'for battery devices
                If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WakeUp) Then
                    device_CC_Battery = True
                End If
            End If

            'If device is a child, get its parent
            If report_CC_Meter Then
                ' Associations are always read and written on the parent device. A node flagged
                ' PARENT uses itself, and a child endpoint uses GetParent.
                If zd.PARENT Then
                    Parent_Device = zd
                Else
                    Parent_Device = zd.GetParent
                End If
                ' report_CC_Meter is cleared when there is no parent, no association data, or
                ' fewer than one reported group. The association code below can then use
                ' Parent_Device.ZWRoot.Associations without further null checks.
                If Parent_Device Is Nothing Then
                    report_CC_Meter = False
                End If

                If report_CC_Meter Then
                    If Parent_Device.ZWRoot.Associations Is Nothing Then
                        report_CC_Meter = False
                    ElseIf Parent_Device.ZWRoot.Associations.Num_Ass_Groups_Reported < 1 Then
                        report_CC_Meter = False
                    End If
                End If
            End If

            If report_CC_Meter Then
                ' Product type &H1001 with ID &H2000 only uses group 1. A GET is tried first, and
                ' the set is only sent if HomeSeer is not already associated.
                If zd.ZWRoot.Manufacturer_Prod_Type = &H1001S And zd.ZWRoot.Manufacturer_Prod_ID = &H2000S Then
                    If Not Parent_Device.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(Parent_Device, 1, Priority, False) Then
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group 1", Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 1, Priority, 0)
                        ' Success is detected by an exact match on the returned text. Any other
                        ' reply, such as queued or failed, falls through to the warning or
                        ' queueing below.
                        If db <> "Association set successfully" Then
                            ' A listening node is awake now, so a failure can only be logged, with
                            ' a request to rescan.
                            If IsListener(Parent_Device) Then
                                Call LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group 1 failed.  Please rescan this device when communications are working better to try again.", Res, "")
                            Else
                                ' A node that does not listen but has Wake Up gets an
                                ' ASSOCIATION_SET_HOMESEER item for group 1, to be sent on its
                                ' next wake-up. A node that neither listens nor has Wake Up gets
                                ' nothing.
                                If Parent_Device.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WakeUp) Then
                                    If Parent_Device.ZWRoot.WakeUp_CQ Is Nothing Then
                                        Parent_Device.ZWRoot.WakeUp_CQ = New Queue        'This node is a sleeping device.  Queue this command on wake-up
                                    End If
                                    Dim StoredWakeUpQueueItem As New clsWakeUp_Queue_Item
                                    StoredWakeUpQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                                    StoredWakeUpQueueItem.assoc_group = 1
                                    ' The item is skipped if Contains already finds a matching
                                    ' item in the queue, so repeated scans need not pile up the
                                    ' same request.
                                    If Not Parent_Device.ZWRoot.WakeUp_CQ.Contains(StoredWakeUpQueueItem) Then
                                        Parent_Device.ZWRoot.WakeUp_CQ.Enqueue(StoredWakeUpQueueItem)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' For product type &H102 with ID &H2000, groups 1, 2 and 4 are set with no GET
                    ' check first. The replies are not inspected, so no warning is logged and
                    ' nothing is queued here.
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H102S And zd.ZWRoot.Manufacturer_Prod_ID = &H2000S Then
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & 1.ToString, Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 1, Priority, 0)
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & 2.ToString, Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 2, Priority, 0)
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & 4.ToString, Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 4, Priority, 0)
                    ElseIf zd.ZWRoot.Manufacturer_Prod_Type = &H102S And zd.ZWRoot.Manufacturer_Prod_ID = &H2000S Then
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & 1.ToString, Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 1, Priority, 0)
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & 3.ToString, Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 3, Priority, 0)
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & 5.ToString, Res, "")
                        db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, 5, Priority, 0)
                    Else
                        ' All other Fibaro products try groups 1 through 5, but only groups listed
                        ' in AssGroupList. For example, a list of {1, 3} sets groups 1 and 3 and
                        ' skips groups 2, 4 and 5.
                        For a_group As Byte = 1 To 5
                            If Parent_Device.ZWRoot.Associations.AssGroupList.Contains(a_group) Then
                                If Not Parent_Device.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(Parent_Device, a_group, Priority, False) Then
                                    Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & a_group.ToString, Res, "")
                                    db = Parent_Device.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(Parent_Device, a_group, Priority, 0)
                                    ' Failure handling follows the group 1 case above, but the
                                    ' queued item carries the current a_group.
                                    If db <> "Association set successfully" Then
                                        If IsListener(Parent_Device) Then
                                            Call LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & a_group.ToString & " failed.  Please rescan this device when communications are working better to try again.", Res, "")
                                        Else
                                            ' Each failed group on a sleeping node becomes its own
                                            ' queue entry, so groups 1 and 3 failing produces two
                                            ' items that differ in assoc_group.
                                            If Parent_Device.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WakeUp) Then
                                                If Parent_Device.ZWRoot.WakeUp_CQ Is Nothing Then
                                                    Parent_Device.ZWRoot.WakeUp_CQ = New Queue        'This node is a sleeping device.  Queue this command on wake-up
                                                End If
                                                Dim StoredWakeUpQueueItem As New clsWakeUp_Queue_Item
                                                StoredWakeUpQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                                                StoredWakeUpQueueItem.assoc_group = a_group
                                                If Not Parent_Device.ZWRoot.WakeUp_CQ.Contains(StoredWakeUpQueueItem) Then
                                                    Parent_Device.ZWRoot.WakeUp_CQ.Enqueue(StoredWakeUpQueueItem)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            'For battery devices, if a Wake Up interval isn't set, set it or queue setting it
            If device_CC_Battery Then
                ' The result starts as Failure, so the queue check below is only skipped when the
                ' set call reports something else.
                Dim WakeUp_Set_Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
                Dim dInt As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                ' A value of -1 from the interval GET is treated as no readable interval. That
                ' case goes to the Else branch, which queues the default without trying a set.
                If Not dInt = -1 Then
                    Call LogInfo("Programming device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    ' Short intervals are raised to 1200 seconds, and longer ones are kept. For
                    ' example, a reported 300 becomes 1200, 360 becomes 1200, and 3600 stays 3600.
                    If dInt <= 360 Then        'This is a guess.  I can find no documentation by Fibaro on what wake-up setting to use
                        dInt = 1200        'Looking at config scripts, it appears that many Fibaro scripts attempt to set the wake-up interval to 20 mins (1200).
                    End If
                    ' The set uses the possibly raised dInt, so the same value is what gets queued
                    ' if the set fails.
                    WakeUp_Set_Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, dInt, zd.ZWData.CommandClass_Instance)        'send down to the device
                    ' Only Failure and Queued_Result_Unknown lead to a WAKEUP_INTERVAL queue item.
                    ' Any other result counts as done, and nothing is queued.
                    If WakeUp_Set_Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse WakeUp_Set_Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                            zd.ZWRoot.WakeUp_CQ = New Queue        'This node is a sleeping device.  Queue this command on wake-up
                        End If
                        Dim StoredWakeUpQueueItem As New clsWakeUp_Queue_Item
                        StoredWakeUpQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        StoredWakeUpQueueItem.config_value = dInt
                        If Not zd.ZWRoot.WakeUp_CQ.Contains(StoredWakeUpQueueItem) Then
                            zd.ZWRoot.WakeUp_CQ.Enqueue(StoredWakeUpQueueItem)
                        End If
                    End If
                Else
                    ' With no interval read, the node is assumed to be asleep. The fixed 1200 is
                    ' queued directly instead of being sent now.
                    Call LogInfo("Programming device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")

                    'This node is a sleeping device.  Queue this command on wake-up
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                        zd.ZWRoot.WakeUp_CQ = New Queue
                    End If
                    Dim StoredWakeUpQueueItem As New clsWakeUp_Queue_Item
                    StoredWakeUpQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    ' This matches the 1200 used when a short interval is raised, so both paths
                    ' aim for the same setting.
                    StoredWakeUpQueueItem.config_value = 1200
                    If Not zd.ZWRoot.WakeUp_CQ.Contains(StoredWakeUpQueueItem) Then
                        zd.ZWRoot.WakeUp_CQ.Enqueue(StoredWakeUpQueueItem)
                    End If
                End If
            End If

        Catch ex As Exception
            ' An exception anywhere in the association or wake-up section ends the routine here.
            ' For example, an exception while setting associations means the wake-up interval is
            ' never programmed.
            Call LogError("Error, Exception enabling notifications for Fibaro device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' First Alert flow: only product type &amp;H1 with ID &amp;H1 is handled, by adding HomeSeer
    ''' to group 1. NoQueue is passed in the same position where the Fibaro routine passes Priority,
    ''' and nothing is put on the wake-up queue.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_FirstAlert(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'First Alert z-water
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Remotec called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim db As String = ""
        Dim report_CC_Meter As Boolean = False
        Dim device_CC_Battery As Boolean = False

        Try
            ' Any other First Alert product type or ID leaves the routine without sending
            ' anything.
            If zd.ZWRoot.Manufacturer_Prod_Type = &H1S And zd.ZWRoot.Manufacturer_Prod_ID = &H1S Then
                'Zdatalog
                db = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                ' The reply is trimmed before the exact match, so extra whitespace is still
                ' treated as success. A queued or failed reply only produces a warning.
                If db.Trim <> "Association set successfully" Then            'Queued or Failed
                    Call LogWarning("Node " & zd.Node_ID.ToString & " failed to be associated with HomeSeer.", Res, "")
                End If
            End If

        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for First Alert device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Vision flow: group 1 is associated with HomeSeer for any Vision product, with no check of
    ''' product type or ID.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Vision(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'Vision z-water
        If zd Is Nothing Then
            Call LogDebug("EnableNotifications_Vision called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim db As String = ""

        Try
            Call LogInfo("Enabling instant status for Vision device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
            ' The returned text is discarded, so a queued or failed association is neither logged
            ' nor retried here; only an exception is logged.
            Call zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
        Catch ex As Exception
            Call LogError("Error, Exception enabling notifications for Vision device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub

#End Region

End Class
End Namespace
