' Serves the web UI's Z-Wave requests: it sets and clears lock user codes, starts and polls
' controller operations such as add, remove and optimize, lists networks, interfaces, interface
' models, serial ports and remote addresses, and routes reset, backup/restore and page-link
' actions. Most entry points first look up the selected interface in gInterfaceSettings by its
' trimmed, upper-cased unique key, and they answer with an error string when that lookup fails.
' Controller operations share state through ControllerPage: ZwaveFunction with an action verb
' creates and starts a ControllerFunction, and callers then poll "isrunning", "status" and
' "result", and may send "abort" or "clearstatus". RemoveFailedNodeObjectFromJSON and
' ZwaveFunctionStatus are checked as well, so running and status also cover a failed-node
' replacement.
Imports System.Timers
Imports HomeSeerAPI
Imports HSPI_ZWave
Imports System.Web
Imports Newtonsoft.Json

Namespace HSPI_ZWave
    Partial Public Class HSPI
        Inherits HSCF.Communication.ScsServices.Service.ScsService

        Implements IPlugInAPI




        ''' <summary>
        ''' Clears one user code slot by sending a user code set with status Available_not_set and
        ''' no code bytes, and returns a small JSON object whose Response is "OK" or an error text.
        ''' A non-numeric nodeid, or a location outside 0 to 255, makes Convert throw, and the outer
        ''' Catch turns that into "system error".
        ''' </summary>
        Public Function RemoveUserCodePin(nodeid As String, location As String, selected_interface_unique As String) As String
            Try

                Dim gCTlr As Interface_INI_Data = Nothing

                Try
                    ' Any exception from the lookup becomes Nothing, so a bad key is reported as
                    ' "missing interface" and not as a system error.
                    gCTlr = gInterfaceSettings(selected_interface_unique.Trim().ToUpper)
                Catch ex As Exception
                    gCTlr = Nothing
                End Try

                If gCTlr Is Nothing Then
                    Return "{ ""Response"":""Error, missing interface"" }"
                End If

                Dim n As Integer = Convert.ToInt32(nodeid)
                Dim i As Byte = Convert.ToByte(location)
                Dim res As Boolean
                ' The interface's raw home ID is converted to its string form to address the
                ' network. The function returns OK only when this call returns True.
                res = gCTlr.API.App.USER_CODE_USER_CODE_SET(n, i, ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Available_not_set, Nothing, -1, "", Util.HomeIDRawToString(gCTlr.HomeIDRaw))
                If res Then
                    Return "{ ""Response"":""OK"" }"
                Else
                    Return "{ ""Response"":""Error, send failed"" }"
                End If
            Catch ex As Exception
                Return "{ ""Response"":""Error, system error"" }"
            End Try
        End Function
        ''' <summary>
        ''' Stores a PIN in a user code slot by sending status Occupied with the PIN bytes and the
        ''' user text. It uses the same interface lookup and the same JSON responses as
        ''' RemoveUserCodePin.
        ''' </summary>
        Public Function AddUserCodePin(nodeid As String, location As String, pin As String, user As String, selected_interface_unique As String) As String
            Try

                Dim gCTlr As Interface_INI_Data = Nothing

                Try
                    gCTlr = gInterfaceSettings(selected_interface_unique.Trim().ToUpper)
                Catch ex As Exception
                    gCTlr = Nothing
                End Try

                If gCTlr Is Nothing Then
                    Return "{ ""Response"":""Error, missing interface"" }"
                End If

                Dim n As Integer = Convert.ToInt32(nodeid)
                Dim i As Byte = Convert.ToByte(location)
                Dim pin_b As Byte()

                pin = pin.Trim()

                ' The check runs after trimming, so a PIN of only spaces is refused before
                ' anything is sent.
                If pin.Length = 0 Then
                    Return "{ ""Response"":""Error, missing pin"" }"
                End If

                ' Each character becomes one byte, so "1234" gives four bytes, 0x31 to 0x34.
                ' Encoding.ASCII replaces characters outside ASCII with "?".
                pin_b = System.Text.Encoding.ASCII.GetBytes(pin)

                Dim r As Boolean
                r = gCTlr.API.App.USER_CODE_USER_CODE_SET(n, i, ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS.Occupied, pin_b, -1, user, Util.HomeIDRawToString(gCTlr.HomeIDRaw))
                If r Then
                    Return "{ ""Response"":""OK"" }"
                Else
                    Return "{ ""Response"":""Error, send failed"" }"
                End If
            Catch ex As Exception
                Return "{ ""Response"":""Error, system error"" }"
            End Try
        End Function

        ''' <summary>
        ''' Dispatches on a verb. nodeinfo, result, networks, interfaces, interfacemodels,
        ''' serialports and znetipaddresses return their own JSON directly. All other paths,
        ''' including an unknown verb, nodeinfo with no interface and result with no interface, end
        ''' at the jresponse wrapper, with Response left empty where no case set it.
        ''' </summary>
        Public Function ZwaveFunction(zwfunction As String, selected_interface_unique As String) As String

            Dim responseString As String = ""
            Dim gCTlr As Interface_INI_Data = Nothing

            Select Case zwfunction
                Case "nodeinfo"
                    Try
                        gCTlr = gInterfaceSettings(selected_interface_unique.Trim().ToUpper)
                    Catch ex As Exception
                        gCTlr = Nothing
                    End Try

                    If gCTlr Is Nothing = False Then
                        Dim x As ZWhoWebPage.NetworkDetails
                        ' Builds the network details from the interface's network object and
                        ' serializes that object directly, without the jresponse wrapper.
                        x = ZWhoPage.GetPagePlugin_NetDetails_Raw(gCTlr.API.MyNetwork)
                        responseString = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(x)
                        Return responseString
                    End If

                Case "result"
                    If Not ControllerPage Is Nothing Then
                        If ControllerPage.MyControllerFunc IsNot Nothing Then
                            Try
                                gCTlr = gInterfaceSettings(selected_interface_unique.Trim().ToUpper)
                            Catch ex As Exception
                                gCTlr = Nothing
                            End Try
                            If gCTlr IsNot Nothing Then
                                ' Response carries the controller function's Result, and rootref
                                ' the last created root device reference. Starting a function
                                ' resets that reference to 0, so rootref 0 means no root device
                                ' was created in this run.
                                Return "{ ""Response"":""" & ControllerPage.MyControllerFunc.Result.ToString() & """,""rootref"":""" & gCTlr.API.gZWave.LastCreatedRootDeviceRef.ToString() & """ }"
                            Else
                                responseString = "Error, z-wave interface not found"
                            End If
                        End If
                    End If

                Case "isrunning"
                    ' A running failed-node replacement takes precedence, so "True" is reported
                    ' even if no controller function exists.
                    If RemoveFailedNodeObjectFromJSON IsNot Nothing AndAlso RemoveFailedNodeObjectFromJSON.Running Then
                        responseString = "True"
                    Else
                        If Not ControllerPage Is Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing Then
                            responseString = ControllerPage.MyControllerFunc.Running.ToString()
                        Else
                            responseString = "False"
                        End If
                    End If

                Case "clearstatus"
                    If Not ControllerPage Is Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing Then
                        ' Both the function's status list and the shared status text are emptied,
                        ' so a later "status" poll starts clean whichever source it reads.
                        ControllerPage.MyControllerFunc.Status.Clear()
                        ZwaveFunctionStatus = ""
                    End If
                Case "status"
                    ' While a function runs, its status lines are joined with CRLF and Nothing
                    ' entries are skipped; for example "Start", Nothing, "Done" gives "Start" CRLF
                    ' "Done" CRLF. Otherwise the shared text is returned only when a failed-node
                    ' object exists, and an empty string in every other case.
                    If Not ControllerPage Is Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing AndAlso ControllerPage.MyControllerFunc.Running = True Then
                        For Each s As String In ControllerPage.MyControllerFunc.Status

                            If s Is Nothing Then
                            Else
                                responseString = responseString & s & vbCrLf
                            End If
                        Next
                    Else
                        If RemoveFailedNodeObjectFromJSON IsNot Nothing Then
                            responseString = ZwaveFunctionStatus
                        End If
                    End If
                Case "networks"
                    Dim Networks As New ArrayList

                    Dim nets() As clsZWNetwork_V3dot0 = Nothing
                    Dim net As clsZWNetwork_V3dot0 = Nothing
                    Dim SN As clsZWDataManager.clsZWStuff = Nothing 'Stuff Note, shortened due to lazyness

                    Dim z As ZWaveAPI = Nothing

                    ' A failure to read the networks is treated as no networks, so the reply is
                    ' still a valid, empty list.
                    Try
                        nets = Globals.DM.Network_Get_All
                    Catch ex As Exception
                        nets = Nothing
                    End Try

                    If nets IsNot Nothing AndAlso nets.Count > 0 Then
                        For Each net In nets

                            Try


                                ' Networks with no nodes are left out. An exception while building
                                ' one network drops only that network, and the loop goes on to the
                                ' next.
                                Dim t As New net_item
                                t.Interfaces = New ArrayList

                                If net Is Nothing Then Continue For
                                SN = net.GetStuff

                                If net.NodeCount > 0 Then
                                    t.HomeID = net.HomeID
                                    ' The network's friendly name comes from the first interface's
                                    ' controller home ID. A Nothing interface at any index sets
                                    ' the name to "Interface is not initialized" and adds no entry
                                    ' for that index.
                                    For i = 0 To SN.IFace_Count_MinusOne()
                                        z = SN.IFace_Get_ByIndex(i)
                                        If z IsNot Nothing Then

                                            If i = 0 Then
                                                t.FriendlyName = Globals.DM.GetFriendly(z.CTRL_HomeID)
                                            End If

                                            Dim g As New interface_item
                                            g.NodeID = z.CTRL_Node
                                            g.FriendlyName = z.gFriendlyName
                                            g.NodeCount = z.CTRL_NodeCountLocal
                                            g.Unique = z.Unique

                                            Try
                                                ' The key here is the interface's Unique as given,
                                                ' not trimmed or upper-cased. IsMain is set only
                                                ' when this lookup finds an entry.
                                                gCTlr = gInterfaceSettings(z.Unique)
                                            Catch ex As Exception
                                                gCTlr = Nothing
                                            End Try

                                            If gCTlr IsNot Nothing Then
                                                g.IsMain = gCTlr.IsMain
                                            End If

                                            t.Interfaces.Add(g)
                                        Else
                                            t.FriendlyName = "Interface is not initialized"
                                        End If
                                    Next

                                    Networks.Add(t)

                                End If
                            Catch ex As Exception

                            End Try


                        Next
                    End If

                    ' Name and Version wrap the list so the client receives one labelled object
                    ' rather than a bare array.
                    Dim top_nets As New top_nets
                    top_nets.Name = "Networks"
                    top_nets.Version = "1.0"

                    top_nets.List = Networks
                    responseString = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(top_nets)
                    Return responseString

                Case "interfaces"
                    Dim ifaces As New ArrayList

                    For i = 0 To (gInterfaceSettings.Count - 1)
                        gCTlr = gInterfaceSettings.GetByIndex(i)

                        ' The Disabled and Trouble flags below are set on the object that Copy
                        ' returns, not on the entry fetched by GetByIndex.
                        gCTlr = gCTlr.Copy()

                        ' InitFull gives enabled with no trouble, InitCOM alone gives enabled with
                        ' trouble, and neither (nor an interface added but not started: no API yet) gives disabled.
                        If gCTlr.API IsNot Nothing AndAlso gCTlr.API.InitFull Then
                            gCTlr.Disabled = False
                            gCTlr.Trouble = False
                        ElseIf gCTlr.API IsNot Nothing AndAlso gCTlr.API.InitCOM Then
                            gCTlr.Disabled = False
                            gCTlr.Trouble = True
                        Else
                            gCTlr.Disabled = True
                            gCTlr.Trouble = False
                        End If
                        ifaces.Add(gCTlr)
                    Next

                    Dim top As New top
                    top.Name = "Interfaces"
                    top.Version = "1.0"

                    top.List = ifaces
                    responseString = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(top)
                    Return responseString

                Case "interfacemodels"

                    Dim ifaces As New ArrayList
                    ' Adds one clsZW_IFace for each model that Util.GetIFModelList returns, and
                    ' serializes the result as a bare JSON array.
                    For Each ifm As ZW_ConstantsEnums.ZwaveInterfaceModel In Util.GetIFModelList()
                        ifaces.Add(New clsZW_IFace(ifm))
                    Next

                    responseString = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(ifaces)
                    Return responseString


                Case "serialports"
                    ' The port names are serialized as a bare JSON array, with no jresponse
                    ' wrapper.
                    Dim ports As New ArrayList(Util.GetPortNamesWrapper())

                    responseString = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(ports)

                    Return responseString

                Case "znetipaddresses"

                    Dim ips As New ArrayList



                    ' The reply is split on tabs, and each entry containing "=" contributes the
                    ' text before its first "=". For example, "a=1" TAB "b=2" gives "a" and "b".
                    ' When there is at most one entry, "Auto" is put at the front. A Nothing reply
                    ' gives an empty array.
                    Dim s As String = Globals.hs.GetURL("find.homeseer.com", "/findhomeseer/iplist.aspx", True, 80, False)

                    If Not s Is Nothing Then
                        Dim farms() As String
                        farms = s.Split(vbTab)
                        'first one should be auto
                        If farms.Count <= 1 Then
                            ips.Add("Auto")
                        End If

                        For i = 0 To farms.Count - 1
                            Dim ip As String = ""
                            If farms(i).Contains("=") Then
                                ip = farms(i).Split("=")(0)
                                ips.Add(ip)
                            End If
                        Next
                    End If

                    responseString = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(ips)

                    Return responseString
                Case "abort"
                    ' A running failed-node replacement is aborted first. Otherwise the function
                    ' gets the Abort flag, and the manage-mode flag is cleared so that a new
                    ' action can be started.
                    If RemoveFailedNodeObjectFromJSON IsNot Nothing AndAlso RemoveFailedNodeObjectFromJSON.Running Then
                        RemoveFailedNodeObjectFromJSON.ReplaceFailedNodeAbort()
                    ElseIf Not ControllerPage.MyControllerFunc Is Nothing Then
                        ControllerPage.MyControllerFunc.Abort = True
                        ControllerPage.MyManageModeInProgress = False
                    End If

                Case "add", "remove", "addunsecure", "nodetest", "optimize", "optimizefull", "restartinterface"
                    Dim no_multiple As Boolean = True
                    ' A non-empty string from ControllerActionCheck is returned as the response,
                    ' and the function's ErrorString is cleared so the same error is not reported
                    ' again.
                    Dim retStr As String = ControllerPage.ControllerActionCheck(no_multiple)

                    If retStr <> "" Then
                        responseString = retStr
                        ControllerPage.MyControllerFunc.ErrorString = ""
                    Else

                        ' If the previous function is no longer running, its in-progress flag is
                        ' cleared so a finished run does not block the next action.
                        If Not ControllerPage Is Nothing Then
                            If ControllerPage.MyControllerFunc IsNot Nothing Then
                                If ControllerPage.MyControllerFunc.Running = False Then
                                    ControllerPage.MyManageModeInProgress = False
                                End If
                            End If
                        End If

                        ' A new function starts only when no_multiple is True and no manage mode
                        ' is in progress. Otherwise responseString stays empty.
                        If no_multiple And (ControllerPage.MyManageModeInProgress = False) Then
                            Try
                                gCTlr = gInterfaceSettings(selected_interface_unique.Trim().ToUpper)
                            Catch ex As Exception
                                gCTlr = Nothing
                            End Try
                            If gCTlr Is Nothing Then
                                responseString = "Unable to find selected Z-Wave Interface, cannot continue."
                            Else
                                ' The flag is set before the function is created and started, so
                                ' an overlapping request that reaches the check above is refused.
                                ControllerPage.MyManageModeInProgress = True

                                If zwfunction = "add" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node
                                End If
                                If zwfunction = "remove" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Remove_Node
                                End If
                                If zwfunction = "addunsecure" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
                                End If
                                If zwfunction = "nodetest" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Test_Connectivity
                                End If
                                If zwfunction = "optimize" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network
                                End If
                                If zwfunction = "optimizefull" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                                End If
                                If zwfunction = "restartinterface" Then
                                    ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.gg_Interface_Restart_Single
                                End If
                                ' Each start replaces the previous ControllerFunction, so later
                                ' status, result and abort calls refer to this run. The root
                                ' reference is reset before Start so "result" cannot report a
                                ' device created by an earlier run.
                                ControllerPage.MyControllerFunc = New ControllerFunction
                                ControllerPage.MyControllerFunc.APITarget = gCTlr.API
                                gCTlr.API.gZWave.LastCreatedRootDeviceRef = 0

                                ControllerPage.MyControllerFunc.Func = ControllerPage.MyManageMode
                                ControllerPage.MyControllerFunc.Start()
                            End If
                        End If
                    End If
            End Select

            ' Wraps the text result in a jresponse object so every non-returning case gives JSON
            ' with a single Response field.
            Dim j As New jresponse
            j.Response = responseString
            Return New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(j)
        End Function

        ''' <summary>
        ''' Both arguments must be non-blank. The function name must match exactly, case included,
        ''' and is then passed to AdvancedInterfaceFunctions, whose string result is returned
        ''' unchanged. Failures come back as "ERROR - " strings, not as exceptions.
        ''' </summary>
        Public Function AdvancedControllerFunctionUi(ByVal targetFunc As String, interfaceId As String) As String
            If String.IsNullOrWhiteSpace(targetFunc) Then
                Return "ERROR - no function"
            End If
            If String.IsNullOrWhiteSpace(interfaceId) Then
                Return "ERROR - no interfaceId"
            End If

            Select Case targetFunc
                Case "StartDataReset"
                    Return AdvancedInterfaceFunctions.StartDataReset(interfaceId)
                Case "GetResetStatus"
                    Return AdvancedInterfaceFunctions.GetResetStatus(interfaceId)
                Case "GetResetResult"
                    Return AdvancedInterfaceFunctions.GetResetResult(interfaceId)
                Case Else
                    Return "ERROR - bad function name"
            End Select
        End Function

        ''' <summary>
        ''' Checks the arguments the same way and passes the name to BackupRestoreFunctions.
        ''' StartBackup and StartRestore also need a non-blank fileName before they are called.
        ''' </summary>
        Public Function BackupRestoreUi(targetFunc As String, interfaceId As String, fileName As String) As String
            If String.IsNullOrWhiteSpace(targetFunc) Then
                Return ("ERROR - no function")
            End If
            If String.IsNullOrWhiteSpace(interfaceId) Then
                Return ("ERROR - no interfaceId")
            End If

            Select Case targetFunc
                Case "GetDefaultFileName"
                    Return BackupRestoreFunctions.GetDefaultFileName(interfaceId)
                Case "GetFileList"
                    Return BackupRestoreFunctions.GetFileList(interfaceId)
                Case "StartBackup"
                    If String.IsNullOrWhiteSpace(fileName) Then
                        Return ("ERROR - no interfaceId")
                    End If
                    Return BackupRestoreFunctions.StartBackup(interfaceId, fileName)
                Case "StartRestore"
                    If String.IsNullOrWhiteSpace(fileName) Then
                        Return ("ERROR - no interfaceId")
                    End If
                    Return BackupRestoreFunctions.StartRestore(interfaceId, fileName)
                Case Else
                    Return ("ERROR - bad function name")
            End Select
        End Function

        ''' <summary>
        ''' Accepts requests only from the source "z-wave-gui". Each action first unregisters the
        ''' existing links. Any non-empty result from a step is treated as an error, returned at
        ''' once, and ends the sequence. An unknown action returns "".
        ''' </summary>
        Public Function ManageFeaturePages(action As String, source As String) As String
            If source <> "z-wave-gui" Then Return $"Invalid source - {source}"

            Dim result As String = ""

            Select Case action
                Case "show-legacy-pages"
                    result = UnRegisterPageLinks()
                    If result <> "" Then Return result
                    result = RegisterPageLinks()
                Case "show-ui-pages"
                    result = UnRegisterPageLinks()
                    If result <> "" Then Return result
                    result = AddUiPageLinks()
                Case "show-combo-pages"
                    ' The combo action adds the UI links first and then registers the legacy
                    ' links, so both sets end up shown.
                    result = UnRegisterPageLinks()
                    If result <> "" Then Return result
                    result = AddUiPageLinks()
                    If result <> "" Then Return result
                    result = RegisterPageLinks()
            End Select
            Return result
        End Function

        ''' <summary>
        ''' Sets Globals.SupportsDeviceConfigPage for "show" or "hide". Any other action leaves it
        ''' unchanged, and an accepted source always gets "".
        ''' </summary>
        Public Function ManageDeviceConfigPage(action As String, source As String) As String
            If source <> "z-wave-gui" Then Return $"Invalid source - {source}"

            Select Case action
                Case "show"
                    Globals.SupportsDeviceConfigPage = True
                Case "hide"
                    Globals.SupportsDeviceConfigPage = False
            End Select
            Return ""
        End Function

    End Class

End Namespace
