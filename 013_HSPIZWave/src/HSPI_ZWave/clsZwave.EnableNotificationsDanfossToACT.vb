' These routines make newly included or rescanned Z-Wave nodes report to the controller
' unprompted. Each routine filters by node type, supported command classes or manufacturer product
' type and ID. It checks whether the controller is already in a given association group, adds it
' if not, and for sleeping nodes programs a wake-up interval. Commands that fail or cannot be
' confirmed are added to the node root's WakeUp_CQ queue so they are retried on the next wake-up.
' Nodes that cannot report are given a poll rate instead. Every routine takes the device, the
' NoQueue flag and an optional ControllerFunction that receives log output.
#Region "Imports"
Imports System.Collections.Generic
Imports HomeSeerAPI
Imports Scheduler

#End Region

Namespace HSPI_ZWave

#Region "Z-Wave Device Functions"

    Partial Friend Class clsZwave


        ''' <summary>
        ''' Handles a sleeping node in two stages: group 1 association, then the wake-up interval.
        ''' Failures in either stage are deferred to the wake-up queue rather than dropped.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Danfoss(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

            Dim R As String
            Dim Res2 As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result

            ' EA gates the wake-up interval stage and EB gates the association stage. Both start
            ' False so a failed evaluation skips its stage.
            Dim EA As Boolean
            Dim EB As Boolean

            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_Danfoss called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""

            EA = False
            EB = False

            Try

                ' Set unconditionally, so every node handled here gets its wake-up interval
                ' programmed.
                EA = True

                ' The association stage needs either the plain or the multi-instance association
                ' command class; nodes with neither skip straight to wake-up programming.
                EB = zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Association) Or _
                       zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MultiInstanceAssociation)

                If EB = True Then
                    ' Checking first avoids rewriting group 1 when the controller is already a
                    ' member.
                    If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                        Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                        ' Success is detected by exact string equality. Any other reply, including
                        ' a differently worded success, is treated as a failure and queued.
                        If R <> "Association set successfully" Then
                            Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res)
                            ' The queue is created lazily and lives on ZWRoot, so it is shared by
                            ' every routine that defers work for this node.
                            If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                            Dim newWakeUPQueueItem As New clsWakeUp_Queue_Item
                            ' An ASSOCIATION_SET_HOMESEER item carries the node ID and group 1,
                            ' which lets the association be replayed on the next wake-up.
                            newWakeUPQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                            newWakeUPQueueItem.assoc_source = zd.Node_ID
                            newWakeUPQueueItem.assoc_group = 1
                            zd.ZWRoot.WakeUp_CQ.Enqueue(newWakeUPQueueItem)
                        End If
                    End If

                End If

                If EA = True Then
                    'if this is a Wake_up device, then program it to send wake-up notifications to the controller
                    Dim T As Integer
                    ' A result of -1 means no interval could be read. That case goes to the Else
                    ' branch, which only queues the set.
                    T = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                    If T <> -1 Then
                        Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                        ' Intervals under 600 are raised to 1800. A node reporting 300 is set to
                        ' 1800, while one reporting 900 keeps 900.
                        If T < 600 Then
                            T = 1800
                        End If
                        Res2 = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, T, zd.ZWData.CommandClass_Instance)
                        ' A hard failure is always queued. A queued-but-unknown result is queued
                        ' again only for nodes that do not listen, since a listening node will
                        ' still receive the pending command.
                        If Res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse _
                            (Res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not IsListener(zd)) Then
                            'add a request to set wake-up interval
                            If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                            Dim newWakeUPQueueItem As New clsWakeUp_Queue_Item
                            newWakeUPQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                            ' The deferred item uses a fixed 1800 rather than T, so a kept value
                            ' such as 900 is replaced by 1800 if the set has to be retried.
                            newWakeUPQueueItem.config_value = 1800
                            zd.ZWRoot.WakeUp_CQ.Enqueue(newWakeUPQueueItem)
                        End If
                    Else
                        'not set yet, program the device
                        Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                        ' With no readable interval, nothing is sent now; the interval is written
                        ' only when the node next wakes up.
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                        Dim newWakeUPQueueItem As New clsWakeUp_Queue_Item
                        newWakeUPQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        newWakeUPQueueItem.config_value = 1800
                        zd.ZWRoot.WakeUp_CQ.Enqueue(newWakeUPQueueItem)
                    End If


                End If


            Catch ex As Exception
                ' Any exception in either stage ends the routine after logging. A later stage is
                ' not attempted once an earlier one has thrown.
                Util.LogError("Error, Exception enabling notifications for Danfoss device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try

        End Sub

        ''' <summary>
        ''' Only thermostat-class nodes get group 1 association here. A failed set is logged and
        ''' nothing is queued, so recovery needs a rescan.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_HAI(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            Dim R As String
            Dim EB As Boolean

            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_HAI called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""


            EB = False

            Try

                ' The generic device type of the root node decides eligibility; command class
                ' support is not consulted.
                If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.Thermostat Then
                    EB = True
                End If
                If EB = True Then
                    If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                        Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                        ' Exact string match against the success reply; any other text produces
                        ' the rescan advice.
                        If R <> "Association set successfully" Then
                            Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  Please rescan this device when communications are working better to try again.", Res)
                        End If
                    End If

                End If


            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for HAI device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try

        End Sub
        ''' <summary>
        ''' Adds the controller to group 1 for one product type and ID pair (258/1). It does not
        ''' check for an existing association first, so each call sends a set.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Home_Manageables(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            Dim R As String
            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_Home_Manageables called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""

            Try

                ' Both values must match. Any other product of this maker gets no association and
                ' no polling.
                If (zd.ZWRoot.Manufacturer_Prod_Type = 258) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
                    Util.LogInfo("Enabling instant status for Homemangeables Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                End If

            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for Home_Manageables device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try
        End Sub

        Friend Sub Devices_94_EnableNotifications_Honeywell(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            Dim R As String
            Dim EB As Boolean

            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_Honeywell called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""


            EB = False

            Try

                If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.Thermostat Then
                    EB = True
                End If
                If EB = True Then
                    If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                        Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                        If R <> "Association set successfully" Then
                            Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  Please rescan this device when communications are working better to try again.", Res)
                        End If
                    End If

                End If


            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for Honeywell device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try
        End Sub


        ''' <summary>
        ''' The association style depends on whether the node supports multi-instance association.
        ''' With support, each group's set passes the group number as the fourth argument; without
        ''' it, only group 1 is set and 0 is passed.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Merten(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            Dim R As String
            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_Merten called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""

            Try
                ' This branch decides between per-group sets and the single plain group 1 set in
                ' the Else branch.
                If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MultiInstanceAssociation) Then

                    If (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
                        Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        ' Product type 2, ID 1 gets only group 1, with the fourth argument 1.
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 1)
                    End If
                    If (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 2) Then
                        Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        ' Product type 1, ID 2 gets groups 1 and 2. R keeps only the last reply
                        ' and is not inspected.
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 1)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 2)
                    End If
                    If (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 4) Then
                        Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 1)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 2)
                        ' Product type 1, ID 4 gets groups 1 through 4. Each group number is
                        ' repeated as the fourth argument.
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 3, NoQueue, 3)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 4, NoQueue, 4)
                    End If
                Else
                    ' And binds tighter than Or in VB, so this reads as three type-and-ID pairs,
                    ' any one of which qualifies.
                    If (zd.ZWRoot.Manufacturer_Prod_Type = 2) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Or _
                        (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 2) Or _
                        (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 4) Then
                        Util.LogInfo("Enabling instant status for Merten Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        ' Without multi-instance support, all three products fall back to one
                        ' plain group 1 association.
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    End If
                End If


            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for Merten device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try

        End Sub
        ''' <summary>
        ''' Adds the controller to groups 2, 3 and 4 for product type 1, ID 1. Each group is checked
        ''' and set independently, so one missing group does not stop the others.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Goap(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

            ' Any other product type or ID falls through with no action.
            If (zd.ZWRoot.Manufacturer_Prod_Type = 1) And (zd.ZWRoot.Manufacturer_Prod_ID = 1) Then
                ' Group 1 is not touched here; only groups 2 to 4 are checked.
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 2, NoQueue) = False Then
                    Util.LogInfo("Enabling instant status for Z-Wave device (group 2) " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0)
                End If

                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 3, NoQueue) = False Then
                    Util.LogInfo("Enabling instant status for Z-Wave device (group 3) " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 3, NoQueue, 0)
                End If

                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 4, NoQueue) = False Then
                    Util.LogInfo("Enabling instant status for Z-Wave device (group 4) " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 4, NoQueue, 0)
                End If

            Else

            End If


        End Sub
        ''' <summary>
        ''' Splits nodes by product type. Higher types get a group 1 association. Lower types get a
        ''' poll rate, and one specific type/ID pair also gets wake-up programming.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Intermatic(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            Dim R As String
            Dim Res2 As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result

            Dim EA As Boolean
            Dim EB As Boolean

            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_Intermatic called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""

            EA = False
            EB = False

            Try

                ' Product types above 18496 are treated as able to report; all others fall back to
                ' polling.
                If zd.ZWRoot.Manufacturer_Prod_Type > 18496 Then
                    If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                        Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                        ' Leaving right after sending the association means the later stages are
                        ' skipped for this call. When the association already exists, execution
                        ' continues below.
                        Exit Sub
                    End If
                Else
                    'recomend min poll of 10 minutes
                    If zd.ZWData.PollRate < 1 Then
                        Util.LogInfo("Instant status is not supported for Intermatic Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & "), polling is being set to 10 minutes.", Res)
                        ' PollRate is in seconds, per the ten-minute log message; 10 * 60 = 600.
                        ' Only a rate below 1 is changed, so a user-set rate is kept.
                        zd.ZWData.PollRate = 10 * 60
                    End If
                End If

                ' 17217 is below the 18496 threshold, so this pair has already taken the polling
                ' branch before being marked for wake-up programming.
                If zd.ZWRoot.Manufacturer_Prod_Type = 17217 And zd.ZWRoot.Manufacturer_Prod_ID = 36864 Then
                    EB = True
                End If


                If EA = True Then
                    If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                        Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                        R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                        If R <> "Association set successfully" Then
                            Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res)
                            If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                            Dim newWakeUPQueueItem As New clsWakeUp_Queue_Item
                            newWakeUPQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                            newWakeUPQueueItem.assoc_source = zd.Node_ID
                            newWakeUPQueueItem.assoc_group = 1
                            zd.ZWRoot.WakeUp_CQ.Enqueue(newWakeUPQueueItem)
                        End If
                    End If
                End If

                ' Wake-up programming follows the same pattern as the group 1 handler above, but
                ' with different thresholds and a different deferred value.
                If EB = True Then
                    'if this is a Wake_up device, then program it to send a notification to the controller
                    Dim T As Integer
                    T = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                    If T <> -1 Then
                        Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                        ' Intervals of 360 or less become 1200. A reading of 360 becomes 1200,
                        ' while 361 is kept unchanged.
                        If T <= 360 Then
                            T = 1200
                        End If
                        Res2 = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, T, zd.ZWData.CommandClass_Instance)
                        If Res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse _
                            (Res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not IsListener(zd)) Then
                            'add a request to set wake-up interval
                            If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                            Dim newWakeUPQueueItem As New clsWakeUp_Queue_Item
                            newWakeUPQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                            ' The deferred item writes 3600, not T and not 1200, so a retried set
                            ' lands on 3600.
                            newWakeUPQueueItem.config_value = 3600
                            zd.ZWRoot.WakeUp_CQ.Enqueue(newWakeUPQueueItem)
                        End If
                    Else
                        'not set yet, program the device
                        Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                        Dim newWakeUPQueueItem As New clsWakeUp_Queue_Item
                        newWakeUPQueueItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        newWakeUPQueueItem.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(newWakeUPQueueItem)
                    End If

                End If


            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for Intermatic device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try

        End Sub

        ''' <summary>
        ''' Works on the parent node. Simple remotes and switches found by product type get a group
        ''' 1 association; wall controllers get every reported group associated.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Leviton(ByRef zdx As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            'Leviton VRC04-1LW, 4 button,
            '   Make association for Scene ID 3, and Lighting ID 9, to the HomeSeer controller for group 1.
            'Leviton VRCS4-1LZ, 4 button,
            '   Make association for Scene ID 3, and Lighting ID 9, to the HomeSeer controller for group 1.

            Dim R As String
            Dim zd As clsZWaveDevice

            If zdx Is Nothing Then
                Util.LogDebug("EnableNotifications_Leviton called and passed a device that is NOTHING")
                Exit Sub
            End If

            zd = Nothing
            ' A child endpoint is swapped for its parent, because associations are made on the
            ' physical node. The ByRef argument itself is left unchanged.
            If zdx.PARENT Then
                zd = zdx
            Else
                zd = zdx.GetParent
            End If

            R = ""
            Try
                ' Masking with &HFF00 keeps only the high byte of the product type. For example,
                ' &H0312 And &HFF00 gives &H0300, which matches a listed series.
                Select Case zd.ZWRoot.Manufacturer_Prod_Type And &HFF00
                    Case &H100, &H200, &H300, &H400, &H500, &H600, &HE00, &HF00, &H1000
                        'VRC01 series, no button Leviton VRC01-1ZW Plug-in Remote Control
                        'VRC02 series, 2 button
                        'VRC03 series, 3 button, Leviton VRCS3-1LW Wireless Scene Control Switch
                        'VRC04 series, 4 button
                        'Leviton VRCS4-1LZ, 4 button, Wireless Scene Control Switch, up/down.
                        'Leviton VRCM4-BLZ, 4 button, Wireless Scene Control Switch, left/right. each half is independant.
                        'Leviton VRCL4-WLZ, VRE01-STZ, 4 button, Self-Powered Wireless Scene Control.
                        If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                            Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                            zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                            ' Exits only after sending a new association. If group 1 already holds
                            ' the controller, execution continues to the wall-controller check.
                            Exit Sub
                        End If
                End Select

                ' Wall controllers get a pass over every reported group rather than just group 1.
                If IsLevitonWallController(zd) Then
                    Dim R2 As String
                    R2 = ""

                    ' A node that has reported no group count is skipped entirely; there is no
                    ' fallback to group 1.
                    If zd.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then

                        ' Each reported group number is used directly as the association group and
                        ' as the button number in the log text.
                        For Each i As Byte In zd.ZWRoot.Associations.AssGroupList

                            'check groups for associations to HomeSeer, other groups are controlled by the scene activation sets
                            If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, i, NoQueue) = False Then
                                Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & ", Button " & i.ToString & ", to HomeSeer (" & zd.Node_ID.ToString & ").", Res)
                                R2 = ""
                                'send the command
                                R2 = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, i, NoQueue, 0)
                                ' Trim removes surrounding whitespace before the exact comparison.
                                ' A mismatch is only logged as a warning; nothing is queued.
                                If R2.Trim <> "Association set successfully" Then
                                    Util.LogWarning("Associating scene button to HomeSeer failed - result is: " & R2, Res)
                                End If
                            End If
                        Next

                    End If

                End If

            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for Leviton device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try

        End Sub

        ''' <summary>
        ''' Acts on five listed type/ID pairs. A missing group 1 association is added; otherwise a
        ''' ten-minute poll is enabled when no poll rate is set.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_ACT(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            Dim R As String
            If zd Is Nothing Then
                Util.LogDebug("EnableNotifications_ACT called and passed a device that is NOTHING")
                Exit Sub
            End If

            R = ""

            Try

                If (zd.ZWRoot.Manufacturer_Prod_Type = 17485 And zd.ZWRoot.Manufacturer_Prod_ID = 12342) Then
                End If
                ' The pair 21072/12336 takes the empty branch and receives neither association nor
                ' polling.
                If (zd.ZWRoot.Manufacturer_Prod_Type = 21072 And zd.ZWRoot.Manufacturer_Prod_ID = 12336) Then
                Else
                    ' Each line pairs a product type with an ID; a node qualifies only if both
                    ' values of one pair match.
                    If (zd.ZWRoot.Manufacturer_Prod_Type = 17495 And zd.ZWRoot.Manufacturer_Prod_ID = 12848) Or _
                         (zd.ZWRoot.Manufacturer_Prod_Type = 17495 And zd.ZWRoot.Manufacturer_Prod_ID = 12339) Or _
                         (zd.ZWRoot.Manufacturer_Prod_Type = 21079 And zd.ZWRoot.Manufacturer_Prod_ID = 13619) Or _
                         (zd.ZWRoot.Manufacturer_Prod_Type = 18770 And zd.ZWRoot.Manufacturer_Prod_ID = 12336) Or _
                         (zd.ZWRoot.Manufacturer_Prod_Type = 21079 And zd.ZWRoot.Manufacturer_Prod_ID = 12339) Then
                        If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                            Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                            ' After a new association is sent, the poll-rate step is skipped for
                            ' this call.
                            R = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                        Else
                            'see if we need to add a polling task
                            If zd.ZWData.PollRate < 1 Then
                                ' Reached only when group 1 already contains the controller and no
                                ' poll rate is set. 10 * 60 gives a 600-second poll.
                                zd.ZWData.PollRate = 10 * 60
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                Util.LogError("Error, Exception enabling notifications for ACT device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
            End Try


        End Sub
    End Class
#End Region

End Namespace
