

' Builds per-node data entries for the color control, central scene, entry control, sound switch,
' irrigation and simple AV control command classes while devices are being created. Each method
' takes the device record at CDIndex from colDevicesCreate and stops if it is missing or Res is
' aborted. It then gets the node's interface from Globals.DM, asks the node for class-specific
' capability data, stores that data on CI, files CI into Dev.Data6 keyed by class, instance and
' sub-keys, and writes Dev back to colDevicesCreate. A vByte of 255 means the class version is
' unknown and is never written to CommandClass_Version.
Namespace HSPI_ZWave
Partial Friend Class clsZwave


#Region "Class Devices Creation"

    'CC 06 ************************************************************************************************
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_COLOR_CONTROL(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, _
                                                                        ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim Dev As clsDevicesInfo = Nothing
        Dim SubDev As clsZWaveDevice = Nothing
        Try
            ' An index that is out of range or otherwise fails leaves Dev as Nothing, so the
            ' method exits quietly instead of throwing.
            Dev = colDevicesCreate(CDIndex)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Dev Is Nothing Then Exit Sub
        If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

        Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_COLOR_CONTROL", Nothing)

        Dim pAppDev As ZWaveAPI = Nothing

        CI.CommandClass = ccType
        CI.CommandClass_Instance = Instance
        If vByte <> 255 Then
            CI.CommandClass_Version = vByte
        End If

        ' When a previous scan already filled Support_Byte, the node is queried again only on a
        ' Full sync. An empty or missing array always triggers the query.
        If CI.Support_Byte IsNot Nothing AndAlso CI.Support_Byte.Length > 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
            Exit Sub
        End If

        pAppDev = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

        ' The reply is a raw frame. The capability bitmask is read from bytes 2 and 3 below.
        Dim Capabilities As Byte() = pAppDev.App.COLOR_CONTROL_COLOR_CONTROL_CAPABILITY_GET(Dev.Node_ID, Instance)
        If Capabilities IsNot Nothing AndAlso Capabilities.Length > 2 Then
            ' The node API reports a failed query by returning the bytes of the text "ERROR". That
            ' case is caught here before the header bytes are inspected.
            If System.Text.Encoding.Default.GetString(Capabilities) = "ERROR" Then Exit Sub
            ' Only a reply whose first two bytes are &H33 and &H2 is parsed. Any other reply
            ' leaves CI and Dev untouched and skips the write-back.
            If Capabilities(0) = &H33 And Capabilities(1) = &H2 Then
                Dim oL As New List(Of Byte)
                ' Byte 2 holds capability IDs 0 to 7 and byte 3 holds IDs 8 to 15, one bit each.
                ' For example, byte 2 = &H1C (bits 2, 3, 4) and byte 3 = &H01 (bit 0) give the
                ' list {2, 3, 4, 8}.
                For iByte = 2 To 3
                    For iBit As Byte = 0 To 7
                        ' The power of two is a single-bit mask. A nonzero And result converts to
                        ' True, so each set bit adds its ID.
                        If CLng(Math.Pow(2, iBit)) And Capabilities(iByte) Then
                            Dim iVal As Byte
                            If iByte = 2 Then
                                iVal = iBit
                            Else
                                iVal = iBit + 8
                            End If
                            oL.Add(iVal)
                        End If
                    Next
                Next

                ' CI and Dev each get their own array built from the same list.
                CI.Support_Byte = oL.ToArray
                Dev.Support_Byte = oL.ToArray

                ' The entry keyed by -1 for type, subtype and scale is set to Nothing before
                ' entries keyed by capability ID are written. Without this step, the class would
                ' be stored both ways.
                Dev.Data6(ccType, Instance, -1, -1, -1) = Nothing
                ' For these two manufacturer IDs, a single sub-entry is written under capability
                ' ID Blue, whatever bits the node reported.
                If Dev.Manufacturer_ID = 30 Or Dev.Manufacturer_ID = 12 Then
                    'v1.0.6.9 - seperate into a shared device and do not add it - must handle in controllers or drivers directly
                    Dim e As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Blue

                    ' An existing associated device for the same node, class, instance and
                    ' capability is reused so its data object keeps its identity. Otherwise Data6
                    ' supplies the entry for that key.
                    SubDev = Find_Associated_Device_by_ccType_Subtype(Dev.Node_ID, ccType, Instance, 1, e)
                    If SubDev IsNot Nothing Then
                        CI = SubDev.ZWData
                    Else
                        CI = Dev.Data6(ccType, Instance, 1, e, -1)
                    End If
                    CI.CommandClass = ccType
                    If vByte <> 255 Then
                        CI.CommandClass_Version = vByte
                    End If
                    CI.Support_Byte = oL.ToArray
                    ' CI now refers to the sub-entry, not the object the caller passed in. The
                    ' ByRef parameter lets the caller see that reassignment.
                    Dev.Data6(ccType, Instance, 1, e, -1) = CI
                Else
                    If oL.Count > 0 Then
                        ' Expect tracks Red, Green and Blue in that order. Once all three are
                        ' seen, an extra combined entry with subtype 9 is added below.
                        Dim Expect() As Boolean = {False, False, False}
                        ' Each raw ID byte from the list is read as a COLOR_CONTROL_CAPABILITY_ID
                        ' value, for logging and for use as the subtype key.
                        For Each S As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID In oL
                            Util.LogInfo("Node " & Dev.Node_ID.ToString & "Supports Color Capability ID " & S.ToString.Replace("_", " "), Res)

                            If S = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Red Then Expect(0) = True
                            If S = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Green Then Expect(1) = True
                            If S = ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID.Blue Then Expect(2) = True

                            SubDev = Find_Associated_Device_by_ccType_Subtype(Dev.Node_ID, ccType, Instance, 1, S)
                            If SubDev IsNot Nothing Then
                                CI = SubDev.ZWData
                            Else
                                CI = Dev.Data6(ccType, Instance, 1, S, -1)
                            End If
                            CI.CommandClass = ccType
                            If vByte <> 255 Then
                                CI.CommandClass_Version = vByte
                            End If
                            ' Every sub-entry stores the full capability list, not only its own
                            ' ID.
                            CI.Support_Byte = oL.ToArray
                            Dev.Data6(ccType, Instance, 1, S, -1) = CI
                        Next

                        If Dev.Manufacturer_ID = 30 Or Dev.Manufacturer_ID = 12 Then
                            'Temporary Fix - Zooz Dimmer supports R, G, and B and in a list build is LED Strip
                        Else
                            ' The combined entry is created only when all three flags are True,
                            ' meaning the node reported Red, Green and Blue.
                            If Expect.Contains(False) = False Then
                                SubDev = Find_Associated_Device_by_ccType_Subtype(Dev.Node_ID, ccType, Instance, 1, 9)
                                If SubDev IsNot Nothing Then
                                    CI = SubDev.ZWData
                                Else
                                    CI = Dev.Data6(ccType, Instance, 1, 9, -1)
                                End If
                                CI.CommandClass = ccType
                                If vByte <> 255 Then
                                    CI.CommandClass_Version = vByte
                                End If
                                CI.Support_Byte = oL.ToArray
                                Dev.Data6(ccType, Instance, 1, 9, -1) = CI

                            End If
                        End If
                    End If
                End If

                Try
                    ' Dev goes back into the collection at the same index. A failure to store it
                    ' is swallowed.
                    colDevicesCreate(CDIndex) = Dev
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub



    'CC 5B ************************************************************************************************
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_CENTRAL_SCENE(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, _
                                                                        ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim Dev As clsDevicesInfo = Nothing
        Try
            Dev = colDevicesCreate(CDIndex)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Dev Is Nothing Then Exit Sub
        If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

        Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_CENTRAL_SCENE", Nothing)

        Dim pAppDev As ZWaveAPI = Nothing
        Try
            Dim getversion As Boolean = False
            Dim getsupport = False

            pAppDev = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

            ' 255 means the version is not known yet. The node is asked via the Version class, and
            ' a successful answer is written back to vByte.
            If vByte < 255 Then
                CI.CommandClass_Version = vByte
            Else
                getversion = True
                vByte = pAppDev.App.VERSION_VERSION_COMMAND_CLASS_GET(Dev.Node_ID, Zensys.ZWave.CommandClasses.Types.CENTRAL_SCENE, False)
                If vByte < 255 Then
                    CI.CommandClass_Version = vByte
                    getversion = False
                End If
            End If

            ' getsupport is True when the version could not be learned, or when it is below 2.
            ' That flag is passed to the supported-keys query.
            If getversion = True Or CI.CommandClass_Version < 2 Then
                getsupport = True
            End If

            ' The key list is fetched unless Support_UShort already holds data and the sync is not
            ' Full.
            If Not (CI.Support_UShort IsNot Nothing AndAlso CI.Support_UShort.Length > 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full) Then
                Dim ar() As clsCentralSceneKeys = Nothing
                ' ar is filled by the call. CentralScene is replaced only on success, so a failed
                ' query keeps any previous key list and only logs a warning.
                If pAppDev.App.CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET(Dev.Node_ID, ar, getsupport, Instance) = False Then
                    Util.LogWarning("Failed to get the list of Central Scene Keys for Node " & Dev.Node_ID.ToString & ". Scene triggers may not be able to be used.", Res)
                Else
                    CI.CentralScene = ar
                End If
            End If

            CI.CommandClass = ccType
            CI.CommandClass_Instance = Instance
            ' CI is filed under its own ccs_Type, ccs_SubType and ccs_Scale. Unlike color control,
            ' this class produces a single entry per instance.
            Dev.Data6(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
            Try
                colDevicesCreate(CDIndex) = Dev
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Any exception in the query or storage steps ends here. In that case the write-back
            ' of Dev above does not run.
            Util.LogError("Exception in Class SubDevice Creation for CC-CENTRAL_SCENE: " & ex.Message, Nothing)
        End Try

    End Sub

    'CC 5F ************************************************************************************************
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_ENTRYCONTROL(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, _
                                                                      ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim Dev As clsDevicesInfo = Nothing
        Try
            Dev = colDevicesCreate(CDIndex)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Dev Is Nothing Then Exit Sub
        If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

        Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_ENTRYCONTROL", Nothing)

        Dim pAppDev As ZWaveAPI = Nothing
        pAppDev = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)
        ' A Nothing reply ends the method before CI is changed.
        Dim eventByte As Byte() = pAppDev.App.ENTRYCONTROL_EVENT_SUPPORTED_GET(Dev.Node_ID, Instance)
        If eventByte Is Nothing Then
            Util.LogDebug("Error getting Sound Switch Info, cannot continue.", Nothing)
            Exit Sub
        End If

        ' The whole reply is stored as the support bytes. Byte 2 is taken out only for the log
        ' message.
        CI.Support_Byte = eventByte
        CI.CommandClass = ccType
        CI.CommandClass_Instance = Instance
        ' This line and the rest of this method sit outside any exception handler. A reply shorter
        ' than three bytes throws here, and the exception reaches the caller.
        Dim DataTypes As Integer = eventByte(2)
        Dev.Data6(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

        Util.LogInfo("Node " & Dev.Node_ID.ToString & " supports " & DataTypes.ToString & " tones.", Res)

        Try
            colDevicesCreate(CDIndex) = Dev
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SOUNDSWITCH(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, _
                                                                         ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim Dev As clsDevicesInfo = Nothing
        Try
            Dev = colDevicesCreate(CDIndex)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Dev Is Nothing Then Exit Sub
        If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

        Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_SOUNDSWITCH", Nothing)

        Dim pAppDev As ZWaveAPI = Nothing
        Try
            Dim getversion As Boolean = False
            Dim getsupport = False

            pAppDev = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

            ' Same version handling as central scene. The resolved version is written back through
            ' the ByRef vByte.
            If vByte < 255 Then
                CI.CommandClass_Version = vByte
            Else
                getversion = True
                vByte = pAppDev.App.VERSION_VERSION_COMMAND_CLASS_GET(Dev.Node_ID, ccType, False)
                If vByte < 255 Then
                    CI.CommandClass_Version = vByte
                    getversion = False
                End If
            End If

            If getversion = True Or CI.CommandClass_Version < 2 Then
                getsupport = True
            End If

            ' A Nothing reply exits early, leaving CI and the device record unchanged.
            Dim eventByte As Byte() = pAppDev.App.SOUNDSWITCH_INFO_GET(Dev.Node_ID, Instance)
            If eventByte Is Nothing Then
                Util.LogDebug("Error getting Sound Switch Info, cannot continue.", Nothing)
                Exit Sub
            End If

            CI.Support_Byte = eventByte
            CI.CommandClass = ccType
            CI.CommandClass_Instance = Instance
            ' Byte 2 of the reply is only logged. The full reply is stored as Support_Byte.
            Dim DefaultSound As Integer = eventByte(2)
            Dev.Data6(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

            Util.LogInfo("Node " & Dev.Node_ID.ToString & " supports " & DefaultSound.ToString & " tones.", Res)

            Try
                colDevicesCreate(CDIndex) = Dev
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' A short reply or an interface failure is logged here, and Dev is then not written
            ' back.
            Util.LogError("Exception in Class SubDevice Creation for CC-SOUND_SWITCH: " & ex.Message, Nothing)
        End Try

    End Sub

#End Region

#Region "Other Class Devices Creation"
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_IRRIGATION(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, _
                                                                       ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim Dev As clsDevicesInfo = Nothing
        Try
            Dev = colDevicesCreate(CDIndex)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Dev Is Nothing Then Exit Sub
        If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

        Util.LogDebug("Devices_06_XDS_NodeClassFeatures_ClassUtil_IRRIGATION", Nothing)

        Dim pAppDev As ZWaveAPI = Nothing
        Try
            Dim getversion As Boolean = False
            Dim getsupport = False

            pAppDev = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

            ' Same version handling as the other classes. A node that still answers 255 leaves
            ' CommandClass_Version untouched.
            If vByte < 255 Then
                CI.CommandClass_Version = vByte
            Else
                getversion = True
                vByte = pAppDev.App.VERSION_VERSION_COMMAND_CLASS_GET(Dev.Node_ID, ccType, False)
                If vByte < 255 Then
                    CI.CommandClass_Version = vByte
                    getversion = False
                End If
            End If

            If getversion = True Or CI.CommandClass_Version < 2 Then
                getsupport = True
            End If

            ' The whole reply is stored. Bytes 2 and 3 are read only for logging, so a reply
            ' shorter than four bytes throws and lands in the handler below.
            Dim eventByte As Byte() = pAppDev.App.IRRIGATION_INFO_GET(Dev.Node_ID, Instance)
            If eventByte Is Nothing Then
                Util.LogDebug("Error getting Irrigation Info, cannot continue.", Nothing)
                Exit Sub
            End If

            CI.Support_Byte = eventByte
            CI.CommandClass = ccType
            CI.CommandClass_Instance = Instance
            Dim ValveCount As Integer = eventByte(3)
            Dim SystemVoltageSupport As Integer = eventByte(2)
            ' One entry per instance, keyed by CI's own type, subtype and scale values.
            Dev.Data6(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

            Util.LogInfo("Node " & Dev.Node_ID.ToString & " supports " & ValveCount.ToString & " valves.", Res)

            Try
                colDevicesCreate(CDIndex) = Dev
            Catch ex As Exception
            End Try

        Catch ex As Exception
            Util.LogError("Exception in Class SubDevice Creation for CC-IRRIGATION: " & ex.Message, Nothing)
        End Try


    End Sub

    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SIMPLE_AV_CONTROL(CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, _
                                                                 ByRef NoQueue As Boolean, ByRef Instance As Integer, SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim Dev As clsDevicesInfo = Nothing
        Try
            Dev = colDevicesCreate(CDIndex)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Dev Is Nothing Then Exit Sub
        If Res IsNot Nothing AndAlso Res.Abort = True Then Exit Sub

        Util.LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SIMPLE_AV_CONTROL", Nothing)

        Dim pAppDev As ZWaveAPI = Nothing
        Try
            ' The code list is requested only when none is stored yet or the sync is Full.
            ' Otherwise the stored codes are kept without contacting the node.
            If Not (CI.Support_UShort IsNot Nothing AndAlso CI.Support_UShort.Length > 0 AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full) Then
                pAppDev = Globals.DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)
                ' The current list is handed to the call, which fills AVCodes. Support_UShort is
                ' replaced only when the call reports success.
                Dim AVCodes() As UShort = CI.Support_UShort
                If pAppDev.App.SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET_and_SUPPORTED(Dev.Node_ID, AVCodes, Instance) = False Then
                    Util.LogWarning("Failed to get the list of AV control codes for Node " & Dev.Node_ID.ToString & ".  The device may not function properly.", Res)
                Else
                    CI.Support_UShort = AVCodes
                End If
            End If
            ' No version query happens here. A known vByte is copied and 255 leaves the existing
            ' version as it is.
            If vByte < 255 Then
                CI.CommandClass_Version = vByte
            End If
            Dev.Data6(ccType, Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI

            Try
                colDevicesCreate(CDIndex) = Dev
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' Exceptions from the interface lookup or the node query end here, and Dev is then not
            ' written back.
            Util.LogError("Exception in Class SubDevice Creation for CC-SIMPLE_AV_CONTROL: " & ex.Message, Nothing)
        End Try

    End Sub

#End Region

End Class
End Namespace
