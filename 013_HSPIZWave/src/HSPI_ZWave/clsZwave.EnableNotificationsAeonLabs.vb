Imports System.Collections.Generic
Imports System.Threading
Imports HomeSeerAPI
Imports Microsoft.VisualBasic
Imports Scheduler
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Data.SQLite 'Nuget System.Data.SQLite 
Imports Newtonsoft.Json

Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices
Imports Microsoft.Win32


Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' NoQueue is passed on to every association query and add and, as -1 or 0, to the wake-up
    ''' interval query. Res is handed to most log calls so messages can be reported against the
    ''' caller's controller function. The blocks run in a fixed order, and any Exit Sub inside them
    ''' also skips every later block, including the shared association and wake-up steps.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_AeonLabs_Aeotec(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, ByVal SyncScanType As SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        Dim sError As String = ""
        Dim waketime As eWakeUp_Interval_Set_Result
        Dim config_value As Integer
        Dim device_found As Boolean
        Dim senddata As Boolean
        Dim isKeyFob As Boolean
        Dim config_size As Byte

        ' A Nothing device is logged and ignored. Every later step dereferences zd, zd.API and
        ' zd.ZWRoot, so this check must stay first.
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_AeonLabs_Aeotec called and passed a device that is NOTHING")
            Return
        End If

        sError = ""
        device_found = False
        senddata = False
        isKeyFob = False

        ' An exception anywhere below jumps to the Catch at the end. Blocks after the failing step
        ' are then skipped for this device, and nothing is rethrown to the caller.
        Try

            'set up for instant notifications
            If IsAeonDoorBell(zd) Then
                sError = ""


                ' Parameter 80 is written with value 2 in a 1-byte field. The returned error text
                ' is not checked, and later assignments overwrite sError.
                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 80, 2, 1)
            End If
            'set up for instant notifications on the panic button and key fob
            If IsAeonPanicButton(zd) Or IsAeonKeyFob(zd) Then
                sError = ""


                ' Parameter 250 is set to 1 in 1 byte. The FINISHED message and the device flag
                ' changes below run whatever error text this write returns.
                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 250, 1, 1)

                Util.LogInfo("FINISHED enabling instant status on Aeon Labs panic button (Node " & zd.Node_ID.ToString & ").")

                ' Clears status-only and auto voice command, turns on value display and marks the
                ' device dimmable before the value/status pairs are rebuilt. The IsAeonMinimote
                ' block repeats the same four calls and pair rebuild.
                zd.HSDV.MISC_Clear(Globals.hs, Enums.dvMISC.STATUS_ONLY)
                zd.HSDV.MISC_Clear(Globals.hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                zd.HSDV.MISC_Set(Globals.hs, Enums.dvMISC.SHOW_VALUES)
                zd.HSDV.Can_Dim(Globals.hs) = True
                Devices_92_VSVG_Pairs(zd)
            End If
            'set up for instant notifications on the minimote
            If IsAeonMinimote(zd) Then
                ' These checks use Exit Sub, not just leave the block. A Minimote without a fully
                ' initialised API therefore also skips the energy chain, the association step and
                ' the wake-up step below.
                If zd.API Is Nothing Then Exit Sub
                If Not zd.API.InitFull Then Exit Sub
                Dim use_wakeup_cq As Boolean = False

                'Try to wake up the device - see if it's awake or asleep
                If Not zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True) Then
                    'the device is sleeping
                    use_wakeup_cq = True
                End If

                ' use_wakeup_cq is True only when the NO_OPERATION probe returned False, meaning
                ' the node did not answer. It decides, for both the configuration writes and the
                ' eight button commands, whether they are sent now or queued.
                If use_wakeup_cq = True Then
                    Util.LogInfo("The Minimote is asleep - the series of commands will be added to the wake-up queue and will be sent when the node wakes up.")
                Else
                    'the minimote is awake and will receive the commands now
                    Util.LogInfo("Setting buttons on Aeon Labs Minimote (Node " & zd.Node_ID.ToString & ") to Scene Mode.")
                End If

                'set the buttons to "Scene mode"
                Dim wi As clsWakeUp_Queue_Item
                ' The queued path adds six items: the group 1 HomeSeer association, then
                ' parameters 241, 242, 243 and 244 set to 1, and 250 set to 0, each 1 byte wide.
                ' Unlike the live path below, it adds the association and does not stop at an
                ' error, because nothing is sent until the node wakes.
                If use_wakeup_cq Then
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                        zd.ZWRoot.WakeUp_CQ = New Queue
                    End If
                    wi = New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                    wi.assoc_source = zd.Node_ID
                    wi.assoc_group = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    wi = New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wi.config_number = 241
                    wi.config_value = 1
                    wi.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    wi = New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wi.config_number = 242
                    wi.config_value = 1
                    wi.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    wi = New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wi.config_number = 243
                    wi.config_value = 1
                    wi.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    wi = New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wi.config_number = 244
                    wi.config_value = 1
                    wi.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    wi = New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wi.config_number = 250
                    wi.config_value = 0
                    wi.config_size = 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)

                Else
                    ' Live path: each write runs only while the previous one returned empty or
                    ' Nothing text. For example, if 242 fails, then 243, 244 and 250 are skipped,
                    ' the failure check below logs "Part 1" and the routine exits before any
                    ' button is programmed.
                    sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 241, 1, 1)
                    If Util.StringIsNullOrEmpty(sError) Then
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 242, 1, 1)
                    End If
                    If Util.StringIsNullOrEmpty(sError) Then
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 243, 1, 1)
                    End If
                    If Util.StringIsNullOrEmpty(sError) Then
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 244, 1, 1)
                    End If
                    If Util.StringIsNullOrEmpty(sError) Then
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 250, 0, 1)
                    End If


                    If Not Util.StringIsNullOrEmpty(sError) Then
                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send instant status changes to HomeSeer (Part 1) - Check the log for more details.", Res)
                        Exit Sub
                    End If
                End If

                ' Holds the per-button value for byte 2 of the command. It is declared as Byte, so
                ' it must stay at 255 or below; the largest value, 20 * 7 = 140, fits.
                Dim waketime_second As Byte = 0
                Dim send_data As Byte()
                ReDim send_data(7)


                ' One 8-byte buffer is reused for every button. Bytes 0 and 1 stay fixed, and
                ' bytes 2 to 7 are rewritten on each pass of the loop.
                send_data(0) = 155 'cc
                send_data(1) = 3 ' set
                Dim I As Byte

                For I = 0 To 7

                    waketime_second = 20 * I 'time
                    ' A zero result is replaced by 1, so byte 2 is never 0. Traced values: I = 0
                    ' gives 1, I = 1 gives 20, I = 3 gives 60 and I = 7 gives 140.
                    If waketime_second = 0 Then waketime_second = 1
                    send_data(2) = waketime_second
                    ' Byte 3 is the controller's own node ID, taken from zd.API.CTRL_Node at the
                    ' time of the call.
                    send_data(3) = zd.API.CTRL_Node
                    send_data(4) = 3
                    send_data(5) = 32
                    send_data(6) = 1
                    ' The level is (I + 1) * 10: button 1 gets 10, button 4 gets 40 and button 8
                    ' gets 80.
                    send_data(7) = (I + 1) * 10
                    Util.LogInfo("Programming Aeon Labs Minimote (Node " & zd.Node_ID.ToString & "), Button " & (I + 1).ToString & " to Level " & send_data(7).ToString)
                    If use_wakeup_cq Then

                        wi = New clsWakeUp_Queue_Item
                        wi.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                        ' Each queued item gets its own copy of the bytes. Arrays are reference
                        ' types, so queuing send_data itself would leave all eight items sharing
                        ' one buffer, and every item would hold the last pass's values.
                        ReDim wi.send_bytes(send_data.Length - 1)
                        Array.Copy(send_data, wi.send_bytes, send_data.Length)
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    Else

                        ' ReturnData is filled by the send call but is not read afterwards. Only
                        ' the Boolean result and exceptions decide success.
                        Dim ReturnData() As Byte = Nothing

                        Try
                            ' A failed or throwing send is logged and exits the routine, as the
                            ' Part 1 configuration writes do.
                            If Not zd.API.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, send_data, False, , Nothing, ReturnData, , , , ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                                Util.LogWarning("FAILED to program Aeon Labs Minimote " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & "), Button " & (I + 1).ToString & " - Check the log for more details.", Res)
                                Exit Sub
                            End If
                        Catch ex As Exception
                            Util.LogWarning("FAILED to program Aeon Labs Minimote " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & "), Button " & (I + 1).ToString & ": " & ex.Message, Res)
                            Exit Sub
                        End Try

                    End If
                    If I <> 7 AndAlso Not use_wakeup_cq Then
                    End If
                Next


                ' This point is reached on both the queued and the live path. On the queued path
                ' nothing has been delivered yet, even though FINISHED is logged.
                Util.LogInfo("FINISHED enabling instant status on Aeon Labs Minimote (Node " & zd.Node_ID.ToString & ").")

                zd.HSDV.MISC_Clear(Globals.hs, Enums.dvMISC.STATUS_ONLY)
                zd.HSDV.MISC_Clear(Globals.hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                zd.HSDV.MISC_Set(Globals.hs, Enums.dvMISC.SHOW_VALUES)
                zd.HSDV.Can_Dim(Globals.hs) = True
                Devices_92_VSVG_Pairs(zd)
            End If
            ' At most one branch of this ElseIf chain runs, checked top to bottom. A device that
            ' matches the water-sensor test gets no configuration from any of the branches below.
            If IsAEONWaterSensor(zd) Then

            ElseIf IsAEONMicroEnergySwitch(zd) Or IsAEONEnergyHDSwitch(zd) Or IsAEONSmartSwitch6(zd) Or IsAEONSmartDimmer6(zd) Then
                'set up for association to HomeSeer
                config_value = -1
                ' -1 serves as an "unset" sentinel in config_value. The setup below is skipped
                ' only when HomeSeer is in group 1, parameter 80 reads back exactly 2, and
                ' parameter 101 reads back at least 1.
                Dim is_grouped_to_HS As Boolean = False
                Dim asso_seconond_group As Boolean = False


                'check if HomeSeer is in group 1
                is_grouped_to_HS = zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue)

                ' The parameters are read back only when the association already exists. When it
                ' does not, config_value stays -1 and the full setup always runs.
                If is_grouped_to_HS Then
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 80, config_value, config_size)
                    If config_value = 2 Then asso_seconond_group = True
                    ' config_value is reset to -1 before 101 is read, so a read that does not
                    ' assign it is still treated as unset. Otherwise the value 2 left by the
                    ' parameter 80 read would wrongly pass the check.
                    config_value = -1
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 101, config_value, config_size)
                End If

                'if we still need the association and the configuration set, do it now
                If Not is_grouped_to_HS Or Not asso_seconond_group Or config_value < 1 Then

                    ' The association is queried a second time rather than reusing
                    ' is_grouped_to_HS. The result of adding the association is not checked.
                    If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) Then 'add the association

                        Util.LogInfo("Associating Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to HomeSeer", Res)
                        zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)

                    End If

                    sError = ""


                    ' Parameter 80 is written as 2 in a 4-byte field here, compared with 1 byte in
                    ' the doorbell block. A failure only logs a warning, and the group writes
                    ' still run.
                    sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 80, 2, 4)
                    ' Nothing is turned into "" so that the Trim calls that follow cannot throw.
                    ' Every later write in this routine follows the same pattern.
                    If String.IsNullOrEmpty(sError) Then sError = ""
                    If sError.Trim <> "" Then
                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send instant status changes to HomeSeer - Check the log for more details.", Res)
                    End If

                    Dim config_setting_A As Integer 'config item
                    Dim config_setting_B As Integer 'config item second group
                    ' Group 1 (parameter 101) gets 9 for the G2 switch and 8 for the other matched
                    ' models. Group 2 (parameter 102) gets 6 in both branches.
                    If IsAEONMicroEnergySwitchG2(zd) Then
                        config_setting_A = 9
                    Else
                        config_setting_A = 8 ' include Meter and Sensor reporting
                    End If
                    If IsAEONMicroEnergySwitchG2(zd) Then
                        config_setting_B = 6 ' include Meter and Sensor reporting
                    Else
                        config_setting_B = 6 ' include Meter and Sensor reporting
                    End If
                    ' group3 holds the parameter number 103, not a value. That parameter is
                    ' written with 0.
                    Dim group3 As Integer = 103 'config item
                    Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Meter and Sensor data in Groups 1-3 to HomeSeer.", Res)
                    'enable for group 1
                    sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, config_setting_A, 4)
                    If String.IsNullOrEmpty(sError) Then sError = ""
                    If sError.Trim <> "" Then


                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Meter and Sensor data (101) in Group 1 - Check the log for more details.", Res)

                    Else
                        'enable for group 2
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, config_setting_B, 4)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Meter and Sensor data (102) in Group 2 - Check the log for more details.", Res)

                        Else
                            ' The result of the 103 write is discarded by the next line. Only a
                            ' failure of 101 or 102 leaves sError set and blocks the interval
                            ' writes below.
                            sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, group3, 0, 4)
                            sError = ""
                        End If
                    End If

                    ' These are the values written to parameters 111, 112 and 113 in that order:
                    ' 1200, 120 and 65460, each 4 bytes wide.
                    Dim waketime_first As Integer = 1200 'time

                    Dim waketime_second As Integer = 120 'time

                    Dim waketime_third As Integer = 65460 'time

                    ' The interval writes form a chain: 112 runs only if 111 succeeded, and 113
                    ' only if 112 succeeded. The result of 113 is not checked.
                    If sError.Trim() = "" Then

                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 1 data at 10 minute intervals.", Res)
                        sError = ""

                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, waketime_first, 4)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 1 data at 10 minute intervals - Check the log for more details.", Res)
                        Else
                            Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 2 data at 5 minute intervals.", Res)
                            sError = ""

                            sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, waketime_second, 4)
                            If String.IsNullOrEmpty(sError) Then sError = ""
                            If sError.Trim <> "" Then
                                Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 2 data at 5 minute intervals - Check the log for more details.", Res)
                            Else
                                sError = ""

                                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 113, waketime_third, 4)
                            End If
                        End If
                    End If


                End If
            ElseIf IsAEONHomeEnergyMeterG1(zd) Or IsAEONHomeEnergyMeterG2orG5(zd) Then
                'set up for association to HomeSeer
                device_found = False
                ' group_4_needed is set only for the G1 meter, when parameter 20 does not read
                ' back as exactly 1. Later it only decides whether the parameter 113 messages are
                ' logged.
                Dim group_4_needed As Boolean = False

                'check if HomeSeer is in group 1
                device_found = zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue)

                If Not device_found Then 'add the association

                    Util.LogInfo("Associating Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to HomeSeer", Res)
                    zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)

                End If

                'check whether battery reporting in group 3 is needed
                If IsAEONHomeEnergyMeterG1(zd) Then
                    config_value = 0
                    ' config_value is pre-set to 0, so a read that does not assign it counts as
                    ' "not 1" and sets the flag.
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 20, config_value, config_size) 'query the device for the current config item value
                    sError = ""
                    If config_value <> 1 Then
                        group_4_needed = True
                    End If
                End If

                Dim config_setting_A As Integer 'config item
                Dim config_setting_B As Integer 'config item second group
                Dim config_setting_C As Integer 'config item third group
                ' Both branches give &H300 (768) for group 1 and 1024 * 6 (6144) for group 2. Only
                ' parameter 103 differs by model: 1 for G1, 0 otherwise.
                If IsAEONHomeEnergyMeterG2orG5(zd) Then
                    config_setting_A = &H300 '(768) include Meter and Sensor reporting watt(256), and kwh (512)
                Else
                    config_setting_A = &H300 '(768) No LED - included Meter and Sensor reporting watt(256), and kwh (512) = 256+512 = 768
                End If
                If IsAEONHomeEnergyMeterG2orG5(zd) Then
                    config_setting_B = 1024 * 6 ' include Meter and Sensor reporting
                Else
                    config_setting_B = 1024 * 6 ' No LED, include Meter and Sensor reporting
                End If
                If IsAEONHomeEnergyMeterG1(zd) Then
                    config_setting_C = 1 ' include battery reporting
                Else
                    config_setting_C = 0 '  no battery reporting
                End If

                    Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Meter and Sensor data in Groups 1-3.", Res)
                    sError = ""

                'enable for group 1
                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, config_setting_A, 4)
                    ' The meter group writes are chained: 102 runs only if 101 succeeded, and 103
                    ' only if 102 succeeded.
                    If String.IsNullOrEmpty(sError) Then sError = ""
                    If sError.Trim <> "" Then
                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Meter and Sensor data (101) in Group 1 - Check the log for more details.", Res)
                    Else
                    'enable for group 2
                    sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, config_setting_B, 4)
                    If String.IsNullOrEmpty(sError) Then sError = ""
                    If sError.Trim <> "" Then
                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Meter and Sensor data (102) in Group 2 - Check the log for more details.", Res)
                    Else
                        'enable for group 3 - battery level
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 103, config_setting_C, 4)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                            ' A failed 103 write is reported only when config_setting_C is 1 (G1).
                            ' On other models the failure is silent, but sError still holds the
                            ' error text until the next block replaces it.
                            If sError.Trim <> "" AndAlso config_setting_C > 0 Then
                                Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report battery level (103) in Group 3 - Check the log for more details.", Res)
                            End If

                        End If

                    End If


                ' For G2/G5 this overwrites sError. The interval writes below then depend only on
                ' the parameter 3 write, so an earlier 101, 102 or 103 failure does not stop them.
                ' For G1, a failure of the group writes still blocks the intervals.
                If IsAEONHomeEnergyMeterG2orG5(zd) Then

                    Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to always report values.", Res)
                    sError = ""

                    sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, 0, 1)
                    If String.IsNullOrEmpty(sError) Then sError = ""
                    If sError.Trim <> "" Then
                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to always report values - Check the log for more details.", Res)
                    End If

                End If

                ' Values for parameters 111, 112 and 113: 10, 120 and 120.
                Dim waketime_first As Integer = 10  'time

                Dim waketime_second As Integer = 120 'time

                Dim waketime_third As Integer = 120 'time

                    ' Worked case: on a G1 meter where 102 failed, sError is non-empty here and no
                    ' interval is written. On a G2 meter with the same failure, a successful
                    ' parameter 3 write clears sError, so all three intervals are written.
                    If sError.Trim() = "" Then

                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 1 (watts) data at 10 second intervals.", Res)
                        sError = ""

                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, waketime_first, 4)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 1 data at 10 second intervals - Check the log for more details.", Res)
                        Else
                            Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 2 (kwh) data at 2 minute intervals.", Res)
                            sError = ""

                            sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, waketime_second, 4)
                            If String.IsNullOrEmpty(sError) Then sError = ""
                            If sError.Trim <> "" Then
                                Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 2 data at 2 minute intervals - Check the log for more details.", Res)
                            Else
                                ' Parameter 113 is written in every case where 112 succeeded.
                                ' group_4_needed only decides whether the info and warning
                                ' messages appear.
                                If group_4_needed Then Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 3 data at 24 hour intervals.", Res)
                                sError = ""

                                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 113, waketime_third, 4)
                                If String.IsNullOrEmpty(sError) Then sError = ""
                                ' Not applies to the comparison, so the warning needs both a
                                ' non-empty error and group_4_needed set.
                                If Not sError.Trim = "" And group_4_needed Then
                                    Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 3 data - Check the log for more details.", Res)
                                End If
                            End If
                        End If
                    End If
            ElseIf IsAEONMultiSensor(zd) Then
                'set up for association to HomeSeer
                device_found = False

                Dim set_sensor_config_value As Boolean = False

                ' -1 marks parameter 101 as unread. Setup runs when HomeSeer is not in group 1, or
                ' when 101 reads back below 1.
                config_value = -1

                'check if HomeSeer is in group 1
                device_found = zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue)

                If device_found Then
                    zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 101, config_value, config_size) 'query the device for the current config item value
                End If

                If Not device_found OrElse config_value < 1 Then

                    If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) Then 'add the association

                        Util.LogInfo("Associating Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to HomeSeer", Res)
                        zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)

                    End If

                    set_sensor_config_value = True

                    ' Group 1 (parameter 101) is written with 14 * 16 = 224, and group 2
                    ' (parameter 102) with 1. 102 is attempted only if 101 succeeded.
                    Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report data in Groups 1-3.", Res)

                    'enable for group 1
                    sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, 14 * 16, 4)
                    If String.IsNullOrEmpty(sError) Then sError = ""
                    If sError.Trim <> "" Then
                        Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Temperature, Humidity, and Luminance data (101) in Group 1 - Check the log for more details.", Res)
                    Else
                        'enable for group 2
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 102, 1, 4)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Battery Level (102) in Group 2 - Check the log for more details.", Res)
                        End If
                    End If

                    ' 30 * 60 = 1800 goes to parameter 111 and 60 * 60 * 12 = 43200 goes to
                    ' parameter 112.
                    Dim waketime_first As Integer = 30 * 60 'time
                    Dim waketime_second As Integer = 60 * 60 * 12 'time

                    ' Any failure in the group writes above skips both interval writes, because
                    ' sError is still non-empty here.
                    If sError.Trim() = "" Then

                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 1 data at 30 minute intervals.", Res)
                        sError = ""

                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, waketime_first, 4)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 1 data at 30 minute intervals - Check the log for more details.", Res)
                        Else
                            Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Group 2 data twice a day.", Res)

                            sError = ""
                            sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 112, waketime_second, 4)
                            If String.IsNullOrEmpty(sError) Then sError = ""
                            If sError.Trim <> "" Then
                                Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report Battery Level twice a day - Check the log for more details.", Res)

                            End If

                        End If
                    End If

                    ' The next four steps write parameters 2, 4, 3 and 5 in that order, each only
                    ' while sError is still empty. The first failure therefore suppresses every
                    ' step after it.
                    If sError.Trim() = "" Then
                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to Wake-Up for 10 minutes when the batteries are inserted.", Res)

                        sError = "" 'get ready to wake-up for 10 minutes when the batteries are inserted
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 2, 1, 1)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to wake up for 10 minutes when the batteries are inserted - Check the log for more details.", Res)
                        End If
                    End If
                    If sError.Trim() = "" Then
                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to enable motion detector.", Res)

                        sError = "" 'automatic reports of motion
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, 1, 1)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to enable the motion detector - Check the log for more details.", Res)
                        End If
                    End If
                    If sError.Trim() = "" Then


                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") for motion detection timeout period.", Res)

                        sError = ""
                        ' Parameter 3 is the only write in this routine with a 2-byte size. It
                        ' receives the value 180.
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 3, 180, 2)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") for motion detection timeout period - Check the log for more details.", Res)
                        End If
                    End If
                    If sError.Trim() = "" Then


                        Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send a sensor binary report when motion is detected.", Res)

                        sError = "" 'automatic reports of motion
                        sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 5, 2, 1)
                        If String.IsNullOrEmpty(sError) Then sError = ""
                        If sError.Trim <> "" Then
                            Util.LogWarning("FAILED to configure Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send a sensor binary report when motion is detected - Check the log for more details.", Res)
                        End If

                    End If

                End If
            ElseIf IsAEONEnergyPowerStrip(zd) Then
                ' Parameter 101 is set to 32639 and parameter 111 to 30, both 4 bytes wide.
                ' Neither result is checked, and neither write is gated on association.
                Util.LogInfo("Configuring Aeon Labs device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to report watts and power used every 30 seconds.")

                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 101, 32639, 4)

                sError = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 111, 30, 4)
            End If
            ' Precedence is ((panic Or keyfob) OrElse type &H2) OrElse (type &H102 AndAlso ID
            ' &H59). Any product type &H2 qualifies whatever its ID, while type &H102 qualifies
            ' only with ID &H59.
            If IsAeonPanicButton(zd) Or IsAeonKeyFob(zd) OrElse zd.ZWRoot.Manufacturer_Prod_Type = &H2 OrElse zd.ZWRoot.Manufacturer_Prod_Type = &H102 AndAlso zd.ZWRoot.Manufacturer_Prod_ID = &H59 Then
                senddata = True
                ' isKeyFob is set by the presence of the WakeUp command class, not by the key fob
                ' test. A panic button with WakeUp therefore also gets its wake-up interval
                ' programmed.
                If zd.ZWRoot.CheckClass(Types.WakeUp) Then
                    isKeyFob = True
                End If
            End If

            If IsAEONWallMote(zd) Then 'Wallmote only works from group 2
                ' Clearing senddata skips the group 1 HomeSeer association for WallMotes. isKeyFob
                ' is left as it was, so a WallMote matched above can still have its wake-up
                ' interval set.
                senddata = False

                ' One AssNodeEnd object is reused, with only its Endpoint changed between calls.
                ' The pairs are endpoint 1 for groups 2 and 3, endpoint 2 for groups 4 and 5,
                ' endpoint 3 for groups 6 and 7, and endpoint 4 for groups 8 and 9.
                Dim assn As New Class_NoObfuscation.AssNodeEnd
                assn.Node = zd.API.CTRL_Node
                assn.Endpoint = 1

                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 2)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 2, False)

                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 3)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 3, False)


                assn.Endpoint = 2
                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 4)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 4, False)

                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 5)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 5, False)

                assn.Endpoint = 3
                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 6)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 6, False)

                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 7)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 7, False)

                assn.Endpoint = 4
                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 8)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 8, False)

                Util.LogInfo("Adding association for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") (group 9)", Res)
                zd.API.App.DS_Set_Association_Add_SingleNode(zd.Node_ID, assn, 9, False)
            End If

            ' The association is added only if the query reports it missing. This guards against
            ' adding it twice.
            If senddata Then
                If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue) Then
                    'add a trigger for instant communication and wake-up
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res)
                    sError = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue)
                    ' Success is recognised only by this exact text. Any other result, including
                    ' Nothing (which VB compares as ""), queues the group 1 association for the
                    ' node's next wake-up.
                    If sError <> "Association set successfully" Then
                        Util.LogWarning("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res)
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                            zd.ZWRoot.WakeUp_CQ = New Queue
                        End If
                        Dim wi As New clsWakeUp_Queue_Item
                        wi.item_type = enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        wi.assoc_source = zd.Node_ID
                        wi.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    End If
                End If
            End If

            If isKeyFob Then
                'set the wake-up interval

                Dim interval As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, If(NoQueue, -1, 0))
                ' A result of -1 sends control to the Else branch, which queues an interval
                ' instead of writing one now.
                If interval <> -1 Then
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)
                    ' Intervals of 360 or less are replaced by 1200. For example, 300 becomes 1200
                    ' while 3600 is kept.
                    If Not interval > 360 Then interval = 20 * 60 'default to 20 minutes

                    ' Type &H102 with ID &H59 always gets 43200, whatever was read or clamped
                    ' above.
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H102 And zd.ZWRoot.Manufacturer_Prod_ID = &H59 Then interval = 60 * 60 * 12 'Aeon Key Fob

                    waketime = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, interval, zd.ZWData.CommandClass_Instance)
                    ' The queued retry always carries 3600 (60 * 60 * 1), not the computed
                    ' interval. It is queued on outright failure, or when the result is unknown
                    ' and the node is not a listener.
                    If waketime = eWakeUp_Interval_Set_Result.Failure OrElse (waketime = eWakeUp_Interval_Set_Result.Queued_Result_Unknown And Not IsListener(zd)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                            zd.ZWRoot.WakeUp_CQ = New Queue
                        End If
                        Dim wi As New clsWakeUp_Queue_Item
                        wi.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        wi.config_value = 60 * 60 * 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    End If
                Else
                    ' When the interval could not be read, no live write is tried. The same
                    ' 3600-second WAKEUP_INTERVAL item is queued instead.
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res)

                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                        zd.ZWRoot.WakeUp_CQ = New Queue
                    End If
                    Dim wi As New clsWakeUp_Queue_Item
                    wi.item_type = enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    wi.config_value = 60 * 60 * 1
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)

                End If
            End If

        Catch ex As Exception
            ' Only the exception message is logged, with Res, and the device name is included.
            ' Whatever writes and queue items were completed before the exception remain in place.
            Util.LogError("Error, Exception enabling notifications for Aeon/Aeotec device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res)
        End Try

    End Sub

End Class
End Namespace
