' Fills in thermostat command class data for one node while its device records are being built
' during a scan. The method first finds the node's device record by index in colDevicesCreate. It
' then stamps the command class, instance and version onto the passed CI record. Depending on the
' class, it either stores CI as it is, asks the node which modes, fan modes or setpoints it
' supports, or drops CI altogether. For setpoints it stores one record per supported setpoint
' type, keyed by that type, and removes the untyped entry. The updated device record is written
' back into colDevicesCreate only when the method runs to the end without an early exit or
' exception.
#Region "ZWave Classes"

Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Devices_06"

    ''' <summary>
    ''' Res may be Nothing. When present, it carries an abort flag and is passed to every log call.
    ''' CI is ByRef: the climate schedule path can set it to Nothing, and the setpoint path leaves
    ''' it pointing at the last per-type record it stored. A vByte of 255 leaves CI's existing
    ''' version untouched everywhere below. NoQueue is not read here.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_THERMOSTAT(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim CD As clsDevicesInfo = Nothing
        Dim DevIF As ZWaveAPI
        Dim ex As Exception

        ' If the index is out of range or the entry is not a clsDevicesInfo, CD becomes Nothing
        ' and the method returns silently without logging.
        Try
            CD = DirectCast(colDevicesCreate(CDIndex), clsDevicesInfo)
        Catch ex
            CD = Nothing
        End Try

        If CD Is Nothing Then
            Return
        End If

        ' Checked before CI is modified, so an aborted run leaves CI exactly as the caller passed
        ' it.
        If Not Res Is Nothing Then
            If Res.Abort = True Then
                Exit Sub
            End If
        End If

        LogDebug("Devices_06_NodeClassFeatures_ClassUtil_THERMOSTAT")
        DevIF = Nothing
        Try
            CI.CommandClass = ccType
            CI.CommandClass_Instance = Instance

            ' The same 255 check is repeated in each branch before CI is stored, so a version of
            ' 255 is never written.
            If vByte <> 255 Then CI.CommandClass_Version = vByte

            Select Case ccType
                Case CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE
                    ' Only the branch below for a battery-powered node that passes
                    ' IsDanfossRadiator clears this flag. Every other node ends up with no
                    ' schedule record.
                    Dim bCreateDevice As Boolean = True

                    ' For a battery node that is not a Danfoss radiator, CI is stored here but
                    ' removed again at the bCreateDevice step below. The net result is the same as
                    ' for a mains-powered node.
                    If CD.CheckClass(CommandClasses.Types.COMMAND_CLASS_BATTERY) = True Then

                        If IsDanfossRadiator(CD) Then
                            bCreateDevice = False
                            ' Polling this node is bad, it stops the radiator working
                            CI.PollRate = 0
                            ' The poll counter is zeroed along with the rate, so no pending poll
                            ' countdown survives for this record.
                            CI.PollCounter = 0
                        End If

                        If vByte <> 255 Then CI.CommandClass_Version = vByte

                        CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
                    End If

                    ' Removes any entry stored above under the same key. It then clears the
                    ' caller's CI, so the caller sees that no schedule record exists.
                    If bCreateDevice Then
                        LogWarning("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!", Res)
                        LogWarning("The climate control schedule command class is not fully supported for the device at node " & CD.Node_ID.ToString & ".", Res)
                        LogWarning("Use an event device action on the setpoint device to set a setpoint according to a schedule.", Res)
                        LogWarning("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!", Res)

                        CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = Nothing
                        CI = Nothing
                    End If

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE
                    ' A non-empty support list from an earlier scan means the modes are already
                    ' known, so only a Full sync queries the node again. A Nothing or empty array
                    ' always falls through to the query.
                    If CI.Support_Byte IsNot Nothing Then
                        If CI.Support_Byte.Length > 0 Then
                            If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                                Exit Sub
                            End If
                        End If
                    End If

                    DevIF = DM.GetNodeIF(CD.Node_ID, Me.MyNetwork.HomeID)
                    Dim bytArray() As Byte
                    Dim bIgnoreInfo As Boolean

                    bIgnoreInfo = False
                    ' A reply of Nothing or 2 bytes or fewer counts as failure. The method then
                    ' logs an error and exits before CD is written back to colDevicesCreate.
                    bytArray = DevIF.App.THERMOSTAT_THERMOSTAT_MODE_SUPPORTED_GET(CD.Node_ID, Instance)
                    If bytArray IsNot Nothing AndAlso bytArray.Length > 2 Then
                        CI.Support_Byte = bytArray
                        If vByte <> 255 Then CI.CommandClass_Version = vByte

                        ' The record is stored with its new support bytes before the mode list is
                        ' decoded. The decoded list below is used only to build the log line.
                        CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                        If CD.Manufacturer_ID = 139 Then
                            ' Ignore this as this is a common device type and user can remap
                            bIgnoreInfo = True
                        End If

                        ' An empty or Nothing list from the decoder is treated the same way as a
                        ' missing reply.
                        Dim arrayModes() As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type = ZWave_Utils.ZW_Thermostat_Mode_SupportList(bytArray)
                        If arrayModes IsNot Nothing Then
                            If arrayModes.Length > 0 Then
                                Dim strReport As String = ""
                                Dim strMode As String = ""

                                For idx As Integer = 0 To arrayModes.Length - 1
                                    Try
                                        ' Drops the first three characters of the enum name and
                                        ' turns underscores into spaces. For example, v1_Heating_1
                                        ' becomes "Heating_1" and then "Heating 1". A value with
                                        ' no enum name prints as a short number, where
                                        ' Substring(3) throws, so the raw text is used and a
                                        ' warning is logged.
                                        strMode = arrayModes(idx).ToString.Substring(3)
                                        strMode = strMode.Replace("_", " ")
                                    Catch exMode As Exception
                                        Try
                                            strMode = arrayModes(idx).ToString
                                            LogWarning("Unknown thermostat mode detected, mode: " & strMode, Nothing)
                                        Catch exTMode As Exception
                                            LogWarning("Unable to determine thermostat mode", Nothing)
                                        End Try
                                    End Try

                                    ' The first mode starts the report, and each later one is
                                    ' appended after ", ". With the Trim, a report that is still
                                    ' empty or all blank is replaced rather than appended to.
                                    If String.IsNullOrEmpty(strReport.Trim) Then
                                        strReport = strMode
                                    Else
                                        strReport &= ", " & strMode
                                    End If
                                Next
                                LogInfo("Node " & CD.Node_ID.ToString & " Supports Thermostat Mode CC and supports these modes: " & strReport, Res)

                            Else
                                ' Exits without writing CD back. Only this error line is logged
                                ' for the node's modes.
                                LogError("Node " & CD.Node_ID & " Supports the Thermostat Mode Command Class, but failed to return a list of supported thermostat modes - cannot continue.", Res)
                                Exit Sub
                            End If
                        Else
                            LogError("Node " & CD.Node_ID & " Supports the Thermostat Mode Command Class, but failed to return a list of supported thermostat modes - cannot continue.", Res)
                            Exit Sub
                        End If
                    Else
                        LogError("Node " & CD.Node_ID & " Supports the Thermostat Mode Command Class, but failed to return a list of supported thermostat modes - cannot continue.", Res)
                        Exit Sub
                    End If

                ' Fan modes follow the same scheme as thermostat modes: skip on non-Full sync when
                ' support bytes exist, query the node, require more than 2 bytes, store CI, then
                ' log the decoded list.
                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                    If CI.Support_Byte IsNot Nothing Then
                        If CI.Support_Byte.Length > 0 Then
                            If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                                Exit Sub
                            End If
                        End If
                    End If

                    DevIF = DM.GetNodeIF(CD.Node_ID, Me.MyNetwork.HomeID)
                    Dim bytArray() As Byte

                    bytArray = DevIF.App.THERMOSTAT_THERMOSTAT_FAN_MODE_SUPPORTED_GET(CD.Node_ID, Instance)
                    If bytArray IsNot Nothing AndAlso bytArray.Length > 2 Then
                        CI.Support_Byte = bytArray
                        If vByte <> 255 Then CI.CommandClass_Version = vByte

                        CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                        Dim arrayModes() As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type = ZWave_Utils.ZW_Thermostat_Fan_Mode_SupportList(bytArray)
                        If arrayModes IsNot Nothing Then
                            If arrayModes.Length > 0 Then
                                Dim strReport As String = ""
                                Dim strMode As String = ""

                                For idx As Integer = 0 To arrayModes.Length - 1
                                    Try
                                        ' Same name trimming as for thermostat modes. Here the
                                        ' fallback to the raw enum text does not log a warning.
                                        strMode = arrayModes(idx).ToString.Substring(3)
                                        strMode = strMode.Replace("_", " ")
                                    Catch exMode As Exception
                                        Try
                                            strMode = arrayModes(idx).ToString
                                        Catch exTMode As Exception
                                            LogWarning("Unable to determine fan mode", Nothing)
                                        End Try
                                    End Try

                                    If String.IsNullOrEmpty(strReport.Trim) Then
                                        strReport = strMode
                                    Else
                                        strReport &= ", " & strMode
                                    End If
                                Next
                                LogInfo("Node " & CD.Node_ID.ToString & " Supports Thermostat Fan Mode CC and supports these modes: " & strReport, Res)

                            Else
                                ' Exits without writing CD back to colDevicesCreate.
                                LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Fan Mode Command Class, but failed to return a list of supported thermostat fan modes - cannot continue.", Res)
                                Exit Sub
                            End If
                        Else
                            LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Fan Mode Command Class, but failed to return a list of supported thermostat fan modes - cannot continue.", Res)
                            Exit Sub
                        End If
                    Else
                        LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Fan Mode Command Class, but failed to return a list of supported thermostat fan modes - cannot continue.", Res)
                        Exit Sub
                    End If

                ' These three classes need no query to the node. CI is stored under its current
                ' type, subtype and scale, and execution falls through to the write-back.
                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                    If vByte <> 255 Then CI.CommandClass_Version = vByte
                    CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                    If vByte <> 255 Then CI.CommandClass_Version = vByte
                    CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETBACK
                    If vByte <> 255 Then CI.CommandClass_Version = vByte
                    CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

                Case CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                    Dim CreateDev As clsZWaveDevice = Nothing
                    Dim bytArray() As Byte

                    ' Unlike the mode cases, a non-Full sync with known support bytes reuses them
                    ' instead of exiting. This way the per-setpoint records below are rebuilt on
                    ' every scan, and only a Full sync or a missing list queries the node.
                    If CI.Support_Byte IsNot Nothing Then
                        If CI.Support_Byte.Length > 0 Then
                            If SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                                bytArray = CI.Support_Byte
                            Else
                                DevIF = DM.GetNodeIF(CD.Node_ID, Me.MyNetwork.HomeID)
                                bytArray = DevIF.App.THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET(CD.Node_ID, Instance)
                            End If
                        Else
                            DevIF = DM.GetNodeIF(CD.Node_ID, Me.MyNetwork.HomeID)
                            bytArray = DevIF.App.THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET(CD.Node_ID, Instance)
                        End If
                    Else
                        DevIF = DM.GetNodeIF(CD.Node_ID, Me.MyNetwork.HomeID)
                        bytArray = DevIF.App.THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET(CD.Node_ID, Instance)
                    End If

                    If Not bytArray Is Nothing Then
                        If bytArray.Length > 2 Then

                            ' The patch works in place on bytArray. When the bytes were reused
                            ' from CI.Support_Byte, the stored array itself is changed as well.
                            If IsIntermaticPE653(CD) Then
                                If bytArray(2) = 65 Then
                                    ' there is no 64 and no Extension 49, but this device is improperly supporting them
                                    bytArray(2) = 10
                                    LogWarning("Adjustments have been made for Intermatic PE653 at node " & CD.Node_ID.ToString & " which is improperly reporting supported thermostat setpoint types.")
                                End If
                            End If

                            CI.Support_Byte = bytArray
                            If vByte <> 255 Then CI.CommandClass_Version = vByte
                            ' Stored under the untyped key with scale -1. This entry is temporary
                            ' and is removed once the typed entries exist.
                            CD(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, -1) = CI

                            ' Each decoded setpoint type becomes its own record below, keyed by
                            ' (ccType, Instance, type, -1, -1).
                            Dim arrayModes() As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type = ZWave_Utils.ZW_Thermostat_Setpoint_SupportList(bytArray)
                            If Not arrayModes Is Nothing Then
                                If arrayModes.Length > 0 Then
                                    Dim strReport As String = ""
                                    Dim strMode As String = ""

                                    For idx As Integer = 0 To arrayModes.Length - 1
                                        Try
                                            strMode = arrayModes(idx).ToString.Substring(3)
                                            strMode = strMode.Replace("_", " ")
                                        Catch exMode As Exception
                                            Try
                                                strMode = arrayModes(idx).ToString
                                            Catch exTMode As Exception
                                                LogWarning("Could not determine setpoint mode")
                                            End Try
                                        End Try

                                        If String.IsNullOrEmpty(strReport.Trim) Then
                                            strReport = strMode
                                        Else
                                            strReport &= ", " & strMode
                                        End If
                                    Next
                                    ' The supported-setpoint log line is suppressed for Light
                                    ' syncs, since those run on every scan using reused bytes.
                                    If Not SyncScanType = ZW_ConstantsEnums.SyncType.Light Then
                                        LogInfo("Node " & CD.Node_ID.ToString & " Supports Thermostat Setpoint CC and supports these setpoints: " & strReport, Res)
                                    End If

                                    ' For each type, CI first gets the entry already held in CD
                                    ' for that type. If an associated device for this node, class,
                                    ' instance and type is found, that device's ZWData replaces
                                    ' it. An existing device therefore keeps its own data object.
                                    ' A lookup failure just falls back to the CD entry.
                                    For Idx As Integer = 0 To arrayModes.Length - 1
                                        CreateDev = Nothing

                                        Try
                                            CreateDev = Find_Associated_Device_by_ccType_Type(CD.Node_ID, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Instance, arrayModes(Idx))
                                        Catch ex
                                            CreateDev = Nothing
                                        End Try

                                        CI = CD(ccType, Instance, CByte(arrayModes(Idx)), -1, -1)

                                        If Not CreateDev Is Nothing Then
                                            CI = CreateDev.ZWData
                                            CI.ccs_Type = CByte(arrayModes(Idx))
                                            If vByte <> 255 Then CI.CommandClass_Version = vByte
                                            CI.CommandClass = ccType
                                            CI.Support_Byte = bytArray
                                            ' Both branches set the same fields and store under
                                            ' the same key. They differ only in which object CI
                                            ' refers to.
                                            CD(ccType, Instance, CI.ccs_Type, -1, -1) = CI
                                        Else
                                            CI.ccs_Type = CByte(arrayModes(Idx))
                                            If vByte <> 255 Then CI.CommandClass_Version = vByte
                                            CI.CommandClass = ccType
                                            CI.Support_Byte = bytArray
                                            CD(ccType, Instance, CI.ccs_Type, -1, -1) = CI
                                        End If
                                    Next

                                    ' Removes the untyped entry stored above, so only per-type
                                    ' setpoint records remain on the node.
                                    CD(ccType, Instance, -1, -1, -1) = Nothing
                                Else
                                    ' When the decoded list is empty and the manufacturer ID is 2,
                                    ' a single v1_Heating_1 setpoint is assumed. It goes through
                                    ' the same per-type loop and cleanup as a normal list. Three
                                    ' warnings are logged instead of an error, and execution
                                    ' continues to the write-back.
                                    If CD.Manufacturer_ID = 2 Then
                                        ' Danfoss

                                        ReDim arrayModes(0)
                                        arrayModes(0) = ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type.v1_Heating_1

                                        For Idx As Integer = 0 To arrayModes.Length - 1
                                            CreateDev = Nothing

                                            Try
                                                CreateDev = Find_Associated_Device_by_ccType_Type(CD.Node_ID, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Instance, arrayModes(Idx))
                                            Catch ex
                                                CreateDev = Nothing
                                            End Try

                                            ' Same lookup order as above: take the CD entry for
                                            ' this type, then prefer the associated device's
                                            ' ZWData if one is found.
                                            CI = CD(ccType, Instance, CByte(arrayModes(Idx)), -1, -1)

                                            If Not CreateDev Is Nothing Then
                                                CI = CreateDev.ZWData
                                                CI.ccs_Type = CByte(arrayModes(Idx))
                                                If vByte <> 255 Then CI.CommandClass_Version = vByte
                                                CI.CommandClass = ccType
                                                CI.Support_Byte = bytArray
                                                CD(ccType, Instance, CI.ccs_Type, -1, -1) = CI
                                            Else
                                                CI.ccs_Type = CByte(arrayModes(Idx))
                                                If vByte <> 255 Then CI.CommandClass_Version = vByte
                                                CI.CommandClass = ccType
                                                CI.Support_Byte = bytArray
                                                CD(ccType, Instance, CI.ccs_Type, -1, -1) = CI
                                            End If
                                        Next

                                        ' Removes the untyped entry, matching the normal path.
                                        CD(ccType, Instance, -1, -1, -1) = Nothing

                                        LogWarning("Node " & CD.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes...", Res)
                                        LogWarning("... since this is a Danfoss product and is probably asleep, Heating mode is assumed.", Res)
                                        LogWarning("If the device supports more than one setpoint, contact Danfoss to find a way to wake up the device for longer than a few seconds.", Res)

                                    Else
                                        ' Any other manufacturer with an empty list stops here.
                                        ' The untyped entry stored earlier stays on CD.
                                        LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes - cannot continue.", Res)
                                        Exit Sub
                                    End If
                                End If
                            Else
                                ' Reached when the decoder returns Nothing. The untyped entry
                                ' stored earlier is left in place.
                                LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes - cannot continue.", Res)
                                Exit Sub
                            End If
                        Else
                            ' Reached when the reply has 2 bytes or fewer. Nothing was stored for
                            ' this class, since storing happens only after the length check.
                            LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes - cannot continue.", Res)
                            Exit Sub
                        End If
                    Else
                        LogError("Node " & CD.Node_ID.ToString & " Supports the Thermostat Setpoint Command Class, but failed to return a list of supported thermostat setpoint modes - cannot continue.", Res)
                        Exit Sub
                    End If

            End Select
            ' Only reached when the selected case finishes without exiting. A failed write-back is
            ' swallowed without logging.
            Try
                colDevicesCreate(CDIndex) = CD
            Catch ex
            End Try

        Catch ex
            ' Any unexpected error inside the case handling ends up here. The write-back is
            ' skipped, but changes already made to CD and CI through their references remain.
            LogError("Exception in Class SubDevice Creation for CC-(THERMOSTAT): " & ex.Message & ":" & ex.StackTrace, Res)
        End Try
    End Sub

#End Region

End Class
End Namespace
#End Region
