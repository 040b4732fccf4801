' Two interview steps for a node that is being created are handled here. For the notification
' command class, the first finds which notification types the node supports and builds one data
' record per type, filling each record's list of supported events according to the class version.
' For the barrier operator class, the second reads the class version and the list of signal
' subsystems. Both steps load the device from colDevicesCreate by index, change its per-class
' records through the Dev(ccType, Instance, type, -1, -1) indexer, and store the device back. Both
' check Res.Abort between network requests so that a cancelled operation stops early. vByte is
' passed ByRef: &HFF means the version is not yet known, and the version that is then queried is
' handed back to the caller.
Imports System.Collections.Generic
Imports System.Math
Imports Newtonsoft
Imports System.Text
Imports Scheduler
Imports System.Threading
Imports System.Web

Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports Newtonsoft.Json.Linq

Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave

Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.Common
Imports System.Data.SQLite

Namespace HSPI_ZWave
    Partial Class clsZwave

        ''' <summary>
        ''' Produces notification records for one device and instance. A version below 2 (or one
        ''' that stays unknown) takes the single-record path at SkipV3plusConfig. Version 2 and
        ''' above asks the node which types it supports and creates or reuses one record per type.
        ''' At version 2 every event of the type's enum is assumed; at version 3 and above the node
        ''' is asked for its supported events.
        ''' </summary>
        Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_NOTIFICATION(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

            ' Set to True only when the version is below 2 or still unknown, which selects the
            ' single type-0 record built at the end.
            Dim NotSkip As Boolean = False

            Dim Dev As clsDevicesInfo = Nothing
            ' The collection lookup can throw for a missing index, which is then treated the same
            ' as no device.
            Try
                Dev = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                Dev = Nothing
            End Try
            If Dev Is Nothing Then Exit Sub
            If Not (Res Is Nothing) Then If Res.Abort = True Then Exit Sub
            Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_NOTIFICATION")

            If ccType <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4 Then Exit Sub

            Dim appLayer As ZWaveAPI = Nothing

            ' A node with version 1 is only processed again on a Full scan, so a Light or Import
            ' scan of a version 1 node exits here.
            If CI.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4 Then
                If CI.CommandClass_Version = 1 Then
                    If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                        Exit Sub
                    End If
                End If
            End If

            ' For version 2 and above, stored Notification_Types mean the node was already
            ' interviewed, so only a Full scan goes on. A node with no stored types always goes
            ' on.
            If CI.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4 Then
                If CI.CommandClass_Version > 1 Then
                    If Not (Dev.Notification_Types Is Nothing) Then
                        If Dev.Notification_Types.Count > 0 Then
                            If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If

            Try

                ' Starts from the stored type list so that a non-Full scan can reuse it in place
                ' of the node's report.
                Dim Supported_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Nothing
                If Not (Dev.Notification_Types Is Nothing) Then
                    If Dev.Notification_Types.Count > 0 Then
                        Supported_Types = Dev.Notification_Types
                    End If
                End If

                appLayer = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

                ' &HFF means the version is unknown, so the node is asked. Because vByte is ByRef,
                ' the answer also reaches the caller.
                If vByte = &HFF Then
                    vByte = appLayer.App.VERSION_VERSION_CLASS_GET_CD(Dev, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4)
                End If

                ' Versions 0 and 1, and a version that stayed &HFF after the query, jump to the
                ' single-record path. The rest of this Try therefore only sees versions 2 to 254.
                If vByte < 2 Or vByte = 255 Then
                    NotSkip = True
                    GoTo SkipV3plusConfig
                End If

                Dim ResultFailed As Boolean = False

                Dim Bites() As Byte

                ' A failed request returns the 5 bytes of the text "ERROR". The method stops only
                ' when there are no stored types to fall back on. Otherwise it continues.
                Bites = appLayer.App.NOTIFICATION_NOTIFICATION_SUPPORTED_GET(Dev.Node_ID, Instance)
                If Bites IsNot Nothing AndAlso Bites.Length = 5 Then
                    If System.Text.Encoding.Default.GetString(Bites) = "ERROR" Then
                        If Supported_Types Is Nothing OrElse Supported_Types.Length = 0 Then
                            Util.LogWarning("Node " & Dev.Node_ID.ToString & " did not respond to the Notification Supported request.", Res)
                            Exit Sub
                        End If
                    End If
                End If

                If Not (Res Is Nothing) Then If Res.Abort = True Then Exit Sub

                ' Certain device models set ExtraWork, which is passed into the supported-report
                ' parser below.
                Dim ExtraWork As Boolean = False
                If IsFortrezZValve_WV01_Original(Dev) Then ExtraWork = True
                If IsFortrezZSiren(Dev) Then ExtraWork = True

                ' This water sensor model always gets exactly one type, Water, whatever it
                ' reported.
                If IsFortrezZWaterSensor_WWA02(Dev) Then
                    Dim ts As New List(Of ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
                    Dim x_temp As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                    ts.Add(x_temp)
                    Supported_Types = ts.ToArray()
                Else
                    ' Stored types are kept for non-Full scans. Otherwise the raw reply bytes are
                    ' parsed into the type list.
                    If Not (Supported_Types Is Nothing) AndAlso Supported_Types.Length > 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then

                    Else
                        Supported_Types = ZWApplication.Handle_Notification_Supported_Report(Bites, ResultFailed, ExtraWork)
                    End If
                End If

                ' With no types, no records are created and the device is not written back to the
                ' collection.
                If Supported_Types Is Nothing Then Exit Sub
                If Supported_Types.Length = 0 Then Exit Sub

                Dim temp As clsZWaveDevice = Nothing

                Dim SupportInfo As String = ""

                Dim x As String = ""
                Dim EventSupportInfo As New List(Of String)
                Dim L_Add As Boolean = False

                ' Stored on the device so that later non-Full scans skip the supported-types
                ' request (see the check above).
                Dev.Notification_Types = Supported_Types

                ccType = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4
                ' Records are now keyed per type, so the instance's untyped record (type -1) is
                ' removed. CI is cleared so it no longer points at that record.
                Dev(ccType, Instance, -1, -1, -1) = Nothing : CI = Nothing
                Try
                    ' Writes the device back before the abort check, so the collection holds the
                    ' cleared record even if the scan stops here.
                    colDevicesCreate.Item(CDIndex) = Dev
                Catch ex As Exception
                End Try
                If Not (Res Is Nothing) Then If Res.Abort = True Then Exit Sub
                Dev(ccType, Instance, -1, -1, -1) = Nothing

                SupportInfo = "Node " & Dev.Node_ID.ToString & " Supports " & Supported_Types.Length.ToString & " Notification Types: "

                ' One pass per supported type. An exception inside a pass is logged and the loop
                ' goes on with the next type.
                For z As Integer = 0 To Supported_Types.Length - 1
                    x = ""
                    SupportInfo &= Supported_Types(z).ToString & " "
                    Try
                        L_Add = False
                        temp = Nothing
                        Try
                            ' Looks for an existing device with the same node, class, instance and
                            ' type. If none is found, L_Add is set and a new record is built.
                            ' Otherwise the existing device's data is reused.
                            temp = Find_Associated_Device_by_ccType_Type(Dev.Node_ID, ccType, Instance, Convert.ToInt32(Supported_Types(z)))
                        Catch ex As Exception
                            temp = Nothing
                        End Try
                        If temp Is Nothing Then
                            L_Add = True
                        End If

                        If L_Add = True Then
                            ' Using the type as the third key of the indexer returns that type's
                            ' record, which is then stamped with the class and type and stored
                            ' back.
                            CI = Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1)
                            CI.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4
                            CI.ccs_Type = Supported_Types(z)
                            If Not (vByte = &HFF) Then CI.CommandClass_Version = vByte
                            Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI

                            appLayer = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

                            If vByte < 2 Then
                                EventSupportInfo.Add(Get_Notification_Type_String(Supported_Types(z), Dev))
                                Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                            ElseIf vByte = 2 Then
                                'Get Supported_Notification_Events table 
                                Dim Items As New List(Of Byte)
                                ' Version 2 has no event-supported request, so every value of the
                                ' matching event enum counts as supported. A type not listed in
                                ' this Select leaves Items empty, and no event list is stored for
                                ' it.
                                Select Case Supported_Types(z)
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                                        For Each Flag_Type As ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM In System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM))
                                            Items.Add(Convert.ToByte(Flag_Type))
                                        Next
                                End Select

                                Try
                                    If Not (Items Is Nothing) Then
                                        If Items.Count > 0 Then
                                            ' Indexing CI by notification type stores that type's
                                            ' list of event codes.
                                            CI(Supported_Types(z)) = Items.ToArray()
                                            Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            ElseIf vByte > 2 Then
                                'Get Supported_Notification_Events flag table 
                                Dim Bites_Events() As Byte = Nothing

                                ' For version 3 and above the node is asked for this type's
                                ' events. An "ERROR" reply first clears the type's event list, and
                                ' whatever the parser then returns decides the result.
                                Bites_Events = appLayer.App.NOTIFICATION_EVENT_SUPPORTED_GET(Dev.Node_ID, Supported_Types(z), Instance)
                                If Bites_Events IsNot Nothing Then If Bites_Events.Length = 5 Then If System.Text.Encoding.Default.GetString(Bites_Events) = "ERROR" Then CI(Supported_Types(z)) = Nothing
                                Dim Items() As Byte = Nothing
                                Items = ZWApplication.Handle_Notification_Event_Supported_Report(Supported_Types(z), Bites_Events)
                                ' When events come back, one log line is built in the form "<type>
                                ' Supports Events: <event>(<code>), <event>(<code>)". When none
                                ' come back, the type's record is removed and CI is cleared so the
                                ' battery step below skips it.
                                If Not (Items Is Nothing) AndAlso Items.Length > 0 Then
                                    CI(Supported_Types(z)) = Items
                                    For Each Flag_Type As Byte In Items
                                        If String.IsNullOrEmpty(x) = True Then
                                            x = Supported_Types(z).ToString & " Supports Events: " & CI.Notification_Event(Flag_Type) & "(" & Flag_Type.ToString & ")"
                                        Else
                                            x &= ", " & CI.Notification_Event(Flag_Type) & "(" & Flag_Type.ToString & ")"
                                        End If
                                    Next
                                    EventSupportInfo.Add(x)
                                    Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                                Else
                                    Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = Nothing
                                    CI = Nothing
                                End If

                            End If
                        Else
                            ' An existing device is found, so its data record is reused, and its
                            ' type and version are refreshed before it is stored under this type.
                            CI = temp.ZWData
                            CI.ccs_Type = Supported_Types(z)
                            If Not (vByte = &HFF) Then CI.CommandClass_Version = vByte
                            Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                            If vByte > 2 Then
                                'GetSupportedNotificationEventsFlag table 
                                Dim Items() As Byte = Nothing
                                ' The node is asked again only when the record has no cached event
                                ' types or the scan is Full. Otherwise the cached list stays. This
                                ' log line leaves out the numeric codes.
                                If CI.Notification_Event_Types Is Nothing OrElse CI.Notification_Event_Types.Count = 0 OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full Then

                                    appLayer = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

                                    Dim Bites_Events() As Byte
                                    Bites_Events = appLayer.App.NOTIFICATION_EVENT_SUPPORTED_GET(Dev.Node_ID, Supported_Types(z), Instance)
                                    If Bites_Events IsNot Nothing Then If Bites_Events.Length = 5 Then If System.Text.Encoding.Default.GetString(Bites_Events) = "ERROR" Then CI(Supported_Types(z)) = Nothing

                                    Items = Nothing
                                    Items = ZWApplication.Handle_Notification_Event_Supported_Report(Supported_Types(z), Bites_Events)
                                    If Not (Items Is Nothing) AndAlso Items.Length > 0 Then
                                        CI(Supported_Types(z)) = Items
                                        For Each Flag_Type As Byte In Items
                                            If String.IsNullOrEmpty(x) = True Then
                                                x = Supported_Types(z).ToString & " Supports Events: " & CI.Notification_Event(Flag_Type)
                                            Else
                                                x &= ", " & CI.Notification_Event(Flag_Type)
                                            End If
                                        Next
                                        EventSupportInfo.Add(x)
                                        Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                                    Else
                                        Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = Nothing
                                        CI = Nothing
                                    End If


                                End If
                            Else
                                ' Below version 3 an existing record keeps its event list as it
                                ' is. Only the type's description is logged.
                                EventSupportInfo.Add(Get_Notification_Type_String(Supported_Types(z), Dev))
                                Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                            End If


                        End If

                        ' For nodes that report the Battery class, polling of this record is
                        ' switched off by zeroing both the rate and the counter.
                        If Not (CI Is Nothing) Then

                            If Dev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY) Then
                                CI.PollRate = 0
                                CI.PollCounter = 0
                            End If
                            Dev(ccType, Instance, Convert.ToInt32(Supported_Types(z)), -1, -1) = CI
                        End If
                    Catch exAA As Exception
                        ' The error goes to Res for the user, and a debug copy also carries the
                        ' node number.
                        Util.LogError("Exception creating Notification device for type " & Supported_Types(z).ToString & ": " & exAA.Message, Res)
                        Util.LogDebug("Exception creating Notification device (Node=" & Dev.Node_ID.ToString & ") for type " & Supported_Types(z).ToString & ": " & exAA.Message)

                    End Try

                    ' An abort here skips the summary logs and the final write-back, but records
                    ' already stored on Dev stay.
                    If Not (Res Is Nothing) Then If Res.Abort = True Then Exit Sub
                Next

                ' Example summary: "Node 5 Supports 2 Notification Types: Smoke Water ".
                Util.LogInfo(SupportInfo, Res)

                If Not (EventSupportInfo Is Nothing) AndAlso EventSupportInfo.Count > 0 Then
                    For Each V As String In EventSupportInfo
                        Util.LogInfo(V, Res)
                    Next
                End If

                ' Cleared so that the shared tail after the labels never builds the single type-0
                ' record once the per-type path has run.
                NotSkip = False

            Catch exX As Exception
                ' After an error, control falls through both labels. With NotSkip False, only the
                ' final write-back of Dev runs.
                Util.LogError("Exception in Class SubDevice (Part A) for CC-NOTIFICATION: " & exX.Message)
                GoTo ExCatch
            End Try

            ' The per-type path ends here, because its records were stored through the indexer
            ' inside the loop.
            Exit Sub
ExCatch:

SkipV3plusConfig:

            Try
                ' Version 1 or unknown version: the caller's CI becomes one record with type 0 and
                ' version 1, stored under the untyped key -1.
                If NotSkip = True Then
                    'for V1 only:
                    CI.ccs_Type = 0
                    CI.CommandClass = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION_V4
                    CI.CommandClass_Version = 1
                    Dev(ccType, Instance, -1, -1, -1) = CI

                End If


            Catch ex As Exception
                Util.LogError("Exception in Class SubDevice (Part B) for CC-NOTIFICATION: " & ex.Message, Res)
            End Try
            Try
                ' Stores the changed device in the creation collection. A failure is ignored.
                colDevicesCreate.Item(CDIndex) = Dev

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Sets up barrier operator data when the class version is 3 or above, or unknown. It
        ''' queries an unknown version and records it on CI, MyNetwork.CCVersion and the device. It
        ''' then gets the supported signal subsystems, using the cache on Import and Light scans,
        ''' and logs the audible and visual ones.
        ''' </summary>
        Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_BARRIER_OPERATOR(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef Priority As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

            Dim Dev As clsDevicesInfo = Nothing
            Try
                Dev = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                Dev = Nothing
            End Try
            If Dev Is Nothing Then Exit Sub

            If ccType <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR Then Exit Sub

            ' A known version below 3 has nothing to do here. &HFF goes on so the version can be
            ' queried.
            If vByte < 3 AndAlso vByte <> &HFF Then
                Exit Sub
            End If

            If Not (Res Is Nothing) Then If Res.Abort = True Then Exit Sub

            Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_BARRIER_OPERATOR")

            Dim appLayer As ZWaveAPI = Nothing

            Try

                appLayer = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

                If vByte = &HFF Then
                    ' The queried version is handed back through ByRef vByte. A known value is
                    ' saved in the record, in the network's per-node version table, and on the
                    ' device.
                    vByte = appLayer.App.VERSION_VERSION_CLASS_GET_CD(Dev, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR)
                    If Not (vByte = &HFF) Then
                        CI.CommandClass_Version = vByte
                        Try
                            MyNetwork.CCVersion(Dev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR) = vByte
                        Catch ex As Exception
                        End Try
                        Try
                            Dev(ccType, Instance, -1, -1, -1) = CI
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' After the query, an unknown version is logged as a warning and a version below 3
                ' exits quietly. Neither case writes the device back.
                If vByte = &HFF Then
                    Util.LogWarning("Could not get the BARRIER OPERATOR command class version for node " & Dev.Node_ID.ToString & " " & Util.IIf(Instance > 0, " at endpoint " & Instance.ToString, "") & ".", Res)
                    Exit Sub
                ElseIf vByte < 3 Then
                    Exit Sub

                Else

                    Dim Bites() As Byte = Nothing

                    ' On Import or Light scans, a non-empty cached Support_Byte is reused and the
                    ' node is not asked. Every other scan queries again.
                    If CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso (SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Or SyncScanType = ZW_ConstantsEnums.SyncType.Light) Then

                    Else

                        ' With the Wait option the call blocks until the reply is placed in Bites,
                        ' which is passed ByRef. The reply is only used when it has more than 2
                        ' bytes and begins with 0x66, 0x05, the Barrier Operator class and its
                        ' Signal Supported Report command.
                        If appLayer.App.BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET(Dev.Node_ID, CI.CommandClass_Instance, Bites, ZW_ConstantsEnums.eWaitOrNot.Wait) Then

                            If Bites IsNot Nothing AndAlso Bites.Length > 2 Then
                                If Bites(0) = &H66 And Bites(1) = &H5 Then
                                    ' The handler fills CI.Support_Byte with subsystem codes. Each
                                    ' code is cast to the subsystem enum, and only
                                    ' Audible_Notification and Visual_Notification are logged. Any
                                    ' other code leaves hasSupportedSubsystems False, and a single
                                    ' "does not support" line is logged instead.
                                    If appLayer.App.Handle_BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT(CI, Bites) AndAlso CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 Then
                                        Dim t As ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE
                                        Dim hasSupportedSubsystems As Boolean = False
                                        For Each subsystem As Byte In CI.Support_Byte
                                            t = subsystem
                                            If t = ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE.Audible_Notification Then
                                                Util.LogInfo("Node " & Dev.Node_ID.ToString & " supports Barrier Operator Signal Type: Audible")
                                                hasSupportedSubsystems = True
                                            ElseIf t = ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_TYPE.Visual_Notification Then
                                                Util.LogInfo("Node " & Dev.Node_ID.ToString & " supports Barrier Operator Signal Type: Visual")
                                                hasSupportedSubsystems = True
                                            End If
                                        Next
                                        If Not hasSupportedSubsystems Then
                                            Util.LogInfo("Node " & Dev.Node_ID.ToString & " does not support Barrier Operator Signal Subsystems or there was a problem retrieving the supported signal list.")
                                        End If

                                    End If
                                End If
                            End If
                        End If

                    End If

                    Try
                        ' The record and device are stored even when the cached list was reused or
                        ' the signal query failed, so the saved version is kept.
                        Dev(ccType, Instance, -1, -1, -1) = CI
                    Catch ex As Exception
                    End Try
                    Try
                        colDevicesCreate.Item(CDIndex) = Dev
                    Catch ex As Exception
                    End Try


                End If

            Catch ex As Exception
                ' An exception is logged without Res, and the device is not written back to the
                ' collection.
                Util.LogError("Exception in Class SubDevice for CC-BARRIER_OPERATOR: " & ex.Message)
            End Try

        End Sub

    End Class
End Namespace
