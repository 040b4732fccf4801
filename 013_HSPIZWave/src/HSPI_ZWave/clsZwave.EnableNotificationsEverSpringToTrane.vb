' Configures scanned Z-Wave nodes so they push state changes to the controller, with one routine
' per device family that picks out models by the manufacturer product type and product ID stored
' on the node's root. Most routines follow the same pattern: where they check first, they look for
' an existing group-1 association to the controller, then add one through the API's association
' call and treat any reply other than the exact text "Association set successfully" as failure. On
' failure, several routines place a work item on the root's WakeUp_CQ queue, creating the queue on
' first use, so the command can be retried when the node next wakes. Some routines also write
' configuration parameters or the wake-up interval. Every routine wraps its device work in its own
' Try/Catch and logs the exception message.
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.CommandClasses
Imports CommandClassTypes = Zensys.ZWave.CommandClasses.Types


Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Enable Instant Status for Nodes that support it here
    ''' </summary>
    ''' <param name="zd">ref to clsZwave_Device</param>
    ''' <remarks>This will be called randomly and may be called multiple times for the same device during app startup.
    ''' So, this code must check if it's already been setup before doing anything(if at all).</remarks>
    Friend Sub Devices_94_EnableNotifications_EverSpring(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        ' The Nothing check sits ahead of the Try, so a missing device is logged at debug level
        ' and the routine returns before touching any device fields.
        If (zd Is Nothing) Then
            LogDebug("EnableNotifications_EverSpring called and passed a device that is NOTHING")
            Exit Sub
        End If

        ' These flags are set by the model checks below and decide whether the later association
        ' block and wake-up interval block run at all.
        Dim bAssocNeeded As Boolean = False
        Dim bWakeUpNeeded As Boolean = False
        Dim sRes As String = ""

        Try
            Dim resp As String = ""
            ' Three product type/ID pairs (type &HD, &H7 or &H2, each with ID 1) share this path.
            ' The association is sent without first reading whether it already exists, so each
            ' repeated call sends it again.
            If (((zd.ZWRoot.Manufacturer_Prod_Type = &HD) And (zd.ZWRoot.Manufacturer_Prod_ID = 1)) Or ((zd.ZWRoot.Manufacturer_Prod_Type = &H7) And (zd.ZWRoot.Manufacturer_Prod_ID = 1)) Or _
                ((zd.ZWRoot.Manufacturer_Prod_Type = &H2) And (zd.ZWRoot.Manufacturer_Prod_ID = 1))) Then

                ' The returned text is the only success signal here; it is trimmed before the
                ' exact comparison, so trailing spaces do not count as a failure.
                resp = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)
                If resp.Trim <> "Association set successfully" Then
                    ' Queuing is only useful for nodes that have the Wake-Up class. Other nodes
                    ' get a warning and nothing is queued for them.
                    If (zd.ZWRoot.CheckClass(CommandClassTypes.WAKE_UP) = True) Then
                        LogWarning("Node " & zd.Node_ID.ToString & " failed to be associated with HomeSeer - the command is being queued for the next time it wakes up.", Res)
                        ' WakeUp_CQ is created lazily on the root, so every enqueue site in this
                        ' file checks for Nothing first.
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        ' This queue item records only the item type and group 1. Unlike the item
                        ' built in the later association block, no assoc_source is set.
                        Dim i As New clsWakeUp_Queue_Item
                        i.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        i.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(i)
                    Else
                        LogWarning("Node " & zd.Node_ID.ToString & " failed to be associated with HomeSeer and the node does not support the Wake-Up class - the association must be done manually after waking up the device.", Res)

                    End If
                End If
            ElseIf ((zd.ZWRoot.Manufacturer_Prod_Type = &H4) And (zd.ZWRoot.Manufacturer_Prod_ID = &H2)) Then
                'AN158
                LogInfo("Enabling instant status for AN158 " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)

                ' The result of this association set is ignored, and the branch goes on to read
                ' configuration parameter 3 whether or not the association worked.
                zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)

                Dim nCurValue As Int32 = 0
                Dim nCurValueSize As Byte = 0

                ' The GET fills nCurValue and nCurValueSize by reference. Both start at zero, and
                ' a False return skips the period handling and logs a warning instead.
                If zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, nCurValue, nCurValueSize, zd.ZWData.CommandClass_Instance) = True Then
                    ' The stored value is multiplied by 10 before it is used as seconds. For
                    ' example, a read of 3 gives 30 and takes the default branch, and a read of 9
                    ' gives 90 seconds.
                    nCurValue = nCurValue * 10
                    Dim tTmp As TimeSpan = New TimeSpan(0, 0, nCurValue)
                    ' Only a scaled value of exactly 30 leads to a write. Any other period is left
                    ' as it is and only reported in the log.
                    If nCurValue = 30 Then
                        LogInfo("AN158 Instant meter report period is at the default value of 30 seconds - setting the reporting period to 5 minutes.", Res)
                        zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, 30, 2)
                    Else
                        Dim tTmpstr As String = ""
                        ' The text format is chosen by the largest whole unit present. For
                        ' example, 90 s is 0h 1m 30s, so TotalMinutes >= 1 gives "1 Minutes, & 30
                        ' Seconds.", while 4000 s is 1h 6m 40s and uses the hour form.
                        ' TimeSpan.Hours excludes whole days, so any days do not appear in the
                        ' text.
                        If tTmp.TotalHours >= 1 Then
                            tTmpstr = tTmp.Hours.ToString & " Hours, " & tTmp.Minutes.ToString & " Minutes, & " & tTmp.Seconds.ToString & " Seconds."
                        ElseIf tTmp.TotalMinutes >= 1 Then
                            tTmpstr = tTmp.Minutes.ToString & " Minutes, & " & tTmp.Seconds.ToString & " Seconds."
                        Else
                            tTmpstr = tTmp.Seconds.ToString & " Seconds."
                        End If

                        LogInfo("AN158 Instant meter report period is set to " & tTmpstr, Res)
                    End If
                Else
                    LogWarning("Unable to read the current value of the instant status interval for AN158: " & DeviceName(zd), Res)

                End If
            End If

            ' This test stands apart from the If/ElseIf above, so it runs for every device. Four
            ' product types with ID 1 turn on both the association check and the wake-up interval
            ' programming.
            If (((zd.ZWRoot.Manufacturer_Prod_Type = &H101) Or (zd.ZWRoot.Manufacturer_Prod_Type = &H202) Or (zd.ZWRoot.Manufacturer_Prod_Type = &HB) Or (zd.ZWRoot.Manufacturer_Prod_Type = &H6)) And (zd.ZWRoot.Manufacturer_Prod_ID = 1)) Then
                bWakeUpNeeded = True
                bAssocNeeded = True
            End If

            If (bAssocNeeded = True) Then
                ' Unlike the first branch, this block reads the current association first, so a
                ' repeated call for a node that is already associated sends nothing.
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                    LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    sRes = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)

                    If sRes <> "Association set successfully" Then
                        LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res)

                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim tItem As New clsWakeUp_Queue_Item
                        tItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        ' This queue item also stores the node's own ID as assoc_source, which the
                        ' queue items built earlier leave unset.
                        tItem.assoc_source = zd.Node_ID
                        tItem.assoc_group = 1

                        zd.ZWRoot.WakeUp_CQ.Enqueue(tItem)
                    End If
                End If
            End If

            If (bWakeUpNeeded = True) Then
                ' A return of -1 is taken to mean the interval could not be read. That case goes
                ' to the Else branch, which queues an interval item instead of writing one now.
                Dim nWakeupTime As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                If nWakeupTime <> -1 Then
                    LogInfo("Programming device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)

                    ' Intervals of 360 or less are raised to 1200, and larger ones are written
                    ' back unchanged. For example, a read of 300 becomes 1200, while a read of 600
                    ' stays 600.
                    If nWakeupTime <= (360) Then
                        nWakeupTime = 1200 ' set default to 20 min ( value is // second not // 10 )
                    End If

                    Dim res2 As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, nWakeupTime, zd.ZWData.CommandClass_Instance)
                    ' A retry is queued when the write failed outright, or when it was only queued
                    ' with an unknown result on a node that is not a listener. A queued result on
                    ' a listening node gets no extra item.
                    If res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (res2 = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And IsListener(zd) = False) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim tItem As New clsWakeUp_Queue_Item
                        tItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        ' The queued item holds a fixed config_value of 3600, independent of the
                        ' nWakeupTime value computed above.
                        tItem.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(tItem)

                    End If
                Else
                    ' When the interval is unreadable, nothing is sent now and a WAKEUP_INTERVAL
                    ' item carrying 3600 is queued for the node's next wake-up.
                    LogInfo("Programming device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                    ' queue the wakeup command

                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim tItem As New clsWakeUp_Queue_Item
                    tItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    tItem.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(tItem)

                End If
            End If

        Catch ex As Exception
            ' An exception from any API call ends the routine here. Queue items added before the
            ' exception stay on the queue.
            LogError("Error, Exception enabling notifications for Everspring device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub
    ''' <summary>
    ''' Enable Instant Status for Nodes that support it here
    ''' </summary>
    ''' <param name="zd">ref to clsZwave_Device</param>
    ''' <remarks>This will be called randomly and may be called multiple times for the same device during app startup.
    ''' So, this code must check if it's already been setup before doing anything(if at all).</remarks>
    Friend Sub Devices_94_EnableNotifications_Evolve(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        ' The guard is the same as in the first routine: a Nothing device is logged and the
        ' routine returns before the Try.
        If (zd Is Nothing) Then
            LogDebug("EnableNotifications_Evolve called and passed a device that is NOTHING")
            Exit Sub
        End If

        Dim bAssocNeeded As Boolean = False
        Dim sRes As String = ""
        ' parent is the device whose root holds the association data and receives the association
        ' commands. It stays Nothing unless association support was found.
        Dim parent As clsZWaveDevice = Nothing

        Try
            ' Association is attempted only when the root advertises either the plain or the
            ' multi-instance association class.
            If (zd.ZWRoot.CheckClass(CommandClassTypes.ASSOCIATION)) Or (zd.ZWRoot.CheckClass(CommandClassTypes.MULTI_INSTANCE_ASSOCIATION)) Then
                bAssocNeeded = True
            End If

            If (bAssocNeeded = True) Then
                'See if instant status is enabled.
                If (zd.PARENT) Then
                    parent = zd
                Else
                    parent = zd.GetParent
                End If
                ' Each check can clear the flag, so the block below never touches a missing
                ' parent, a missing association list, or a node that reported zero groups.
                If (parent Is Nothing) Then bAssocNeeded = False
                If (bAssocNeeded = True) Then
                    If (parent.ZWRoot.Associations Is Nothing) Then
                        bAssocNeeded = False
                    Else
                        If (parent.ZWRoot.Associations.Num_Ass_Groups_Reported < 1) Then bAssocNeeded = False
                    End If

                End If
            End If

            If (bAssocNeeded = True) Then
                ' Only group 1 is handled, and only when the node listed it in AssGroupList.
                Dim g As Byte = 1
                If parent.ZWRoot.Associations.AssGroupList.Contains(g) Then
                    ' The existing association is read first, so a repeated call for an already
                    ' associated node does nothing. Priority is passed in the same argument slot
                    ' where the other routines pass NoQueue.
                    If parent.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(parent, g, Priority) = False Then
                        LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & g.ToString, Res)
                        sRes = parent.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(parent, g, Priority)

                        If sRes <> "Association set successfully" Then
                            ' Listening nodes get no queued retry, only a log message advising a
                            ' rescan. Sleeping nodes with the Wake-Up class get the command
                            ' queued, and sleeping nodes without that class get no item and no
                            ' message.
                            If (IsListener(parent) = True) Then
                                LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") on Group " & g.ToString & " failed.  Please rescan this device when communications are working better to try again.", Res)
                            Else
                                If (parent.ZWRoot.CheckClass(CommandClassTypes.WAKE_UP) = True) Then
                                    If parent.ZWRoot.WakeUp_CQ Is Nothing Then parent.ZWRoot.WakeUp_CQ = New Queue
                                    Dim tItem As New clsWakeUp_Queue_Item
                                    tItem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                                    tItem.assoc_group = g
                                    ' The item is enqueued only when Queue.Contains, which
                                    ' compares items with Equals, finds no matching item already
                                    ' in the queue.
                                    If Not parent.ZWRoot.WakeUp_CQ.Contains(tItem) Then
                                        parent.ZWRoot.WakeUp_CQ.Enqueue(tItem)
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged with the device name and the message, and the routine then
            ' returns normally.
            LogError("Error, Exception enabling notifications for Evolve device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub

    ''' <summary>
    ''' Enable Instant Status for Nodes that support it here
    ''' </summary>
    ''' <param name="zd">ref to clsZwave_Device</param>
    ''' <remarks>This will be called randomly and may be called multiple times for the same device during app startup.
    ''' So, this code must check if it's already been setup before doing anything(if at all).</remarks>
    Friend Sub Devices_94_EnableNotifications_Chromagic(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        Try


            Dim resp As String = ""
            ' A single product type/ID pair (&H2, ID 1) is matched. The association is sent
            ' without reading it first, and a failure is either queued for wake-up or only logged,
            ' the same way as the first branch of the first routine.
            If ((zd.ZWRoot.Manufacturer_Prod_Type = &H2) And (zd.ZWRoot.Manufacturer_Prod_ID = 1)) Then
                resp = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)
                If resp.Trim <> "Association set successfully" Then
                    If (zd.ZWRoot.CheckClass(CommandClassTypes.WAKE_UP) = True) Then
                        LogWarning("Node " & zd.Node_ID.ToString & " failed to be associated with HomeSeer - the command is being queued for the next time it wakes up.", Res)
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim i As New clsWakeUp_Queue_Item
                        i.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        i.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(i)
                    Else
                        LogWarning("Node " & zd.Node_ID.ToString & " failed to be associated with HomeSeer and the node does not support the Wake-Up class - the association must be done manually after waking up the device.", Res)

                    End If
                End If
            End If

        Catch ex As Exception
            LogError("Error, Exception enabling notifications for Chromagic device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub

    ''' <summary>
    ''' Enable Instant Status for Nodes that support it here
    ''' </summary>
    ''' <param name="zd">ref to clsZwave_Device</param>
    ''' <remarks>This will be called randomly and may be called multiple times for the same device during app startup.
    ''' So, this code must check if it's already been setup before doing anything(if at all).</remarks>
    Friend Sub Devices_94_EnableNotifications_RCS(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        If (zd Is Nothing) Then
            LogDebug("EnableNotifications_RCS called and passed a device that is NOTHING")
            Exit Sub
        End If

        Dim sRes As String = ""
        Dim bAssocNeeded As Boolean = False

        Try

            ' Any node whose generic type is thermostat becomes a candidate for association, and
            ' the model checks below can change that decision.
            If (zd.ZWRoot.Node_Type = GenericDevices.Types.GENERIC_TYPE_THERMOSTAT) Then
                'Possible thermostat
                bAssocNeeded = True
            End If

            ' For this product type/ID pair, configuration parameter 23 is written as a 2-byte
            ' value regardless of the association decision. The returned string is stored but not
            ' compared against anything.
            If (zd.ZWRoot.Manufacturer_Prod_Type = &H5442 And zd.ZWRoot.Manufacturer_Prod_ID = &H5431) Then
                'For Honeywell programmable thermostat. Set auto reporting of setpoint and temperature.
                'Set the reporting settings using configuration report

                sRes = ""
                sRes = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 23, &H207F, 2)
                LogInfo("Enabling auto send for thermostat status updates for device " & DeviceName(zd), Res)
            End If

            ' This check must come after the generic-type check so that it can cancel the
            ' association for product type 1 with ID 1, even though that node reports itself as a
            ' thermostat.
            If (zd.ZWRoot.Manufacturer_Prod_Type = &H1 And zd.ZWRoot.Manufacturer_Prod_ID = &H1) Then
                'This is for a bogus device that asserts is a thermostat
                bAssocNeeded = False
            End If

            ' The existing association is read first. If the set then fails, nothing is queued;
            ' only a warning asking for a rescan is logged.
            If (bAssocNeeded = True) Then
                'Possible rcs device - enable instant status.
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) = False Then
                    LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    sRes = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)

                    If sRes <> "Association set successfully" Then
                        LogWarning("Instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  Please rescan this device when communications are working better to try again.", Res)
                    End If
                End If
            End If

        Catch ex As Exception
            LogError("Error, Exception enabling notifications for RCS device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub

    ''' <summary>
    ''' Enable Instant Status for Nodes that support it here
    ''' </summary>
    ''' <param name="zd">ref to clsZwave_Device</param>
    ''' <remarks>This will be called randomly and may be called multiple times for the same device during app startup.
    ''' So, this code must check if it's already been setup before doing anything(if at all).</remarks>
    Friend Sub Devices_94_EnableNotifications_Linear(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        If (zd Is Nothing) Then
            LogDebug("EnableNotifications_RCS called and passed a device that is NOTHING")
            Exit Sub
        End If

        Dim sRes As String = ""
        Dim bAssocNeeded As Boolean = False

        Try
            ' This writes the same configuration value as the earlier thermostat routine but
            ' accepts a second product ID. No association step follows it.
            If (zd.ZWRoot.Manufacturer_Prod_Type = &H5442 And (zd.ZWRoot.Manufacturer_Prod_ID = &H5431 Or zd.ZWRoot.Manufacturer_Prod_ID = &H5437)) Then
                'For Honeywell programmable thermostat. Set auto reporting of setpoint and temperature.
                'Set the reporting settings using configuration report

                sRes = ""
                sRes = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 23, &H207F, 2)
                LogInfo("Enabling auto send for thermostat status updates for device " & DeviceName(zd), Res)
            End If

        Catch ex As Exception
            LogError("Error, Exception enabling notifications for RCS device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a group-1 association for one product type/ID pair (&amp;H8000, ID &amp;H2) without
    ''' reading it first. A failure only logs a warning and queues nothing for wake-up.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Remotec(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        If (zd Is Nothing) Then
            LogDebug("EnableNotifications_Remotec called and passed a device that is NOTHING")
            Exit Sub
        End If

        Dim sRes As String = ""
        Dim bAssocNeeded As Boolean = False
        Dim bWakeUpNeeded As Boolean = False

        Try

            If (((zd.ZWRoot.Manufacturer_Prod_Type = &H8000) And (zd.ZWRoot.Manufacturer_Prod_ID = &H2))) Then
                'Remotec
                'NX-3216
                sRes = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)
                ' The reply is trimmed before the exact comparison, as in the other association
                ' calls that take this form.
                If sRes.Trim <> "Association set successfully" Then
                    LogWarning("Node " & zd.Node_ID.ToString & " failed to be associated with HomeSeer.", Res)
                End If
            End If

        Catch ex As Exception
            LogError("Error, Exception enabling notifications for Remotec device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub


    ''' <summary>
    ''' Checks only whether the node's generic type is thermostat and records the result in
    ''' bAssocNeeded. No command is sent to the device.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Trane(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

        If (zd Is Nothing) Then
            LogDebug("EnableNotifications_Trane called and passed a device that is NOTHING")
            Exit Sub
        End If

        Dim sRes As String = ""
        Dim bAssocNeeded As Boolean = False

        Try
            If (zd.ZWRoot.Node_Type = GenericDevices.Types.GENERIC_TYPE_THERMOSTAT) Then
                'Possible thermostat - set to report changes.
                bAssocNeeded = True
            End If


        Catch ex As Exception
            ' Exceptions are logged with the device name and the message, and the routine then
            ' returns normally.
            LogError("Error, Exception enabling notifications for Trane device (" & DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub


End Class
End Namespace
