' Configures Z-Wave devices so they send status and wake-up reports to HomeSeer, with one
' procedure per device family as members of the partial clsZwave class. Most procedures first sort
' the device into two flags using the root node's manufacturer ID, product type and product ID.
' One flag says whether HomeSeer must be in association group 1 of the root node. The other says
' whether the wake-up interval must be programmed. Each command is tried at once through
' zd.API.App, and when it fails or cannot be confirmed on a sleeping node, a clsWakeUp_Queue_Item
' is pushed onto zd.ZWRoot.WakeUp_CQ so the work is repeated when the device next wakes. Some
' procedures also write configuration parameters or change zd.ZWData.PollRate, and each catches
' its own exceptions and logs them against Res instead of rethrowing.
Imports System.IO
Imports System.Web
Imports Scheduler
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Enable Notifications"
    ''' <summary>
    ''' Uses the same signature as the other procedures in this region: the device, a queue flag,
    ''' the sync type, and an optional result object passed ByRef so the logging calls can attach
    ''' messages to the caller's result.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_COMPANY_TEMPLATE(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        'Template Code

        'Parameters
        '
        'Format of Set Parameter Command
        'Function CONFIGURATION_CONFIGURATION_SET(ByRef zd As clsZWaveDevice, Parameter As Byte, Value As Int32, Size As Byte, Optional CI As Byte = 0, Optional Priority As Boolean = False) As String
        'Parameter = The Usage of the parameter
        'Value = the Unsigned value you will set the parameter to
        'Not calculated by size, we will calculate that - so please just place your value that you want the device to achieve
        'size = The size of the value in bytes
        'so for size 1 - 0-255
        'for size 2 - 0-65,535
        'for size 3 - 0-16,777,215

        'queries
        '
        'Format of query Command
        'Function CONFIGURATION_CONFIGURATION_GET_Queue(ByRef zd As clsZWaveDevice, ParamNo As Byte, Optional CI As Byte = 0, Optional Priority As Boolean = False) As Integer
        'Parameter = The Usage of the parameter
        'This will send a parameter query

        If zd Is Nothing Then
            ' With no device there is no name to report, so this logs at debug level and passes no
            ' result object.
            Util.LogDebug("EnableNotifications_COMPANY called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim Cmd As String = ""
        Dim Queued As Boolean = False
        Dim QueueWakeUp As Boolean = False

        'Example Note - How do we know how to set options instead of tracking them all with if classes
        'We have the classes and each class has a GUI made to set them
        'So you can pull the class in the classes.xml file to know how to code what you want to do

        'Steps
        'Pull the class for the classes.xml file
        'Add the class to the clsZWaveApp
        'Create a send command if url with this information

        Try
        Catch ex As Exception
            ' Any exception is logged with the device name and attached to Res rather than
            ' propagated to the caller.
            Util.LogError("Error, Exception enabling notifications for COMPANY device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try

    End Sub

    ''' <summary>
    ''' Sorts the device with a manufacturer table, then applies an override for one thermostat
    ''' model. It then associates HomeSeer with the root node if needed, and finally reads and
    ''' rewrites the wake-up interval. Priority is forwarded to every immediate command and the
    ''' association read. The FortrezZ procedure below repeats this table and these steps, so a
    ''' change made here must also be made there to keep both families in step.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_LS_Control(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_LS_Control called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        ' Receives the text returned by the association set; only the exact string "Association
        ' set successfully" counts as success.
        Dim Cmd As String = ""
        ' A result of Failure, or Queued_Result_Unknown on a node that IsListener reports as not
        ' listening, makes the code queue the interval for the next wake-up.
        Dim Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
        ' Both flags start False, so a device that matches no case below gets neither the
        ' association nor the wake-up programming.
        Dim EnableHomeSeerNotifications As Boolean = False
        Dim IsMultiChannelRootNoEndPoint As Boolean = False

        ' MyNetwork() is called again inside the siren branch, so the method returns early when it
        ' is Nothing; nothing is logged in that case.
        If MyNetwork() Is Nothing Then
            Exit Sub
        End If

        Try
            ' The decision uses ZWRoot rather than zd itself, so an endpoint device is sorted by
            ' its root node's identity; manufacturer IDs not listed here leave both flags False.
            Select Case zd.ZWRoot.Manufacturer_ID
                Case 2
                    EnableHomeSeerNotifications = True
                    IsMultiChannelRootNoEndPoint = True
                Case 132
                    ' For manufacturer 132, only product types 19, 99 and 97 get wake-up
                    ' programming, and none of them gets the root association.
                    If zd.ZWRoot.Manufacturer_Prod_Type = 19 Or zd.ZWRoot.Manufacturer_Prod_Type = 99 Or zd.ZWRoot.Manufacturer_Prod_Type = 97 Then
                        EnableHomeSeerNotifications = True
                        IsMultiChannelRootNoEndPoint = False
                    End If
                    ' This runs separately from the product-type test above. A siren model that
                    ' supports the Notification class is polled twice, for notification type &H8
                    ' with events &H5 and &H1, and both Boolean results are discarded.
                    If IsFortrezZSiren(zd) Then
                        If MyNetwork().NodeSupportsClass(zd, CommandClass.COMMAND_CLASS_NOTIFICATION) Then
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, &H8, &H5, Priority) 'Siren-Siren
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, &H8, &H1, Priority) 'Siren-Siren

                        End If
                    End If
                Case 30
                    EnableHomeSeerNotifications = True
                    IsMultiChannelRootNoEndPoint = True
                Case 113
                    ' Product ID 861 and one of product types 2, 4 or 5 must all match; other
                    ' products from this manufacturer keep both flags False.
                    If zd.ZWRoot.Manufacturer_Prod_ID = 861 Then
                        If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 4 Or zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                            EnableHomeSeerNotifications = True
                            IsMultiChannelRootNoEndPoint = False
                        End If
                    End If
                Case 5
                    ' Only this one product type and ID pair gets wake-up programming, and
                    ' IsMultiChannelRootNoEndPoint stays False, so no association is attempted.
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H4341 And zd.ZWRoot.Manufacturer_Prod_ID = &H9000 Then
                        EnableHomeSeerNotifications = True
                    End If
                Case 96
                    ' The parentheses matter: VB's And binds tighter than Or, so without them
                    ' product type &H101 would match with any product ID instead of only ID 1.
                    If (zd.ZWRoot.Manufacturer_Prod_Type = &H101 Or zd.ZWRoot.Manufacturer_Prod_Type = &H202 Or zd.ZWRoot.Manufacturer_Prod_Type = &HB Or zd.ZWRoot.Manufacturer_Prod_Type = 6) And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                        EnableHomeSeerNotifications = True
                        IsMultiChannelRootNoEndPoint = True
                    End If
                Case 134
                    ' Product type 2 always gets the root association, but wake-up programming
                    ' only happens when the root lists the Wake Up command class; nodes without
                    ' that class skip the interval step.
                    If zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                        IsMultiChannelRootNoEndPoint = True
                        If zd.ZWRoot.CheckClass(CommandClass.COMMAND_CLASS_WAKE_UP) Then
                            EnableHomeSeerNotifications = True
                        End If
                    End If
            End Select

            ' This runs after the Select, so it overrides whatever the manufacturer case chose for
            ' the association flag while leaving EnableHomeSeerNotifications as it was.
            If Is2GigCT100(zd) = True Then
                'CT100 is a multilevel (A sub CC) and a multichannel (Special commands) device
                'It should send notifications without its channels being associated to parents
                IsMultiChannelRootNoEndPoint = False

                'This stops frequent polling
                zd.ZWData.PollRate = 1800
            End If

            ' The code reads the existing association first (the last argument is False) and only
            ' sends a set when HomeSeer is missing from group 1, so repeated calls do not resend
            ' it.
            If IsMultiChannelRootNoEndPoint = True Then

                'Associate HomeSeer to the root device (HomeSeer is Always First!)
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = True Then 'HomeSeer is already associated with this device
                    'Looking Good
                Else
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    ' The group number 1 here must match the group stored in the wake-up queue
                    ' item below, so the retry repeats the same association.
                    Cmd = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)
                    If (Cmd <> "Association set successfully") Then
                        'We failed, let's do this at wakeup
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        ' The queue is created lazily on ZWRoot, so items queued through any
                        ' endpoint share the root node's single wake-up queue.
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        ' The item records the node ID and group 1, which is enough for the
                        ' wake-up handler to repeat this association set.
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        wQI.assoc_source = zd.Node_ID
                        wQI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                End If
            End If

            If EnableHomeSeerNotifications = True Then
                ' The code treats -1 as no interval available; any other value is the device's
                ' current setting.
                Dim QR As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                If QR <> -1 Then
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    ' Worked example: a reported 3600 is above 360 and is written back unchanged,
                    ' while a reported 300 (or 0) is replaced by 1200, which is twenty minutes in
                    ' seconds.
                    If QR > 360 Then
                        'Don't change value
                    Else
                        'This is the default all other sleeepy Z-Wave devices...
                        QR = 1200
                    End If
                    ' The interval is written even when unchanged, because the log line above ties
                    ' this set to making the device send its wake-up notifications to HomeSeer.
                    Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, QR, zd.ZWData.CommandClass_Instance)
                    ' OrElse then And means the queue fallback runs on an outright failure, or on
                    ' an unconfirmed send to a non-listening node; an unconfirmed send to a
                    ' listener is not queued. VB's And still calls IsListener when Result is
                    ' something else.
                    If Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (IsListener(zd) = False)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        ' The queued retry carries 3600 seconds, not QR, so the interval
                        ' programmed at wake-up can differ from the one attempted just now.
                        wQI.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                Else
                    ' With no current interval available, nothing is sent now; programming the
                    ' interval is left entirely to the next wake-up.
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim wQI As New clsWakeUp_Queue_Item
                    wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    wQI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                End If
            End If

        Catch ex As Exception
            ' The log message names the LS_Control family so it can be told apart from the
            ' identical FortrezZ procedure's log output.
            Util.LogError("Error, Exception enabling notifications for LS_Control device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub
    ''' <summary>
    ''' Decides only from the node's listening state rather than a manufacturer table. A sleeping
    ''' node gets a fixed 43200-second wake-up interval without reading the current value first. One
    ''' product type and ID pair also gets a configuration parameter written.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Hank(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        ' Unlike most procedures here, a Nothing device returns without logging.
        If zd Is Nothing Then
            Exit Sub
        End If

        Dim Cmd As String = ""
        Dim Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
        Dim EnableHomeSeerNotifications As Boolean = False
        Dim IsMultiChannelRootNoEndPoint As Boolean = False

        If MyNetwork() Is Nothing Then
            Exit Sub
        End If

        Try

            ' A listening node is always reachable, so only non-listening nodes get a wake-up
            ' interval.
            If zd.API.IsListening(zd.Node_ID) = True Then
                EnableHomeSeerNotifications = False
            Else
                EnableHomeSeerNotifications = True
            End If

            ' Product type &H201 with product ID &H12 gets parameter 18 set to 600 as a 2-byte
            ' value, which is within the 0 to 65,535 range for that size. The returned text is
            ' discarded and nothing is queued if the set fails.
            If zd.ZWRoot.Manufacturer_Prod_Type = &H201 And zd.ZWRoot.Manufacturer_Prod_ID = &H12 Then
                Cmd = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 18, 600, 2)
            End If

            ' 43200 seconds is twelve hours.
            Dim WakeUp As Integer = 43200

            If EnableHomeSeerNotifications = True Then 'USE THIS
                Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WakeUp, zd.ZWData.CommandClass_Instance)
                ' On failure, or an unconfirmed send to a non-listening node, the retry is queued
                ' with 3600 seconds rather than the 43200 attempted here.
                If Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (IsListener(zd) = False)) Then
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim wQI As New clsWakeUp_Queue_Item
                    wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    wQI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                End If
            End If ' check on set ok

        Catch ex As Exception
            ' This log call adds the stack trace to the exception message.
            Util.LogError("Error, Exception enabling notifications for Express_Controls device (" & Util.DeviceName(zd) & "):=" & ex.Message & " Trace:" & ex.StackTrace, Res, "")
        End Try
    End Sub
    ''' <summary>
    ''' Sorts devices by manufacturer 30 or 12, then lets the node's listening state turn off
    ''' wake-up programming. It associates HomeSeer with the root where required and writes a
    ''' model-specific wake-up interval. It ends with fixed configuration writes for several switch
    ''' and thermostat models, which run whatever the flags say.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Express_Controls_HomeSeer(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_Express_Controls called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim Cmd As String = ""
        Dim Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
        Dim EnableHomeSeerNotifications As Boolean = False
        Dim IsMultiChannelRootNoEndPoint As Boolean = False

        If MyNetwork() Is Nothing Then
            Exit Sub
        End If

        Try
            Select Case zd.ZWRoot.Manufacturer_ID
                ' Manufacturer 30 gets both flags, except product ID 1 with product type 4, which
                ' keeps the association but skips wake-up programming.
                Case 30
                    EnableHomeSeerNotifications = True
                    IsMultiChannelRootNoEndPoint = True

                    If zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 4 Then
                        EnableHomeSeerNotifications = False
                    End If
                Case 12
                    ' For manufacturer 12, the model matched by IsHSM200 keeps the wake-up flag
                    ' False and all other models get it, while every model from this manufacturer
                    ' gets the root association.
                    If IsHSM200(zd) Then
                    Else 'All others in this family are sleepy
                        EnableHomeSeerNotifications = True
                    End If
                    IsMultiChannelRootNoEndPoint = True
            End Select

            ' This override comes after the Select, so a listening node never gets wake-up
            ' programming, whatever its manufacturer case chose; the association flag is not
            ' affected.
            If zd.API.IsListening(zd.Node_ID) = True Then
                EnableHomeSeerNotifications = False
            End If

            If IsMultiChannelRootNoEndPoint = True Then

                'Associate HomeSeer to the root device (HomeSeer is Always First!)
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = True Then 'HomeSeer is already associated with this device
                    'Looking Good
                Else
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    Cmd = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)
                    If (Cmd <> "Association set successfully") Then
                        'We failed, let's do this at wakeup
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        wQI.assoc_source = zd.Node_ID
                        wQI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                End If
            End If

            Dim WakeUp As Integer
            ' Default of twelve hours. Manufacturer 12 with product ID 8 and type &H201 keeps it,
            ' product ID 1 with type 2 gets 1200 seconds, and any other device keeps 43200.
            WakeUp = 43200
            If zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_ID = 8 And zd.ZWRoot.Manufacturer_Prod_Type = &H201 Then
                'HSM200
            ElseIf zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                WakeUp = 1200 '20 minutes
            End If


            If EnableHomeSeerNotifications = True Then 'USE THIS
                Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                ' Unlike the LS_Control path, the current interval is not read first; the value
                ' comes only from the model checks above.
                Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, WakeUp, zd.ZWData.CommandClass_Instance)
                If Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (IsListener(zd) = False)) Then
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim wQI As New clsWakeUp_Queue_Item
                    wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    ' This retry carries the same model-specific WakeUp value, so the wake-up
                    ' handler programs exactly what was attempted here.
                    wQI.config_value = WakeUp
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                End If
            End If 'check on set OK

            'Miscellania

            If IsHSWD200orHSWX300(zd) Or IsHSFC200(zd) Then ' these use the same configuration but the HSWX300 supports basic reports
                ' Either model check sets parameter &H1E to 5 as a single byte; the returned text
                ' is discarded and a failure is not queued.
                Cmd = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, &H1E, &H5, 1) '30
            End If
            If IsHSWS200(zd) Then
                ' The model matched by IsHSWS200 gets parameter &H1F instead, set to 5 as a single
                ' byte.
                Cmd = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, &H1F, &H5, 1) '31
            End If

            'Thermostats
            If zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_ID = &HB And zd.ZWRoot.Manufacturer_Prod_Type = &H201 Then 'HSTX300
                ' The thermostat checks need all three values to match (manufacturer 12, the
                ' product ID, and product type &H201); this model gets parameter 4 set to 0 as one
                ' byte.
                Cmd = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, 4, 0, 1)
            End If
            If zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_ID = 9 And zd.ZWRoot.Manufacturer_Prod_Type = &H201 Then 'HSTX200
                ' Parameter &H13 set to 0 as one byte, for product ID 9; the returned text is
                ' discarded.
                Cmd = zd.API.App.CONFIGURATION_CONFIGURATION_SET(zd, &H13, 0, 1)
            End If

        Catch ex As Exception
            ' Exceptions from any step above, including the configuration writes, end up here with
            ' the message and the stack trace.
            Util.LogError("Error, Exception enabling notifications for Express_Controls device (" & Util.DeviceName(zd) & "):=" & ex.Message & " Trace:" & ex.StackTrace, Res, "")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same manufacturer table, thermostat override, association and wake-up steps as the
    ''' LS_Control procedure, line for line. Only the device family named in its log messages
    ''' differs.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_FortrezZ(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_FortrezZ called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim Cmd As String = ""
        Dim Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
        Dim EnableHomeSeerNotifications As Boolean = False
        Dim IsMultiChannelRootNoEndPoint As Boolean = False

        If MyNetwork() Is Nothing Then
            Exit Sub
        End If

        Try
            Select Case zd.ZWRoot.Manufacturer_ID
                Case 2
                    EnableHomeSeerNotifications = True
                    IsMultiChannelRootNoEndPoint = True
                Case 132
                    If zd.ZWRoot.Manufacturer_Prod_Type = 19 Or zd.ZWRoot.Manufacturer_Prod_Type = 99 Or zd.ZWRoot.Manufacturer_Prod_Type = 97 Then
                        EnableHomeSeerNotifications = True
                        IsMultiChannelRootNoEndPoint = False
                    End If
                    ' As in the LS_Control table, siren models are polled for notification type
                    ' &H8 whether or not the product-type test above matched.
                    If IsFortrezZSiren(zd) Then
                        If MyNetwork().NodeSupportsClass(zd, CommandClass.COMMAND_CLASS_NOTIFICATION) Then
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, &H8, &H5, Priority) 'Siren-Siren
                            zd.API.App.NOTIFICATION_NOTIFICATION_GET_V2_Boolean(zd, &H8, &H1, Priority) 'Siren-Siren

                        End If
                    End If
                Case 30
                    EnableHomeSeerNotifications = True
                    IsMultiChannelRootNoEndPoint = True
                Case 113
                    If zd.ZWRoot.Manufacturer_Prod_ID = 861 Then
                        If zd.ZWRoot.Manufacturer_Prod_Type = 2 Or zd.ZWRoot.Manufacturer_Prod_Type = 4 Or zd.ZWRoot.Manufacturer_Prod_Type = 5 Then
                            EnableHomeSeerNotifications = True
                            IsMultiChannelRootNoEndPoint = False
                        End If
                    End If
                Case 5
                    If zd.ZWRoot.Manufacturer_Prod_Type = &H4341 And zd.ZWRoot.Manufacturer_Prod_ID = &H9000 Then
                        EnableHomeSeerNotifications = True
                    End If
                Case 96
                    If (zd.ZWRoot.Manufacturer_Prod_Type = &H101 Or zd.ZWRoot.Manufacturer_Prod_Type = &H202 Or zd.ZWRoot.Manufacturer_Prod_Type = &HB Or zd.ZWRoot.Manufacturer_Prod_Type = 6) And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                        EnableHomeSeerNotifications = True
                        IsMultiChannelRootNoEndPoint = True
                    End If
                Case 134
                    If zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                        IsMultiChannelRootNoEndPoint = True
                        If zd.ZWRoot.CheckClass(CommandClass.COMMAND_CLASS_WAKE_UP) Then
                            EnableHomeSeerNotifications = True
                        End If
                    End If
            End Select

            ' This override again runs after the table, so the matched thermostat skips the root
            ' association and has its PollRate set to 1800.
            If Is2GigCT100(zd) = True Then
                'CT100 is a multilevel (A sub CC) and a multichannel (Special commands) device
                'It should send notifications without its channels being associated to parents
                IsMultiChannelRootNoEndPoint = False

                'This stops frequent polling
                zd.ZWData.PollRate = 1800
            End If

            If IsMultiChannelRootNoEndPoint = True Then

                'Associate HomeSeer to the root device (HomeSeer is Always First!)
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, Priority, False) = True Then 'HomeSeer is already associated with this device
                    'Looking Good
                Else
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    Cmd = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, Priority, 0)
                    If (Cmd <> "Association set successfully") Then
                        'We failed, let's do this at wakeup
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        wQI.assoc_source = zd.Node_ID
                        wQI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                End If
            End If

            If EnableHomeSeerNotifications = True Then
                Dim QR As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, Priority)
                ' As above, a value of 360 or less is raised to 1200 before the set, and -1 defers
                ' programming to the wake-up queue.
                If QR <> -1 Then
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If QR > 360 Then
                        'Don't change value
                    Else
                        'This is the default all other sleeepy Z-Wave devices...
                        QR = 1200
                    End If
                    Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, QR, zd.ZWData.CommandClass_Instance)
                    If Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (IsListener(zd) = False)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        wQI.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                Else
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim wQI As New clsWakeUp_Queue_Item
                    wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    ' This queued value is the same 3600 used by the other retry branches.
                    wQI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                End If
            End If

        Catch ex As Exception
            Util.LogError("Error, Exception enabling notifications for FortrezZ device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub
    ''' <summary>
    ''' Only changes the poll rate, setting it to 43200 when IsIblinds matches; no association or
    ''' wake-up commands are sent. There is no Nothing check, and any exception is swallowed without
    ''' logging.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_IBLINDS(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        Try

            'Set Poll value for iBlinds
            If IsIblinds(zd) Then
                zd.ZWData.PollRate = 43200
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Handles only the association step for one thermostat model. NoQueue is forwarded as the
    ''' third argument of the association read and set. Unlike the other procedures, there is no
    ''' MyNetwork() check before the commands.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_2GIG(ByRef zd As clsZWaveDevice, ByVal NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zd Is Nothing Then
            Util.LogDebug("EnableNotifications_2GIG called and passed a device that is NOTHING", Nothing, "")
            Exit Sub
        End If

        Dim Cmd As String = ""
        Dim Result As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
        Dim EnableHomeSeerNotifications As Boolean = False
        Dim IsMultiChannelRootNoEndPoint As Boolean = False

        Try
            ' This is the opposite of the LS_Control and FortrezZ procedures, where the same check
            ' clears the association flag and sets PollRate to 1800. Here it sets the flag so the
            ' root gets HomeSeer in group 1, and PollRate is left unchanged.
            If Is2GigCT100(zd) = True Then
                'CT100 is a multilevel (A sub CC) and a multichannel (Special commands) device
                IsMultiChannelRootNoEndPoint = True
            End If

            If IsMultiChannelRootNoEndPoint = True Then

                'Associate HomeSeer to the root device (HomeSeer is Always First!)
                If zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) = True Then 'HomeSeer is already associated with this device
                    'Looking Good
                Else
                    Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ")", Res, "")
                    ' A reply other than the exact success text queues an ASSOCIATION_SET_HOMESEER
                    ' item for group 1, which is repeated on the root node's next wake-up.
                    Cmd = zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    If (Cmd <> "Association set successfully") Then
                        'We failed, let's do this at wakeup
                        Util.LogInfo("Instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") failed.  The command will be queued and sent when it next wakes up.", Res, "")
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
                        wQI.assoc_source = zd.Node_ID
                        wQI.assoc_group = 1
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                End If
            End If

            If EnableHomeSeerNotifications = True Then
                Dim QR As Integer = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_GET(zd.Node_ID, NoQueue)
                If QR <> -1 Then
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If QR > 360 Then
                        'Don't change value
                    Else
                        'This is the default all other sleeepy Z-Wave devices...
                        QR = 1200
                    End If
                    Result = zd.API.App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, QR, zd.ZWData.CommandClass_Instance)
                    If Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (Result = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (IsListener(zd) = False)) Then
                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                        Dim wQI As New clsWakeUp_Queue_Item
                        wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                        wQI.config_value = 3600
                        zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                    End If
                Else
                    Util.LogInfo("Programming device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") to send wake-up notifications to HomeSeer.", Res, "")
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    Dim wQI As New clsWakeUp_Queue_Item
                    wQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
                    wQI.config_value = 3600
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wQI)
                End If
            End If

        Catch ex As Exception
            ' Logged against Res with the device name, and the exception is not rethrown.
            Util.LogError("Error, Exception enabling notifications for 2GIG device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
        End Try
    End Sub
#End Region


End Class
End Namespace
