' Runs per-node sync passes over the device-creation entries held in colDevicesCreate, reading one
' kind of node data per pass through the node interface that Globals.DM.GetNodeIF returns. The
' manufacturer pass reads manufacturer, product type and product ID with a Manufacturer Specific
' GET, fetching the class list first when it is missing. The security pass runs S0 scheme
' negotiation and then asks for the secure command classes, and a separate function fetches Z-Wave
' Plus info for one entry. Each pass writes a changed entry back at its index and sets StopCreate
' when a node cannot be built, and both loops skip StopCreate entries. The SyncType argument
' decides whether data that is already known is fetched again.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' Fetches Z-Wave Plus info for the entry at CDIndex and returns True when it is stored or
    ''' already valid, and False when the entry is missing or the query throws. The NoQueue argument
    ''' is not used in the body.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_ZWavePlus(ByVal CDIndex As Integer, ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim Result As Boolean
        Dim CD As clsDevicesInfo = Nothing
        Dim Info As ZWaveAPI = Nothing
        Const S As String = "Devices_05_XDS_AdditionalDetails_Util_ZWavePlus"
        Dim Res2 As ControllerFunction = Nothing

        Util.LogDebug(S, Res2, "")
        Try
            'Makes no sense to do this method not on a device
            Try
                ' A bad index or an entry of the wrong type is treated like a missing entry, so
                ' the function returns False without logging anything.
                CD = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
            Catch ex As Exception
                CD = Nothing
            End Try
            If CD Is Nothing Then
                Result = False
                Return Result
            End If

            ' Info that is already populated is reused on every sync type except Full, which
            ' always queries the node again.
            If CD.ZWPlusInfo.Populated_Valid AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                Result = True
                Return Result
            End If

            Dim SecurityOverride As Boolean = False
            If CD.Manufacturer_ID = 59 Then ' HomeSeer Z-Stick
                SecurityOverride = True
            End If

            ' The per-node API object is looked up by node ID on this network's HomeID, and its
            ' App member issues the Z-Wave requests.
            Info = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
            CD.ZWPlusInfo = Info.App.ZWAVEPLUS_INFO_GET(CD.Node_ID, -1)
            ' Stores the updated entry back at its slot, as every pass here does after it changes
            ' an entry.
            colDevicesCreate(CDIndex) = CD
            Result = True
        Catch ex As Exception
            ' CD cannot be Nothing here because a missing entry returned earlier, so this log
            ' reports failures from the node interface or the GET call.
            Util.LogError("Exception getting the Z-Wave Plus information for node " & CD.Node_ID.ToString & ": " & ex.Message, Res, "")
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Walks every creation entry and makes sure that each listening node advertising the Security
    ''' class has a finished S0 scheme and a list of secure classes. Entries that cannot get that
    ''' list are marked StopCreate.
    ''' </summary>
    Friend Sub Devices_04_XDS_Security(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        ' Nothing is done when there are no entries or no network object.
        If colDevicesCreate Is Nothing Then Exit Sub
        If colDevicesCreate.Count < 1 Then Exit Sub
        Dim CD As clsDevicesInfo = Nothing
        If MyNetwork() Is Nothing Then Exit Sub
        Dim i As Integer
        For i = 0 To colDevicesCreate.Count - 1
            Try
                CD = CType(colDevicesCreate(i), clsDevicesInfo)
            Catch Ex As Exception
                CD = Nothing
            End Try
            If CD Is Nothing Then Continue For
            ' Devices that already exist are skipped unless this is a Full sync.
            If CD.Found AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then Continue For
            If CD.StopCreate Then Continue For
            If CD.NotListening Then Continue For 'Can't do anything with these

            If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.Security) = False Then
                Continue For
            End If

            Dim Info As ZWaveAPI = Nothing
            Dim Security_Successful As Boolean = False
            Try
                Dim ZRoot As clsZWaveDevice = Nothing
                Try
                    ' A failed root lookup is treated the same as having no root device.
                    ZRoot = Find_Root_Device_Using_ZWave_NodeID(CD.Node_ID)
                Catch ex As Exception
                    ZRoot = Nothing
                End Try

                ' A finished scheme can be recorded in three places: on the entry, on the found
                ' device's root, or on the root found by node ID. A flag in any of them skips
                ' renegotiation.
                If CD.SecuritySchemeDone Then
                    Security_Successful = True
                ElseIf CD.Found AndAlso (Not CD.FoundDevice Is Nothing) AndAlso (Not CD.FoundDevice.ZWRoot Is Nothing) AndAlso CD.FoundDevice.ZWRoot.SecuritySchemeDone Then
                    Security_Successful = True
                ElseIf Not ZRoot Is Nothing AndAlso (Not ZRoot.ZWRoot Is Nothing) AndAlso ZRoot.ZWRoot.SecuritySchemeDone Then
                    Security_Successful = True
                Else
                    Dim DoSec As Boolean = True

                    If DoSec Then
                        Util.LogInfo("Adding using S0 Security, Negotiating or Verifying SECURITY SCHEME for node " & CD.Node_ID.ToString, Res, "")
                        ' Negotiates the S0 scheme and key with the node. A False result skips
                        ' this entry for the rest of the loop without setting StopCreate or
                        ' writing the entry back.
                        Security_Successful = XDS_Security_Add_Node(CD.Node_ID)
                        If Not Security_Successful Then
                            Util.LogWarning("Failed to get a SECURITY SCHEME or verify the key from node " & CD.Node_ID.ToString & ".  Device may not be added properly to HomeSeer.", Res, "")
                            Util.LogWarning("If this is an import, you may need to remove and add the device as some devices cannot be added with an import.", Res, "")
                            Util.LogDebug("Security Add Node returned FALSE (Security Scheme Verify Failed)", Nothing, "")
                            Continue For 'Security Scheme Verify failed - not sure if we should create this device at all
                        End If
                        If Security_Successful Then 'See if Secure_Classes_Present got set
                            colDevicesCreate(i) = CD
                            ' For an existing device, the finished scheme is also written to its
                            ' root and saved to the database, so later syncs take the shortcut
                            ' above.
                            If CD.Found AndAlso (Not CD.FoundDevice Is Nothing) AndAlso (Not CD.FoundDevice.ZWRoot Is Nothing) Then
                                CD.FoundDevice.ZWRoot.SecuritySchemeDone = True
                                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CD.FoundDevice, CD.FoundDevice.dvRef)
                            End If
                        End If

                        If Security_Successful Then
                            Util.LogInfo("Z-Wave Security Scheme and Key Exchange was successful for node " & CD.Node_ID.ToString & ", now waiting for the device to finish storing information before proceeding...", Res, "")
                            Util.LogDebug("Z-Wave Security Scheme and Key Exchange was successful for node " & CD.Node_ID.ToString & ", now waiting for the device to finish storing information before proceeding...", Nothing, "")
                        End If
                    End If
                End If
            Catch Ex As Exception
                ' Any exception during negotiation marks the entry StopCreate and moves on to the
                ' next node.
                Util.LogError("Exception in Security Scheme Key: " & Ex.Message, Res, "")
                Util.LogDebug("Exception in Security Scheme Key: " & Ex.Message, Nothing, "")
                'The device cannot be created if we are not listening (battery powered device)
                CD.StopCreate = True
                colDevicesCreate(i) = CD
                Continue For
            End Try

            Dim DoSecuritySupportedSync As Boolean = False

            Info = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
            ' The secure command list is requested only when the network does not already hold one
            ' for this node.
            If MyNetwork.Secure_Classes_Present(CD.Node_ID) = False Then
                DoSecuritySupportedSync = True
            Else
                DoSecuritySupportedSync = False
            End If
            If DoSecuritySupportedSync Then
                Util.LogInfo("Getting SECURITY class information for node " & CD.Node_ID.ToString, Res, "")
                Security_Successful = Info.App.SECURITY_SECURITY_COMMANDS_SUPPORTED_GET(CD.Node_ID, -1)
                ' The reply is expected to set Secure_Classes_Present outside this call, so the
                ' code polls every 100 ms until the flag appears or more than 4999 ms have passed,
                ' which is roughly 50 checks.
                If Security_Successful Then
                    Dim LStopWatch As New Stopwatch
                    LStopWatch.Start()
                    If Not Info.MyNetwork Is Nothing Then
                        Do
                            If Info.MyNetwork.Secure_Classes_Present(CD.Node_ID) Then Exit Do
                            Util.DoWait(100)
                        Loop Until LStopWatch.ElapsedMilliseconds > 4999
                    End If
                End If
            End If
            ' When there is still no secure class list, a fallback runs only for manufacturer 59.
            ' It uses version data to decide whether a hard-coded secure class list should be
            ' filled in.
            If Not Info.MyNetwork.Secure_Classes_Present(CD.Node_ID) Then
                If CD.Manufacturer_ID = 59 Then 'HomeSeer Z-Stick
                    Try
                        If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.Version) Then 'Not all Z-Sticks will support this so we have to check first
                            Dim VInfo As New Class_NoObfuscation.ZWaveVersionInfo
                            VInfo.CopyFrom(CD.Node_Version_Info)
                            ' A version record whose _ZWave field is 0 counts as empty. The code
                            ' then tries the network's root record for the node, and then a live
                            ' VERSION GET.
                            If VInfo._ZWave = 0 Then
                                VInfo.CopyFrom(Info.MyNetwork.ZWRoot(CD.Node_ID).Node_Version_Info)
                            End If
                            ' Inside this branch the manufacturer is already 59, so
                            ' SecurityOverride is always True for the GET below.
                            Dim SecurityOverride As Boolean = False
                            If CD.Manufacturer_ID = 59 Then ' HomeSeer Z-Stick
                                SecurityOverride = True
                            End If
                            If VInfo._ZWave = 0 Then
                                VInfo = Info.App.VERSION_VERSION_GET(CD.Node_ID, SecurityOverride)
                            End If
                            ' The version data that was obtained is copied back onto the entry
                            ' even when it is still empty.
                            CD.Node_Version_Info.CopyFrom(VInfo)
                            If VInfo._ZWave <> 0 Then
                                Dim TheResult As ZW_ConstantsEnums.Schlage_Lock_Enum = ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
                                ' When Schlage_Lock returns Version1, the secure class list and
                                ' its present flag are set by hand, and the entry's root is
                                ' refreshed from LocalRoot so that it reflects them.
                                TheResult = Schlage_Lock(CD)
                                If TheResult = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                                    'Ok....Schlage manufacturer (and probably others....will return a NIF for class 152 when we first filter to class 152 yet on further querys it will return the proper NIF
                                    'This a work around for now.
                                    Dim Classes As New List(Of Zensys.ZWave.CommandClasses.Types)
                                    With Classes
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY)
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION)
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK)
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE)
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CONFIGURATION)
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC)
                                        .Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION)
                                        'Protection NOT supported by the Schlage Lock it will return  NO and will then abort
                                    End With
                                    'Set the security class information manually.
                                    Info.MyNetwork.Classes_Supported_Secure(CD.Node_ID) = Classes.ToArray
                                    Info.MyNetwork.Secure_Classes_Present(CD.Node_ID) = True
                                    CD.ZWRoot = Info.LocalRoot(CD.Node_ID)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' The entry's SecuritySchemeDone follows whether secure classes are present now, and
            ' the found device's root is kept in step with it.
            If Info.MyNetwork.Secure_Classes_Present(CD.Node_ID) Then
                CD.SecuritySchemeDone = True
                If Not CD.FoundDevice Is Nothing Then
                    If Not CD.FoundDevice.ZWData Is Nothing Then
                        CD.FoundDevice.ZWRoot.SecuritySchemeDone = True
                    End If
                End If
            Else
                CD.SecuritySchemeDone = False
                If Not CD.FoundDevice Is Nothing Then
                    If Not CD.FoundDevice.ZWData Is Nothing Then
                        CD.FoundDevice.ZWRoot.SecuritySchemeDone = False
                    End If
                End If
            End If
            ' Refreshes OperationTime after each node unless the operation was aborted.
            If Not Res Is Nothing Then
                If Not Res.Abort Then Res.OperationTime = Date.Now 'So we know when we started the command
            End If
            'Check to see if the root has Security information....if not we can't go any further.

            If Not Info.MyNetwork.Secure_Classes_Present(CD.Node_ID) Then
                Util.LogDebug("Security class information is NOT present - cannot continue loading node " & CD.Node_ID.ToString, Res, "")
                'The device cannot be created if we are not listening (battery powered device)
                'Because we have not got the security information we cannot build the device as the normal root device is populated at runtime
                CD.StopCreate = True
                colDevicesCreate(i) = CD
                Continue For
            End If
            colDevicesCreate(i) = CD
        Next
    End Sub

    ''' <summary>
    ''' Fills in manufacturer data for each usable entry whose SecurityDevice equals the Security
    ''' argument, so one call covers only secure or only non-secure nodes. Import and Light syncs
    ''' skip nodes whose manufacturer is already known.
    ''' </summary>
    Friend Sub Devices_03_Manufacturer(ByVal Security As Boolean, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        If colDevicesCreate Is Nothing Then Exit Sub
        If colDevicesCreate.Count < 1 Then Exit Sub

        Dim CD As clsDevicesInfo = Nothing
        Try
            Dim i As Integer
            For i = 0 To colDevicesCreate.Count - 1
                Try
                    ' An entry that fails the cast is skipped instead of stopping the loop.
                    CD = CType(colDevicesCreate(i), clsDevicesInfo)
                Catch ex As Exception
                    CD = Nothing
                End Try
                If CD Is Nothing Then Continue For
                If CD.StopCreate Then Continue For
                If CD.NotListening Then Continue For 'Can't do anything with these
                If CD.SecurityDevice <> Security Then Continue For
                ' An ID greater than zero counts as known. Full and other sync types continue and
                ' may query again.
                If CD.Manufacturer_ID > 0 AndAlso SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then Continue For 'No need to do this again
                If CD.Manufacturer_ID > 0 AndAlso SyncScanType = ZW_ConstantsEnums.SyncType.Light Then Continue For 'No need to do this again

                'If we are here and found a device and the root is populated we can do the level 3 device loop and only come back here on a full scan
                If CD.Found And SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then
                    If Not IsListener(CD.Node_ID) Then
                        If Not CD.FoundDevice Is Nothing Then
                            If CD.FoundDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WakeUp) Then
                                Devices_80_QueueWakeUpSync(CD.FoundDevice)
                            End If
                        End If
                        Continue For
                    End If
                End If
                ' For an existing device, known IDs are copied from its root. Light and import
                ' syncs stop there, while other sync types still go on to the query below.
                If CD.Found AndAlso (Not CD.FoundDevice Is Nothing) Then
                    If CD.FoundDevice.ZWRoot.Manufacturer_ID > 0 Then
                        CD.Manufacturer_ID = CD.FoundDevice.ZWRoot.Manufacturer_ID
                        CD.Manufacturer_Prod_ID = CD.FoundDevice.ZWRoot.Manufacturer_Prod_ID
                        CD.Manufacturer_Prod_Type = CD.FoundDevice.ZWRoot.Manufacturer_Prod_Type
                        colDevicesCreate(i) = CD
                        If SyncScanType = ZW_ConstantsEnums.SyncType.Light Then Continue For
                        If SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then Continue For
                    End If
                End If
                ' The helper may query the node and may set StopCreate on the entry.
                Devices_03_XDS_Manufacturer_Util(i, NoQueue, SyncScanType, Res)
                If Not Res Is Nothing Then
                    If Not Res.Abort Then Res.OperationTime = Date.Now 'So we know when we started the command
                End If
            Next
        Catch ex As Exception
            ' The try block wraps the whole loop, so one exception ends the pass for all remaining
            ' entries.
            Util.LogError("Error in Device Sync, Manufacturer: " & ex.Message, Res, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the manufacturer data for one entry and stores it on both the entry and its root. If
    ''' the reply is missing or empty, the entry is marked StopCreate.
    ''' </summary>
    Friend Sub Devices_03_XDS_Manufacturer_Util(ByVal CDIndex As Integer, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)
        Dim CD As clsDevicesInfo = Nothing
        Try
            CD = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
        Catch ex As Exception
            CD = Nothing
        End Try
        If CD Is Nothing Then Exit Sub
        ' A Light sync does nothing when the existing device's root already has a manufacturer ID.
        If SyncScanType = ZW_ConstantsEnums.SyncType.Light Then
            If Not CD.FoundDevice Is Nothing Then
                If Not CD.FoundDevice.ZWData Is Nothing Then
                    If CD.FoundDevice.ZWRoot.Manufacturer_ID > 0 Then Exit Sub
                End If
            End If
        End If
        Dim Info As ZWaveAPI = Nothing
        Dim DoManSupSync As Boolean = False
        Try
            Info = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
            ' A class list that is missing or has at most one entry is loaded first, and the list
            ' is then checked again. If it is still unusable, DoManSupSync forces the manufacturer
            ' query even without proof that the class is supported.
            If Info.MyNetwork.Classes_Supported(CD.Node_ID) Is Nothing OrElse Info.MyNetwork.Classes_Supported(CD.Node_ID).Length <= 1 Then Devices_02_CDS_Classes_Util(CDIndex, SyncScanType, NoQueue, CD)
            If Info.MyNetwork.Classes_Supported(CD.Node_ID) Is Nothing OrElse Info.MyNetwork.Classes_Supported(CD.Node_ID).Length <= 1 Then DoManSupSync = True

            Dim SupportsManSpec As Boolean = False
            SupportsManSpec = CD.CheckClass(Zensys.ZWave.CommandClasses.Types.ManufacturerSpecific)
            If DoManSupSync And (Not SupportsManSpec) Then SupportsManSpec = True 'we can't find it so we should sync
            ' Any ID from 1 to 65534 counts as known, and the function exits after the class
            ' refresh without a query. Values of 0 or 65535 lead to a query.
            If CD.Manufacturer_ID > 0 And CD.Manufacturer_ID < 65535 Then
                'We don't have to query because we already know what we need to know
                Exit Sub
            End If
            If SupportsManSpec Then
                Dim InData() As Byte = Nothing
                ' Returns the raw reply bytes, or Nothing when no reply arrived.
                InData = Info.App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(CD.Node_ID, NoQueue)
                If InData Is Nothing Then 'We failed to get the nessary information
                    Util.LogWarning("Failed to get manufacturer information from node " & CD.Node_ID.ToString, Res, "")
                    'The device cannot be created if we are not listening (battery powered device)
                    'Because we have not got the manufacturer information we do not know anything about the device
                    CD.StopCreate = True
                    colDevicesCreate(CDIndex) = CD
                    Exit Sub
                End If
                If InData.Length < 1 Then 'We failed to get the nessary information
                    Util.LogWarning("Failed to get manufacturer information from node " & CD.Node_ID.ToString, Res, "")
                    'The device cannot be created if we are not listening (battery powered device)
                    'Because we have not got the manufacturer information we do not know anything about the device
                    CD.StopCreate = True
                    colDevicesCreate(CDIndex) = CD
                    Exit Sub
                End If
                ' The reply is decoded only when its first byte is the Manufacturer Specific class
                ' (0x72). Bytes 2-3, 4-5 and 6-7 are big-endian pairs: for example, bytes 2 and 3
                ' of 1 and 10 give an ID of 1*256+10=266.
                If InData(0) = &H72 Then
                    CD.Manufacturer_ID = (InData(3) + InData(2) * 256)
                    CD.Manufacturer_Prod_Type = (InData(5) + InData(4) * 256)
                    CD.Manufacturer_Prod_ID = (InData(7) + InData(6) * 256)
                    If CD.Manufacturer_ID = 30 Then
                        'Schlage Workaround ( lock sys and Siren Sys is Manufacturer 12 )
                        If ((CD.Manufacturer_Prod_Type = 2 Or CD.Manufacturer_Prod_Type = 4) And (CD.Manufacturer_Prod_ID = 1 Or CD.Manufacturer_Prod_ID = 2)) Then
                            CD.Manufacturer_ID = 12
                        End If
                    End If
                    ' The root gets the same values, so later passes that read FoundDevice.ZWRoot
                    ' or CD.ZWRoot see them.
                    CD.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                    CD.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                    CD.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                    ' A lookup that returns Nothing or an empty string is logged as UNKNOWN.
                    Dim mfgString As String = MfgIDToString(CD.Manufacturer_ID)
                    If mfgString Is Nothing Then mfgString = ""
                    If mfgString = "" Then mfgString = "UNKNOWN"
                    ' Each value is logged in decimal and in hex, for example 30=1EH.
                    Util.LogInfo("Z-Wave manufacturer information for node " & CD.Node_ID.ToString & ", ID: " & CD.Manufacturer_ID.ToString & "=" & Hex(CD.Manufacturer_ID) & "H (" & mfgString & "), Type: " & CD.Manufacturer_Prod_Type.ToString & "=" & Hex(CD.Manufacturer_Prod_Type) & "H, ID: " & CD.Manufacturer_Prod_ID.ToString & "=" & Hex(CD.Manufacturer_Prod_ID) & "H", Res, "")
                    colDevicesCreate(CDIndex) = CD
                End If
            Else
                ' The warning is logged only for listening nodes and says whether the class list
                ' was missing or the class is not supported. Nothing is written back in either
                ' case.
                If DoManSupSync Then
                    If IsListener(CD.Node_ID) Then Util.LogWarning("Node " & CD.Node_ID.ToString & " does not have class information loaded so support of the manufacturer information could not be determined.", Res, "")
                Else
                    If IsListener(CD.Node_ID) Then Util.LogWarning("Node " & CD.Node_ID.ToString & " does not support the manufacturer specific command class - it is either a really old device or there was a communications problem.", Res, "")
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged and do not set StopCreate, so the entry stays usable for later
            ' passes.
            Util.LogError("Could not get manufacturer information for node " & CD.Node_ID.ToString & " due to an exception: " & ex.Message, Res, "")
        End Try
    End Sub

End Class
End Namespace
