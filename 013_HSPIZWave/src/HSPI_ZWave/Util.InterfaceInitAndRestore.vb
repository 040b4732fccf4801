' Loads the Z-Wave interface definitions from the INI file into HSPI.gInterfaceSettings, starts
' one interface on request, and shuts interfaces down. RestoreInterfaceSettings rebuilds the
' collection from numbered INI entries. It ties each entry that has a valid Home ID to a network
' and an interface store in Globals.DM, marks a main interface for each network that lacks one,
' and then restores protocol timeouts and per-network options. InitSingleInterface calls it under
' Globals.StartingAPILock, starts the matching interface with Globals.StartingAPI raised as a busy
' flag, and treats an empty Result string as success. ShutDownAllInterfaces closes open ports
' first and finalizes Z-Wave objects only in a second pass.
Namespace HSPI_ZWave
Partial Module Util

    ''' <summary>
    ''' The returned Result is empty only when Init_ZWaveAPI returned an empty status and no later
    ''' step wrote an error; any other text is a failure or status message. ISet is filled in once
    ''' an entry matching Unique is found. FromUI makes a failed start shut its API down again.
    ''' </summary>
    Friend Function InitSingleInterface(Unique As String, FromUI As Boolean) As InterfaceInitFailure

        Dim ReturnVal As New InterfaceInitFailure
        ' This default is what the caller gets when no interface settings exist, because the two
        ' checks after the restore return ReturnVal unchanged.
        ReturnVal.Result = "Unknown Failure"

        ' Null is treated as empty, so the trim check below rejects it instead of throwing.
        If Unique Is Nothing Then Unique = ""

        If String.IsNullOrEmpty(Unique.Trim) Then
            ReturnVal = New InterfaceInitFailure
            ReturnVal.ISet = Nothing
            ReturnVal.Result = "The Unique ID provided to InitSingleInterface is EMPTY"
            Return ReturnVal
        End If

        SyncLock Globals.StartingAPILock
            Try
                ' The collection is rebuilt from the INI file on every call, so the search below
                ' sees the saved configuration. An API the data manager already holds under the
                ' same Unique is reattached during the rebuild.
                RestoreInterfaceSettings()
            Catch ex As Exception
                LogError("Exception in InitSingleInterface restoring the Z-Wave Interface settings: " & ex.Message, Nothing, "")
                ReturnVal.Result = "Exception in RestoreSettings: " & ex.Message
                Return ReturnVal
            End Try

            If HSPI.gInterfaceSettings Is Nothing Then Return ReturnVal
            If HSPI.gInterfaceSettings.Count < 1 Then Return ReturnVal

            Dim ISet As Interface_INI_Data = Nothing

            ' StartingAPI is set only by a start, which holds StartingAPILock as this one does, so
            ' this wait (every 100 ms, for up to 20 seconds) finds it already clear.
            If Globals.StartingAPI Then
                'wait up to 20 seconds for other initializations to complete
                Dim sw As Stopwatch = New Stopwatch
                sw.Start()

                Do
                    DoWait(100)
                Loop Until Not Globals.StartingAPI Or sw.Elapsed.TotalSeconds > 20

            End If

            If Globals.StartingAPI Then
                ReturnVal.Result = "Error, timeout waiting for another Z-Wave API to initialize."
                Return ReturnVal
            End If

            ' This message stays in place if no entry matches Unique, because the loop then ends
            ' without replacing ReturnVal.
            ReturnVal.Result = "Interface not found or unknown error."
            For i = 0 To HSPI.gInterfaceSettings.Count - 1

                ISet = CType(HSPI.gInterfaceSettings.GetByIndex(i), Interface_INI_Data)

                If ISet Is Nothing Then Continue For

                ' The match ignores case; the requested Unique is trimmed but the stored one is
                ' only upper-cased.
                If Not ISet.Unique.ToUpper = Unique.Trim.ToUpper Then Continue For

                If ISet.Disabled Then
                    ReturnVal = New InterfaceInitFailure
                    ReturnVal.ISet = ISet
                    ReturnVal.Result = "ERROR: The interface is disabled in the controller management page."
                    Return ReturnVal
                End If

                ' An entry that got no API during the restore (no valid Home ID) gets one here
                ' with node 0 and its stored Home ID.
                If ISet.API Is Nothing Then
                    ISet.API = New ZWaveAPI(0, ISet.HomeIDRaw)
                    ISet.API.Unique = ISet.Unique
                End If

                ' An API whose port is already open is shut down first, so Init_ZWaveAPI reopens
                ' it with the settings copied below; shutdown errors are ignored.
                If ISet.API.InitCOM Then
                    Try
                        ISet.API.ShutDown_ZWaveAPI()
                    Catch ex As Exception
                    End Try
                End If

                ReturnVal = New InterfaceInitFailure
                ReturnVal.ISet = ISet

                ' The flag is raised just before the init and cleared at the end of the loop body
                ' and again after the loop, so each Exit For path also clears it before the lock
                ' is released.
                Globals.StartingAPI = True

                Try

                    ReturnVal.Result = "Starting Initialization for " & Unique

                    ISet.API.gIPAddress = ISet.IPAddress
                    ISet.API.gEthernetPort = ISet.Port
                    ISet.API.gCOMPort = ISet.COMPort
                    ISet.API.gInterface = ISet.IFace
                    ISet.API.gFriendlyName = ISet.FriendlyName
                    ISet.API.PortInitStatus = ""

                    ' Init_ZWaveAPI reports failure as non-empty text. The WaitOne then blocks,
                    ' with no timeout, until the API signals InitProcDone.
                    ReturnVal.Result = ISet.API.Init_ZWaveAPI()
                    ISet.API.InitProcDone.WaitOne()

                Catch ex As Exception

                    ReturnVal.Result = "Exception in Initialization: " & ex.Message

                End Try

                Try

                    ' A null status counts as a failure, so the non-empty check below ends the
                    ' loop.
                    If ReturnVal.Result Is Nothing Then ReturnVal.Result = "Init Status Unknown"

                    ' Any non-empty status ends the work here: the Home ID is not copied, nothing
                    ' is registered or saved, and an API started from the UI is shut down again.
                    If Not String.IsNullOrEmpty(ReturnVal.Result.Trim) Then
                        If FromUI Then ISet.API.ShutDown_ZWaveAPI()
                        Exit For
                    End If

                    ' Home ID and node are taken from what the controller reported and replace the
                    ' values read from the INI file.
                    ISet.HomeIDRaw = ISet.API.CTRL_HomeIDRaw
                    ISet.Node = ISet.API.CTRL_Node

                    If Not ISet.ValidHomeID() Then
                        ReturnVal.Result = "Error, the interface did not return a valid Home ID."
                        Exit For
                    End If

                    Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing
                    Dim Net As clsZWNetwork_V3dot0 = Nothing

                    ' A failure in Network_Get is treated as no network, so a new network is added
                    ' for this Home ID and then fetched again.
                    Try
                        Net = Globals.DM.Network_Get(ISet.HomeIDRaw)
                    Catch ex As Exception
                        Net = Nothing
                    End Try

                    If Net Is Nothing Then
                        Globals.DM.Network_Add_New(ISet.HomeIDRaw)
                        Try
                            Net = Globals.DM.Network_Get(ISet.HomeIDRaw)
                        Catch ex As Exception
                            Net = Nothing
                        End Try
                    End If

                    If Net IsNot Nothing Then

                        IFStuff = Nothing
                        Try
                            IFStuff = Globals.DM.IFStuff_Get(Net.HomeID)
                        Catch ex As Exception
                            IFStuff = Nothing
                        End Try
                        ' A missing interface store is created for the network and fetched once
                        ' more; if it is still missing, the error message below is set.
                        If IFStuff Is Nothing Then
                            Globals.DM.IFStuff_Create(Net.HomeID)
                            IFStuff = Globals.DM.IFStuff_Get(Net.HomeID)
                            If IFStuff IsNot Nothing Then
                                If IFStuff.gZWave Is Nothing Then
                                End If
                            End If
                        End If

                        If IFStuff IsNot Nothing Then
                            'replaced existing interface reference from the current net.ifaces(n)
                            If (ISet.API Is Nothing) OrElse (Not ISet.API.InitFull) Then
                                If ISet.IsMain Then
                                    IFStuff.IFace_Add(ISet.API, True)
                                Else
                                    IFStuff.IFace_Add(ISet.API, False)
                                End If
                            Else
                                'main interface settings needed before calling IFace_Add
                                If ISet.API.CTRL_IsInstaller Then
                                    If ISet.IsMain Then
                                        IFStuff.IFace_Add(ISet.API, True)
                                    Else
                                        IFStuff.IFace_Add(ISet.API, False)
                                    End If
                                ElseIf ISet.API.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
                                    If ISet.API.CTRL_IsSUCorSISorPrimary Then
                                        IFStuff.IFace_Add(ISet.API, True)
                                    Else
                                        IFStuff.IFace_Add(ISet.API, False)
                                    End If
                                End If
                            End If

                            ' Init_clsZWave runs only after IFace_Add has registered this API with
                            ' the network's store.
                            If IFStuff.gZWave IsNot Nothing Then
                                IFStuff.gZWave.Init_clsZWave()
                            End If
                        Else
                            ' Result becomes non-empty, so the caller sees a failure, although the
                            ' entry is still re-keyed and saved below.
                            ReturnVal.Result = "Internal error initializing Z-Wave class object and interface storage."
                        End If

                    End If

                    'Remove any stored settings for this interface APART from this scope
                    Try
                        ' Remove then Add re-keys the entry by its trimmed, upper-cased Unique.
                        ' Changing the collection inside the index loop does not disturb
                        ' iteration, because the loop exits right after this body.
                        HSPI.gInterfaceSettings.Remove(ISet.Unique.Trim.ToUpper)
                    Catch ex As Exception
                        If ISet Is Nothing Then
                        ElseIf ISet.IFace Is Nothing Then
                            LogError("Exception removing interface setting for " & ISet.FriendlyName & ", U=" & ISet.Unique, Nothing, "")
                        Else
                            LogError("Exception removing interface setting for " & ISet.FriendlyName & " (" & ISet.IFace.ZModelName & ") U=" & ISet.Unique, Nothing, "")
                        End If
                    End Try

                    'Reinsert the INI settings data pointer after the initialization of this interface, again APART from this scope
                    Try
                        HSPI.gInterfaceSettings.Add(ISet.Unique.Trim.ToUpper, ISet)
                    Catch ex As Exception
                        If ISet Is Nothing Then
                        ElseIf ISet.IFace Is Nothing Then
                            LogError("Exception adding interface setting for " & ISet.FriendlyName & ", U=" & ISet.Unique, Nothing, "")
                        Else
                            LogError("Exception adding interface setting for " & ISet.FriendlyName & " (" & ISet.IFace.ZModelName & ") U=" & ISet.Unique, Nothing, "")
                        End If
                    End Try

                    ' Writes the Home ID and node just read from the controller back to disk.
                    SaveSettings(False) 'initialization completes w valid homeid and saved to Globals.DM, save settings to disk

                Catch ex As Exception

                    ReturnVal.Result = "Exception initializing interface AFTER Init: " & ex.Message

                End Try

                Globals.StartingAPI = False

                Exit For

            Next

            Globals.StartingAPI = False
        End SyncLock

        Return ReturnVal

    End Function

    ''' <summary>
    ''' Exceptions from ShutDown_ZWaveAPI and Final are ignored, so one failing interface does not
    ''' stop the others from being processed.
    ''' </summary>
    Friend Sub ShutDownAllInterfaces(ShutDownAllZWave As Boolean)
        If HSPI.gInterfaceSettings Is Nothing Then Exit Sub
        If HSPI.gInterfaceSettings.Count < 1 Then Exit Sub

        Dim ISet As Interface_INI_Data = Nothing

        SyncLock HSPI.gInterfaceSettings.SyncRoot

            For i = 0 To HSPI.gInterfaceSettings.Count - 1

                ISet = CType(HSPI.gInterfaceSettings.GetByIndex(i), Interface_INI_Data)

                If ISet Is Nothing Then Continue For
                If ISet.API Is Nothing Then Continue For

                If ISet.API.InitCOM Then
                    Try
                        ISet.API.ShutDown_ZWaveAPI()
                    Catch ex As Exception
                    End Try
                End If

            Next

        End SyncLock

        ' Final is called only after every open port has been shut down, and only when the caller
        ' asks for it.
        If Not ShutDownAllZWave Then Exit Sub

        SyncLock HSPI.gInterfaceSettings.SyncRoot

            For i = 0 To HSPI.gInterfaceSettings.Count - 1

                ISet = CType(HSPI.gInterfaceSettings.GetByIndex(i), Interface_INI_Data)

                If ISet Is Nothing Then Continue For
                If ISet.API Is Nothing Then Continue For
                If ISet.API.gZWave Is Nothing Then Continue For

                Try
                    ISet.API.gZWave.Final()
                Catch ex As Exception
                End Try

            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Runs in three passes over HSPI.gInterfaceSettings: it reads the INI entries, attaches APIs
    ''' and networks, and then ensures each network has a main interface. It then restores timeouts
    ''' and network options. Each pass has its own Try, so a failure in one pass is logged and the
    ''' later passes still run.
    ''' </summary>
    Friend Sub RestoreInterfaceSettings()
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing
        Dim API As ZWaveAPI = Nothing
        Dim Key As Integer = 0
        Dim sKey As String = ""
        Dim i As Integer = 0
        Dim ISet As Interface_INI_Data = Nothing
        Dim Restored As Boolean = False
        ' The collection is emptied first, so entries removed from the INI file disappear and
        ' repeated calls do not duplicate entries.
        If HSPI.gInterfaceSettings Is Nothing Then
            HSPI.Reset_gInterfaceSettings()
        Else
            HSPI.gInterfaceSettings.Clear()
        End If


        Try
            ' A missing or unparsable Debug value turns debug logging off.
            Globals.gDebugLog = Convert.ToBoolean(GetINISetting("Settings", "Debug", "False"))
        Catch ex As Exception
            Globals.gDebugLog = False
        End Try


        Try
            Key = 0
            i = -1
            ' Entries are read as IFace_0, IFace_1 and so on, until a Model key is missing
            ' (default -1) or negative, so numbering must be contiguous. For example, entries 0, 1
            ' and 3 load only 0 and 1. Any exception inside the loop ends it, and the entries
            ' already added are kept.
            i = Convert.ToInt32(GetINISetting("Interfaces", "IFace_" & Key.ToString & "_Model", "-1").Trim)

            Do Until i < 0

                LogDebug("RestoreInterfaceSettings: Loop=" & Key.ToString & ", Get=" & i.ToString, Nothing, "")

                ISet = New Interface_INI_Data

                sKey = "IFace_" & Key.ToString

                'Name the network from the hex homeid
                LogDebug("RestoreInterfaceSettings: HomeIDRaw", Nothing, "")
                ISet.HomeIDRaw = HomeIDRawFromINIString(GetINISetting("Interfaces", sKey & "_HomeID", "0-0-0-0"))

                ISet.Unique = GetINISetting("Interfaces", sKey & "_Unique", "")
                If ISet.Unique Is Nothing Then ISet.Unique = ""
                ' An empty Unique gets a fresh GUID here; it reaches the INI file only when
                ' settings are saved later.
                If String.IsNullOrEmpty(ISet.Unique.Trim) Then
                    LogDebug("RestoreInterfaceSettings: GenGUID", Nothing, "")
                    ISet.Unique = GenGUID()
                End If

                LogDebug("RestoreInterfaceSettings: IsMain, Node, Friendly", Nothing, "")
                ISet.IsMain = Convert.ToBoolean(GetINISetting("Interfaces", sKey & "_IsMain", "False"))
                ' The node is stored as hex, so "1A" gives 26. A non-hex value throws and ends the
                ' whole read loop.
                ISet.Node = Byte.Parse(GetINISetting("Interfaces", sKey & "_Node", "00").Trim, System.Globalization.NumberStyles.HexNumber)

                ISet.FriendlyName = GetINISetting("Interfaces", sKey & "_Name", "")
                If ISet.FriendlyName Is Nothing Then ISet.FriendlyName = ""
                ' The fallback name is used only when the node is valid; otherwise the name stays
                ' empty.
                If String.IsNullOrEmpty(ISet.FriendlyName.Trim) Then
                    If ZWave_Utils.ValidNode(CInt(ISet.Node)) Then
                        ISet.FriendlyName = "Z-Wave IFace Node " & ISet.Node.ToString
                    End If
                End If

                LogDebug("RestoreInterfaceSettings: IFace", Nothing, "")
                ' Model 0 maps to a_NONE, and positive values are cast directly to the interface
                ' model enum.
                If i > 0 Then
                    ISet.IFace = New clsZW_IFace(CType(i, ZW_ConstantsEnums.ZwaveInterfaceModel))
                Else
                    ISet.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE) 'entry for upgrades
                End If
                ISet.COMPort = GetINISetting("Interfaces", sKey & "_COMPort", "").Trim
                ISet.IPAddress = GetINISetting("Interfaces", sKey & "_EthernetIP", "192.168.0.72")
                ISet.Port = Convert.ToInt32(GetINISetting("Interfaces", sKey & "_EthernetPort", "2001"))
                ISet.ZNETName = GetINISetting("Interfaces", sKey & "_ZNETName", "Auto")

                ' For ZNET models the IP is looked up by ZNETName and written back to the INI file
                ' when found. The port is fixed at 2001 whatever value was stored.
                If ISet.IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET Then
                    Dim ip = GetZNETIPFromFind(ISet.ZNETName)
                    If ip <> "" Then
                        ISet.IPAddress = ip
                        SaveINISetting("Interfaces", sKey & "_" & "EthernetIP", ip, "")
                    End If
                    ISet.Port = 2001
                End If

                ISet.Disabled = Convert.ToBoolean(GetINISetting("Interfaces", sKey & "_Disabled", "False"))

                LogDebug("RestoreInterfaceSettings: ADDING", Nothing, "")
                SyncLock HSPI.gInterfaceSettings.SyncRoot

                    ' A Unique that collides with an existing key (after trim and upper-casing) is
                    ' replaced with new GUIDs until it is free, so each entry keeps its own key.
                    Do While HSPI.gInterfaceSettings.ContainsKey(ISet.Unique.Trim.ToUpper)
                        ISet.Unique = GenGUID() 'dumb
                    Loop

                    HSPI.gInterfaceSettings.Add(ISet.Unique.Trim.ToUpper, ISet)

                End SyncLock


                Key += 1
                i = Convert.ToInt32(GetINISetting("Interfaces", "IFace_" & Key.ToString & "_Model", "-1"))

            Loop

        Catch ex As Exception
            LogError("Exception in Loop area of RestoreInterfaceSettings: " & ex.Message, Nothing, "")
        End Try

        If HSPI.gInterfaceSettings Is Nothing Then HSPI.Reset_gInterfaceSettings()

        'Determine the main interface for each network after the data is restored into gInterfaceSettings, if the network does not contain one mark it
        Dim UniqueMainDevice As New List(Of TempIFInfo)
        Dim RemKey As String = ""

        ' Each entry with a valid Home ID gets its network and interface store, which are created
        ' if missing. An API already registered in that store under the same Unique is reused.
        ' Otherwise a new API is built from the INI values, and the entry is recorded in
        ' UniqueMainDevice for the main-interface check.
        Try

            If HSPI.gInterfaceSettings.Count < 1 Then
                Exit Try
            End If

            SyncLock HSPI.gInterfaceSettings.SyncRoot

                For Key = 0 To HSPI.gInterfaceSettings.Count - 1

                    ISet = CType(HSPI.gInterfaceSettings.GetByIndex(Key), Interface_INI_Data)

                    If ISet Is Nothing Then Continue For
                    ' RemKey keeps the entry's key so the updated ISet can be written back under
                    ' that same key.
                    RemKey = HSPI.gInterfaceSettings.GetKey(Key).ToString

                    zNet = Nothing
                    If ISet.ValidHomeID Then
                        Try
                            zNet = Globals.DM.Network_Get(ISet.HomeIDRaw)
                        Catch ex As Exception
                            zNet = Nothing
                        End Try

                        If zNet Is Nothing Then
                            If Globals.DM.Network_Add_New(ISet.HomeIDRaw) Then
                                Try
                                    zNet = Globals.DM.Network_Get(ISet.HomeIDRaw)
                                Catch ex As Exception
                                    zNet = Nothing
                                End Try
                            End If
                        End If

                        If zNet IsNot Nothing Then
                            Try
                                IFStuff = Globals.DM.IFStuff_Get(zNet.HomeID)
                            Catch ex As Exception
                                IFStuff = Nothing
                            End Try
                            If IFStuff Is Nothing Then
                                Try
                                    Globals.DM.IFStuff_Create(zNet.HomeID)
                                    IFStuff = Globals.DM.IFStuff_Get(zNet.HomeID)
                                    If IFStuff IsNot Nothing Then
                                        If IFStuff.gZWave Is Nothing Then
                                        End If
                                    End If
                                Catch ex As Exception
                                    IFStuff = Nothing
                                End Try
                            End If

                            If ISet.Unique IsNot Nothing AndAlso Not String.IsNullOrEmpty(ISet.Unique.Trim) Then
                                Try
                                    ' If no interface store could be obtained, this call throws
                                    ' and is caught, so a new API is built below.
                                    API = IFStuff.IFace_GetbyUnique(ISet.Unique)
                                Catch ex As Exception
                                    API = Nothing
                                End Try
                                If API IsNot Nothing Then
                                    ISet.API = API
                                End If
                            Else
                                API = Nothing
                            End If

                            If API Is Nothing Then
                                Try
                                    ' Unlike the start path, which uses node 0 when it creates an
                                    ' API, this uses the node read from the INI file.
                                    API = New ZWaveAPI(ISet.Node, ISet.HomeIDRaw) 'this kicks the tires
                                Catch ex As Exception
                                    API = Nothing
                                End Try
                                If API IsNot Nothing Then
                                    Try
                                        UniqueMainDevice.Add(New TempIFInfo With {.HomeID = HomeIDRawToString(ISet.HomeIDRaw), .Unique = ISet.Unique, .IsMain = ISet.IsMain})
                                    Catch ex As Exception
                                    End Try
                                    API.gFriendlyName = ISet.FriendlyName
                                    API.Unique = ISet.Unique
                                    API.gInterface = ISet.IFace
                                    API.gCOMPort = ISet.COMPort
                                    API.gIPAddress = ISet.IPAddress
                                    API.gEthernetPort = ISet.Port
                                    ' With InitFull False, InitSingleInterface later adds this API
                                    ' using the entry's IsMain flag rather than the controller's
                                    ' role.
                                    API.InitFull = False 'needs full initialization
                                    ISet.API = API
                                    If IFStuff IsNot Nothing Then
                                    End If
                                    Try
                                        ' Assigning by an existing key replaces the value without
                                        ' changing the count, so the surrounding index loop stays
                                        ' valid.
                                        HSPI.gInterfaceSettings(RemKey) = ISet
                                    Catch ex As Exception
                                    End Try 'replacing current interface INI settings entry with the proper class pointer after initialization
                                End If
                            End If
                        End If
                    End If

                Next

            End SyncLock

        Catch ex As Exception
            LogError("Exception in API section of RestoreInterfaceSettings: " & ex.Message, Nothing, "")
        End Try

        Try
            'Verify that each Network has at least one main interface required for V3.0 operations
            Dim SortedNetList As New SortedList

            ' Only entries that received a new API in the previous pass are considered here. Their
            ' Home IDs are collected once each, keyed upper-case.
            If UniqueMainDevice IsNot Nothing AndAlso UniqueMainDevice.Count > 0 Then
                For Each item In UniqueMainDevice
                    If Not SortedNetList.ContainsKey(item.HomeID.ToUpper) Then
                        SortedNetList.Add(item.HomeID.ToUpper, item.HomeID)
                    End If
                Next
            End If

            If SortedNetList IsNot Nothing AndAlso SortedNetList.Count > 0 Then
                Dim nHomeIDKey As String = ""
                Dim bFound As Boolean = False
                For i = 0 To SortedNetList.Count - 1
                    nHomeIDKey = CStr(SortedNetList.GetKey(i))
                    bFound = False
                    ' A network counts as having a main interface if any recorded entry with its
                    ' Home ID has IsMain set.
                    For Each item In UniqueMainDevice 'find the first IFace in the network and if it is not main set it
                        If item.HomeID.ToUpper = nHomeIDKey Then
                            If item.IsMain Then 'exit
                                bFound = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not bFound Then
                        'network reached did not have an interface set to main; set the first found as main so that operation can resume
                        SyncLock HSPI.gInterfaceSettings.SyncRoot

                            ' The first entry in collection order with this Home ID is made main,
                            ' and settings are saved at once. For example, with two entries on one
                            ' network and neither marked main, the one at the lower index becomes
                            ' main.
                            For j = 0 To HSPI.gInterfaceSettings.Count - 1

                                ISet = CType(HSPI.gInterfaceSettings.GetByIndex(j), Interface_INI_Data)

                                If ISet Is Nothing Then Continue For

                                zNet = Nothing
                                If ISet.ValidHomeID Then
                                    If HomeIDRawToString(ISet.HomeIDRaw).ToUpper = nHomeIDKey Then
                                        ISet.IsMain = True
                                        SaveSettings(False)
                                        Try
                                            IFStuff = Globals.DM.IFStuff_Get(nHomeIDKey) 'this homeid is the same as zNet.homeid as tested above in the ishomeid true block
                                        Catch ex As Exception
                                            IFStuff = Nothing
                                        End Try
                                        If IFStuff IsNot Nothing Then
                                            Try
                                                API = IFStuff.IFace_GetbyUnique(ISet.Unique)
                                            Catch ex As Exception
                                                API = Nothing
                                            End Try
                                        End If
                                        Exit For
                                    End If
                                End If
                            Next

                        End SyncLock

                    End If
                Next
            End If

        Catch ex As Exception
            LogError("Exception in CheckMain section of RestoreInterfaceSettings: " & ex.Message, Nothing, "")
        End Try

        Try
            RestoreSettings_Cooper() 'no harm call here
        Catch ex As Exception
        End Try

        'restore command response protocols
        Try
            ' The defaults are 20000 and 40000 when the keys are missing. If the first value fails
            ' to parse, neither value changes; if only the second fails, the first is already set.
            Globals.Response_Wait = Convert.ToInt32(GetINISetting("Z-Wave", "Response_Wait", "20000"))
            Globals.Response_Wait_Secure = Convert.ToInt32(GetINISetting("Z-Wave", "Response_Wait_Secure", "40000"))
        Catch ex As Exception
            LogError("Exception RestoreInterfaceSettings restoring protocol timeouts from the INI file: " & ex.Message, Nothing, "")
        End Try

        'restore network options
        Try

            Dim NetsFound As String = ""
            Dim HomeIDRaw() As Byte = New Byte(3) {}
            ' Networks is a comma-separated list of 8-character Home ID strings. Entries of any
            ' other length are skipped. For example, "01AB23CD, 02BC34DE" loads only the first,
            ' because the space makes the second 9 characters long. Each valid network is created
            ' if needed and then gets its options restored; a failure for one network is ignored.
            NetsFound = GetINISetting("Settings", "Networks", "")
            If NetsFound Is Nothing Then NetsFound = ""
            If Globals.gDebugLog Then
                LogDebug("Networks from INI file: " & NetsFound, Nothing, "")
            End If

            If Not String.IsNullOrEmpty(NetsFound.Trim) Then

                Dim NetsArray() As String = Split(NetsFound, ",")
                If NetsArray IsNot Nothing Then
                    If NetsArray.Count > 0 Then
                        For Each item In NetsArray
                            If item Is Nothing Then
                                Continue For
                            End If
                            If String.IsNullOrEmpty(item.Trim) Then
                                Continue For
                            End If
                            If Not item.Length = 8 Then
                                Continue For
                            End If
                            HomeIDRaw = HomeIDRawFromString(item)
                            zNet = Nothing
                            If ZWave_Utils.ValidHomeID(HomeIDRaw) Then
                                If Globals.DM.Network_Exists(HomeIDRaw) Then
                                    zNet = Globals.DM.Network_Get(HomeIDRaw)
                                Else
                                    If Globals.DM.Network_Add_New(HomeIDRaw) Then
                                        zNet = Globals.DM.Network_Get(HomeIDRaw)
                                    End If
                                End If
                                If zNet IsNot Nothing Then
                                    Try
                                        RestoreNetworkSettings(zNet)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        Next
                    End If
                End If

            End If

        Catch ex As Exception
            LogError("Exception RestoreInterfaceSettings NETWORK OPTIONS from the INI file: " & ex.Message, Nothing, "")
        End Try


    End Sub

    ''' <summary>
    ''' Reads four options from the section named "Net_" plus the network's HomeID, with defaults of
    ''' 2 and False. A parse failure stops at that setting, leaving the later options unchanged, and
    ''' is logged.
    ''' </summary>
    Friend Sub RestoreNetworkSettings(ByRef zNet As clsZWNetwork_V3dot0)
        If zNet Is Nothing Then Exit Sub
        Try
            If zNet IsNot Nothing Then
                zNet.gZwavePollFailures = Convert.ToInt16(GetINISetting("Net_" & zNet.HomeID, "gZwavePollFailures", "2").Trim)
                zNet.gNoHSZWave = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "NoHSZWave", "False").Trim)
                zNet.AlwaysAllowNonSceneDevices = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "AlwaysAllowNonSceneDevices", "False").Trim)
                zNet.gLogZWPollErrors = Convert.ToBoolean(GetINISetting("Net_" & zNet.HomeID, "LogZWPollErrors", "False").Trim)
            End If
        Catch ex As Exception
            LogError("Exception RestoreNetworkSettings NETWORK OPTIONS from the INI file: " & ex.Message, Nothing, "")
        End Try
    End Sub

End Module
End Namespace
