' Sets up a Z-Wave device so that it reports to the HomeSeer controller, as a partial member of
' clsZwave. It runs in one pass: it reads or confirms association groups, adds HomeSeer's
' controller node to the right group, sets a 12-hour wake-up interval, calls a per-manufacturer
' routine, removes interface-node associations, and then pushes the PC's time to clock-capable
' devices. The device's state lives on zd.ZWRoot (association tables, wake-up queue, class flags)
' and is shared with the App command wrappers reached through zd.API(Nothing). Most steps are
' wrapped so that a failure in one does not stop the later ones.
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Newtonsoft.Json
Imports System.Data.SQLite

Imports HomeSeerAPI
Imports HSPI_ZWave.Globals
Imports Scheduler
Imports System.Text.RegularExpressions

Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Entry point for programming one device. Res is ByRef and optional, and it is handed to every
    ''' log call so that messages can be returned to whatever requested the operation. Priority is
    ''' passed unchanged to each outgoing Z-Wave command, and SyncScanType is only forwarded to the
    ''' manufacturer routines.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications(ByVal zd As clsZWaveDevice, SyncScanType As ZW_ConstantsEnums.SyncType, ByVal Priority As Boolean, Optional ByRef Res As ControllerFunction = Nothing)
        ' A null device is ignored without any log entry.
        If zd Is Nothing Then Exit Sub
        ' Only the root (parent) instance is programmed; association, wake-up and clock settings
        ' belong to the physical node, so calls on child or endpoint devices log a warning and
        ' return.
        If zd.[PARENT] Then
            'This is the root instance, so process it
        Else
            Util.LogWarning("Instant status cannot be set on a child device (" & Util.DeviceName(zd) & ") of the parent Z-Wave device.", Res, "")
            Exit Sub
        End If
        ' NoHSZWave stays False when no network object exists, so programming goes ahead by
        ' default.
        Dim NoHSZWave As Boolean = False
        If MyNetwork() IsNot Nothing Then NoHSZWave = MyNetwork.gNoHSZWave

        ' In installation-tool mode the device is left untouched, and only a warning is written.
        If NoHSZWave Then
            Util.LogWarning("Instant status and sensor wake-up notifications are not being programmed because HomeSeer is being used as an installation tool only.", Res, "")
        Else
            ' Outer Try: an exception anywhere below ends the remaining steps and is logged by the
            ' final Catch.
            Try
                'Add process to force add ass groups if not existing
                If zd.ZWRoot.CheckClass(ClassTypes.Association) Or zd.ZWRoot.CheckClass(ClassTypes.Multi_Channel_Association) Then
                    ' Association data is fetched only when no group count is known yet; a
                    ' non-zero count means the groups were read earlier, and the whole refresh is
                    ' skipped.
                    If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 0 Then
                        If MyNetwork() IsNot Nothing Then
                            If MyNetwork.gZWave IsNot Nothing Then
                                ' The reported count is stored straight away. If the device
                                ' answers 0 or fails, the count stays 0, the loop below is
                                ' skipped, and the next call will try again.
                                zd.ZWRoot.Associations.Num_Ass_Groups_Reported = zd.API(Nothing).App.XDS_Get_Assoc_Groups_Count(zd, Priority)
                                If zd.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                                    If zd.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                                        ' Walks every group the device listed and fills in member
                                        ' lists only for groups that have none recorded yet.
                                        For Each AssGr As Byte In zd.ZWRoot.Associations.AssGroupList
                                            ' A group that already holds members is left as it is.
                                            If zd.ZWRoot.Associations.AssGroup_GetAssociationCount(AssGr) > 0 Then
                                            Else
                                                Dim AssociationGet As ZW_ConstantsEnums.Get_Associations_Return
                                                ' Util decides whether the cached group is stale. If
                                                ' it is, the device is asked directly, with
                                                ' multi-channel format requested when the device
                                                ' supports that class.
                                                If Util.Associations_Need_Updating(zd, AssGr) Then
                                                    AssociationGet = zd.API(Nothing).App.ASSOCIATION_ASSOCIATIONS_GET(zd, AssGr, zd.ZWRoot.CheckClass(ClassTypes.Multi_Channel_Association))
                                                Else
                                                    ' If the cache is still current, the existing group
                                                    ' data is wrapped in the same result shape so that
                                                    ' the save step below handles both paths alike.
                                                    AssociationGet.Success = True
                                                    AssociationGet.GroupID = AssGr
                                                    AssociationGet.MaxNodes = zd.ZWRoot.Associations(AssGr).MaxThisGroup
                                                    AssociationGet.NodeList = zd.ZWRoot.Associations(AssGr).Associations.ToArray
                                                End If
                                                ' The stored list is replaced only when a non-empty
                                                ' node list came back. An empty or failed reply
                                                ' keeps whatever was stored, so a device answering
                                                ' with nothing never wipes known members.
                                                If AssociationGet.Success AndAlso AssociationGet.NodeList IsNot Nothing AndAlso AssociationGet.NodeList.Length > 0 Then
                                                    'Save our Ass. data
                                                    zd.ZWRoot.Associations(AssGr).ClearAssNodes()
                                                    ' The nodes are re-added one by one after
                                                    ' ClearAssNodes, so the group ends up holding
                                                    ' exactly the returned list with no duplicates from
                                                    ' earlier data.
                                                    For AssCnt As Integer = 0 To AssociationGet.NodeList.Length - 1
                                                        zd.ZWRoot.Associations(AssGr).AddAssNode(AssociationGet.NodeList(AssCnt))
                                                    Next
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Inner Try for the HomeSeer association step. Its Catch is empty, so a failure
                ' here is silent and the wake-up, manufacturer and clock steps still run.
                Try
                    'Add HS code
                    Dim DoneAction As Boolean = False
                    ' DoneAction records whether any association command was sent, which decides
                    ' if the tables are re-read and saved at the end.
                    If zd.ZWRoot.CheckClass(ClassTypes.Association) Or zd.ZWRoot.CheckClass(ClassTypes.Multi_Channel_Association) Then
                        If zd.ZWRoot.Associations IsNot Nothing Then
                            If zd.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                                ' HomeSeer is added only on devices that expose group 1; devices
                                ' without it get no association from this block.
                                If zd.ZWRoot.Associations.AssGroupList.Contains(1) Then
                                    ' Multi-channel devices take one of two paths, depending on
                                    ' whether endpoint capabilities have been discovered.
                                    If zd.ZWRoot.CheckClass(ClassTypes.Multi_Channel_Association) Then
                                        ' With endpoints known, each group is matched to the
                                        ' endpoint that has the same number. For example, with
                                        ' groups {1,2,3} and endpoints 1 and 2, groups 1 and 2 get
                                        ' the controller node paired with endpoints 1 and 2, and
                                        ' group 3 gets nothing.
                                        If zd.ZWRoot.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso zd.ZWRoot.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                            'For Multi Ep devices
                                            For Each AssGrp As Byte In zd.ZWRoot.Associations.AssGroupList
                                                For Each Cap As Class_NoObfuscation.MCPacket In zd.ZWRoot.Multi_Channel_Endpoint_Caps
                                                    ' Endpoint 0 (the root) never takes part in the
                                                    ' group-to-endpoint pairing.
                                                    If Cap.EP < 1 Then Continue For
                                                    ' Only an endpoint whose number equals the current
                                                    ' group number is used.
                                                    If Cap.EP <> AssGrp Then Continue For
                                                    DoneAction = True
                                                    Dim AssocEpNode As New Class_NoObfuscation.AssNodeEnd
                                                    AssocEpNode.Node = zd.API(Nothing).CTRL_Node
                                                    AssocEpNode.Endpoint = Cap.EP
                                                    Util.LogInfo(zd.API(Nothing).gFriendlyName & ": Adding association for Z-Wave device " & Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ", Group " & AssGrp.ToString & ", Endpoint " & AssocEpNode.Endpoint.ToString & ") to HomeSeer", Res, "")
                                                    ' Sends an add for the single controller node and
                                                    ' endpoint, without first checking whether it is
                                                    ' already present.
                                                    zd.API(Nothing).App.DS_Set_Association_Add_SingleNode(zd.Node_ID, AssocEpNode, AssGrp, Priority)
                                                Next
                                            Next
                                            ' If no endpoint number matched any group, the code
                                            ' falls back to a plain group-1 association so the
                                            ' device still reports to HomeSeer.
                                            If DoneAction = False Then
                                                Util.LogInfo(zd.API(Nothing).gFriendlyName & ": Adding association for Z-Wave device " & Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ", Group 1) to HomeSeer", Res, "")
                                                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)
                                                DoneAction = True
                                            End If
                                        Else
                                            'Old simple code
                                            If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = False Then
                                                ' Without endpoint capabilities, group 1 is set only
                                                ' after a GET shows that HomeSeer is not already
                                                ' associated, which avoids a redundant SET.
                                                Util.LogInfo(zd.API(Nothing).gFriendlyName & ": Adding association for Z-Wave device " & Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ", Group " & 1.ToString & ") to HomeSeer", Res, "")
                                                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)
                                                DoneAction = True
                                            End If
                                        End If
                                    Else
                                        'Some manufacturers use Group 255 for the HS association and have separate groups for which room to change.
                                        Dim AssRoom As Byte = 1
                                        ' For these two manufacturer IDs, a group 1 with a maximum
                                        ' of 0 members cannot take HomeSeer, so group 255 is used
                                        ' instead. Any other case keeps group 1.
                                        If zd.ZWRoot.Manufacturer_ID = &H1A Or zd.ZWRoot.Manufacturer_ID = &H79 Then
                                            If zd.ZWRoot.Associations(1) IsNot Nothing AndAlso zd.ZWRoot.Associations(1).MaxThisGroup = 0 Then
                                                AssRoom = 255
                                            Else
                                                AssRoom = 1
                                            End If
                                        End If
                                        ' As in the multi-channel branch, the association is added
                                        ' only if the GET reports that HomeSeer is absent from the
                                        ' chosen group.
                                        If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, AssRoom, Priority, False) = False Then
                                            Util.LogInfo(zd.API(Nothing).gFriendlyName & ": Adding association for Z-Wave device " & Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ", Group " & AssRoom.ToString & ") to HomeSeer", Res, "")
                                            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, AssRoom, Priority, 0)
                                            DoneAction = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' After any change, all associations are read back from the device so the
                        ' stored tables match its state, and the device record is then written to
                        ' the database under its dvRef.
                        If DoneAction Then
                            'Grab your HomeSeer association data
                            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_All_Associations(zd, Priority)
                            Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                        End If
                    End If

                Catch ex As Exception
                End Try

                'Set your device's wakeup interval to 12 hours
                If zd.ZWRoot.CheckClass(ClassTypes.Wake_Up) Then
                    ' Wake-up errors are caught here and logged, so they do not abort the rest of
                    ' the method.
                    Try
                        ' Interval in seconds: 12 × 60 × 60 = 43200, which is 12 hours.
                        Dim wI As Integer = 12 * 60 * 60
                        Dim eZWRes As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, wI, zd.ZWData.CommandClass_Instance)
                        ' The setting is queued for the device's next wake-up when the SET failed
                        ' outright. It is also queued when the result is unknown and the device is
                        ' not a listener, since a sleeping device cannot be assumed to have
                        ' received the command. A listener with an unknown result is not queued.
                        If eZWRes = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (eZWRes = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And IsListener(zd) = False) Then
                            ' The wake-up queue is created on first use; items are added in order
                            ' and are not checked for duplicates.
                            If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                            Dim WKIQ As New clsWakeUp_Queue_Item
                            WKIQ.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                            WKIQ.config_value = wI
                            zd.ZWRoot.WakeUp_CQ.Enqueue(WKIQ)
                        End If
                    Catch ex As Exception
                        Util.LogWarning("Failed to set the wake-up interval on " & Util.DeviceName(zd) & ": " & ex.Message, Res, "")
                    End Try
                End If

                'Manufacturer specific settings
                Select Case zd.ZWRoot.Manufacturer_ID
                    ' Manufacturer-specific extras are chosen by the numeric manufacturer ID. An
                    ' ID that matches no case gets no extra programming, and several IDs share one
                    ' routine (for example 12 and 30, or 155 and 152).
                    Case 647
                        Devices_94_EnableNotifications_IBLINDS(zd, Priority, SyncScanType, Res)
                    Case 520
                        Devices_94_EnableNotifications_Hank(zd, Priority, SyncScanType, Res)
                    Case 99
                        Devices_94_EnableNotifications_GE_Jasco(zd, Priority, SyncScanType, Res)
                    Case 155
                        Devices_94_EnableNotifications_2GIG(zd, Priority, SyncScanType, Res)
                    Case 1
                        Devices_94_EnableNotifications_ACT(zd, Priority, SyncScanType, Res)
                    Case 134
                        Devices_94_EnableNotifications_AeonLabs_Aeotec(zd, Priority, SyncScanType, Res)
                    Case 297
                        Devices_94_EnableNotifications_Assa_Abloy_Yale(zd, Priority, SyncScanType, Res)
                    Case 144
                        Devices_94_EnableNotifications_Black_n_Decker_Kwikset(zd, Priority, SyncScanType, Res)
                    Case 312
                        Devices_94_EnableNotifications_FirstAlert(zd, Priority, SyncScanType, Res)
                    Case 278
                        Devices_94_EnableNotifications_Chromagic(zd, Priority, SyncScanType, Res)
                    Case 26
                        Devices_94_EnableNotifications_Cooper_Wiring(zd, Priority, SyncScanType, Res)
                    Case 2
                        Devices_94_EnableNotifications_Danfoss(zd, Priority, SyncScanType, Res)
                    Case 330
                        Devices_94_EnableNotifications_Ecolink(zd, Priority, SyncScanType, Res)
                    Case 96
                        Devices_94_EnableNotifications_EverSpring(zd, Priority, SyncScanType, Res)
                    Case 275
                        Devices_94_EnableNotifications_Evolve(zd, Priority, SyncScanType, Res)
                    Case 12, 30
                        Devices_94_EnableNotifications_Express_Controls_HomeSeer(zd, Priority, SyncScanType, Res)
                    Case 271
                        Devices_94_EnableNotifications_Fibaro(zd, Priority, SyncScanType, Res)
                    Case 132
                        Devices_94_EnableNotifications_FortrezZ(zd, Priority, SyncScanType, Res)
                    Case 91
                        Devices_94_EnableNotifications_HAI(zd, Priority, SyncScanType, Res)
                    Case 112
                        Devices_94_EnableNotifications_Home_Manageables(zd, Priority, SyncScanType, Res)
                    Case 57
                        Devices_94_EnableNotifications_Honeywell(zd, Priority, SyncScanType, Res)
                    Case 5
                        Devices_94_EnableNotifications_Intermatic(zd, Priority, SyncScanType, Res)
                    Case 59, 108, 287
                        Devices_94_EnableNotifications_IR_Safe_Secure_Schlage(zd, Priority, SyncScanType, Res)
                    Case 29, 126
                        Devices_94_EnableNotifications_Leviton(zd, Priority, SyncScanType, Res)
                    Case 113
                        Devices_94_EnableNotifications_LS_Control(zd, Priority, SyncScanType, Res)
                    Case 122
                        Devices_94_EnableNotifications_Merten(zd, Priority, SyncScanType, Res)
                    Case 64
                        Devices_94_EnableNotifications_Novar_EDS(zd, Priority, SyncScanType, Res)
                    Case 152
                        Devices_94_EnableNotifications_2GIG(zd, Priority, SyncScanType, Res)
                    Case 16
                        Devices_94_EnableNotifications_RCS(zd, Priority, SyncScanType, Res)
                    Case 21076
                        Devices_94_EnableNotifications_Remotec(zd, Priority, SyncScanType, Res)
                    Case 139
                        Devices_94_EnableNotifications_Trane(zd, Priority, SyncScanType, Res)
                    Case 265
                        Devices_94_EnableNotifications_Vision(zd, Priority, SyncScanType, Res)
                    Case 345
                        Devices_94_EnableNotifications_Goap(zd, Priority, SyncScanType, Res)
                    Case 335
                        Devices_94_EnableNotifications_Linear(zd, Priority, SyncScanType, Res)
                End Select

                ' Runs after the manufacturer routines, so any interface-node associations they or
                ' the steps above created are cleaned up. When the network is optimizing, the
                ' method returns right after this and skips all time and clock setting.
                Util.Remove_Wrong_Interface_Node_Associations(zd)

                'It seems like some devices don't enjoy the Sim tool setting the class settings.
                If MyNetwork() IsNot Nothing AndAlso MyNetwork.Optimizing Then Exit Sub
                ' This block only logs the PC's time-zone details for devices with a time class;
                ' it sends nothing, and its errors are ignored.
                Try
                    If zd.ZWRoot.CheckClass(ClassTypes.Time_Parameters) Or zd.ZWRoot.CheckClass(ClassTypes.Time) Then
                        'Determine the current system time zone critical information to send to the remote device
                        Dim cTimezone As TimeZone = TimeZone.CurrentTimeZone
                        ' The offset is taken for the current moment, so it already includes
                        ' daylight saving when that is in effect.
                        Dim cTimezoneOffset As TimeSpan = cTimezone.GetUtcOffset(Date.Now)
                        ' DayLightSettings is computed for the current year but is not used in the
                        ' log message below.
                        Dim DayLightSettings As System.Globalization.DaylightTime = cTimezone.GetDaylightChanges(Date.Now.Year)
                        Dim s As String = Util.DeviceName(zd) & " supports having its date/time set. Current TimeZone is "
                        If cTimezone.IsDaylightSavingTime(DateTime.Now) Then
                            s &= cTimezone.DaylightName
                        Else
                            s &= cTimezone.StandardName
                        End If

                        ' The message reads as "<device> supports having its date/time set.
                        ' Current TimeZone is <name> with a UTC offset of … and a Current UTC time
                        ' of …".
                        s &= " with a UTC offset of " & Util.FormatTimeSpan(cTimezoneOffset, False, True, False)
                        s &= " and a Current UTC time of " & Date.Now.ToUniversalTime.ToShortDateString & " " & Date.Now.ToUniversalTime.ToShortTimeString
                        Util.LogInfo(s, Nothing, "")
                    End If

                Catch ex As Exception

                End Try

                'Between PC clock drift and the device's own drift it is good to update the clock occasionally.
                If zd.ZWRoot.CheckClass(ClassTypes.Time_Parameters) Then
                    ' Time Parameters receives the UTC time. A False return is only logged, and
                    ' the Time and Clock steps still run.
                    If zd.API(Nothing).App.TIME_PARAMETERS_TIME_PARAMETERS_SET(zd.Node_ID, zd.ZWData.CommandClass_Instance, Date.Now.ToUniversalTime) = False Then Util.LogWarning("Failed to set the current date and time using TIME PARAMETERS command class on " & Util.DeviceName(zd), Nothing, "")
                End If
                If zd.ZWRoot.CheckClass(ClassTypes.Time) Then
                    ' The Time class is set from the PC by the App wrapper, with no time value
                    ' passed from here; a failure is only logged.
                    If zd.API(Nothing).App.TIME_OFFSET_TIME_OFFSET_SET_by_PC_Real(zd.Node_ID, zd.ZWData.CommandClass_Instance) = False Then Util.LogWarning("Failed to set the current date and time using TIME command class on " & Util.DeviceName(zd), Nothing, "")
                End If
                If zd.ZWRoot.CheckClass(ClassTypes.Clock) Then
                    Dim ClockSetResult As Boolean = False
                    ' Clock receives local time (DateTime.Now), not UTC, unlike the Time
                    ' Parameters step above.
                    ClockSetResult = zd.API(Nothing).App.CLOCK_CLOCK_SET(zd.Node_ID, DateTime.Now, False, zd.ZWData.CommandClass_Instance)
                    If ClockSetResult = False Then Util.LogWarning("Failed to set the current date and day of the week using the CLOCK command class on " & Util.DeviceName(zd), Nothing, "")
                    ' The clock is read back only after a successful set, to confirm what the
                    ' device now shows.
                    If ClockSetResult = True Then
                        Dim ClockGetResult As Byte() = Nothing
                        ClockGetResult = zd.API(Nothing).App.CLOCK_CLOCK_GET(zd.Node_ID, zd.ZWData.CommandClass_Instance)
                        ' The reply is parsed only if it has more than 3 bytes and its first byte
                        ' matches the expected value. Otherwise nothing is logged, and the set is
                        ' still treated as done.
                        If ClockGetResult IsNot Nothing AndAlso ClockGetResult.Length > 3 AndAlso ClockGetResult(0) = &H81 Then
                            Dim eCRTime As ZW_ConstantsEnums.ZW_CLOCK_Days
                            Dim CRHour As Byte = Nothing
                            Dim CRMinute As Byte = Nothing
                            Dim CRDay As String = ""
                            ' Handle_Clock_Report fills the day mode, hour, minute and day text
                            ' through its ByRef arguments. The readback is logged only when
                            ' parsing succeeds.
                            If zd.API(Nothing).App.Handle_Clock_Report(ClockGetResult, eCRTime, CRHour, CRMinute, CRDay) = True Then
                                Dim TimeSeparator As String = System.Globalization.CultureInfo.CurrentCulture.[DateTimeFormat].TimeSeparator
                                ' A 24-hour clock has no weekday, so only hour and minute are
                                ' shown. Minutes are not zero-padded, so 9:05 is logged as "9:5"
                                ' (with the culture's time separator).
                                If eCRTime = ZW_ConstantsEnums.ZW_CLOCK_Days.Clock_24HR Then
                                    Util.LogInfo("The clock on " & Util.DeviceName(zd) & " is on a 24 Hour setting (no day of the week) with a current time of " & CRHour.ToString & TimeSeparator & CRMinute.ToString & ".", Nothing, "")
                                Else
                                    Util.LogInfo("The clock on " & Util.DeviceName(zd) & " is currently set to today being " & CRDay & " at " & CRHour.ToString & TimeSeparator & CRMinute.ToString & ".", Nothing, "")
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' DeviceName is called again inside a nested Try; if it throws while the message
                ' is built, a shorter message without the device name is logged instead.
                Try
                    Util.LogError("Exception enabling instant status for device " & Util.DeviceName(zd) & ": " & ex.Message, Res, "")
                Catch exx As Exception
                    Util.LogError("Exception enabling instant status: " & ex.Message, Res, "")
                End Try
            End Try
        End If
    End Sub

End Class
End Namespace
