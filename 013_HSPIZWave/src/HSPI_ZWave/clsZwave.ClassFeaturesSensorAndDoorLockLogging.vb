' Builds child-device data for a node's sensor and door-lock-logging command classes by querying
' the node and writing per-sensor entries back into the parent device record. Each routine reads
' the parent record from colDevicesCreate by CDIndex and stops if Res.Abort is set. It then sends
' GET requests through the interface returned by DM.GetNodeIF and parses the replies. Results are
' stored as clsZWaveDataV3dot0 entries through the parent's indexer, keyed by command class,
' instance, type, subtype and scale, and the record is written back to colDevicesCreate. A
' non-Full sync reuses data already stored (alarm types, found child devices, log record counts)
' instead of asking the node again. Failures are logged through Res and usually clear the entry
' rather than propagate.
Imports System.Text
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace HSPI_ZWave
Partial Friend Class clsZwave
#Region "Plugin Utility-Related Functions"
    ''' <summary>
    ''' Utility function to create child device/s - for CC-SENSOR
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR(CDIndex As Integer,
                                                                     ByRef CI As clsZWaveDataV3dot0,
                                                                     ccType As Zensys.ZWave.CommandClasses.Types,
                                                                     ByRef vByte As Byte,
                                                                     ByRef Priority As Boolean,
                                                                     ByRef Instance As Integer,
                                                                     SyncScanType As ZW_ConstantsEnums.SyncType,
                                                                     ByRef Res As ControllerFunction)

        ' Creates or refreshes the entries for binary, multilevel and alarm sensors of one node
        ' instance. The path depends on the command class version in vByte. Because vByte and CI
        ' are ByRef, the caller sees the version and entry this routine settles on.
        Dim b() As Byte
        Dim dvParent As clsDevicesInfo = Nothing

        Try
            ' A missing index throws here; the catch turns that into a Nothing parent, and the sub
            ' then exits without doing anything.
            dvParent = colDevicesCreate.Item(CDIndex)
        Catch ex As Exception
            dvParent = Nothing
        End Try
        If dvParent Is Nothing Then Exit Sub
        If Res IsNot Nothing Then
            ' The abort check comes before any node traffic, so a cancelled scan sends no
            ' requests.
            If Res.Abort Then Exit Sub
        End If

        Dim ZW As ZWaveAPI = Nothing
        LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SENSOR")
        Try
            ' The class is set before branching so that every entry stored below carries it.
            CI.CommandClass = ccType
            'Get Version Information 
            If (vByte < 1 AndAlso vByte < 255) AndAlso (CI.CommandClass_Version > 0) Then
                vByte = CI.CommandClass_Version
            End If
            Select Case ccType
                Case Zensys.ZWave.CommandClasses.Types.SensorBinary
                    ' A version of 255 skips binary sensor setup entirely. Only version 2 asks the
                    ' node for its sensor types; any other version stores CI under its current
                    ' type, subtype and scale.
                    If vByte < 255 Then
                        CI.CommandClass_Version = vByte
                        If vByte = 2 Then
                            Dim BSensorTypes() As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE = Nothing
                            Dim sBytes() As Byte = Nothing
                            Dim sTypes As String = ""
                            b = Nothing
                            Try
                                'Query the node for the supported sensors
                                ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                                b = ZW.App.SENSOR_BINARY_SUPPORTED_GET_SENSOR(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance, Priority)
                                ' The reply is used only if it has more than two bytes and starts
                                ' with 48 and 4. Any other reply leaves CI untouched and logs
                                ' nothing.
                                If (b IsNot Nothing) AndAlso (b.Length > 2) AndAlso (b(0) = 48) AndAlso (b(1) = 4) Then
                                    ' The handler fills BSensorTypes and CI.Support_Byte; the
                                    ' support bytes are then copied onto every type's entry.
                                    If ZW.App.Handle_SENSOR_BINARY_SUPPORTED_SENSOR_REPORT(b, CI, BSensorTypes) Then
                                        sBytes = CI.Support_Byte
                                        Dim sIdx As Integer = 0
                                        For Each bst As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE In BSensorTypes
                                            If [String].IsNullOrEmpty(sTypes.Trim()) Then
                                                sTypes = "Supported Sensors: " & bst.ToString().Replace("_", " ")
                                            Else
                                                sTypes = sTypes & ", " & bst.ToString().Replace("_", " ")
                                            End If
                                            ' The first reported type is written onto the CI the
                                            ' caller passed in. Each later type gets its own
                                            ' entry, read through the indexer keyed by that type
                                            ' and stored back. Example: types A, B, C put A on the
                                            ' caller's CI and give B and C separate entries, and
                                            ' sTypes becomes "Supported Sensors: A, B, C".
                                            If sIdx > 0 Then
                                                CI = dvParent(ccType, Instance, bst, 0, 0)
                                                CI.Support_Byte = sBytes
                                                CI.ccs_Type = bst
                                                CI.CommandClass_Version = vByte
                                                CI.CommandClass_Instance = Instance
                                                CI.CommandClass = ccType
                                                dvParent(ccType, Instance, bst, 0, 0) = CI
                                            Else
                                                CI.Support_Byte = sBytes
                                                CI.ccs_Type = bst
                                                CI.CommandClass_Version = vByte
                                                CI.CommandClass_Instance = Instance
                                                CI.CommandClass = ccType
                                            End If
                                            sIdx = sIdx + 1
                                        Next
                                    End If
                                    ' This log runs whenever the header matched, even if the
                                    ' handler returned False, in which case sTypes is still empty.
                                    LogInfo("Node " & dvParent.Node_ID.ToString() & " is a V2 Binary Sensor. " & sTypes, Res)
                                End If
                            Catch ex As Exception
                                LogError("Exception processing binary sensor (V2) information for node " & dvParent.Node_ID.ToString() & ":=" & ex.Message, Res)
                            End Try
                        Else
                            dvParent(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                        End If
                    End If

                Case Zensys.ZWave.CommandClasses.Types.SensorMultilevel
                    Dim ZW_Active As String = ""
                    Dim SensorVal As Double
                    Dim ScaleVal As Byte
                    Dim SensorKind As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

                    ' With the version unknown (0 or 255), a plain GET is sent as a probe. A
                    ' report that parses means the node answers version 1 requests.
                    If vByte < 1 OrElse vByte = 255 Then
                        b = Nothing
                        Try

                            ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                            b = ZW.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance, ZWApplication.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(vByte, CI.ccs_Type, CI.ccs_Scale), Priority)
                        Catch ex As Exception
                            LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString() & ": " & ex.Message)
                        End Try

                        If IsHSM100(dvParent) Then ZWave_Utils.Fix_Bad_3_dot_5_HSM100(b) ':: HSM100, HSM200, & HSM040-USB-Stick Need Correction of Version Resturn
                        If ZWave_Utils.Handle_Sensor_Multilevel_Report(b, SensorVal, ScaleVal, ZW_Active, SensorKind) Then
                            vByte = 1
                            CI.CommandClass_Version = vByte
                            ' A scale already marked as set is kept; only an unset scale takes the
                            ' reported one.
                            If Not CI.ScaleSet Then
                                CI.ScaleSet = True
                                CI.ccs_Scale = ScaleVal
                            End If
                            dvParent(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                        End If
                    End If
                    ' If the version is still unknown, manufacturer 16 is forced to version 1. For
                    ' any other manufacturer the entry is cleared, and Exit Select still reaches
                    ' the write-back after the Select.
                    If vByte < 1 OrElse vByte = 255 Then
                        If dvParent.Manufacturer_ID = 16 Then
                            vByte = 1
                        Else
                            LogWarning("Node " & dvParent.Node_ID.ToString() & " Multilevel Sensor Command Class Version was not received - the child device MAY NOT be configured properly.", Res)
                            dvParent(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                            Exit Select
                        End If
                    End If
                    ' Versions 1 to 4 read a single report. The request frame is built from the
                    ' version together with the current type and scale.
                    If vByte > 0 AndAlso vByte < 5 Then
                        b = Nothing
                        Try
                            ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                            b = ZW.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance, ZWApplication.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(vByte, CI.ccs_Type, CI.ccs_Scale), Priority)
                            ' A five-byte reply that reads "ERROR" is the failure marker. It
                            ' removes the instance's entry and zeroes the type.
                            If (b IsNot Nothing) AndAlso (b.Length = 5) Then
                                If Encoding.ASCII.GetString(b) = "ERROR" Then
                                    LogWarning("Node " & dvParent.Node_ID.ToString() & ", EndPoint=" & Instance.ToString() & " Multilevel Sensor Report was not received (B) - the child device will NOT be configured properly.", Res)
                                    dvParent(ccType, Instance) = Nothing
                                    CI.ccs_Type = 0
                                    Exit Select
                                End If
                            End If

                        Catch ex As Exception
                            LogError("Exception creating Sensor Multilevel child device of Node " & dvParent.Node_ID.ToString() & ": " & ex.Message, Res)
                        End Try
                        If IsHSM100(dvParent) Then ZWave_Utils.Fix_Bad_3_dot_5_HSM100(b) ':: HSM100, HSM200, & HSM040-USB-Stick Need Correction of Version Resturn
                        ' On a good report, the entry under the old type and scale is removed. It
                        ' is then read back keyed by the kind and scale the node actually
                        ' reported, so the child ends up indexed by real data.
                        If ZWave_Utils.Handle_Sensor_Multilevel_Report(b, SensorVal, ScaleVal, ZW_Active, SensorKind) Then
                            dvParent(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                            CI = dvParent(ccType, Instance, CInt(SensorKind), CI.ccs_SubType, CInt(ScaleVal))

                            CI.CommandClass = ccType
                            CI.CommandClass_Version = vByte
                            CI.CommandClass_Instance = Instance
                            CI.ccs_Type = CByte(SensorKind)
                            CI.ccs_Scale = ScaleVal
                            CI.ScaleSet = True
                            CI.ScaleText = ZW_Active
                            dvParent(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                        Else
                            ' A reply that fails to parse clears the instance entry, just like the
                            ' "ERROR" marker above.
                            LogWarning("Node " & dvParent.Node_ID.ToString() & ", EndPoint=" & Instance.ToString() & " Multilevel Sensor Report was not formatted properly (C) - the child device will NOT be configured properly.", Res)
                            dvParent(ccType, Instance) = Nothing
                            CI.ccs_Type = 0
                        End If
                    ElseIf vByte > 4 AndAlso vByte <> 255 Then
                        b = Nothing
                        Dim ZWStart As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type()

                        Try
                            ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                            ' Each failure exit in this branch writes the parent back itself,
                            ' because Exit Sub skips the common write-back at the end.
                            b = ZW.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR(dvParent.Node_ID, Instance)
                        Catch ex As Exception
                            LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString() & ", GET for supported sensor types failed: " & ex.Message, Res)
                            dvParent(ccType, Instance) = Nothing
                            Try
                                colDevicesCreate.Item(CDIndex) = dvParent
                            Catch exL As Exception

                            End Try
                            Exit Sub
                        End Try

                        If (b IsNot Nothing) AndAlso (b.Length = 5) Then
                            If (Encoding.Default.GetString(b) = "ERROR") Then
                                LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString() & ", GET for supported sensor types indicated failure.", Res)
                                dvParent(ccType, Instance) = Nothing
                                Try
                                    colDevicesCreate.Item(CDIndex) = dvParent
                                Catch exL As Exception

                                End Try
                                Exit Sub
                            End If
                        End If

                        ' The parsed list may be Nothing or empty; both clear the instance entry
                        ' and stop.
                        ZWStart = ZWApplication.Handle_SensorMultilevel_Supported_Report(b)
                        If ZWStart Is Nothing Then
                            LogError("Exception creating Sensor Multilevel child device of node " & dvParent.Node_ID.ToString() & ", GET for supported sensor types failed (NOTHING)", Res)
                            dvParent(ccType, Instance) = Nothing
                            Try
                                colDevicesCreate.Item(CDIndex) = dvParent
                            Catch exL As Exception

                            End Try
                            Exit Sub
                        End If
                        If ZWStart.Length < 1 Then
                            LogError("Exception creating Sensor Multilevel child device of of node " & dvParent.Node_ID.ToString() & ", GET for supported sensor types failed (LENGTH)", Res)
                            dvParent(ccType, Instance) = Nothing
                            Try
                                colDevicesCreate.Item(CDIndex) = dvParent
                            Catch exL As Exception

                            End Try
                            Exit Sub
                        Else
                            ' The types list is stored and written back before the loop. The
                            ' helper re-reads the parent from colDevicesCreate by CDIndex, so it
                            ' then sees a record that carries the list.
                            dvParent.Sensor_Multilevel_Types = ZWStart
                            Try
                                colDevicesCreate.Item(CDIndex) = dvParent
                            Catch exL As Exception

                            End Try
                            For Each ZW_SML_Type As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type In ZWStart
                                ' Values outside the enum are skipped here, and the helper rejects
                                ' them too.
                                If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), ZW_SML_Type) Then Continue For
                                ' CI is passed ByRef, and each call may replace it with that
                                ' type's entry.
                                Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR_MULTILEVEL_Util(CDIndex, CI, ZW_SML_Type, vByte, Priority, SyncScanType, Res, Instance)
                            Next
                        End If
                    End If
                Case Zensys.ZWave.CommandClasses.Types.SensorAlarm
                    Dim Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
                    ' Stored alarm types are reused unless the sync is Full or the stored list is
                    ' empty.
                    If dvParent.Sensor_Alarm_Types IsNot Nothing AndAlso dvParent.Sensor_Alarm_Types.Length > 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                        Types = dvParent.Sensor_Alarm_Types
                    Else
                        ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                        b = ZW.App.SENSOR_ALARM_SENSOR_ALARM_SUPPORTED_GET(dvParent.Node_ID, Instance)
                        ' If the report cannot be parsed, Types may be Nothing, and then no alarm
                        ' entries are created.
                        Types = ZWave_Utils.Handle_SensorAlarm_Supported_Report(b)
                    End If
                    If Types IsNot Nothing Then
                        If Types.Length > 0 Then
                            Dim CCStr As String = ""
                            Dim NewSD As clsZWaveDevice = Nothing
                            CCStr = "Alarm Sensor Node " & dvParent.Node_ID.ToString & " Supports " & Types.Length.ToString & " Alarm Types: "
                            For i = 0 To Types.Length - 1
                                CCStr = CCStr & Types(i).ToString & " "
                                Try
                                    NewSD = Nothing
                                    Try
                                        ' An existing child device for this node, class, instance
                                        ' and alarm type is looked for first; any lookup exception
                                        ' counts as not found.
                                        NewSD = Find_Associated_Device_by_ccType_Type(dvParent.Node_ID, ccType, Instance, CType(Types(i), Integer))
                                    Catch ex As Exception
                                        NewSD = Nothing
                                    End Try
                                    If NewSD Is Nothing Then
                                        CI = dvParent(ccType, Instance, Types(i))
                                        ' A version of 255 leaves the entry's stored version
                                        ' unchanged.
                                        If Not vByte = 255 Then CI.CommandClass_Version = vByte
                                    Else
                                        CI = NewSD.ZWData
                                        If Not vByte = 255 Then CI.CommandClass_Version = vByte
                                    End If
                                    ' The entry is stored under its own type, subtype and scale,
                                    ' so each alarm type keeps a separate slot.
                                    dvParent(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                                Catch ex As Exception
                                    ' An exception for one alarm type is logged and the loop
                                    ' carries on with the rest.
                                    LogError("Exception creating Sensor Alarm device for sensor type " & Types(i).ToString() & ": " & ex.Message)
                                    LogDebug("Exception creating Sensor Alarm device (Node=" & dvParent.Node_ID.ToString() & ") for sensor type " & Types(i).ToString() & ": " & ex.Message)
                                End Try
                            Next
                            LogInfo(CCStr, Res)
                        End If
                    End If
                Case Else
            End Select

            Try
                ' Every case, including Exit Select, reaches this write-back. Only the Exit Sub
                ' paths above skip it, and they write back themselves.
                colDevicesCreate.Item(CDIndex) = dvParent
            Catch exL As Exception

            End Try


        Catch ex As Exception
            ' Any exception not caught inside a case lands here, after which the write-back above
            ' is skipped.
            LogError("Exception in Class SubDevice Creation for CC-(SENSOR): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates or refreshes the multilevel entry for one sensor type. Found child data is reused,
    ''' and on a non-Full sync the method stops there. Otherwise it queries the supported scale,
    ''' checks the reply, and stores a fresh entry keyed by the type with subtype and scale -1.
    ''' Instance defaults to -1.
    ''' </summary>
    Friend Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR_MULTILEVEL_Util(CDIndex As Integer,
                                                                                     ByRef CI As clsZWaveDataV3dot0,
                                                                                     SensorType As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type,
                                                                                     CCVer As Byte,
                                                                                     NoQueue As Boolean,
                                                                                     SyncScanType As ZW_ConstantsEnums.SyncType,
                                                                                     ByRef Res As ControllerFunction,
                                                                                     Optional Instance As Integer = -1)
        Dim dvParent As clsDevicesInfo = Nothing

        Try
            dvParent = colDevicesCreate.Item(CDIndex)
        Catch ex As Exception
            dvParent = Nothing
        End Try

        If Res IsNot Nothing Then
            If Res.Abort Then Exit Sub
        End If
        LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SENSOR_MULTILEVEL_Util")
        Dim ZW As ZWaveAPI = Nothing
        Try
            ' Unlike the caller, the Nothing check sits inside the Try and logs before returning.
            If dvParent Is Nothing Then
                LogDebug("ERROR: UtilChild_SensorMultilevel_Util called with a NOTHING dvParent")
                Exit Sub
            End If

            ' Undefined enum values are rejected, so only known sensor types become entries.
            If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), SensorType) Then
                LogDebug("ERROR: UtilChild_SensorMultilevel_Util called with an UNDEFINED Sensor Type=" & SensorType.ToString())
                Exit Sub
            End If


            Dim sdFound As clsZWaveDevice = Nothing
            Try
                sdFound = Find_Associated_Device_by_ccType_Type(dvParent.Node_ID, Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType))
            Catch ex As Exception
                sdFound = Nothing
            End Try
            ' For an existing child device, its data becomes CI. The generic -1 placeholder is
            ' removed, and the data is stored under the sensor type with its own scale.
            If sdFound IsNot Nothing AndAlso sdFound.ZWData IsNot Nothing Then
                CI = sdFound.ZWData
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, -1, -1, -1) = Nothing
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType), -1, CI.ccs_Scale) = CI

                ' The version is filled only when the found data has none and the caller knows
                ' one.
                If (CI.CommandClass_Version = 0) And Not (CCVer = 255) Then
                    CI.CommandClass_Version = CCVer
                End If
                ' A non-Full sync ends here with the found data. A Full sync goes on to query the
                ' scale again.
                If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                    Try
                        colDevicesCreate.Item(CDIndex) = dvParent
                    Catch exL As Exception

                    End Try
                    Exit Sub
                End If
            Else
                ' Without a found device, both the placeholder and any entry for this type are
                ' cleared before the type's entry is read back through the indexer.
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, -1, -1, -1) = Nothing
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType), -1, CI.ccs_Scale) = Nothing
                CI = dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType), -1, CI.ccs_Scale)
            End If

            ' A version of 255 leaves the entry's version as it was.
            If Not CCVer = 255 Then CI.CommandClass_Version = CCVer

            Dim SJ() As Byte = Nothing
            Try
                ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
                SJ = ZW.App.SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE(dvParent.Node_ID, CType(SensorType, Byte), Instance)
            Catch ex As Exception
                SJ = Nothing
            End Try

            ' The reply goes through four checks: Nothing, shorter than 4, the "ERROR" marker, and
            ' a header mismatch. Each failure clears the entry, writes the parent back and exits.
            If SJ Is Nothing Then
                LogError("Failed to get the supported scale for sensor type " & SensorType.ToString() & " of new child device for node " & dvParent.Node_ID.ToString() & ". Error A", Res)
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                Try
                    colDevicesCreate.Item(CDIndex) = dvParent
                Catch exL As Exception

                End Try
                Exit Sub
            End If
            ' Checking the length first keeps the index reads of SJ(0) to SJ(2) below within
            ' range.
            If SJ.Length < 4 Then
                LogError("Failed to get the supported scale for sensor type " & SensorType.ToString() & " of new child device for node " & dvParent.Node_ID.ToString() & ". Error B", Res)
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                Try
                    colDevicesCreate.Item(CDIndex) = dvParent
                Catch exL As Exception

                End Try
                Exit Sub
            End If
            If SJ.Length = 5 Then
                If Encoding.Default.GetString(SJ) = "ERROR" Then
                    LogError("Failed to get the supported scale for sensor type " & SensorType.ToString() & " of new child device for node " & dvParent.Node_ID.ToString() & ". Error C", Res)
                    dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                    Try
                        colDevicesCreate.Item(CDIndex) = dvParent
                    Catch exL As Exception

                    End Try
                    Exit Sub
                End If
            End If

            ' The reply must start with 49 and 6 and echo the requested type. Example: SensorType
            ' 3 requires SJ(2) = 3.
            If (SJ(0) = 49) AndAlso (SJ(1) = 6) AndAlso (SJ(2) = CType(SensorType, Byte)) Then
            Else
                LogError("Failed to get the supported scale for sensor type " & SensorType.ToString() & " of new child device for node " & dvParent.Node_ID.ToString() & ". Error D", Res)
                dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                Try
                    colDevicesCreate.Item(CDIndex) = dvParent
                Catch exL As Exception

                End Try
                Exit Sub
            End If
            ' All four removals together clear the old and new type under both the CI
            ' subtype/scale key and the -1/-1 key, leaving no stale duplicates for this type.
            dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
            dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType), CI.ccs_SubType, CI.ccs_Scale) = Nothing
            dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, -1, -1) = Nothing
            dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType), -1, -1) = Nothing
            ' The new entry starts with scale 0 and ScaleSet False, so a later report can set the
            ' real scale, as the version probe in the sensor routine does.
            CI = dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CInt(SensorType), -1, -1)
            CI.CommandClass = Zensys.ZWave.CommandClasses.Types.SensorMultilevel
            CI.CommandClass_Instance = Instance
            If Not CCVer = 255 Then CI.CommandClass_Version = CCVer
            CI.ccs_Type = CByte(SensorType)
            CI.ccs_SubType = 0
            CI.ccs_Scale = 0
            CI.ScaleSet = False
            ' The entry is stored under the -1/-1 subtype and scale key, the same key that the
            ' read above used.
            dvParent(Zensys.ZWave.CommandClasses.Types.SensorMultilevel, Instance, CI.ccs_Type, -1, -1) = CI
            Try
                colDevicesCreate.Item(CDIndex) = dvParent
            Catch exL As Exception

            End Try
        Catch ex As Exception
            ' The message reads dvParent.Node_ID, and dvParent has already been checked above.
            LogError("Exception in UtilChild_SensorMultilevel_Util for node " & dvParent.Node_ID.ToString() & ": " & ex.Message, Res)
        End Try
    End Sub

    ''' <summary>
    ''' Fills door-lock-logging data on CI: the maximum number of log records and, for nodes that
    ''' also have the User_Code class, the number of user codes. The entry is then stored under
    ''' class and instance.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_DOOR_LOCK_LOGGING(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types,
                                                                   ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim dvParent As clsDevicesInfo = Nothing

        Try
            dvParent = colDevicesCreate.Item(CDIndex)
        Catch ex As Exception
            dvParent = Nothing
        End Try
        If dvParent Is Nothing Then Exit Sub
        If Res IsNot Nothing Then
            If Res.Abort Then Exit Sub
        End If
        LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_DOOR_LOCK_LOGGING")
        Dim ZW As ZWaveAPI = Nothing
        Try
            ZW = DM.GetNodeIF(dvParent.Node_ID, MyNetwork.HomeID)
            ' A record count already known is kept on a non-Full sync, so the node is queried only
            ' when the count is missing or the sync is Full.
            If (CI.Door_Lock_Logging_Max_Records > 0) AndAlso (SyncScanType <> ZW_ConstantsEnums.SyncType.Full) Then 'Door Lock Logging Records aren't changing Dynamically
            Else
                Dim sX As Short = -1
                ' The initial -1 stands for "no answer"; any non-negative reply, including 0, is
                ' stored.
                sX = ZW.App.DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait, Instance)
                If sX > -1 Then
                    CI.Door_Lock_Logging_Max_Records = sX
                Else
                    LogWarning("Failed to get the maximum number of door lock logging records for Node " & dvParent.Node_ID.ToString() & ".  The device may not function properly.", Res)
                End If
            End If

            ' A version of 255 leaves the stored version unchanged.
            If vByte < 255 Then CI.CommandClass_Version = vByte
            ' User codes are counted only once, while the count is still 0. A non-positive reply
            ' leaves it at 0, so the next run asks again.
            If dvParent.CheckClass(Zensys.ZWave.CommandClasses.Types.User_Code) Then
                If CI.User_Codes_Count = 0 Then
                    Dim iCount As Integer = 0
                    ' The query uses the instance stored in CI rather than the Instance argument.
                    iCount = ZW.App.USER_CODE_USERS_NUMBER_GET(dvParent.Node_ID, CI.CommandClass_Instance)
                    If iCount > 0 Then CI.User_Codes_Count = iCount
                End If
            End If
            ' The entry is stored under class and instance only, without type, subtype or scale
            ' keys.
            dvParent(ccType, Instance) = CI
            Try
                colDevicesCreate.Item(CDIndex) = dvParent
            Catch exL As Exception

            End Try
        Catch ex As Exception
            LogError("Exception in Class SubDevice Creation for CC-DOOR_LOCK_LOGGING: " & ex.Message)
        End Try

    End Sub

#End Region
End Class
End Namespace
