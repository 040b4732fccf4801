Imports System.Threading
Imports System.Xml.Serialization
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Scheduler
Imports Zensys.ZWave
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Newtonsoft

Namespace HSPI_ZWave

    Partial Friend Class clsZwave

        ''' <summary>
        ''' Points a device's association group at the controller so it reports changes at once. The
        ''' group is 1 by default, 255 for some devices, and 1 through 5 for scene controller
        ''' buttons.
        ''' </summary>
        Friend Sub Devices_94_EnableNotifications_Cooper_Wiring(ByRef zd As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

            ' ZWData is needed later for the command-class check, so a device without it is
            ' refused here.
            If zd Is Nothing OrElse zd.ZWData Is Nothing Then
                Call Util.LogDebug("EnableNotifications_Cooper_Wiring called and passed a device that is NOTHING", Nothing, "")
                Return
            End If

            Dim ret As String = ""
            Dim ConfigNotificationsGroup As Byte = 1

            Try

                ' Devices that don't listen can't take the SET now, so it goes on the wakeup queue
                ' and runs when the device next wakes. Nothing below runs for them, including the
                ' scene-controller and group-selection steps.
                If IsListener(zd) = False Then

                    'WakeUp devices do not respond to interview messages if they are asleep.  And, you don't directly control when
                    'they wake up (have to press a button).
                    'If we enqueue the request to add this association onto the device's wakeup command class, next time the device is awake and ready
                    'for commands, we can guarantee it gets done.

                    Call Devices_WakeUp_Add_To_WakeUp_Command_Class_Queue(zd, 0, ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER, zd.Node_ID, 1)

                    Exit Sub

                End If

                'Scene Controllers
                If IsCooperSceneController(zd) Then
                    If MyNetwork.gNoHSZWave = False Then
                        If zd.PARENT Then
                            'Special Routine Just Does HomeSeer groups here:
                            ret = ""
                            'Assign HS devices to each of the scene controller buttons:
                            For h As Integer = 1 To 5                        'buttons 1-5
                                Call LogDebug("CHECKING " & DeviceName(zd) & " BUTTON " & h.ToString & " FOR HOMESEER ASSOCIATION.", Nothing, "")
                                Call LogInfo("Setting association for device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & "), Button " & h.ToString & _
                                             ", to HomeSeer interface " & zd.API(Nothing).gFriendlyName & ".", Res, "")

                                ret = ""
                                ret = zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, h, NoQueue, 0) 'For devices of a common class..

                                ' Success is judged by this exact reply text after trimming. Any
                                ' other reply is logged as a failure.
                                If ret.Trim <> "Association set successfully" Then
                                    Call LogWarning("Associating scene button to HomeSeer failed - result is: " & ret, Res, "")
                                End If
                            Next
                        End If
                    End If
                    ' Scene controllers leave here in every case, so they never get the generic
                    ' group association below. Children and runs with gNoHSZWave set get nothing
                    ' at all.
                    Exit Sub    'All Done!
                End If

                If zd.ZWRoot.Associations IsNot Nothing Then
                    If zd.ZWRoot.Associations.AssGroupList IsNot Nothing Then
                        If zd.ZWRoot.Associations.AssGroupList.Contains(1) Then
                            ' For these two manufacturer IDs, a group 1 that reports a maximum of
                            ' 0 members means notifications go to group 255. Every other device
                            ' keeps the default of group 1.
                            If zd.ZWRoot.Manufacturer_ID = 26 Or zd.ZWRoot.Manufacturer_ID = 121 Then
                                'assume RF-lock
                                If zd.ZWRoot.Associations(1) IsNot Nothing AndAlso zd.ZWRoot.Associations(1).MaxThisGroup = 0 Then
                                    ConfigNotificationsGroup = 255
                                Else
                                    ConfigNotificationsGroup = 1
                                End If
                            End If
                        End If
                    End If
                End If

                'Some classes can't be combined.   
                Select Case zd.ZWData.CommandClass
                    Case CommandClasses.Types.SwitchMultilevel, CommandClasses.Types.SwitchToggleMultilevel
                        ' Multilevel switches always fall back to group 1, even after group 255
                        ' was picked above.
                        If ConfigNotificationsGroup = 255 Then ConfigNotificationsGroup = 1    'Don't combine associations on these...
                End Select

                ' The SET runs only when the GET finds no controller association in the chosen
                ' group, so repeated syncs don't add the controller to the same group again.
                If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, ConfigNotificationsGroup, NoQueue, False) = False Then
                    'Severe Bug Fix 012912

                    'Generic Setup for ALL!!!
                    Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ", Group " & ConfigNotificationsGroup.ToString & ")", Res, "")
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, ConfigNotificationsGroup, NoQueue, 0) 'For devices of a common class..
                End If
            Catch ex As Exception
                LogError("Error, Exception enabling notifications for Cooper_Wiring device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try

        End Sub

        Friend Sub Devices_94_EnableNotifications_Ecolink(ByRef zd As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

            Dim ret As String

            ret = ""

            Try
                'Severe Bug Fix 012912
                'Ecolink, z-wave finger print reader
                If (zd.ZWRoot.Manufacturer_Prod_ID = 2 Or zd.ZWRoot.Manufacturer_Prod_ID = 1) And zd.ZWRoot.Manufacturer_Prod_Type = 1 Then
                    ' The existence check always passes False for the queue flag, whatever NoQueue
                    ' holds. Only the SET uses NoQueue.
                    If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, False, False) = False Then
                        Call LogInfo("Enabling status update for Schlage Ecolink device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                        zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'For devices of a common class..
                    End If
                End If

            Catch ex As Exception
                Call LogError("Error, Exception enabling notifications for Schlage Ecolink device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try

        End Sub

        Friend Sub Devices_94_EnableNotifications_Assa_Abloy_Yale(ByRef zd As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

            If zd Is Nothing Then
                Call Util.LogDebug("EnableNotifications_Assa_Abloy_Yale called and passed a device that is NOTHING", Nothing, "")
                Return
            End If

            Dim ret As String = ""

            Try
                Call LogInfo("Enabling Lock status for Assa Abloy (Yale) device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                ' Group 1 is set without checking first, so this runs on every call.
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'For devices of a common class..

            Catch ex As Exception
                LogError("Error, Exception enabling notifications for Assa_Abloy [Yale] device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try

        End Sub


        Friend Sub Devices_94_EnableNotifications_Black_n_Decker_Kwikset(ByRef zd As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)

            If zd Is Nothing Then
                Call Util.LogDebug("EnableNotifications_Black_n_Decker called and passed a device that is NOTHING", Nothing, "")
                Return
            End If

            Dim ret As String = ""

            Try
                Call LogInfo("Enabling Lock status for Kwikset device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'For devices of a common class..

                'Now also see if there is a battery device, set it to poll once a day:
                'There is ALWAYS A CHANCE IT IS NOTHING...
                Dim d As clsZWaveDevice = Nothing
                Try
                    ' A failed lookup counts the same as having no battery device.
                    d = Find_Associated_Device_by_ccType(zd.Node_ID, CommandClasses.Types.Battery, -1)
                Catch ex As Exception
                    d = Nothing
                End Try

                If d IsNot Nothing Then
                    If d.ZWData IsNot Nothing Then
                        ' A rate below 1 counts as no polling. 86400 is 24 × 3600, one poll per
                        ' day, and a rate already set is left alone.
                        If d.ZWData.PollRate < 1 Then   'Poll once per day
                            Call LogInfo("Setting the polling rate on device " & DeviceName(d) & " to once per day.", Nothing, "")
                            d.ZWData.PollRate = 86400
                        End If
                    End If
                End If

            Catch ex As Exception
                LogError("Error, Exception enabling notifications for Black_n_Decker device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try

        End Sub

        Friend Sub Devices_94_EnableNotifications_GE_Jasco(ByRef zd As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            If zd Is Nothing Then Exit Sub
            Dim ret As String = ""
        End Sub

        Friend Sub Devices_94_EnableNotifications_IR_Safe_Secure_Schlage(ByRef zd As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            'Special hookup for Schlage x10-C treated thing---

            If zd Is Nothing Then
                Call Util.LogDebug("EnableNotifications_IR_Safe_Secure called and passed a device that is NOTHING", Nothing, "")
                Return
            End If

            Dim ret As String = ""

            Try
                'Added Novar EDS from clsZWNetwork_V2dot5.vb 11/23/2011:
                If zd.ZWRoot.Manufacturer_ID = 287 AndAlso zd.ZWRoot.Manufacturer_Prod_ID = 1 AndAlso zd.ZWRoot.Manufacturer_Prod_Type = 1 Then
                    'This is a special fix that allows this odd mfg code to be picked up..
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'For devices of a common class..
                    zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0) 'For devices of a common class..

                    Call LogInfo("Enabling instant status for Schlage motion device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                Else
                    Dim sx10Type As String = ""
                    sx10Type = Schlage_Decode(zd, ZW_ConstantsEnums.Schlage_Decode_Enum.Product)
                    If sx10Type Is Nothing Then sx10Type = ""
                    ' With no decoded product code, only group 1 is set. Exit Sub leaves from
                    ' inside the Try.
                    If String.IsNullOrEmpty(sx10Type.Trim) Then
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                        zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)  'For devices of a common class..
                        Exit Sub
                    End If

                    ' Only these product codes get groups 1 and 2. Any other non-empty code gets
                    ' no association.
                    Select Case sx10Type.Trim.ToUpper

                        Case "CKPL", "CKPD", "CAPD"    'Components and/or cabinet pulls
                            Call LogInfo("Enabling Lock and System status for Schlage device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0)

                        Case Else
                            'Do nothing..
                    End Select
                End If

            Catch ex As Exception
                LogError("Error, Exception enabling notifications for IR_Safe_Secure device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try

        End Sub

        Friend Sub Devices_94_EnableNotifications_Novar_EDS(ByRef zdx As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
            'Special Hookup for the Novar (Honeywell) Smart module
            Dim zd As clsZWaveDevice

            If zdx Is Nothing Then
                Call Util.LogDebug("EnableNotifications_NovarEDS called and passed a device that is NOTHING", Nothing, "")
                Return
            End If

            'We can start with a parent or a child...
            zd = Nothing
            ' The caller may pass either the parent or a child, and all association work is done
            ' on the parent.
            If zdx.PARENT Then
                zd = zdx
            Else
                zd = zdx.GetParent
            End If

            Dim ret As String = ""

            Try
                'Added sub node devices in HomeSeer 2.5:
                'I SUSPECT THE NOVAR EDS DOESN'T SEND EVENTS_94 BECAUSE THE POLL LIST GROUP 1 IS EMPTY...have to force it full:

                If zd.ZWRoot.CheckClass(CommandClasses.Types.Association) Or zd.ZWRoot.CheckClass(CommandClasses.Types.MultiChannelAssociation) Then

                    If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = False Then
                        Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") Group 1", Res, "")
                        zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0) 'For devices of a common class..
                    End If

                    ' Group 2 is set up only when exactly two groups were reported.
                    If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 2 Then
                        If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 2, NoQueue, False) = False Then
                            Call LogInfo("Enabling instant status for Z-Wave device " & DeviceName(zd) & " (" & zd.Node_ID.ToString & ") Group 2", Res, "")
                            zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0) 'For devices of a common class..
                        End If
                    End If

                End If

            Catch ex As Exception
                LogError("Error, Exception enabling notifications for Novar device (" & DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try
        End Sub


    End Class

End Namespace
