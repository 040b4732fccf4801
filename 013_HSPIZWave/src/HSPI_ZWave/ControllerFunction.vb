' Runs one Z-Wave controller operation, chosen by Func, on its own worker thread: adding, removing
' or replicating nodes, making an inclusion controller, backing up, restoring, moving, erasing or
' synchronizing networks, optimizing, testing connectivity, rescanning and restarting interfaces.
' A caller sets APITarget, Func and any inputs, calls Start, then reads Running, Status, Result
' and ErrorString and may set Abort. Start resolves the network's main interface. The thread
' checks the shared ZWave_Controller_OnlyOne flag, sets it and calls one operation, which clears
' it and CreatingDevices when done. Node operations poll request responses until a final status,
' an abort or an inactivity timeout.
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave

    ''' <summary>
    ''' One instance describes one run: its inputs, its progress list, its outcome and its worker
    ''' thread. The fields are public or friend so that code outside the worker thread can set the
    ''' inputs before Start and read progress while the worker writes it.
    ''' </summary>
    <Serializable()> Friend Class ControllerFunction

        ''' <summary>
        ''' Interface the operation acts on. Start refuses to run without it or without its gZWave
        ''' object. Controller_Security_Add_Node also works through this field, which is why the
        ''' create-inclusion path points it at another interface for the length of that call.
        ''' </summary>
        Public APITarget As ZWaveAPI = Nothing
        ''' <summary>
        ''' Main interface of the target's network, set only by Start from APITarget.gZWave.ZWMain.
        ''' The worker reads it without its own null check, and the sync, add and replicate-receive
        ''' paths compare the target with it and copy new nodes to it when it is an installer
        ''' controller.
        ''' </summary>
        Private APIMain As ZWaveAPI = Nothing
        ''' <summary>
        ''' Stamped when the worker thread starts and again by most operations once their
        ''' preconditions pass, and again when their polling loop begins.
        ''' </summary>
        Public Started As Date = Date.MinValue
        ''' <summary>
        ''' Selects the operation. aa_No_Action makes Start fail, and the dispatcher rejects the
        ''' heading values such as cc_Optimize, dd_Replicate, ee_Sync, ff_Network and gg_Interface
        ''' as well as bb_Devices.
        ''' </summary>
        Public Func As ZW_ControllerConst.enumMM = ZW_ControllerConst.enumMM.aa_No_Action
        ''' <summary>
        ''' Ordered progress messages, some carrying inline font markup for colour. Operations only
        ''' ever append to it; SA skips an entry equal to the last one it posted through the same
        ''' tracking string.
        ''' </summary>
        Public Status As New List(Of String)
        ''' <summary>
        ''' Blank or whitespace text means no error. Restart derives Result from whether this holds
        ''' text at its end, and ErrorAcknowledged treats blank text as already acknowledged.
        ''' </summary>
        Public ErrorString As String
        ''' <summary>
        ''' Outcome of the run. It starts false and stays false unless the chosen operation reaches
        ''' one of its success points.
        ''' </summary>
        Public Result As Boolean = False
        ''' <summary>
        ''' Polled by the add, remove, replicate, create-inclusion and connectivity loops. The code
        ''' also sets it itself after a failed request start or a failed add, so that the next loop
        ''' pass takes the shutdown branch.
        ''' </summary>
        Public Abort As Boolean = False
        ''' <summary>
        ''' Time of the last message let through by CheckMessage. MinValue means none yet, so the
        ''' first call always passes.
        ''' </summary>
        Public ControllerMsgTime As Date = Date.MinValue
        ''' <summary>
        ''' Last moment of observed progress. The add and create-inclusion loops cancel once Now
        ''' minus this exceeds Op_Timeout, so refreshing it on progress statuses keeps those loops
        ''' alive.
        ''' </summary>
        Public OperationTime As Date = Date.MinValue
        ''' <summary>
        ''' Backup or restore file name, relative to the Data\Z-Wave folder under gExePath. Restore
        ''' requires it; for backup a blank value means a generated name.
        ''' </summary>
        Public BRFilename As String = ""
        ''' <summary>
        ''' Four-byte raw home ID (indices 0 to 3) of the network the move operation sends the
        ''' target to; it must pass ZWave_Utils.ValidHomeID before anything else happens.
        ''' </summary>
        Public MoveToHomeIDRaw() As Byte = New Byte(3) {}
        ''' <summary>
        ''' Four-byte raw home ID of the network whose SUC/SIS includes the target during
        ''' create-inclusion; it is converted to text for the network lookup and for messages.
        ''' </summary>
        Public CreateInclusionOnIDRaw() As Byte = New Byte(3) {}
        ''' <summary>
        ''' Worker thread created by Start; Running reports on it.
        ''' </summary>
        Public MyThread As System.Threading.Thread = Nothing
        Public CooperController As Boolean = False

        ''' <summary>
        ''' Default of 280 seconds, that is 4 minutes 40 seconds. The dispatcher replaces it with 4
        ''' minutes for adds, replicate send, shift primary and import or full rescans, and with 5
        ''' minutes for create-inclusion. Timeout messages print only its Minutes component, so the
        ''' default shows as 4 minutes.
        ''' </summary>
        Friend Op_Timeout As New TimeSpan(0, 0, 280)
        Friend SPIF As clsSmallProcInterfaceReassign = Nothing

        ''' <summary>
        ''' True only while the worker thread exists and is still alive; false before Start and
        ''' after the thread body returns.
        ''' </summary>
        Public ReadOnly Property Running As Boolean
            Get
                If MyThread Is Nothing Then Return False
                Return MyThread.IsAlive
            End Get
        End Property

        Private mvarErrorAcknowledged As Boolean = False
        ''' <summary>
        ''' Reading this property also replaces a null ErrorString with an empty string. A blank
        ''' error counts as acknowledged whatever the stored flag says; when there is error text,
        ''' the flag last set from outside decides.
        ''' </summary>
        Public Property ErrorAcknowledged As Boolean
            Get
                If ErrorString Is Nothing Then ErrorString = ""
                If String.IsNullOrEmpty(ErrorString.Trim) Then Return True
                Return mvarErrorAcknowledged
            End Get
            Set(value As Boolean)
                mvarErrorAcknowledged = value
            End Set
        End Property

        ''' <summary>
        ''' Blocks until a just-started request has both a function ID the FUNC enum defines and a
        ''' response marked started, polling every 200 ms with up to 8 seconds for each of the two
        ''' phases, so it can take about 16 seconds. It returns quietly in every failure case,
        ''' exceptions included; callers check the function ID themselves afterwards and treat an
        ''' undefined one as a failed start.
        ''' </summary>
        Private Sub WaitForARROStart(ByRef ARRO As ZWaveAPI.clsAddRemReplicate, ByRef API As ZWaveAPI)
            Try
                If ARRO Is Nothing Then
                    Exit Sub
                End If
                If API Is Nothing Then
                    Exit Sub
                End If
                Dim SW As Stopwatch = Nothing
                ' The ID is checked before API.Response is touched, because, as the comment below
                ' says, an invalid ID must not reach that lookup.
                If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ARRO.OpRet.FuncID) Then
                    SW = New Stopwatch
                    SW.Start()
                    Do
                        If [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ARRO.OpRet.FuncID) Then Exit Do
                        DoWait(200)
                    Loop Until SW.ElapsedMilliseconds > 8000
                End If
                If Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), ARRO.OpRet.FuncID) Then
                    Exit Sub ' the real error handling will work other steps, but if the function ID is invalid for the API.Response object, skip the next steps
                End If
                ' The lookup is repeated on each pass because right after the request is sent the
                ' response may still be Nothing or not yet marked started.
                ARRO.OpResponse = API.Response(ARRO.OpRet)
                If (ARRO.OpResponse Is Nothing) OrElse (Not ARRO.OpResponse.Started) Then
                    SW = New Stopwatch
                    SW.Start()
                    Do
                        ARRO.OpResponse = API.Response(ARRO.OpRet)
                        If ARRO.OpResponse IsNot Nothing AndAlso ARRO.OpResponse.Started Then Exit Do
                        DoWait(200)
                    Loop Until SW.ElapsedMilliseconds > 8000
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Validates the target, its gZWave object, the main interface reached through
        ''' gZWave.ZWMain and that interface's gZWave object, then checks Func, and only then
        ''' launches ZWave_ControllerFunctions_Main on a new thread and returns true. On any failure
        ''' it sets ErrorString and returns false without creating a thread, so Running stays false.
        ''' </summary>
        Friend Function Start() As Boolean

            If APITarget Is Nothing Then
                ErrorString = "ControllerFunction/Start cannot be called with Target API=Nothing"
                Return False
            End If
            If APITarget.gZWave Is Nothing Then
                ErrorString = "ControllerFunction/Start cannot be called with the interface's Z-Wave class object = Nothing"
                Return False
            End If
            Try
                ' An exception while reading ZWMain is reported through ErrorString rather than
                ' thrown to the caller.
                APIMain = APITarget.gZWave.ZWMain
                If APIMain Is Nothing Then
                    ErrorString = "ControllerFunction/Start cannot be called with the main interface of the target API=Nothing"
                    Return False
                End If
                If APIMain.gZWave Is Nothing Then
                    ErrorString = "ControllerFunction/Start cannot be called with the target API's main interface's Z-Wave class object = Nothing"
                    Return False
                End If
            Catch ex As Exception
                ErrorString = "ControllerFunction/Start cannot be called: Error setting the Main interface=" & ex.Message
                Return False
            End Try
            ' Func is checked last, so a missing interface is reported before an unset function.
            If Func = ZW_ControllerConst.enumMM.aa_No_Action Then
                ErrorString = "ControllerFunction/Start cannot be called without setting FUNC to a valid value."
                Return False
            End If
            MyThread = New System.Threading.Thread(New Threading.ThreadStart(AddressOf ZWave_ControllerFunctions_Main))
            ' The name joins the target's Unique value and the GTS() value, so worker threads for
            ' different interfaces carry different names.
            MyThread.Name = "ZWave_ControllerFunc_" & APITarget.Unique & "_" & GTS()
            MyThread.Start()
            Return True
        End Function

        ''' <summary>
        ''' Rate limiter for repeated waiting messages: returns true at most once every 10 seconds
        ''' and records the time when it does. Example: a first call at t=0 s passes and stamps 0; a
        ''' call at t=5 s returns false; a call at t=10.5 s is over 9999 ms and passes, stamping
        ''' 10.5. Every loop on this object shares ControllerMsgTime, so a pass in one branch also
        ''' delays messages from another.
        ''' </summary>
        Friend Function CheckMessage() As Boolean

            If ControllerMsgTime = Date.MinValue Then
                ControllerMsgTime = Now
                Return True
            End If

            If Now.Subtract(ControllerMsgTime).TotalMilliseconds > 9999 Then
                ControllerMsgTime = Now
                Return True
            End If

            Return False 'There's not been enough time that's passed.

        End Function

        ''' <summary>
        ''' Thread body started by Start. It registers the thread, refuses to run while another
        ''' controller function holds ZWave_Controller_OnlyOne, requires both interfaces to be fully
        ''' initialized and rejects heading and non-action values of Func. It then sets the flag,
        ''' picks a timeout and calls one operation method. Afterwards it saves the main and target
        ''' network configuration and, after a 3 second pause, clears CreatingDevices and the flag.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Main()

            Dim z As clsZWDataManager.clsZWStuff = Nothing
            ManagedThreadAdd(MyThread) ' this allows the thread to see common globals
            Started = Now
            ' These early exits happen before this run sets the flag, so a refused run does not
            ' clear the flag held by the run already in progress.
            If ZWave_Controller_OnlyOne Then
                Result = False
                ErrorString = "The Z-Wave class/network already has a controller function going on."
                Exit Sub
            End If

            If Not APITarget.InitFull Then
                ErrorString = "Error - Your target Z-Wave interface did not fully initialize or is not functioning properly."
                Result = False
                Exit Sub
            End If
            If Not APIMain.InitFull Then
                ErrorString = "Error - Your main Z-Wave interface did not fully initialize or is not functioning properly."
                Result = False
                Exit Sub
            End If

            ' Heading and non-action values are turned away here, after the flag check but before
            ' the flag is set; any other value with no handler reaches the Case Else of the
            ' dispatch below instead.
            Select Case Func
                Case ZW_ControllerConst.enumMM.aa_No_Action, ZW_ControllerConst.enumMM.bb_Devices
                    ' This is not applicable here.
                    Result = False
                    ErrorString = "The action (" & Func.ToString & ") is invalid."
                    Exit Sub
                Case ZW_ControllerConst.enumMM.cc_Optimize ' This is a grouping heading - not an action
                    ' This is not applicable here.
                    Result = False
                    ErrorString = "The action (" & Func.ToString & ") is invalid."
                    Exit Sub
                Case ZW_ControllerConst.enumMM.dd_Replicate ' This is a grouping heading - not an action
                    ' This is not applicable here.
                    Result = False
                    ErrorString = "The action (" & Func.ToString & ") is invalid."
                    Exit Sub
                Case ZW_ControllerConst.enumMM.ee_Sync
                    ' This is not applicable here.
                    Result = False
                    ErrorString = "The action (" & Func.ToString & ") is invalid."
                    Exit Sub
                Case ZW_ControllerConst.enumMM.ff_Network
                    ' This is not applicable here.
                    Result = False
                    ErrorString = "The action (" & Func.ToString & ") is invalid."
                    Exit Sub
                Case ZW_ControllerConst.enumMM.gg_Interface
                    ' This is not applicable here.
                    Result = False
                    ErrorString = "The action (" & Func.ToString & ") is invalid."
                    Exit Sub
            End Select

            Try
                ' The flag is set only after every precondition passed; each operation method
                ' clears it again when it finishes, and this method clears it once more at its
                ' end.
                ZWave_Controller_OnlyOne = True
                Dim OnlyOne As Boolean = False
                If Not Running Then
                    If APITarget IsNot Nothing Then
                        ControllerMsgTime = Date.MinValue
                    End If
                End If
                Select Case Func
                    Case ZW_ControllerConst.enumMM.bb_Include_Button
                        ZWave_ControllerFunctions_Include_Button()
                    Case ZW_ControllerConst.enumMM.bb_Add_Node
                        ' Adds get a fixed 4 minute inactivity window in place of the 280 second
                        ' default.
                        Op_Timeout = New TimeSpan(0, 4, 0)
                        ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
                    Case ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
                        Op_Timeout = New TimeSpan(0, 4, 0)
                        ZWave_ControllerFunctions_Replicate_Send_or_Add_Node_Unsecurely()
                    Case ZW_ControllerConst.enumMM.bb_Remove_Node
                        ZWave_ControllerFunctions_RemoveNode()
                    ' Light rescans keep the default timeout; only import and full scans are given
                    ' 4 minutes.
                    Case ZW_ControllerConst.enumMM.bb_Import_Scan, ZW_ControllerConst.enumMM.bb_Rescan_Light, ZW_ControllerConst.enumMM.bb_Rescan_Full
                        If Func = ZW_ControllerConst.enumMM.bb_Import_Scan Or Func = ZW_ControllerConst.enumMM.bb_Rescan_Full Then
                            Op_Timeout = New TimeSpan(0, 4, 0)
                        End If
                        ZWave_ControllerFunctions_Scan_ReScan()
                    Case ZW_ControllerConst.enumMM.dd_Replicate_Send, ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                        Op_Timeout = New TimeSpan(0, 4, 0) ' treated the same in the formats
                        ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
                    Case ZW_ControllerConst.enumMM.dd_Replicate_Receive
                        ZWave_ControllerFunctions_Replicate_Receive()
                    ' Both optimize values share one method, which picks the full or the non-ARR
                    ' optimize routine from Func.
                    Case ZW_ControllerConst.enumMM.cc_Optimize_Network, ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                        ZWave_ControllerFunctions_Optimize()
                    Case ZW_ControllerConst.enumMM.cc_Test_Connectivity
                        ZWave_ControllerFunctions_Test_Connectivity()
                    ' Sync handles both the all-interfaces and the single-interface value,
                    ' branching on Func inside.
                    Case ZW_ControllerConst.enumMM.ee_Sync_All, ZW_ControllerConst.enumMM.ee_Sync_Single_IFace
                        ZWave_ControllerFunctions_Sync()
                    Case ZW_ControllerConst.enumMM.ff_Network_Backup
                        ZWave_ControllerFunctions_Network_Backup()
                    Case ZW_ControllerConst.enumMM.ff_Network_Restore
                        ZWave_ControllerFunctions_Network_Restore()
                    Case ZW_ControllerConst.enumMM.ff_Network_MoveNet
                        ZWave_ControllerFunctions_Network_Move()
                    Case ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion
                        Op_Timeout = New TimeSpan(0, 5, 0)
                        ZWave_ControllerFunctions_Network_Create_Inclusion()
                    Case ZW_ControllerConst.enumMM.ff_Network_Erase
                        ZWave_ControllerFunctions_Network_Erase()
                    ' Restart handles all three restart values, branching on Func inside.
                    Case ZW_ControllerConst.enumMM.gg_Interface_Restart_Single, ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network, ZW_ControllerConst.enumMM.gg_Interface_Restart_All
                        ZWave_ControllerFunctions_Restart()
                    Case Else
                        ' we should not get here unless it is not programmed, so throw an error
                        ErrorString = "Error - This page was called without a valid function value - cannot continue."
                        Status.Add("Error - This Z-Wave Controller Function was called without a valid function value - cannot continue.")
                        Result = False
                End Select

                ' Both networks are saved even after a failed operation, as long as each interface
                ' has a valid home ID and a network object. A failure in one save is ignored so
                ' the other still runs; when target and main are the same interface the same
                ' network is saved twice.
                Try
                    If APIMain IsNot Nothing Then
                        If APIMain.ValidHomeID AndAlso APIMain.MyNetwork IsNot Nothing Then
                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, APIMain.MyNetwork, 0)
                        End If
                    End If
                Catch ex As Exception
                End Try
                Try
                    If APITarget IsNot Nothing Then
                        If APITarget.ValidHomeID AndAlso APITarget.MyNetwork IsNot Nothing Then
                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, APITarget.MyNetwork, 0)
                        End If
                    End If
                Catch ex As Exception
                End Try

            Catch ex As Exception
                ' The message carries the Erl() value and the exception text, and it is also
                ' written to the error log.
                ErrorString = "Exception in Z-Wave Controller Function - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
            End Try

            ' Most operation methods have already cleared both flags; this final clearing also
            ' covers paths that leave an operation by Exit Sub before its own clearing lines, such
            ' as a failed request start. It runs only when the target still has its gZWave object.
            Threading.Thread.Sleep(3000)
            If APITarget IsNot Nothing Then
                If APITarget.gZWave IsNot Nothing Then
                    CreatingDevices = False
                    ZWave_Controller_OnlyOne = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Soft-resets interfaces: only the target for gg_Interface_Restart_Single, every interface
        ''' stored under the target's home ID for gg_Interface_Restart_All_Network, and every
        ''' interface of every network the data manager holds otherwise. After each reset it waits
        ''' that interface's SOFT_RESET_TIME and, except on SIGMA_UZB models, rereads controller
        ''' information, retrying once. Result is true only when ErrorString is blank at the end.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Restart()

            Dim z As Integer
            Dim i As Integer
            Dim API As ZWaveAPI
            Dim z33 As clsZWDataManager.clsZWStuff = Nothing

            Try
                Started = Now
                OperationTime = Now

                If Func = ZW_ControllerConst.enumMM.gg_Interface_Restart_Single Then
                    Status.Add("Restarting the interface - please wait...")
                    APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                    Status.Add("Restart is Complete.  Getting controller information.")
                    DoWait(APITarget.SOFT_RESET_TIME)
                    ' SIGMA_UZB interfaces skip the controller-information reread after the reset;
                    ' every other model gets two attempts before the run is failed.
                    If APITarget.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then

                    Else
                        If Not APITarget.GetControllerInfo_SimpleUpdate(True, 0) Then
                            Status.Add("Get controller information failed - 2nd attempt starting...")
                            If Not APITarget.GetControllerInfo_SimpleUpdate(True, 0) Then
                                ErrorString = "After reset, failed to get the controller data for " & APITarget.gFriendlyName
                                Result = False
                                ' Exit Try leaves the outer Try, so the flag clearing after it
                                ' still runs.
                                Exit Try
                            End If
                        End If
                    End If
                    Status.Add("Finished restarting interface " & APITarget.gFriendlyName)
                    If ErrorString Is Nothing Then ErrorString = ""
                    If Not String.IsNullOrEmpty(ErrorString.Trim) Then
                        Result = False
                    Else
                        Result = True
                    End If
                    Exit Try
                End If

                API = Nothing
                z33 = Nothing
                Try
                    ' Looked up by the target's home ID; an exception from the lookup is treated
                    ' the same as a missing entry.
                    z33 = DM.IFStuff_Get(APITarget.CTRL_HomeID)
                Catch ex As Exception
                    z33 = Nothing
                End Try
                If z33 Is Nothing Then
                    Status.Add(HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>")
                    ErrorString = HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>"
                    Result = False
                    Exit Try
                End If
                If Func = ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network Then
                    If z33.IFace_Count > 0 Then
                        ' Interfaces without InitCOM are reported in orange and skipped. A failed
                        ' reread only records ErrorString and the loop moves on, so one failure
                        ' does not stop the other interfaces from being reset but does make Result
                        ' false.
                        For z = 0 To z33.IFace_Count_MinusOne
                            API = z33.IFace_Get_ByIndex(z)
                            If API Is Nothing Then
                                Continue For
                            End If
                            If Not API.InitCOM Then
                                Status.Add(HTML_StartFont("#D58000") & "<b>Interface/controller " & API.gFriendlyName & " is not initialized and cannot be reset.</b></font>")
                                Continue For
                            End If
                            Status.Add("Restarting interface " & API.gFriendlyName & " - please wait...")
                            ' i counts interfaces that were actually reset; zero produces the
                            ' nothing-found message. Example: two stored interfaces, one of them
                            ' not initialized, leave i at 1.
                            i += 1
                            API.FUNC_ID_SERIAL_API_SOFT_RESET()
                            Status.Add("Restart is Complete for " & API.gFriendlyName & ".  Getting controller information.")
                            DoWait(API.SOFT_RESET_TIME)
                            If API.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                                Continue For
                            End If
                            If Not API.GetControllerInfo_SimpleUpdate(True, 0) Then
                                Status.Add("Get controller information for " & API.gFriendlyName & " failed - 2nd attempt starting...")
                                If Not API.GetControllerInfo_SimpleUpdate(True, 0) Then
                                    ErrorString = "After reset, failed to get the controller data for " & API.gFriendlyName
                                End If
                            End If
                        Next
                    End If
                    If i = 0 Then
                        Status.Add("No interfaces were found or found communicating to be reset.")
                    End If
                    Status.Add("Finished restarting all interfaces.")
                    If ErrorString Is Nothing Then ErrorString = ""
                    If Not String.IsNullOrEmpty(ErrorString.Trim) Then
                        Result = False
                    Else
                        Result = True
                    End If
                    Exit Try
                End If

                ' All mode walks every network the data manager holds, skipping networks without a
                ' gZWave object or without an interface store, and applies the same per-interface
                ' steps as above; i keeps counting across all networks.
                Dim NET As clsZWNetwork_V3dot0 = Nothing
                If DM.Network_Count > 0 Then
                    If DM.Network_Get_All IsNot Nothing Then
                        For Each NET In DM.Network_Get_All
                            If NET Is Nothing Then
                                Continue For
                            End If
                            If NET.gZWave Is Nothing Then
                                Continue For
                            End If
                            z33 = Nothing
                            Try
                                z33 = DM.IFStuff_Get(NET.HomeID)
                            Catch ex As Exception
                                z33 = Nothing
                            End Try
                            If z33 Is Nothing Then
                                Continue For
                            End If
                            If z33.IFace_Count > 0 Then
                                For z = 0 To z33.IFace_Count_MinusOne
                                    API = z33.IFace_Get_ByIndex(z)
                                    If API Is Nothing Then
                                        Continue For
                                    End If
                                    If Not API.InitCOM Then
                                        Status.Add(HTML_StartFont("#D58000") & "<b>Interface/controller " & API.gFriendlyName & " is not initialized and cannot be reset.</b></font>")
                                        Continue For
                                    End If
                                    Status.Add("Restarting interface " & API.gFriendlyName & " - please wait...")
                                    i += 1
                                    API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                    Status.Add("Restart is Complete for " & API.gFriendlyName & ".  Getting controller information.")
                                    DoWait(API.SOFT_RESET_TIME)
                                    If API.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                                        Continue For
                                    End If
                                    If Not API.GetControllerInfo_SimpleUpdate(True, 0) Then
                                        Status.Add("Get controller information for " & API.gFriendlyName & " failed - 2nd attempt starting...")
                                        If Not API.GetControllerInfo_SimpleUpdate(True, 0) Then
                                            ErrorString = "After reset, failed to get the controller data for " & API.gFriendlyName
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
                If i = 0 Then
                    Status.Add("No interfaces were found or found communicating to be reset.")
                End If
                Status.Add("Finished restarting all interfaces.")
                If ErrorString Is Nothing Then ErrorString = ""
                If Not String.IsNullOrEmpty(ErrorString.Trim) Then
                    Result = False
                Else
                    Result = True
                End If
            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Restart Controller - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
                Exit Try
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Erases the target controller through EraseController. Before that it checks whether
        ''' another fully initialized interface shares the target's home ID; only when none does are
        ''' the stored devices still carrying that home ID turned into non-node devices, so devices
        ''' stay attached while another live interface uses the same home ID. A failed erase is
        ''' followed by a soft reset and a wait of SOFT_RESET_TIME.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Network_Erase()

            ' Erases the memory and resets the controller. This does not reset the network configuration memory or the [SOC/SUC/SISId]

            Dim z As clsZWDataManager.clsZWStuff = Nothing
            Try
                Started = Now
                OperationTime = Now
                ' The reset state starts at NOT_RESET for this run, before the erase is attempted.
                APITarget.ControllerResetState = ZW_ControllerConst.Controller_Reset_States.NOT_RESET
                Try
                    z = Nothing
                    z = DM.IFStuff_Get(APITarget.CTRL_HomeIDRaw)
                    Dim AllowOtherSameNetworkID As Boolean = True
                    Dim API As ZWaveAPI
                    If z IsNot Nothing Then
                        ' With a single stored interface, or no store at all, the loop is skipped
                        ' and the devices are always converted.
                        If z.IFace_Count > 1 Then
                            API = Nothing
                            For z2 = 0 To z.IFace_Count_MinusOne
                                API = z.IFace_Get_ByIndex(z2)
                                If API.Equals(APITarget) Then Continue For ' same one as we are using for the function
                                If API.InitFull Then
                                    AllowOtherSameNetworkID = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If AllowOtherSameNetworkID Then
                        Dim zD As clsZWaveDevice = Nothing
                        ' this sets those devices on this network that have this now invalid network's id to non-node devices - any existing devices will be used.
                        Dim ZWDA() As clsZWaveDevice = Nothing
                        ZWDA = DM.Device_Get_All()
                        If ZWDA IsNot Nothing AndAlso ZWDA.Count > 0 Then
                            For Each zD In ZWDA
                                If zD Is Nothing Then Continue For
                                ' Devices are matched on the target's CTRL_HomeID, and SetNonNode
                                ' is given each device's own raw home ID.
                                If zD.HomeID = APITarget.CTRL_HomeID Then
                                    zD.SetNonNode(zD.HomeIDRaw)
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    ' A failure while converting devices is only logged; the erase itself still
                    ' runs below.
                    LogError("Exception in an interface ERASE operation when trying to reset the Z-Wave device nodes - old devices may take on the identity of newly added nodes if the network ID is the same.  Exception=" & ex.Message, Nothing, "")
                End Try
                Try
                    If APITarget.EraseController(True, False, True, Me) Then
                        Status.Add("Erase operation complete.")
                        Result = True
                        Try
                            ' The interface store is re-verified only after a successful erase,
                            ' and any exception from that check is ignored.
                            DM.IFStuff_Verify()
                        Catch ex As Exception
                        End Try
                    Else
                        Status.Add("The Erase operation may not have completed successfully.")
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                        Result = False
                    End If
                Catch ex As Exception
                    ErrorString = "Exception in Z-Wave Controller Function Erase (A) - cannot continue: =" & ex.Message
                    Result = False
                    LogError(ErrorString, Nothing, "")
                End Try
            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Erase (B) - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Moves the target interface into the network given by MoveToHomeIDRaw. It checks the raw
        ''' ID, finds that network and requires a gZWave object, a main interface other than the
        ''' target and a home ID other than the target's. It then refreshes the target's controller
        ''' data, saves it to a backup file and, only after the backup succeeds, calls
        ''' Move_This_Interface_to_Network; the interface store is re-verified afterwards whatever
        ''' the outcome.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Network_Move()

            Dim SW As Stopwatch
            Dim NET As clsZWNetwork_V3dot0
            Dim f As String

            Try
                Started = Now
                OperationTime = Now
                SW = Nothing
                SW = New Stopwatch
                SW.Start()
                Try
                    If Not ZWave_Utils.ValidHomeID(MoveToHomeIDRaw) Then
                        ErrorString = "The 'Move To' Network HomeID is not valid for the move."
                        Result = False
                        Exit Try
                    End If
                    NET = Nothing
                    Try
                        NET = DM.Network_Get(MoveToHomeIDRaw)
                    Catch ex As Exception
                        NET = Nothing
                    End Try
                    If NET Is Nothing Then
                        ErrorString = "The 'Move To' Network is not valid for the move."
                        Result = False
                        Exit Try
                    End If
                    If NET.gZWave Is Nothing Then
                        ErrorString = "The 'Move To' Network Z-Wave application is not valid for the move."
                        Result = False
                        Exit Try
                    End If
                    If NET.gZWave.ZWMain Is Nothing Then
                        ErrorString = "The 'Move To' Network Main Interface is not valid for the move."
                        Result = False
                        Exit Try
                    End If
                    If NET.gZWave.ZWMain.Equals(APITarget) Then
                        ErrorString = "The 'Move To' Network main interface is the same as the current network."
                        Result = False
                        Exit Try
                    End If
                    If NET.HomeID = APITarget.CTRL_HomeID Then
                        ErrorString = "The 'Move To' Network HomeID is the same as the current network."
                        Result = False
                        Exit Try
                    End If

                    Status.Add("Getting controller data from interface " & APITarget.gFriendlyName & " to update the network information to the most current available...")
                    ' Controller data is read at most twice, 5 seconds apart; a second failure
                    ' stops the move before any file is written.
                    If Not APITarget.GetControllerInfo(True, True) Then
                        Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                        DoWait(5000)
                        If Not APITarget.GetControllerInfo(True, True) Then
                            ErrorString = "Failed to get controller data from interface " & APITarget.gFriendlyName & ", cannot continue with move operation."
                            Result = False
                            Exit Try
                        End If
                    End If

                    ' A generated file name is replaced by its dated variant when a file of that
                    ' name already exists, so earlier backups are kept.
                    f = ""
                    f = APITarget.Get_ZWave_Filename()
                    If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                        f = APITarget.Get_ZWave_Filename_Append_Date()
                    End If

                    Status.Add("Saving network information to file: " & f & ".  Please wait...")
                    ' A failed save stops the move with Result false before the move is attempted;
                    ' ErrorString is not set at this step.
                    If Not APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & f), Me) Then
                        Result = False
                        Exit Try
                    End If
                    Status.Add("Starting move operation...")
                    ' The move outcome goes to Status, the log, ErrorString and Result.
                    If Not APITarget.Move_This_Interface_to_Network(Me, NET.HomeID) Then
                        ErrorString = "The operation to move interface " & APITarget.gFriendlyName & " to another network FAILED.  Please check the interface."
                        Result = False
                        LogInfo("The operation to move interface " & APITarget.gFriendlyName & " to another network FAILED.  Please check the interface.", Me, "#FF0000")
                    Else
                        Status.Add("Move Operation Completed Successfully.")
                        Result = True
                    End If
                    Try
                        DM.IFStuff_Verify()
                    Catch ex As Exception
                    End Try

                Catch ex As Exception
                    ErrorString = "Exception moving interface to network: " & ex.Message
                    Result = False
                End Try

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function MOVE - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Restores a node file into the target. The target must pass
        ''' DestinationInterfaceOkForRestore, BRFilename must be non-blank and the trimmed name must
        ''' exist in the Data\Z-Wave folder under gExePath. The interface store is re-verified after
        ''' a successful restore.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Network_Restore()

            Try
                If BackupRestoreNodes.DestinationInterfaceOkForRestore(APITarget) Then

                Else
                    ErrorString = "Error - Your HomeSeer primary interface must be based on a 500 or 700 series Z-Wave controller"
                    Result = False
                    Exit Try
                End If

                Started = Now
                OperationTime = Now

                Try

                    If BRFilename Is Nothing OrElse String.IsNullOrEmpty(BRFilename.Trim) Then
                        ErrorString = "Controller function to restore a network interface was started without the filename being set."
                        Result = False
                        Exit Try
                    End If
                    Status.Add("Checking file...")
                    ' The existence check and the restore both use the trimmed name, so spaces
                    ' around BRFilename do not affect which file is read.
                    If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & BRFilename.Trim)) = True Then

                    Else
                        ErrorString = "Error, the file " & BRFilename & " was not found in " & FixPath(gExePath & "\Data\Z-Wave")
                        Result = False
                        Exit Try
                    End If
                    Status.Add("Starting restore operation.")

                    ' NodeRestoreInProgress is raised on the target for the length of
                    ' RestoreNodeInfoFromFile and lowered again on both its success and its
                    ' failure return.
                    APITarget.NodeRestoreInProgress = True
                    If Not APITarget.RestoreNodeInfoFromFile(FixPath(gExePath & "\Data\Z-Wave\" & BRFilename.Trim), Me) Then
                        APITarget.NodeRestoreInProgress = False
                        Result = False
                        Exit Try
                    End If
                    APITarget.NodeRestoreInProgress = False
                    Try
                        DM.IFStuff_Verify()
                    Catch ex As Exception
                    End Try
                    Status.Add("Done!")
                    Result = True
                Catch ex As Exception
                    ErrorString = "Exception saving network information to file: " & ex.Message
                    Result = False
                End Try

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Restore Network - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Saves the target's network information to a file in the Data\Z-Wave folder after
        ''' rereading controller data, with one retry 5 seconds later. A blank BRFilename yields a
        ''' generated name, or its dated variant when that file exists, so nothing is overwritten; a
        ''' given name gets an extension chosen by the controller library and replaces any file of
        ''' that name.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Network_Backup()

            Try
                Started = Now
                OperationTime = Now
                Try
                    Status.Add("Getting controller data from interface " & APITarget.gFriendlyName & " to update the network information to the most current available...")
                    ' GetControllerInfo is called with (False, False) here, unlike the (True,
                    ' True) used before a move or a sync.
                    If Not APITarget.GetControllerInfo(False, False) Then
                        Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                        DoWait(5000)
                        If Not APITarget.GetControllerInfo(False, False) Then
                            ErrorString = "Failed to get controller data from interface " & APITarget.gFriendlyName & ", cannot continue with sync operation."
                            Result = False
                            Exit Try
                        End If
                    End If
                    ' A null name is made empty so the Trim below cannot fail.
                    If BRFilename Is Nothing Then BRFilename = ""
                    Dim f As String = ""
                    If String.IsNullOrEmpty(BRFilename.Trim) Then
                        f = APITarget.Get_ZWave_Filename()
                        If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                            f = APITarget.Get_ZWave_Filename_Append_Date()
                        End If
                    Else
                        f = BRFilename
                        ' Library strings containing 6.01 or 4.05 get .zwave, all others .nodes;
                        ' the comparison ignores case and only ever appends. Example: mynet with a
                        ' 6.01 library becomes mynet.zwave, while mynet.NODES with another library
                        ' stays as typed.
                        If APITarget.CTRL_ZWLibrary.Contains("6.01") Or APITarget.CTRL_ZWLibrary.Contains("4.05") Then
                            If Not System.IO.Path.GetExtension(f).ToLower = ".zwave" Then f = f & ".zwave"
                        Else
                            If Not System.IO.Path.GetExtension(f).ToLower = ".nodes" Then f = f & ".nodes"
                        End If
                        If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                            ' A user-named file is deleted first, so the save below writes a fresh
                            ' file in its place.
                            System.IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\" & f))
                        End If
                    End If
                    Status.Add("Saving network information to file: " & f & ".  Please wait...")
                    If Not APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & f), Me) Then
                        Result = False
                        Exit Try
                    End If
                    Status.Add("Done!")
                    Result = True
                Catch ex As Exception
                    ErrorString = "Exception saving network information to file: " & ex.Message
                    Result = False
                End Try

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Network Backup - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Updates other interfaces of the main interface's network from it. The main interface
        ''' must be SUC, SIS or primary and fully initialized, and its controller data is refreshed
        ''' and saved to a file first. For ee_Sync_Single_IFace only the target is handled, by role;
        ''' for ee_Sync_All every other eligible interface is processed in turn and the first
        ''' failure stops the run.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Sync()

            ' this function restores a single interface with another interfaces settings - this cannot be the source interface

            Dim API As ZWaveAPI = Nothing
            Dim z As clsZWDataManager.clsZWStuff = Nothing

            Try

                If Not APIMain.CTRL_IsSUCorSISorPrimary Then
                    ErrorString = "Error - Your Main interface for this network must be the SUC, SIS, or primary controller to use this function."
                    Result = False
                    Exit Try
                End If

                If APIMain.gZWave Is Nothing Then
                    ErrorString = "Error - The controller class for this Z-Wave network is not initialized."
                    Result = False
                    Exit Try
                End If
                If Not APIMain.InitFull Then
                    ErrorString = "Error - The main interface for this network is not initialized."
                    Result = False
                    Exit Try
                End If
                If Func = ZW_ControllerConst.enumMM.ee_Sync_Single_IFace Then
                    If APITarget.gZWave Is Nothing Then
                        ErrorString = "Error - The controller class for the target Z-Wave network is not initialized."
                        Result = False
                        Exit Try
                    End If
                    If Not APITarget.InitFull Then
                        ErrorString = "Error - The target interface is not initialized."
                        Result = False
                        Exit Try
                    End If
                    ' Choosing the main interface itself in single mode is a success with nothing
                    ' to do, and returns before any file is written.
                    If APITarget.Equals(APIMain) Then
                        ' nothing to do here
                        ErrorString = ""
                        Result = True
                        Exit Try
                    End If
                End If

                Started = Now
                OperationTime = Now
                Try
                    DM.IFStuff_Verify()
                Catch ex As Exception
                End Try
                Try
                    Status.Add("Getting controller data from the main interface to update the network information to the most current available...")
                    If Not APIMain.GetControllerInfo(True, True) Then
                        Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                        DoWait(5000)
                        If Not APIMain.GetControllerInfo(True, True) Then
                            ErrorString = "Failed to get controller data from interface " & APIMain.gFriendlyName & ", cannot continue with sync operation."
                            Result = False
                            ' GoTo SyncDone jumps past the Catch to the flag clearing, the same
                            ' place Exit Try reaches.
                            GoTo SyncDone
                        End If
                    End If
                    Dim f As String = APIMain.Get_ZWave_Filename()
                    If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                        f = APIMain.Get_ZWave_Filename_Append_Date()
                    End If
                    Status.Add("Saving network information to file: " & f & ".  Please wait...")
                    If Not APIMain.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & f), Me) Then
                        Result = False
                        GoTo SyncDone
                    End If
                    Status.Add("Done!")
                Catch ex As Exception
                    ErrorString = "Exception saving network information to file: " & ex.Message
                    Result = False
                    GoTo SyncDone
                End Try

                If Func = ZW_ControllerConst.enumMM.ee_Sync_Single_IFace Then
                    ' sync the main network with a single interface of that same network
                    If APITarget.CTRL_Node = APIMain.CTRL_Node Or APITarget.Equals(APIMain) Then
                        ' This is the network main interface and could be the Hub.
                        Status.Add(HTML_StartFont("#FF0000") & "<b>Error, you chose to synchronize interface " & APITarget.gFriendlyName & " which is also the main interface for this network.</b></font>")
                        Result = False
                        Exit Try
                    End If
                    ' An installer target is first backed up to its own file, keeping its state
                    ' from before the sync, and then synchronized with the main interface.
                    If APITarget.CTRL_IsInstaller Then

                        Status.Add("Getting controller data from interface " & APITarget.gFriendlyName & " to save the network information available...")
                        If Not APITarget.GetControllerInfo(True, True) Then
                            Status.Add("Getting controller data failed the first attempt - trying again in 5 seconds.")
                            DoWait(5000)
                            If Not APITarget.GetControllerInfo(True, True) Then
                                ErrorString = "Failed to get controller data from interface " & APITarget.gFriendlyName & ", cannot continue with sync operation."
                                Result = False
                                Exit Try
                            End If
                        End If
                        Dim f As String = APITarget.Get_ZWave_Filename()
                        If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                            f = APITarget.Get_ZWave_Filename_Append_Date()
                        End If
                        Status.Add("Saving network information to file: " & f & ".  Please wait...")
                        If Not APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & f), Me) Then
                            Result = False
                            Exit Try
                        End If
                        If Not APITarget.Synchronize_This_Interface_with_Main(Me) Then
                            Status.Add(HTML_StartFont("#FF0000") & "<b>Error syncing a single interface with network information - interface is " & APITarget.gFriendlyName & "</b></font>")
                            Result = False
                            Exit Try
                        End If
                        Status.Add("Finished synchronizing " & APITarget.gFriendlyName & " with the network information.")
                        Result = True
                        Exit Try
                    ElseIf APITarget.CTRL_IsInclusion Then
                        Status.Add(APITarget.gFriendlyName & " is requesting a network update from the SIS...")
                        Dim RNUS As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
                        RNUS = APITarget.Friend_FUNC_ID_ZW_RequestNetworkUpdate
                        Select Case RNUS
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
                                Status.Add(APITarget.gFriendlyName & " successfully received a network update.")
                                Result = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_ABORT
                                Status.Add("The network update of " & APITarget.gFriendlyName & " was aborted due to an error. Please try again.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_WAIT
                                Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because the SIS is busy.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DISABLED
                                Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because the SIS is missing or disabled.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_OVERFLOW
                                Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because there are too many updates. Use Replication to update this controller.")
                                Result = False
                            Case Else
                                Status.Add("The network update of " & APITarget.gFriendlyName & " was not done because the controller is not an Inclusion Controller or an Unknown error.")
                                Result = False
                        End Select
                        Exit Try
                    Else
                        ' invalid selection of a single interface
                        Status.Add(HTML_StartFont("#FF0000") & "<b>Error, you chose to synchronize interface " & APITarget.gFriendlyName & " which cannot be synchronized with the Main interface.</b></font>")
                        Result = False
                        Exit Try
                    End If
                End If

                ' On a ZW050x main that is SUC or SIS the run updates inclusion controllers; on
                ' any other main it copies node information to installer interfaces. The same test
                ' picks the loop below.
                If APIMain.CTRL_ChipType = ChipTypes.ZW050x And APIMain.CTRL_IsSUCorSIS Then
                    Status.Add("Updating the network information on all Inclusion Controller interfaces...")
                Else
                    Status.Add("Copying node information from the network to all interfaces...")
                End If
                Dim CTLNET As ZWaveAPI = Nothing
                z = Nothing
                Try
                    ' Interfaces are looked up by the main interface's home ID, although the
                    ' missing-store message names the target.
                    z = DM.IFStuff_Get(APIMain.CTRL_HomeID)
                Catch ex As Exception
                    z = Nothing
                End Try
                If z Is Nothing Then
                    Status.Add(HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>")
                    ErrorString = HTML_StartFont("#FF0000") & "Interface " & APITarget.gFriendlyName & " was not found in the Z-Wave class and interface storage - this function cannot continue.</font>"
                    Result = False
                    Exit Try
                End If
                ' A store with a single interface has nothing to sync, so the run ends with Result
                ' true and the note placed in ErrorString.
                If z.IFace_Count = 1 Then
                    ErrorString = "There is only one interface on the network - nothing to sync."
                    Result = True
                    Exit Try
                End If

                If APIMain.CTRL_ChipType = ChipTypes.ZW050x And APIMain.CTRL_IsSUCorSIS Then
                    '  For Inclusion Controllers - Loop through and call RequestNetworkUpdate on all remote Inclusion Controllers. Call once, wait until the call returns, and then call again on next controller.

                    Dim RNUS As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT

                    ' Skipped are nulls, interfaces whose home ID differs from the target's, the
                    ' main and the target themselves, interfaces with the main's node ID, ones the
                    ' main's gZWave rejects through ValidZWAPI, non-inclusion controllers, and
                    ' interfaces without a gZWave main or full initialization. OperationTime is
                    ' refreshed for each interface.
                    For z2 = 0 To z.IFace_Count_MinusOne
                        OperationTime = Now
                        CTLNET = z.IFace_Get_ByIndex(z2)
                        If CTLNET Is Nothing Then
                            Continue For
                        End If
                        If CTLNET.CTRL_HomeID <> APITarget.CTRL_HomeID Then
                            ' different network
                            Continue For
                        End If
                        If APIMain IsNot Nothing Then
                            If CTLNET.Equals(APIMain) Then Continue For
                        End If
                        If APITarget IsNot Nothing Then
                            If CTLNET.Equals(APITarget) Then Continue For
                        End If
                        If CTLNET.CTRL_Node = APIMain.CTRL_Node Then Continue For
                        If Not APIMain.gZWave.ValidZWAPI(CTLNET) Then
                            Continue For
                        End If
                        If Not CTLNET.CTRL_IsInclusion Then Continue For
                        If CTLNET.gZWave Is Nothing Then
                            Continue For
                        End If
                        If CTLNET.gZWave.ZWMain Is Nothing Then
                            Continue For
                        End If
                        If Not CTLNET.InitFull Then
                            Status.Add(HTML_StartFont("#D58000") & "Interface " & CTLNET.gFriendlyName & " is not initialized and will not be updated.</font>")
                            Continue For
                        End If
                        Status.Add(AddNBSP(4) & "... Processing: " & CTLNET.gFriendlyName & " (" & CTLNET.CTRL_Node.ToString & ")")

                        RNUS = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
                        RNUS = CTLNET.Friend_FUNC_ID_ZW_RequestNetworkUpdate

                        ' Unlike single mode, ZW_SUC_UPDATE_OVERFLOW counts as success here, so
                        ' the loop goes on past such a controller; any other status except DONE
                        ' stops the whole run at that controller.
                        Select Case RNUS
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
                                Status.Add(CTLNET.gFriendlyName & " successfully received a network update.")
                                Result = True
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_ABORT
                                Status.Add("The network update of " & CTLNET.gFriendlyName & " was aborted due to an error. Please try again.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_WAIT
                                Status.Add("The network update of " & CTLNET.gFriendlyName & " was not done because the SIS is busy.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DISABLED
                                Status.Add("The network update of " & CTLNET.gFriendlyName & " was not done because the SIS is missing or disabled.")
                                Result = False
                            Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_OVERFLOW
                                Status.Add("The network update of " & CTLNET.gFriendlyName & " was not done because there are too many updates. Use Replication to update this controller.")
                                Result = True
                            Case Else
                                Status.Add("The network update of " & CTLNET.gFriendlyName & " was not done because the controller is not an Inclusion Controller or an Unknown error.")
                                Result = False
                        End Select
                        If Not Result Then Exit Try
                    Next
                    Status.Add("Done updating the remote interfaces.")
                    ' Reaching this point means each processed controller returned DONE or
                    ' OVERFLOW, or that none qualified.
                    Result = True
                    Exit Try
                End If

                ' The same filters as above apply, except that only installer interfaces are kept;
                ' each is synchronized through Synchronize_This_Interface_with_Main with this
                ' object receiving progress, and the first failure stops the loop.
                For z2 = 0 To z.IFace_Count_MinusOne
                    OperationTime = Now
                    CTLNET = z.IFace_Get_ByIndex(z2)
                    If CTLNET Is Nothing Then
                        Continue For
                    End If
                    If CTLNET.CTRL_HomeID <> APITarget.CTRL_HomeID Then
                        ' different network
                        Continue For
                    End If
                    If APIMain IsNot Nothing Then
                        If CTLNET.Equals(APIMain) Then Continue For
                    End If
                    If APITarget IsNot Nothing Then
                        If CTLNET.Equals(APITarget) Then Continue For
                    End If
                    If CTLNET.CTRL_Node = APIMain.CTRL_Node Then Continue For
                    If Not APIMain.gZWave.ValidZWAPI(CTLNET) Then
                        Continue For
                    End If
                    If Not CTLNET.CTRL_IsInstaller Then
                        ' Sync only works for Primary/SUC/SIS controllers.
                        ' Continue to the next controller.
                        Continue For
                    End If
                    If CTLNET.gZWave Is Nothing Then
                        Continue For
                    End If
                    If CTLNET.gZWave.ZWMain Is Nothing Then
                        Continue For
                    End If
                    If Not CTLNET.InitFull Then
                        Status.Add(HTML_StartFont("#D58000") & "Interface " & CTLNET.gFriendlyName & " is not initialized and will not be synchronized.</font>")
                        Continue For
                    End If
                    Status.Add(AddNBSP(4) & "... Processing: " & CTLNET.gFriendlyName & " (" & CTLNET.CTRL_Node.ToString & ")")

                    If Not CTLNET.Synchronize_This_Interface_with_Main(Me) Then
                        Result = False
                        Status.Add(HTML_StartFont("#FF0000") & "<b>Error synchronizing (restore) network information to controller " & CTLNET.gFriendlyName & ". This operation will not continue.</b></font>")
                        Exit Try
                    End If

                Next
                Status.Add("Done reloading the remote interfaces.")
                Result = True

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Sync - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
            End Try
SyncDone:
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Pings each node from the optimize node list with a NO_OPERATION frame and reports which
        ''' answered. It needs at least one node in gZWave, takes the queue from
        ''' Get_Optimize_Node_List along with the text of skipped nodes, then dequeues until the
        ''' queue is empty.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Test_Connectivity()

            Try
                If APITarget.gZWave.GetNumberOfNodes > 0 Then

                Else
                    ErrorString = "Error - There are no nodes in your Z-Wave controller interface to optimize."
                    Result = False
                    Exit Try
                End If
                Started = Now

                Dim CS As String = ""
                Dim QQ As Queue
                Dim C As Boolean
                Dim ZWD As clsZWaveDevice = Nothing

                Status.Add("Obtaining a list of nodes to be contacted...")
                CS = ""
                ' CS is passed in empty and read back afterwards; non-empty text is shown as the
                ' list of skipped nodes.
                QQ = APITarget.gZWave.Get_Optimize_Node_List(CS, True)
                ' A null or empty queue ends the test with a message, leaving Result false and
                ' ErrorString unchanged.
                If QQ Is Nothing Then
                    Status.Add("Error, list of devices to contact is empty - cannot continue.")
                    Exit Try
                ElseIf QQ.Count = 0 Then
                    Status.Add("Error, list of devices to contact is empty - cannot continue.")
                    Exit Try
                End If
                If String.IsNullOrEmpty(CS) Then
                    Status.Add(QQ.Count.ToString & " nodes will be contacted.")
                Else
                    Status.Add(QQ.Count.ToString & " nodes will be contacted, the following nodes will be skipped: " & CS)
                End If
                Do While QQ.Count > 0
                    OperationTime = Now
                    ZWD = DirectCast(QQ.Dequeue, clsZWaveDevice)
                    If ZWD Is Nothing Then
                        Continue Do
                    End If
                    ' Only devices flagged PARENT are contacted; others are dropped from the queue
                    ' without a message, as are invalid node IDs.
                    If ZWD.PARENT Then
                    Else
                        Continue Do
                    End If
                    If InvalidNode(ZWD.Node_ID) Then Continue Do
                    C = False
                    ' The frame goes out through the interface returned by the device's
                    ' API(Nothing), which is not necessarily APITarget; a missing answer is posted
                    ' in red.
                    C = ZWD.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(ZWD.Node_ID, True)
                    If C Then
                        Status.Add("Node " & ZWD.Node_ID.ToString & " (" & DeviceName(ZWD) & ") Successfully contacted.")
                    Else
                        Status.Add("<font color='red'>Node " & ZWD.Node_ID.ToString & " (" & DeviceName(ZWD) & ") did not respond.</font>")
                    End If
                    ' Abort is checked after each node, so the node in progress always finishes,
                    ' and stopping this way still counts as success.
                    If Abort Then
                        Status.Add("Abort Selected - stopping connectivity test.")
                        Result = True
                        Exit Try
                    End If
                Loop

                Status.Add("Finished!")
                Result = True

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Node Connectivity - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Runs a network optimization on a separate clsZWave_Optimize thread and watches
        ''' gZWave.OptomizeAllStatus every 100 ms. The target must be SUC, SIS, primary or an
        ''' inclusion controller with at least one node, and no earlier optimization may be active.
        ''' Completion statuses set Result and return the status to Inactive; an abort status or
        ''' passing the computed time limit ends the wait with Result false.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Optimize()

            Try
                If APITarget.CTRL_IsSUCorSISorPrimary Or APITarget.CTRL_IsInclusion Then
                    If APITarget.gZWave.GetNumberOfNodes > 0 Then

                    Else
                        ErrorString = "Error - There are no nodes in your Z-Wave controller interface to optimize."
                        Result = False
                        Exit Try
                    End If
                Else
                    ErrorString = "Error - Your HomeSeer interface must be the Primary Controller, SUC, SIS, or Inclusion Controller to use this function."
                    Result = False
                    Exit Try
                End If
                ' A leftover Aborted status is reset to Inactive unless this object's own Abort is
                ' set, in which case the check below refuses to start.
                If APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Aborted Then
                    If Not Abort Then
                        APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                    End If
                End If
                If APITarget.gZWave.OptomizeAllStatus <> ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive Then
                    ErrorString = "Error - A previous Optimization is still in process or ended in an error.  Complete the optimization successfully or reset your Z-Wave interface before attempting this operation again."
                    Result = False
                    Exit Try
                End If
                Started = Now
                OperationTime = Now
                ' An inclusion controller first asks the SIS for an update if it never had one
                ' (the default date) or the last was more than 11.9 hours ago. A failed request is
                ' reported and the optimization goes on; only success stamps Last_Network_Update.
                If APITarget.CTRL_IsInclusion Then
                    'Loop through and call RequestNetworkUpdate on the Inclusion Controller to update its Routing info
                    If (APITarget.Last_Network_Update = Nothing) OrElse (Now.Subtract(APITarget.Last_Network_Update).TotalHours > 11.9) Then
                        LogInfo("Requesting a network update from the SIS for interface " & APITarget.gFriendlyName, Nothing, "")
                        Status.Add(APITarget.gFriendlyName & " is requesting an update of its network information from the SIS...")
                        Dim RNUS As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
                        RNUS = APITarget.Friend_FUNC_ID_ZW_RequestNetworkUpdate
                        If RNUS = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE Then
                            Status.Add(APITarget.gFriendlyName & " received a network update successfully.")
                            APITarget.Last_Network_Update = Now
                        Else
                            Status.Add(APITarget.gFriendlyName & " failed to get a network update but the optimization will continue.")
                        End If
                    End If
                End If
                Dim NN As clsZWNetwork_V3dot0 = Nothing
                Dim X As Int32
                Try
                    ' The node count comes from the stored network when one is found for the raw
                    ' home ID, otherwise from the target's local count.
                    NN = DM.Network_Get(APITarget.CTRL_HomeIDRaw)
                Catch ex As Exception
                    NN = Nothing
                End Try
                If NN IsNot Nothing Then
                    X = NN.NodeCount
                Else
                    X = APITarget.CTRL_NodeCountLocal
                End If
                ' The limit is the per-node wait from Get_Optimize_WaitTime times the node count,
                ' rounded to whole seconds and raised to at least 20 seconds. Example: 3 seconds
                ' per node for 30 nodes gives 90 seconds; 1 second for 12 nodes gives 12, raised
                ' to 20; zero nodes also give 20.
                Dim T As TimeSpan = Get_Optimize_WaitTime(X, APITarget.BeamingNodeCount)
                Dim J As Integer = T.TotalSeconds * X
                T = New TimeSpan(0, 0, J)
                If T.TotalSeconds < 20 Then
                    T = New TimeSpan(0, 0, 20)
                End If

                Dim OPT As clsZWave_Optimize
                Dim C As Boolean = True

                ' Starting is set before the optimize thread runs, so the status is already not
                ' Inactive and another run's check above refuses to start.
                APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Starting

                ' Start the optimization in a new thread so that we can send status updates to the optimize page DIV
                OPT = New clsZWave_Optimize(APITarget.gZWave, Me)
                ' The full value runs Optimize_All_Nodes_Full, the other value
                ' Optimize_All_Nodes_NoARR; both run on the OPT thread while this loop only
                ' watches the status.
                If Func = ZW_ControllerConst.enumMM.cc_Optimize_Network_Full Then
                    OPT.rthread = New System.Threading.Thread(AddressOf OPT.Optimize_All_Nodes_Full)
                Else
                    OPT.rthread = New System.Threading.Thread(AddressOf OPT.Optimize_All_Nodes_NoARR)
                End If
                OPT.rthread.Name = "Optimize_Network_" & GTS()
                OPT.rthread.Start()

                Dim C2 As Stopwatch = Nothing
                Dim B As Boolean = False
                C2 = New Stopwatch
                C2.Start()

                Do
                    Select Case APITarget.gZWave.OptomizeAllStatus
                        Case ZW_ConstantsEnums.enumOptomizeAllStatus.Starting
                            Status.Add("Optimization Started.")

                        ' Any status in the optimizing range refreshes OperationTime and posts a
                        ' progress message at most every 10 seconds through CheckMessage.
                        Case ZW_ConstantsEnums.enumOptomizeAllStatus.Optimizing_NodeNum_Thru_NodeNum To ZW_ConstantsEnums.enumOptomizeAllStatus.Optimizing_PercentComplete_Optimizing_Node_ThroughPossRoutes

                            If CheckMessage() Then
                                OperationTime = Now
                                Status.Add("... ")
                            End If

                        ' Inactive posts its message once, guarded by B; the loop keeps polling
                        ' until a final status appears or the time limit passes.
                        Case ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                            If Not B Then
                                B = True
                                Status.Add("Optimization complete.  Reloading the interface cache...")
                            End If

                        ' Complete_Some_Failed still counts as success; only Incomplete_Error
                        ' makes Result false. Resetting to Inactive lets the next optimization
                        ' pass the active check.
                        Case ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_All_OK, ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_Some_Failed, ZW_ConstantsEnums.enumOptomizeAllStatus.Incomplete_Error

                            If APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_All_OK Then
                                Result = True
                            ElseIf APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Complete_Some_Failed Then
                                Result = True
                            ElseIf APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Incomplete_Error Then
                                Result = False
                            End If
                            APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                            Exit Try

                        Case ZW_ConstantsEnums.enumOptomizeAllStatus.Aborted

                            ErrorString = "Optimization has been aborted."
                            Result = False
                            APITarget.gZWave.OptomizeAllStatus = ZW_ConstantsEnums.enumOptomizeAllStatus.Inactive
                            Exit Try

                    End Select

                    ' The time limit counts from the start of this loop, not from the last
                    ' progress status.
                    If C2.Elapsed.TotalSeconds > T.TotalSeconds Then
                        ErrorString = "Optimization is taking too long to complete - this page is ending - check the log for Optimization status."
                        Result = False
                        Exit Try
                    End If

                    DoWait(100)

                Loop

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Optimize - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                Util.LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Turns the empty target into an inclusion controller of another network. It finds that
        ''' network's SUC/SIS, puts the target into learn mode (RC) and the SUC/SIS into S2 add-node
        ''' mode (OP), then polls both responses every 50 ms. Each side wraps up on its own final
        ''' status and calls Create_Inclusion_Finish; the loop ends when both have wrapped up, on
        ''' abort, on an error flag or a null response, or after Op_Timeout without activity.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Network_Create_Inclusion()

            Dim API As ZWaveAPI = Nothing
            Dim NET As clsZWNetwork_V3dot0 = Nothing
            Dim NETHMX As String = ""
            Dim z As clsZWDataManager.clsZWStuff = Nothing

            Try
                If APITarget Is Nothing Then
                    ErrorString = "Error - The interface to be made into an Inclusion Controller is NOTHING."
                    Result = False
                    Exit Try
                End If

                ' Non-short-circuit And reads every property. Passing needs explorer support, a
                ' SUC, SIS or primary role, neither installer nor inclusion role, and fewer than 2
                ' local nodes.
                If APITarget.CTRL_SupportsExplorer And Not APITarget.CTRL_IsInstaller And Not APITarget.CTRL_IsInclusion And APITarget.CTRL_IsSUCorSISorPrimary And APITarget.CTRL_NodeCountLocal < 2 Then

                Else
                    ErrorString = "Error - The interface to be made into an Inclusion Controller is not valid. It must be a Primary controller with no nodes. Use Erase on it if the chosen interface is to be used."
                    Result = False
                    Exit Try
                End If

                ' The raw ID is converted to text first so that the error message can show it even
                ' when it turns out to be invalid.
                NETHMX = HomeIDRawToString(CreateInclusionOnIDRaw)

                If Not ValidHomeID(CreateInclusionOnIDRaw) Then
                    ErrorString = "Error - The HomeID provided of the destination network is invalid: " & NETHMX
                    Result = False
                    Exit Try
                End If
                NET = Nothing
                Try
                    NET = DM.Network_Get_30(NETHMX)
                Catch ex As Exception
                    NET = Nothing
                End Try
                If NET Is Nothing Then
                    ErrorString = "Error - The destination network with HomeID " & NETHMX & " is invalid."
                    Result = False
                    Exit Try
                End If
                z = NET.GetStuff
                If z Is Nothing Then
                    ErrorString = "Error - The destination network with HomeID " & NETHMX & " has an invalid interfaces class object."
                    Result = False
                    Exit Try
                End If
                Dim fsuc As Boolean = False
                ' The SUC/SIS must be fully initialized, support explorer, be SUC or SIS, and its
                ' node must equal the SIS node ID already retrieved for its network. API keeps the
                ' last interface visited, so the check after the loop relies on fsuc, not on API
                ' alone.
                For z2 = 0 To z.IFace_Count_MinusOne
                    API = z.IFace_Get_ByIndex(z2)
                    If API Is Nothing Then
                        Continue For
                    End If
                    If API.InitFull Then
                        If API.CTRL_SupportsExplorer Then
                            If API.CTRL_IsSUCorSIS Then
                                If API.MyNetwork.SISNodeIDRetrieved = True And API.MyNetwork.SISNodeID = API.CTRL_Node Then
                                    fsuc = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
                If API Is Nothing Or Not fsuc Then
                    ErrorString = "Error - The SUC/SIS interface on the destination network with HomeID " & NETHMX & " could not be found."
                    Result = False
                    Exit Try
                End If

                ' OP runs on the destination SUC/SIS and RC on the target; each gets a blank
                ' response object before it is started.
                Dim OP As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                Dim RC As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                OP.OpResponse = New Response_Frame_Object
                RC.OpResponse = New Response_Frame_Object

                Started = Now
                OperationTime = Now
                Dim SW As Stopwatch = Nothing
                APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                ' NWI learn mode is used when the target supports it or has a ZW050x chip;
                ' otherwise classic learn mode.
                If APITarget.CTRL_SupportsNWI Or APITarget.CTRL_ChipType = ChipTypes.ZW050x Then
                    RC.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(ZW_ControllerConst.LEARN_MODE_Mode.SET_LEARN_MODE_NWI, Me)
                Else
                    RC.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(ZW_ControllerConst.LEARN_MODE_Mode.SET_LEARN_MODE_CLASSIC, Me)
                End If
                ' Learn mode is started first and given 2 seconds before its start is checked, so
                ' the target is listening before the SUC/SIS begins adding.
                Threading.Thread.Sleep(2000)

                WaitForARROStart(RC, APITarget)

                ' Without a defined function ID the receive never started: both interfaces are
                ' soft reset and the method exits at once, leaving the flag clearing to the
                ' dispatcher.
                If Not [Enum].IsDefined(GetType(FUNC), RC.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from REPLICATE_RECEIVE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Replicate Receive")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                        API.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(API.SOFT_RESET_TIME)
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If
                API.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                If Func = ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion Then
                    ' The add request is started only for ff_Network_Create_Inclusion, in
                    ' ADD_NODE_ANY_S2 mode, and is checked for a start after another 2 seconds.
                    OP.Start_ADD_NODE_TO_NETWORK(ZW_ControllerConst.ADD_NODE_NETWORK_mode.ADD_NODE_ANY_S2, Me)
                Else
                    ErrorString = "Error - The function setting is invalid for Create Inclusion Controller: " & Func.ToString
                    Result = False
                    Exit Try
                End If
                Threading.Thread.Sleep(2000)

                WaitForARROStart(OP, API)
                If Not [Enum].IsDefined(GetType(FUNC), OP.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from ADD_NODE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Add Node")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                        API.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(API.SOFT_RESET_TIME)
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If

                Dim OPAS As Boolean = False
                Dim RCAS As Boolean = False
                Dim MSG As String = ""
                SW = New Stopwatch
                SW.Start()
                Started = Now
                OperationTime = Now

                Dim PANwrapup As Boolean = False
                Dim OPwrapup As Boolean = False
                Dim RCwrapup As Boolean = False
                Dim Terminate As Boolean = False
                Dim LastFunc As Boolean = False
                Do
                    ' Both responses are re-read on each pass from each interface's Response
                    ' table, keyed by that request's OpRet.
                    RC.OpResponse = APITarget.Response.Item(RC.OpRet)
                    OP.OpResponse = API.Response.Item(OP.OpRet)
                    ' On abort each side is closed according to its state: a started, unfinished
                    ' side gets an abort request matched to its status, an unstarted one is
                    ' flagged and aborted, and a missing response sets ProcError. The branches
                    ' that send an abort or see a final status set Terminate, which ends the loop
                    ' before the normal status logic runs.
                    If Abort Then
                        API.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ABORT
                        Result = False

                        If Not PANwrapup Then
                            Status.Add("Operation aborted by user request.")
                            PANwrapup = True
                        End If

                        If OP.OpResponse IsNot Nothing Then
                            If OP.OpResponse.Started Then
                                ' only close it out if it has started
                                If Not OP.OpResponse.Error_Abort Then
                                    If Not OP.OpResponse.Complete Then
                                        Select Case OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                            ' Even a finished add gets an abort request here,
                                            ' followed by a reset of the SUC/SIS replication
                                            ' flags.
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE, ZW_ControllerConst.ADD_NODE_NETWORK_Status.Node_Added_From_LearnReady
                                                ' DONE ending
                                                Dim AB1 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB1.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                                                Else
                                                    ' this is not going to happen - don't think by design.
                                                    AB1.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                                                End If
                                                API.Reset_Replication_Flags()
                                                Terminate = True
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                                Dim AB9 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB9.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                                                Else
                                                    ' this is not going to happen - don't think by design.
                                                    AB9.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                                                End If
                                                API.Reset_Replication_Flags()
                                                Terminate = True
                                            ' A waiting add is marked Error_Abort, aborted, given
                                            ' 5 seconds and then reset.
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                                OperationTime = Now
                                                OP.OpResponse.Error_Abort = True
                                                Dim AB2 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB2.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                                                Else
                                                    ' this is not going to happen - don't think by design.
                                                    AB2.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                                                End If
                                                DoWait(5000)
                                                API.Reset_Replication_Flags()
                                                Terminate = True
                                            ' Node-adding and node-found statuses only refresh
                                            ' OperationTime during an abort and do not set
                                            ' Terminate, so the loop keeps checking until a final
                                            ' status or the timeout.
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE, ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                                OperationTime = Now
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                                Dim AB3 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB3.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                                                Else
                                                    ' this is not going to happen - don't think by design.
                                                    AB3.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                                                End If
                                                API.Reset_Replication_Flags()
                                                Terminate = True
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                                OP.OpResponse.Error_Abort = True
                                                Dim AB4 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB4.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                                                Else
                                                    ' this is not going to happen - don't think by design.
                                                    AB4.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                                                End If
                                                DoWait(5000)
                                                API.Reset_Replication_Flags()
                                                Terminate = True
                                        End Select
                                    End If
                                End If
                            Else
                                OP.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Add_Node_to_Network_ABORT
                                OP.OpResponse.Error_Abort = True
                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                    AB.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                                Else
                                    ' this is not going to happen - don't think by design.
                                    AB.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                                End If
                                DoWait(5000)
                                API.Reset_Replication_Flags()
                                Terminate = True
                            End If
                        Else
                            OP.ProcError = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=API)
                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                AB.Start_ADD_NODE_TO_NETWORK_ABORT(OP.OpRet.SendID)
                            Else
                                ' this is not going to happen - don't think by design.
                                AB.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(OP.OpRet.SendID)
                            End If
                            DoWait(5000)
                            API.Reset_Replication_Flags()
                            Terminate = True
                        End If

                        If Not RC.OpResponse Is Nothing Then
                            If RC.OpResponse.Started Then
                                ' only close it out if it has started
                                If Not RC.OpResponse.Error_Abort Then
                                    If Not RC.OpResponse.Complete Then
                                        Select Case RC.OpResponse.StatusReturn.LEARN_MODE_Status
                                            Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                                ' DONE ending
                                                APITarget.Reset_Replication_Flags()
                                                Terminate = True
                                            Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                                ' FAILED ending
                                                APITarget.Reset_Replication_Flags()
                                                Terminate = True
                                            Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                                RC.OpResponse.Error_Abort = True
                                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                                DoWait(5000)
                                                APITarget.Reset_Replication_Flags()
                                                Terminate = True
                                        End Select
                                    End If
                                End If
                            Else
                                RC.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                                RC.OpResponse.Error_Abort = True
                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                DoWait(5000)
                                APITarget.Reset_Replication_Flags()
                                Terminate = True
                            End If
                        Else
                            RC.ProcError = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            Terminate = True
                        End If
                    End If
                    If Terminate Then Exit Do

' Each side's logic is skipped once that side has wrapped up, so only the other side's logic runs
' until it wraps up too.
RCLOGIC:            If Not RC.OpResponse Is Nothing And Not RCwrapup Then
                        If RC.OpResponse.Started Then
                            If Not RCAS Then
                                Status.Add("Replicate Receive started...")
                                RCAS = True
                            End If
                            If Not RC.OpResponse.Error_Abort Then
                                ' A waiting learn mode posts its message at most every 10 seconds.
                                ' FAILED records the error and wraps up the receive side; DONE
                                ' restarts SW, stamps OperationTime and calls
                                ' Create_Inclusion_Finish on the target with the node ID learn
                                ' mode reported.
                                Select Case RC.OpResponse.StatusReturn.LEARN_MODE_Status
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                        If CheckMessage() Then Status.Add("Waiting for the SUC/SIS interface to include this interface...")
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                        ErrorString = "Error - Replicate Receive Failed reported by controller - you may try again.  Use ""Restart"" on your controller if necessary."
                                        Result = False
                                        SA(ErrorString, MSG)
                                        APITarget.Reset_Replication_Flags()
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception
                                        End Try
                                        Result = False
                                        RCwrapup = True
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                        SW.Reset()
                                        OperationTime = Now
                                        SA("DONE - Replication Receive Operation is Complete.", MSG)
                                        If RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID > 0 Then
                                            SA("Done. Node " & RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID.ToString & " Added. ", MSG)
                                        Else
                                            SA("Done.  ", MSG)
                                        End If
                                        Dim NID As Byte = RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID
                                        APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO
                                        APITarget.Create_Inclusion_Finish(Me, RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_RECEIVE)
                                        Result = True
                                        RCwrapup = True
                                    Case Else
                                        If CheckMessage() Then
                                            SA("Replication in progress, please wait...", MSG)
                                        End If
                                End Select
                            End If
                        End If
                    End If

' The add side's progress statuses refresh OperationTime, but LEARN_READY does not, so time spent
' waiting for the target counts toward the timeout. NOT_PRIMARY and FAILED set Abort, so the next
' pass runs the shutdown branch for both sides.
OPLogic:            If Not OP.OpResponse Is Nothing And Not OPwrapup Then
                        If OP.OpResponse.Started Then
                            If Not OPAS Then
                                Status.Add("Replicate Send started...")
                                OPAS = True
                            End If
                            If Not OP.OpResponse.Error_Abort Then
                                Select Case OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                        OperationTime = Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                        SA("Adding a new CONTROLLER...", MSG)
                                        OperationTime = Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE
                                        SA("Adding a new SLAVE NODE...", MSG)
                                        OperationTime = Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                        OperationTime = Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE
                                        SW.Reset()
                                        OperationTime = Now
                                        SA("DONE - Replication Send Operation is Complete.", MSG)
                                        If OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID > 0 Then
                                            SA("Done. Node " & OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID.ToString & " Added. ", MSG)
                                            LogInfo("Done. Node " & OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID.ToString & " Added. ", Nothing, "")
                                            Dim NID As Byte = OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID
                                            ' Security is negotiated only for a node that the
                                            ' adding interface holds in LocalRoot and that its
                                            ' network lists with COMMAND_CLASS_SECURITY. A failure
                                            ' is logged at debug level and the add still counts as
                                            ' done. Controller_Security_Add_Node is run with
                                            ' APITarget set to API, the interface that added the node.
                                            If Not (API.LocalRoot(NID) Is Nothing) Then
                                                If API.MyNetwork.NodeSupportsClass(NID, CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                                                    ' locally assigned the default security scheme if this is a secure controller - otherwise, commands will not be sent to it unsecured.
                                                    LogInfo("Node " & NID.ToString & " supports the SECURITY command class - negotiating a security scheme...", Me, "")
                                                    Dim SecTarget As ZWaveAPI = APITarget
                                                    APITarget = API
                                                    Try
                                                        If Not Controller_Security_Add_Node(NID) Then
                                                            LogDebug("New node " & NID.ToString & " failed to get a security scheme with us.", Nothing, "")
                                                        End If
                                                    Finally
                                                        APITarget = SecTarget
                                                    End Try
                                                End If
                                            End If
                                        Else
                                            SA("Done.  ", MSG)
                                        End If
                                        Result = True
                                        API.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                                        ' The add side finishes on the SUC/SIS with the node ID
                                        ' the add reported, and then wraps up.
                                        API.Create_Inclusion_Finish(Me, OP.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_SEND)
                                        OPwrapup = True
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            ErrorString = "Error - Add Node Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                        Else
                                            ErrorString = "Error - Replicate Send Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                        End If
                                        Result = False
                                        SA(ErrorString, MSG)
                                        API.Reset_Replication_Flags()
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception
                                        End Try
                                        Abort = True
                                        OPwrapup = True
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                        Try
                                            ' A failed add soft-resets the SUC/SIS before the
                                            ' error is reported, which is why the message says a
                                            ' restart was done.
                                            API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                            DoWait(API.SOFT_RESET_TIME)
                                        Catch ex As Exception
                                        End Try
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            ErrorString = "Error - Add Node Failed reported by controller - you may try again.  A ""Restart"" has been done on your controller."
                                        Else
                                            ErrorString = "Error - Replicate Send Failed reported by controller - you may try again.  A ""Restart"" has been done on your controller."
                                        End If
                                        SA(ErrorString, MSG)
                                        Result = False
                                        API.Reset_Replication_Flags()
                                        DoWait(250)
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception
                                        End Try
                                        Abort = True
                                        OPwrapup = True
                                End Select
                            End If
                        End If
                    End If
                    ' OperationTime is refreshed by progress statuses on either side, but not by
                    ' the receiver's idle LEARN_MODE_STARTED.
                    If Now.Subtract(OperationTime).TotalSeconds > Op_Timeout.TotalSeconds Then
                        ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                        Status.Add(ErrorString)
                        LogError(ErrorString, Me, "")
                        Result = False
                        Try
                            DM.IFStuff_Verify()
                        Catch ex As Exception
                        End Try
                        Exit Do
                    End If
                    ' These checks run on each pass after the status logic; ProcError, a null
                    ' response or Error_Abort on either side ends the loop with Result false. The
                    ' abort branch also sets Error_Abort, so an aborted run whose Terminate stayed
                    ' false leaves through here.
                    If RC.ProcError Then
                        ErrorString = "Error reported in the Replication Receive managing process - Replication Receive failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If OP.ProcError Then
                        ErrorString = "Error reported in the Replication Send managing process - Replication Send failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If RC.OpResponse Is Nothing Then
                        ErrorString = "Error, the Replication Receive response object is null without reporting a normal ending - Replication Receive failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If OP.OpResponse Is Nothing Then
                        ErrorString = "Error, the Replication Send response object is null and a normal ending was not reported - Replication Send failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Error_Abort Then
                            ErrorString = "Error reported in the Replication Receive response object - Replication Receive failed."
                            Status.Add(ErrorString)
                            Result = False
                            LogError(ErrorString, Me, "")
                            Exit Do
                        End If
                    End If
                    If Not OP.OpResponse Is Nothing Then
                        If OP.OpResponse.Error_Abort Then
                            ErrorString = "Error reported in the Replication Send response object - Replication Send failed."
                            Status.Add(ErrorString)
                            Result = False
                            LogError(ErrorString, Me, "")
                            Exit Do
                        End If
                    End If
                    If Terminate Then Exit Do
                    If RCwrapup And OPwrapup Then Exit Do
                    ' need to complete both before the next logic is enabled else it too soon

                    DoWait(50)
                Loop

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Create Inclusion - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Status.Add(ErrorString)
                Result = False
                LogError(ErrorString, Me, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Puts the target into learn mode so another controller can send it the network. It needs
        ''' CTRL_IsAbleToAddNode, starts the receive request, waits for it to start and polls the
        ''' response every 50 ms. On LEARN_MODE_DONE the target takes the new node ID, is copied to
        ''' an installer main interface when it is not the main itself, finishes the replication
        ''' and, for installer libraries or serial API 5 and up, saves its node file.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Replicate_Receive()

            Try
                Started = Now
                If Not APITarget.CTRL_IsAbleToAddNode Then
                    ErrorString = "Error starting Replicate Receive - controller is not able to enter Learn Mode."
                    Abort = True
                    Result = False
                    Status.Add(ErrorString)
                    LogError(ErrorString, Me, "")
                    Exit Sub
                End If

                Dim SW As Stopwatch = Nothing

                APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                Dim RC As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                ' NWI learn mode is used when the target supports it or has a ZW050x chip;
                ' otherwise classic learn mode.
                If APITarget.CTRL_SupportsNWI Or APITarget.CTRL_ChipType = ChipTypes.ZW050x Then
                    RC.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(ZW_ControllerConst.LEARN_MODE_Mode.SET_LEARN_MODE_NWI, Me)
                Else
                    RC.Start_SET_LEARN_MODE_REPLICATE_RECEIVE(ZW_ControllerConst.LEARN_MODE_Mode.SET_LEARN_MODE_CLASSIC, Me)
                End If
                WaitForARROStart(RC, APITarget)

                If Not [Enum].IsDefined(GetType(FUNC), RC.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from REPLICATE_RECEIVE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Replicate Receive")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If

                SW = Nothing
                Dim RCAS As Boolean = False
                Dim MSG As String = ""
                SW = New Stopwatch
                SW.Start()
                Started = Now
                OperationTime = Now

                Dim Terminate As Boolean = False
                Do
                    RC.OpResponse = APITarget.Response.Item(RC.OpRet)
                    ' The first abort pass sends the learn-mode abort, waits 5 seconds, resets the
                    ' flags and marks the response Error_Abort; the error checks at the bottom of
                    ' the loop then end it on that same pass.
                    If Abort Then
                        Result = False
                        If Not Terminate Then
                            Status.Add("Operation aborted by user request.")
                            Terminate = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            RC.OpResponse.Error_Abort = True
                        End If
                        If Not RC.OpResponse Is Nothing Then
                            If RC.OpResponse.Started Then
                                ' only close it out if it has started
                                If Not RC.OpResponse.Error_Abort Then
                                    If Not RC.OpResponse.Complete Then
                                        Select Case RC.OpResponse.StatusReturn.LEARN_MODE_Status
                                            Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                                ' DONE ending
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                            Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                                ' FAILED ending
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                            Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                                RC.OpResponse.Error_Abort = True
                                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                                DoWait(5000)
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                        End Select
                                    End If
                                End If
                            Else
                                RC.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                                RC.OpResponse.Error_Abort = True
                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                                DoWait(5000)
                                APITarget.Reset_Replication_Flags()
                                Exit Do
                            End If
                        Else
                            RC.ProcError = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            Exit Do
                        End If
                    End If
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Started Then
                            If Not RCAS Then
                                Status.Add("Replicate Receive started...")
                                RCAS = True
                            End If
                            If Not RC.OpResponse.Error_Abort Then
                                Select Case RC.OpResponse.StatusReturn.LEARN_MODE_Status
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                                        If CheckMessage() Then
                                            Status.Add("Activate the ""Send"" function on the other controller while it is close to your HomeSeer interface...")
                                        End If
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                                        ErrorString = "Error - Replicate Receive Failed reported by controller - you may try again.  Use ""Restart"" on your controller if necessary."
                                        Result = False
                                        SA(ErrorString, MSG)
                                        APITarget.Reset_Replication_Flags()
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception
                                        End Try
                                        Result = False
                                        Exit Do
                                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                                        SW.Reset()
                                        OperationTime = Now
                                        SA("DONE - Replication Receive Operation is Complete.", MSG)
                                        If RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID > 0 Then
                                            SA("Done. Node " & RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID.ToString & " Added. ", MSG)
                                        Else
                                            SA("Done.  ", MSG)
                                        End If
                                        Dim NID As Byte = RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID
                                        ' SetCTRL_Node records on the target the node ID it
                                        ' received.
                                        APITarget.SetCTRL_Node(NID)

                                        ' The new node is copied to the main interface only when
                                        ' the main is an installer and differs from the target;
                                        ' errors from that copy are ignored.
                                        If Not APITarget.Equals(APIMain) Then
                                            If APIMain.CTRL_IsInstaller Then
                                                Try
                                                    APIMain.Add_Node_to_Installer_Interface(APITarget.LocalRoot(NID))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        End If

                                        APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO
                                        APITarget.Replicate_or_AddNode_Finish(Me, RC.OpResponse.StatusReturn.SET_LEARN_MODE_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_RECEIVE)

                                        ' The save is skipped for other libraries; its result is
                                        ' not checked and Done! is posted either way.
                                        If APITarget.m_LibType = Libraries.InstallerController Or APITarget.CTRL_SerialAPIVersion >= 5 Then
                                            Dim f As String = APITarget.Get_ZWave_Filename()
                                            If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                                                f = APITarget.Get_ZWave_Filename_Append_Date()
                                            End If
                                            SA("Saving network information to file: " & f & ".  Please wait...", MSG)
                                            APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & f), Me)
                                            Status.Add("Done!")
                                        End If
                                        Result = True
                                        Exit Do
                                    Case Else
                                        If CheckMessage() Then
                                            SA("Replication in progress, please wait...", MSG)
                                        End If
                                End Select
                            End If
                        End If
                    End If
                    ' This timeout counts from the stopwatch started before the loop, not from
                    ' OperationTime, so it limits the whole wait. The dispatcher leaves Op_Timeout
                    ' at 280 seconds for this operation, and the message then reports 4 minutes.
                    If SW.Elapsed.TotalSeconds > Op_Timeout.TotalSeconds Then
                        ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                        Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                        AB.Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
                        DoWait(5000)
                        APITarget.Reset_Replication_Flags()
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If RC.ProcError Then
                        ErrorString = "Error reported in the Replication Receive managing process - Replication Receive failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If RC.OpResponse Is Nothing Then
                        ErrorString = "Error, the Replication Receive response object is null without reporting a normal ending - Replication Receive failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Error_Abort Then
                            ErrorString = "Error reported in the Replication Receive response object, or function aborted - Replication Receive failed."
                            Result = False
                            LogError(ErrorString, Me, "")
                            Exit Do
                        End If
                    End If
                    DoWait(50)
                Loop

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Replication Receive - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Status.Add(ErrorString)
                Result = False
                LogError(ErrorString, Me, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Negotiates network security with a new node through APITarget: requests the security
        ''' scheme, sends the network key, waits up to 10 seconds for NetworkKeyVerifyReceived,
        ''' sends the scheme-inherit frame and waits up to 10 seconds for its report.
        ''' TRANSMIT_COMPLETE_OK and TRANSMIT_COMPLETE_NOROUTE both count as sent. Only a missing
        ''' key verify fails a wait; the inherit-report wait ends either way. On success the node's
        ''' LocalRoot entry is marked existing and done with its security scheme.
        ''' </summary>
        Private Function Controller_Security_Add_Node(NodeID As Integer) As Boolean

            Try
                If APITarget Is Nothing Then
                    Return False
                End If

                ' part of the procedure
                If Not APITarget.App.SECURITY_SECURITY_SCHEME_GET(NodeID) Then
                    LogError("Z-Wave was unable to negotiate a compatible security scheme with node " & NodeID.ToString, Me, "")
                    Return False
                End If

                ' The flag is cleared before the key is sent, so the wait below ends only on a
                ' verify recorded after this send.
                APITarget.NetworkKeyVerifyReceived = False
                Select Case APITarget.NetworkKeySet(NodeID)
                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE

                    Case Else
                        LogError("Node " & NodeID.ToString & " did not receive or accept our network security key - cannot continue.", Me, "")
                        Return False
                End Select

                Dim SW As New Stopwatch
                SW.Start()
                Do
                    ' Polls every 100 ms; the body runs before the condition is tested, so the
                    ' wait lasts at least 100 ms.
                    DoWait(100)
                Loop While Not APITarget.NetworkKeyVerifyReceived And SW.Elapsed.TotalSeconds < 10

                If APITarget.NetworkKeyVerifyReceived Then
                    LogInfo("Security device (Node " & NodeID.ToString & ") is verified as operating securely in this network.", Me, "")
                Else
                    ' A missing verify returns false without its own log entry.
                    Return False
                End If

                APITarget.NetworkKeySecuritySchemeInheritReportRecieved = False

                Select Case APITarget.NetworkKeySecuritySchemeInherit(NodeID)
                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE

                    Case Else
                        LogError("Node " & NodeID.ToString & " could not send security scheme inherit - cannot continue.", Me, "")
                        Return False
                End Select

                SW.Reset()
                SW.Start()
                Do
                    DoWait(100)
                Loop While Not APITarget.NetworkKeySecuritySchemeInheritReportRecieved And SW.Elapsed.TotalSeconds < 10

                ' Marking LocalRoot does not change the outcome: a null entry is only logged in
                ' debug mode, exceptions are ignored, and the method still returns true.
                Try
                    If APITarget.LocalRoot(NodeID) Is Nothing Then
                        If gDebugLog Then
                            LogDebug("ZWave API " & APITarget.gFriendlyName & "'s copy of LocalRoot for Node " & NodeID.ToString & " is NULL", Nothing, "")
                        End If
                    Else
                        If Not APITarget.LocalRoot(NodeID).Exists Then APITarget.LocalRoot(NodeID).Exists = True
                        APITarget.LocalRoot(NodeID).SecuritySchemeDone = True
                    End If
                Catch ex As Exception
                End Try
                Return True
            Catch ex As Exception
                LogError("Exception adding secure node (" & Erl().ToString & "): " & ex.Message, Me, "")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs the same add routine; the unsecure part happens inside it when a node is added, by
        ''' clearing the new node's secure state when the controller page's manage mode is
        ''' bb_Add_Node_Unsecure.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Replicate_Send_or_Add_Node_Unsecurely()
            ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()
        End Sub

        ''' <summary>
        ''' Starts an add-node request for add and replicate send, or a controller change for shift
        ''' primary, on the target, waits for it to start and polls its response every 50 ms. On
        ''' ADD_NODE_STATUS_DONE the node's stored settings and lock codes are reset, data is
        ''' refreshed, the node is copied to an installer main interface, the replication is
        ''' finished and a node file is saved. NOT_PRIMARY, FAILED, abort, inactivity past
        ''' Op_Timeout, ProcError, a null response and Error_Abort each end the loop with Result
        ''' false.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()

            Try

                ' Installer targets and targets able to add nodes go ahead with no node check; the
                ' remaining SUC, SIS or primary targets must already hold nodes, and every other
                ' role is refused.
                If (APITarget.CTRL_IsInstaller) Or APITarget.CTRL_IsAbleToAddNode Then


                ElseIf (APITarget.CTRL_IsSUCorSISorPrimary) Or APITarget.CTRL_IsAbleToAddNode Then

                    If APITarget.gZWave.GetNumberOfNodes > 0 Then

                    Else
                        ErrorString = "Error - There are no nodes in your Z-Wave controller interface to transmit."
                        Result = False
                        Exit Try
                    End If

                Else
                    ErrorString = "Error - Your HomeSeer interface must be the primary controller, SUC, SIS, or an inclusion controller to use this function."
                    Result = False
                    Exit Try
                End If

                Dim RC As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                Started = Now
                OperationTime = Now

                Dim SW As Stopwatch
                SW = Nothing
                If APITarget.gZWave.GetNumberOfNodes > 0 Then
                    APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED
                    With RC
                        If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                            ' Add, replicate send and unsecure add all start ADD_NODE_ANY_S2;
                            ' shift primary starts CONTROLLER_CHANGE_START.
                            RC.Start_ADD_NODE_TO_NETWORK(ZW_ControllerConst.ADD_NODE_NETWORK_mode.ADD_NODE_ANY_S2, Me)
                        ElseIf Func = ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary Then
                            RC.Start_CONTROLLER_CHANGE(ZW_ControllerConst.CONTROLLER_CHANGE_mode.CONTROLLER_CHANGE_START, False, Me)
                        End If
                    End With
                End If

                WaitForARROStart(RC, APITarget)

                If Not [Enum].IsDefined(GetType(FUNC), RC.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from ADD_NODE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Add Node")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If

                Dim RCAS As Boolean = False
                Dim PANwrapup As Boolean = False
                Dim MSG As String = ""
                SW = New Stopwatch
                SW.Start()
                Dim RCwrapup As Boolean = False
                Do
                    RC.OpResponse = APITarget.Response.Item(RC.OpRet)
                    ' The abort branch closes the request according to its status and leaves the
                    ' loop at once; node-adding and node-found statuses only refresh OperationTime
                    ' and the loop keeps polling. Shift primary is aborted with the
                    ' controller-change abort, the other functions with the add-node abort.
                    If Abort Then
                        APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ABORT
                        Result = False
                        If Not PANwrapup Then
                            Status.Add("Operation aborted by user request.")
                            PANwrapup = True
                        End If
                        If Not RC.OpResponse Is Nothing Then
                            If RC.OpResponse.Started Then
                                ' only close it out if it has started
                                If Not RC.OpResponse.Error_Abort Then
                                    If Not RC.OpResponse.Complete Then
                                        Select Case RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE, ZW_ControllerConst.ADD_NODE_NETWORK_Status.Node_Added_From_LearnReady
                                                ' DONE ending
                                                Dim AB1 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB1.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                                                Else
                                                    AB1.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                                                End If
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                                Dim AB9 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB9.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                                                Else
                                                    AB9.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                                                End If
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                                RC.OpResponse.Error_Abort = True
                                                Dim AB2 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB2.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                                                Else
                                                    AB2.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                                                End If
                                                DoWait(5000)
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE, ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                                OperationTime = Now
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                                OperationTime = Now
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                                Dim AB3 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB3.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                                                Else
                                                    AB3.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                                                End If
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                            Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                                RC.OpResponse.Error_Abort = True
                                                Dim AB4 As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    AB4.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                                                Else
                                                    AB4.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                                                End If
                                                DoWait(5000)
                                                APITarget.Reset_Replication_Flags()
                                                Exit Do
                                        End Select
                                    End If
                                End If
                            Else
                                RC.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Add_Node_to_Network_ABORT
                                RC.OpResponse.Error_Abort = True
                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                    AB.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                                Else
                                    AB.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                                End If
                                DoWait(5000)
                                APITarget.Reset_Replication_Flags()
                                Exit Do
                            End If
                        Else
                            RC.ProcError = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Or Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                AB.Start_ADD_NODE_TO_NETWORK_ABORT(RC.OpRet.SendID)
                            Else
                                AB.Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(RC.OpRet.SendID)
                            End If
                            DoWait(5000)
                            APITarget.Reset_Replication_Flags()
                            Exit Do
                        End If
                    End If
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Started Then
                            If Not RCAS Then
                                If Func = ZW_ControllerConst.enumMM.dd_Replicate_Send Then
                                    Status.Add("Replicate Send started...")
                                ElseIf Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                    Status.Add("Add Node started...")
                                Else
                                    Status.Add("Replicate Send and Transfer Primary started...")
                                End If
                                RCAS = True
                            End If
                            If Not RC.OpResponse.Error_Abort Then
                                ' Waiting, node-found and adding statuses only post messages; here
                                ' OperationTime is refreshed only by PROTOCOL_DONE and DONE, so
                                ' the wait for the device counts against Op_Timeout from the
                                ' start. Example: with the 4 minute add timeout, 240 seconds
                                ' without the device joining cancels the add.
                                Select Case RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_Status
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_LEARN_READY
                                        If CheckMessage() Then
                                            If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                Status.Add("Activate the 'Add to Network' function on the device...")
                                            Else
                                                Status.Add("Activate the ""Receive"" function on the other controller while it is close to your HomeSeer interface...")
                                            End If
                                        End If
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NODE_FOUND
                                        SA("A new node is being added...", MSG)
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER
                                        SA("Adding a new CONTROLLER...", MSG)
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE
                                        SA("Adding a new SLAVE NODE...", MSG)
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE
                                        OperationTime = Now
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE
                                        SW.Reset()
                                        OperationTime = Now
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            SA("DONE - Add Node Operation is Complete.", MSG)
                                        Else
                                            SA("DONE - Replication Send Operation is Complete.", MSG)
                                        End If
                                        ' Stored parameter settings and lock PIN codes for the
                                        ' reported node ID are cleared before the node is read.
                                        Client.plugin.SettingsPage.ParmResetNode(RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID)
                                        Client.plugin.SettingsPage.LockClearLockPinCodesForNode(APITarget.CTRL_HomeID, RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID)
                                        If RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID > 0 Then
                                            SA("Done. Node " & RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID.ToString & " Added. ", MSG)
                                            LogInfo("Done. Node " & RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID.ToString & " Added. ", Nothing, "")
                                            Dim NID As Byte = RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID
                                            Try
                                                ' MyNetwork's default indexer is given the target's
                                                ' CTRL_Node value for the new node ID, and a 200 ms
                                                ' wait follows before more data is requested.
                                                APITarget.MyNetwork()(NID) = APITarget.CTRL_Node
                                                ' wait before requesting other data
                                                DoWait(200)
                                                ' A plain add refreshes only the new node;
                                                ' replication rereads the whole controller.
                                                If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                    APITarget.GetControllerInfo_SimpleUpdate(False, NID)
                                                Else
                                                    APITarget.GetControllerInfo(False, True)
                                                End If

                                                If Not APITarget.LocalRoot(NID) Is Nothing Then
                                                    If Not MyHSPI Is Nothing AndAlso Not MyHSPI.ControllerPage Is Nothing Then
                                                        If MyHSPI.ControllerPage.MyManageModeInProgress Then
                                                            ' The unsecure choice is read from the controller
                                                            ' page's manage mode, not from Func, so it applies
                                                            ' only while that page reports a manage mode in
                                                            ' progress.
                                                            If MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                                                APITarget.LocalRoot(NID).ClearSecure()
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            Catch ex As Exception
                                            End Try
                                            ' When the target is not the main interface and the
                                            ' main is an installer, the new node is copied to the
                                            ' main. A main without explorer support is then soft
                                            ' reset, and any main except SIGMA_UZB rereads that
                                            ' node. Errors in this part are swallowed so the add
                                            ' still finishes.
                                            If Not APITarget.Equals(APIMain) Then

                                                If APIMain.CTRL_IsInstaller Then
                                                    Try
                                                        LogInfo("Adding node " & NID.ToString & " to the Main interface for this network.", Me, "")
                                                        APIMain.Add_Node_to_Installer_Interface(APITarget.LocalRoot(NID))
                                                        DoWait(200)
                                                        If Not APIMain.CTRL_SupportsExplorer Then
                                                            ' Restart our primary controller to keep it from hanging.
                                                            ' NOTE This has to execute properly to complete the node addition
                                                            LogInfo("Restarting the Main interface for this network after adding a new node.", Me, "")
                                                            APIMain.FUNC_ID_SERIAL_API_SOFT_RESET()
                                                            DoWait(APIMain.SOFT_RESET_TIME)
                                                        End If
                                                        If APIMain.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then

                                                        Else
                                                            APIMain.GetControllerInfo_SimpleUpdate(True, NID)
                                                        End If
                                                        SA("Done updating the Main interface.", MSG)
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            End If
                                        Else
                                            SA("Done.  ", MSG)
                                        End If
                                        Result = True
                                        APITarget.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                                        ' Finishing and saving run for every DONE, including one
                                        ' with node ID 0; the save's result is not checked.
                                        APITarget.Replicate_or_AddNode_Finish(Me, RC.OpResponse.StatusReturn.ADD_NODE_NETWORK_NodeID, ZW_ConstantsEnums.transfer_modes.LAST_TRANSFER_SEND)
                                        Dim f As String = APITarget.Get_ZWave_Filename()
                                        If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & f)) Then
                                            f = APITarget.Get_ZWave_Filename_Append_Date()
                                        End If
                                        SA("Saving network information to file: " & f & ".  Please wait...", MSG)
                                        APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & f), Me)
                                        SA("Done!", MSG)
                                        Exit Do
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_NOT_PRIMARY
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            ErrorString = "Error - Add Node Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                        Else
                                            ErrorString = "Error - Replicate Send Failed reported by controller - the controller was NOT the PRIMARY controller required for this operation."
                                        End If
                                        Result = False
                                        SA(ErrorString, MSG)
                                        APITarget.Reset_Replication_Flags()
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception
                                        End Try
                                        Abort = True
                                        Exit Do
                                    Case ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_FAILED
                                        ' FAILED soft-resets the target first, which the message
                                        ' reports, then waits 250 ms after resetting the flags
                                        ' before re-verifying the interface store.
                                        Try
                                            APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                                            DoWait(APITarget.SOFT_RESET_TIME)
                                        Catch ex As Exception
                                        End Try
                                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                            ErrorString = "Error - Add Node Failed reported by controller - you may try again.  A ""Restart"" has been done on your controller."
                                        Else
                                            ErrorString = "Error - Replicate Send Failed reported by controller - you may try again.  A ""Restart"" has been done on your controller."
                                        End If
                                        SA(ErrorString, MSG)
                                        Result = False
                                        APITarget.Reset_Replication_Flags()
                                        DoWait(250)
                                        Try
                                            DM.IFStuff_Verify()
                                        Catch ex As Exception
                                        End Try
                                        Abort = True
                                        Exit Do
                                End Select
                            End If
                        End If
                    End If
                    ' This timeout is measured from OperationTime, so every refresh above restarts
                    ' the inactivity window.
                    If Now.Subtract(OperationTime).TotalSeconds > Op_Timeout.TotalSeconds Then
                        ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                        Status.Add(ErrorString)
                        LogError(ErrorString, Me, "")
                        Result = False
                        Try
                            DM.IFStuff_Verify()
                        Catch ex As Exception
                        End Try
                        Exit Do
                    End If
                    ' From here on the error texts say Add Node for either add value and
                    ' Replication Send for the other functions.
                    If RC.ProcError Then
                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                            ErrorString = "Error reported in the Add Node managing process - Add Node failed."
                        Else
                            ErrorString = "Error reported in the Replication Send managing process - Replication Send failed."
                        End If
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If RC.OpResponse Is Nothing Then
                        If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                            ErrorString = "Error, the Add Node response object is null and a normal ending was not reported - Add Node failed."
                        Else
                            ErrorString = "Error, the Replication Send response object is null and a normal ending was not reported - Replication Send failed."
                        End If
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        Exit Do
                    End If
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Error_Abort Then
                            If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                                ErrorString = "Error reported in the Add Node response object - Add Node failed."
                            Else
                                ErrorString = "Error reported in the Replication Send response object - Replication Send failed."
                            End If
                            Status.Add(ErrorString)
                            Result = False
                            LogError(ErrorString, Me, "")
                            Exit Do
                        End If
                    End If
                    DoWait(50)
                Loop

            Catch ex As Exception
                If Func = ZW_ControllerConst.enumMM.bb_Add_Node Or Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                    ErrorString = "Exception in Z-Wave Controller Function Add Node - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Else
                    ErrorString = "Exception in Z-Wave Controller Function Replication Send - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                End If
                Result = False
                LogError(ErrorString, Me, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

        ''' <summary>
        ''' Re-reads the target's network into the stored devices. It refuses to start while
        ''' CreatingDevices is set, queues Check_Devices on the thread pool so that check runs
        ''' alongside, refreshes controller information for import scans only, then calls
        ''' Devices_00_Start with the Light, Full or Import sync type. Exceptions from queuing, the
        ''' refresh and the sync call are swallowed, so the run reports success once it is past the
        ''' guard.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Scan_ReScan()
            Try
                If CreatingDevices Then
                    ErrorString = "A synchronization is already in progress - please wait for that to finish before launching a new one."
                    Result = False
                    Exit Try
                End If
                Started = Now

                ' The loading and Done messages are posted back to back; no loading step runs
                ' between them.
                Status.Add("Loading network information from your Z-Wave interface...")
                Status.Add("Done.")

                Status.Add("Synchronizing network information against HomeSeer devices...")
                Try
                    ' APITarget is passed as the state object, but the lambda uses the field
                    ' directly.
                    Threading.ThreadPool.QueueUserWorkItem(Sub() APITarget.Check_Devices(), APITarget)
                Catch ex As Exception
                End Try

                If Func = ZW_ControllerConst.enumMM.bb_Import_Scan Then
                    Try
                        APITarget.GetControllerInfo_SimpleUpdate(True, 0)
                    Catch ex As Exception
                    End Try
                End If
                Try
                    If Func = ZW_ControllerConst.enumMM.bb_Rescan_Light Then
                        APITarget.gZWave.Devices_00_Start(False, Me, ZW_ConstantsEnums.SyncType.Light, Nothing, 0)
                    ElseIf Func = ZW_ControllerConst.enumMM.bb_Rescan_Full Then
                        APITarget.gZWave.Devices_00_Start(False, Me, ZW_ConstantsEnums.SyncType.Full, Nothing, 0)
                    ElseIf Func = ZW_ControllerConst.enumMM.bb_Import_Scan Then
                        APITarget.gZWave.Devices_00_Start(False, Me, ZW_ConstantsEnums.SyncType.Import, Nothing, 0)
                    End If
                Catch ex As Exception
                End Try

                LogInfo("Finished with Z-Wave device synchronization.", Me, "")
                Result = True

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Scan/Rescan - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False

        End Sub

        ''' <summary>
        ''' Puts the target into REMOVE_NODE_ANY mode and polls the response every 100 ms until a
        ''' final status. On REMOVE_NODE_STATUS_DONE with a node ID it finishes the removal on the
        ''' target, runs a failed-node removal when the node still has a LocalRoot entry, resets the
        ''' node's entries, deletes each stored device tied to that node and saves the network and a
        ''' node file. Timeout, ProcError, a null response and Error_Abort send a remove abort and
        ''' call Remove_Node_Finish.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_RemoveNode()

            ' This started out from the ZWave example at:
            ' http://wiki.micasaverde.com/index.php/Programming_UI_Configuration_ZWave_Devices

            Try
                If APITarget Is Nothing Then
                    ErrorString = "Error - Your Z-Wave interface did not initialize properly or is not functioning properly."
                    Result = False
                    Exit Try
                End If

                If Not APITarget.InitFull Then
                    ErrorString = "Error - Your Z-Wave interface did not initialize properly or is not functioning properly."
                    Result = False
                    Exit Try
                End If

                ' SUC, SIS and primary roles pass, as does any target able to add nodes.
                If APITarget.CTRL_IsSUCorSISorPrimary Or APITarget.CTRL_IsAbleToAddNode Then

                Else
                    ErrorString = "Error - Your HomeSeer interface must be the primary controller, SUC, SIS, or Inclusion Controller to use this function."
                    Result = False
                    Exit Try
                End If

                Started = Now
                OperationTime = Now
                Status.Add("Please wait...")

                Dim RC As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                RC.Start_REMOVE_NODE_FROM_NETWORK(ZW_ControllerConst.REMOVE_NODE_NETWORK_mode.REMOVE_NODE_ANY, Me)
                WaitForARROStart(RC, APITarget)

                If Not [Enum].IsDefined(GetType(FUNC), RC.OpRet.FuncID) Then
                    ErrorString = "Did not get a function ID from REMOVE_NODE procedure start."
                    Abort = True
                    Result = False
                    Status.Add("Failed to launch Remove Node")
                    Try
                        APITarget.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(APITarget.SOFT_RESET_TIME)
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If

                'Start the asynchronous process of removing a node by sending the ZWApi.REMOVE_NODE_STATUS_UPDATE command
                'and setting a callback handler. 
                'The callback handler will be called with updates. 

                'This will start the LEARN Mode and respond with LEARN_READY when and if in LEARN Mode.
                'Now you can remove the controller by triggering the REMOVE node with a HomeSeer device. 
                'When node info are received the device is removed. LEARN MODE is stopped.
                'For some installations you may need to press the inclusion button on the device that needs to be removed.


                'REMOVE_NODE_STATUS_DONE
                'This event means that the remove operation is complete. The NODE_ID field in the
                'structure will show the UNINITIALIZED (0xFF) to indicate that the node was not
                'found and has been removed, or 0 to indicate that the node was not removed.
                'For removal of secondary controllers, the result status 1 is returned in case of success and the
                'node ID is 0 in your call back function structure. 


                Dim SW As Stopwatch
                SW = Nothing
                Dim GotNodeID As Boolean = False
                Dim GLRFound As Boolean = False
                Dim MSG As String = ""
                Dim NodeID As Byte = 0

                SW = New Stopwatch
                SW.Start()
                Dim Terminate As Boolean = False

                ' The response is read once before the loop and never re-read, so each pass reads
                ' that same object.
                RC.OpResponse = APITarget.Response.Item(RC.OpRet)

                Do
                    ' On the first abort pass Terminate is still false, so the remove abort is
                    ' sent, the code waits 5 seconds and the loop ends right there.
                    If Abort Then
                        Result = False
                        If Not Terminate Then
                            Status.Add("Operation aborted by user request.")
                            Terminate = True
                            RC.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Remove_Node_from_Network_ABORT
                            RC.OpResponse.Error_Abort = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                            DoWait(5000)
                            Exit Do
                        End If
                        If Not RC.OpResponse Is Nothing Then
                            If RC.OpResponse.Started Then
                                ' only close it out if it has started
                                If Not RC.OpResponse.Error_Abort Then
                                    If Not RC.OpResponse.Complete Then
                                        Select Case RC.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_Status
                                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_DONE
                                                ' DONE ending - we aborted the DONE ending because of a previous abort from the gui.
                                                Exit Do ' While XNodeID = 0
                                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_FAILED, ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NOT_PRIMARY
                                                ' FAILED ending, stop if not paused
                                                ' NOT_PRIMARY
                                                Exit Do ' While XNodeID = 0
                                            Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_LEARN_READY, ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NODE_FOUND, ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE, ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER
                                                RC.OpResponse.Error_Abort = True
                                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                                AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                                                DoWait(5000)
                                                Exit Do
                                            Case [Enum].Parse(GetType(ZW_ControllerConst.REMOVE_NODE_NETWORK_Status), "5")
                                                ' DONE ending and Good Luck for 4.38 ZWave library, removal successful.
                                                ' these have to have the parse because the 4.38 must have the 5 in order to capture the Z-Wave removal completion.
                                                Exit Do
                                        End Select
                                    End If
                                End If
                            Else
                                RC.Operation = ZWaveAPI.clsAddRemReplicate.eAddRemRep_Op.Remove_Node_from_Network_ABORT
                                RC.OpResponse.Error_Abort = True
                                Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                                DoWait(5000)
                                Exit Do
                            End If
                        Else
                            RC.ProcError = True
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                            DoWait(5000)
                            Exit Do
                        End If
                    End If
                    ' SM is declared inside the loop, so SA's repeat suppression does not carry
                    ' from one pass to the next; GLRFound and GotNodeID keep those messages to one
                    ' each instead.
                    Dim SM As String = ""
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Started Then
                            Select Case RC.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_Status
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_LEARN_READY
                                    If CheckMessage() Then
                                        Status.Add("Activate the 'Remove from Network' function on the device...")
                                    End If
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NODE_FOUND
                                    If Not GLRFound Then GLRFound = True : SA("The controller found a node to be removed...", SM)
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER
                                    If Not GotNodeID Then GotNodeID = True : SA("Remove Node from Network is removing a CONTROLLER node...", SM)
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE
                                    If Not GotNodeID Then GotNodeID = True : SA("Remove Node from Network is removing a SLAVE node...", SM)
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_FAILED
                                    Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                                    AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                                    ErrorString = "Error - Remove Node Failed reported by controller - you may try again.  Use ""Restart"" on your controller if necessary."
                                    Result = False
                                    SA(ErrorString, SM)
                                    LogError(ErrorString, Me, "")
                                    Exit Do
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NOT_PRIMARY
                                    ErrorString = "Error - Remove Node Failed reported by controller because the controller is not the PRIMARY controller."
                                    Result = False
                                    SA(ErrorString, SM)
                                    LogError(ErrorString, Me, "")
                                    Exit Do
                                    ' These end with the DONE because from other code reviews the DONE seems to promote a library value that matches 1.
                                Case ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_DONE
                                    ' A positive node ID means a node was removed, and
                                    ' Remove_Node_Finish runs after a 2 second wait; otherwise
                                    ' only a completion message is posted.
                                    If RC.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_NodeID > 0 Then
                                        NodeID = RC.OpResponse.StatusReturn.REMOVE_NODE_NETWORK_NodeID
                                        SA("Node " & NodeID.ToString & " was removed.  Removing corresponding device(s) in HomeSeer.", SM)
                                        DoWait(2000)
                                        APITarget.Remove_Node_Finish(Me)
                                    Else
                                        SA("DONE - Remove Node Operation is Complete.", SM)
                                    End If
                                    Dim T1 As clsZWNetwork_V3dot0 = Nothing
                                    T1 = APITarget.MyNetwork
                                    Dim N1 As Byte = 0
                                    If NodeID > 0 Then
                                        If gDebugLog Then LogDebug("Removed node " & NodeID.ToString & " from the network.", Nothing, "")
                                        Try
                                            N1 = NodeID
                                            If ValidNode(N1) Then
                                                ' A failed-node removal runs through RFNSObject only
                                                ' when the node still has a LocalRoot entry; its
                                                ' Status text is copied to Status whenever it
                                                ' changes, polling every 20 ms until it reports
                                                ' Complete or Error_Abort.
                                                If APITarget.LocalRoot(N1) IsNot Nothing Then
                                                    Dim RFNS As New RFNSObject(APITarget.MyNetwork, APITarget)
                                                    RFNS.RemoveFailedNode(N1)
                                                    Dim SW8 As New Stopwatch
                                                    Dim SW8MSG As String = ""
                                                    SW8.Start()
                                                    Do
                                                        DoWait(20)
                                                        If Not RFNS Is Nothing Then
                                                            If SW8MSG <> RFNS.Status Then
                                                                SW8MSG = RFNS.Status
                                                                Status.Add(SW8MSG)
                                                            End If
                                                        End If
                                                    Loop While Not RFNS Is Nothing AndAlso Not RFNS.Complete AndAlso Not RFNS.Error_Abort
                                                    If RFNS Is Nothing Then
                                                        Status.Add("Node removal process object is nothing - node removal likely failed.")
                                                    Else
                                                        If RFNS.Error_Abort Then
                                                            Status.Add("Node removal process reported an abnormal ending - node removal failed.")
                                                        ElseIf RFNS.Complete Then
                                                        Else
                                                            Status.Add("Node removal process ended with an abnormal condition - node removal likely failed.")
                                                        End If
                                                    End If
                                                    ' Afterwards the node's LocalRoot slot is replaced
                                                    ' by a fresh, non-existing root for the same home
                                                    ' ID.
                                                    APITarget.LocalRoot(N1) = New clsZWaveRoot_3dot0(N1, APITarget.MyNetwork.HomeIDRaw)
                                                    APITarget.LocalRoot(N1).Exists = False
                                                    'seems code needs this
                                                    If T1 IsNot Nothing Then T1.NodeRemovedCheckData(N1)
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        ' Each stored device with the removed node ID is gathered
                                        ' with its associated devices and with the devices found
                                        ' by node ID, each reference once. Every reference above 0
                                        ' is deleted from the Z-Wave data table, the host and the
                                        ' data manager, each step ignoring its own error so the
                                        ' others still run.
                                        Dim ZWDL As List(Of clsZWaveDevice) = APITarget.MyNetwork.MyDevices
                                        If ZWDL IsNot Nothing AndAlso ZWDL.Count > 0 Then
                                            For Each ZWD In ZWDL
                                                If ZWD Is Nothing Then Continue For
                                                If ZWD.Node_ID <> NodeID Then
                                                    Continue For
                                                Else
                                                    Dim DevList As New List(Of Integer)
                                                    ' The list is new for each matching device and
                                                    ' always holds that device's reference, so the
                                                    ' network configuration is saved once per matching
                                                    ' device.
                                                    If Not DevList.Contains(ZWD.dvRef) Then DevList.Add(ZWD.dvRef)
                                                    Dim Ia() As Integer = Nothing
                                                    If ZWD.HSDV IsNot Nothing Then
                                                        Ia = ZWD.HSDV.AssociatedDevices(hs)
                                                        For Each I In Ia
                                                            If Not DevList.Contains(I) Then DevList.Add(I)
                                                        Next
                                                    End If
                                                    ' delete the dependant device too
                                                    Dim D As clsZWaveDevice()
                                                    D = APITarget.gZWave.Find_Devices_Using_ZWave_NodeID(ZWD.Node_ID)
                                                    If D IsNot Nothing AndAlso D.Count > 0 Then
                                                        For Each DD In D
                                                            If Not DevList.Contains(DD.dvRef) Then DevList.Add(DD.dvRef)
                                                        Next
                                                    End If
                                                    Try
                                                        APITarget.LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, APITarget.MyNetwork.HomeIDRaw)
                                                        APITarget.LocalRoot(NodeID).Exists = False
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        ' Both the target's LocalRoot and the network's
                                                        ' ZWRoot get a fresh, non-existing entry for the
                                                        ' node.
                                                        APITarget.MyNetwork.ZWRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, APITarget.MyNetwork.HomeIDRaw)
                                                        APITarget.MyNetwork.ZWRoot(NodeID).Exists = False
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        For Each I In DevList
                                                            If I > 0 Then
                                                                Try
                                                                    HSDB.DeleteZWData(I)
                                                                Catch ex As Exception
                                                                End Try
                                                                Try
                                                                    hs.DeleteDevice(I)
                                                                Catch ex As Exception
                                                                End Try
                                                                Try
                                                                    DM.Device_Delete(I)
                                                                Catch ex As Exception
                                                                End Try
                                                            End If
                                                        Next
                                                    Finally
                                                        If DevList.Count > 0 Then
                                                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, APITarget.MyNetwork, 0)
                                                        End If
                                                    End Try
                                                End If
                                            Next
                                        End If
                                        Client.plugin.SettingsPage.ParmResetNode(NodeID)
                                        ' These use T1's home ID, where T1 is the target's network
                                        ' read before the removal steps began.
                                        Client.plugin.SettingsPage.LockClearLockPinCodesForNode(T1.HomeID, NodeID)
                                    End If
                                    If ValidNode(N1) AndAlso T1 IsNot Nothing Then
                                        T1.NodeRemovedCheckData(N1)
                                    End If
                                    ' The node file is saved for every DONE, with or without a
                                    ' removed node ID, using a dated name when the plain one
                                    ' exists.
                                    Dim FN As String = APITarget.Get_ZWave_Filename()
                                    If System.IO.File.Exists(FixPath(gExePath & "\Data\Z-Wave\" & FN)) Then
                                        FN = APITarget.Get_ZWave_Filename_Append_Date()
                                    End If
                                    Status.Add("Saving network information to file: " & FN & ".  Please wait...")
                                    APITarget.SaveNodeInfoToFile(FixPath(gExePath & "\Data\Z-Wave\" & FN), Me)
                                    Status.Add("Done!")
                                    Result = True
                                    Exit Do
                                Case [Enum].Parse(GetType(ZW_ControllerConst.REMOVE_NODE_NETWORK_Status), "5")
                                    ' DONE , 4.38+ libraries will end with this (GOOD luck) - encoded the other way instead of wrapping a Case (ZW_ControllerConst.UPDATE_STATE_only_in_427_library And ZW_ControllerConst.Remove_Node_Done_and_GoodLuckRange_Higher): using a valid range
                            End Select
                        End If
                    End If

                    ' This timeout counts from the stopwatch started before the loop, and for this
                    ' operation the dispatcher keeps the 280 second default.
                    If SW.Elapsed.TotalSeconds > Op_Timeout.TotalSeconds Then
                        Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                        AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                        ErrorString = "No activity in over " & Op_Timeout.Minutes.ToString & " minutes - operation cancelled."
                        Status.Add(ErrorString)
                        LogError(ErrorString, Me, "")
                        Result = False
                        APITarget.Remove_Node_Finish(Me)
                        Exit Do
                    End If
                    If RC.ProcError Then
                        Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                        AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                        ErrorString = "Error reported in the Remove Node from Network managing process - Remove Node failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        APITarget.Remove_Node_Finish(Me)
                        Exit Do
                    End If
                    If RC.OpResponse Is Nothing Then
                        Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                        AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                        ErrorString = "Error, the Remove Node from Network response object is null and a normal ending was not reported - Remove Node failed."
                        Status.Add(ErrorString)
                        Result = False
                        LogError(ErrorString, Me, "")
                        APITarget.Remove_Node_Finish(Me)
                        Exit Do
                    End If
                    If Not RC.OpResponse Is Nothing Then
                        If RC.OpResponse.Error_Abort Then
                            Dim AB As New ZWaveAPI.clsAddRemReplicate(ARR_Target_API:=APITarget)
                            AB.Start_REMOVE_NODE_FROM_NETWORK_ABORT(RC.OpRet.SendID)
                            ErrorString = "Error reported in the Remove Node from Network response object - Remove Node failed."
                            Status.Add(ErrorString)
                            Result = False
                            LogError(ErrorString, Me, "")
                            APITarget.Remove_Node_Finish(Me)
                            Exit Do
                        End If
                    End If
                    DoWait(100)
                Loop

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Remove Node - cannot continue: " & ex.Message
                Status.Add(ErrorString)
                Result = False
                LogError(ErrorString, Me, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False

        End Sub

        ''' <summary>
        ''' Adds sIN to Status only when it differs from PSA and then stores it in PSA, so repeated
        ''' calls with one tracking string post a message once. Example: SA(x, m), SA(x, m), SA(y,
        ''' m) posts x and then y. A null tracking string is made empty and a null message is
        ''' ignored.
        ''' </summary>
        Private Sub SA(sIN As String, ByRef PSA As String)
            Try
                If PSA Is Nothing Then PSA = ""
                If sIN Is Nothing Then Exit Sub
                If PSA <> sIN Then
                    Status.Add(sIN)
                    PSA = sIN
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Broadcasts the target's node information with TO2 as the second argument, and Result
        ''' takes the send's return value. It refuses to run while CreatingDevices is set; that
        ''' early Exit Sub skips the flag clearing at the end of this method, which the dispatcher
        ''' does afterwards.
        ''' </summary>
        Private Sub ZWave_ControllerFunctions_Include_Button()
            Try
                If CreatingDevices Then
                    ErrorString = "A synchronization is already in progress - please wait for that to finish before launching a new operation."
                    Result = False
                    Exit Sub
                End If

                OperationTime = Now
                Started = Now

                Dim COO As Byte = 0
                COO = &H4
                COO = 1
                Dim TO2 As Byte = &H11
                ' broadcast is NODE_ID is &HFF (255)
                Result = APITarget.Public_FUNC_ID_ZW_SEND_NODE_INFORMATION(255, TO2, True)

            Catch ex As Exception
                ErrorString = "Exception in Z-Wave Controller Function Include Button - cannot continue: (" & Erl().ToString & ")=" & ex.Message
                Result = False
                LogError(ErrorString, Nothing, "")
            End Try
            CreatingDevices = False
            ZWave_Controller_OnlyOne = False
        End Sub

    End Class

End Namespace
