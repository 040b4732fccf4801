' Moves an installer interface onto another Z-Wave home network and re-reads a controller's
' identity, capabilities and node list from the hardware. The move runs in order: validate both
' networks, pick a node number on the target, erase the controller, store the new HomeID and node,
' soft reset, re-read the controller, add this controller's node to the target's main interface,
' then synchronize with that main interface. GetControllerInfo is the re-read step, and the move
' calls it several times. It clears InitFull while it queries and sets it again only when every
' required request is answered, so the move's own InitFull checks depend on it. It also shares the
' inCGI busy flag, which keeps two reads from running at once on one interface.
Namespace HSPI_ZWave

Partial Friend Class ZWaveAPI


    ''' <summary>
    ''' Returns False with Res.Result set to False on every failure, and except for the two argument
    ''' checks below it also sets Res.ErrorString. Only the members of Res are changed; the
    ''' reference itself is never reassigned.
    ''' </summary>
    Friend Function Move_This_Interface_to_Network(ByRef Res As ControllerFunction, ByVal MoveToNewNetHID As String) As Boolean
        If Res Is Nothing Then Return False
        ' A missing or blank target HomeID returns False without writing an error string into Res.
        If MoveToNewNetHID Is Nothing Then Return False
        If String.IsNullOrEmpty(MoveToNewNetHID.Trim) Then Return False

        Dim OkToRestoreZWaveNetwork As Boolean = False

        Dim FUNC_ID_As As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        If Not Me.InitFull Then
            Res.ErrorString = "Could not synchronize Z-Wave interface to " & Me.gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not initialized."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        ' Only installer library interfaces may be moved here; other interfaces only change
        ' through replication.
        If Not Me.CTRL_IsInstaller Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & Me.gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not an installer library interface and cannot be modified outside of replication."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        'Get our main network
        Dim SourceNetwork As clsZWNetwork_V3dot0 = Nothing
        Try
            SourceNetwork = Me.MyNetwork
        Catch ex As Exception
            SourceNetwork = Nothing
        End Try
        If SourceNetwork Is Nothing Then
            Util.LogError(Me.gFriendlyName & ": Could not restore Z-Wave network information for HomeID " & Util.HomeIDRawToString(Me.mvarCTRL_HomeID) & " as the main Home Network object was not found.")
            Res.ErrorString = "Could not restore Z-Wave network information for HomeID " & Util.HomeIDRawToString(Me.mvarCTRL_HomeID) & " as the main Home Network object was not found."
            Res.Result = False
            Return False
        End If

        If Me.gFriendlyName Is Nothing Then Me.gFriendlyName = ""
        ' A blank friendly name becomes "(Main)" only when this is the main interface of its own
        ' Z-Wave object, so that the messages below still name it.
        If String.IsNullOrEmpty(Me.gFriendlyName.Trim) And (Me.gZWave.ZWMain.CTRL_Node = Me.CTRL_Node) Then Me.gFriendlyName = "(Main)"

        'Get the network we will try to move to, and check out our options
        Dim NewNetwork As clsZWNetwork_V3dot0 = Nothing
        Try
            NewNetwork = DM.Network_Get_30(MoveToNewNetHID)
        Catch ex As Exception
            NewNetwork = Nothing
        End Try

        If NewNetwork Is Nothing Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & Me.CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the new network could not be found."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        ' Moving to the network the interface already belongs to is rejected by comparing HomeIDs.
        If NewNetwork.HomeID = SourceNetwork.HomeID Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & Me.CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as it is already a part of that network."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If
        ' The target needs its Z-Wave object and a fully initialized main interface, because that
        ' main interface later receives this controller's node and is soft reset.
        If NewNetwork.gZWave Is Nothing Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & Me.CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the new network's Z-Wave class object is not initialized."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If
        If NewNetwork.gZWave.ZWMain Is Nothing Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & Me.CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the new network's MAIN interface is NOTHING."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If
        If Not NewNetwork.gZWave.ZWMain.InitFull Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & Me.CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as the MAIN interface on the new network is not initialized."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        Dim NewZWMain As ZWaveAPI = Nothing
        Dim NewNodeNumber As Byte = 0

        NewZWMain = NewNetwork.gZWave.ZWMain

        ' Any result below 1 counts as a failed search; a positive result is narrowed to a Byte
        ' below and then checked again with InvalidNode.
        Dim NewNode As Short = Find_New_Controller_Node(NewNetwork, Res)
        If NewNode < 1 Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as a search for a node number on the new network failed."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        NewNodeNumber = NewNode

        If ZWave_Utils.InvalidNode(NewNodeNumber) Then
            Res.ErrorString = "Could not move Z-Wave interface " & Me.gFriendlyName & " (" & CTRL_Node.ToString & ") to network " & MoveToNewNetHID & " as a node number on the new network could not be found."
            Util.LogError(Res.ErrorString)
            Res.Result = False
            Return False
        End If

        Util.LogInfo("Erasing " & Me.gFriendlyName & " and setting its new HomeID and Node to " & NewNetwork.HomeID & " and " & NewNodeNumber.ToString & ".", Res)
        If Not Me.EraseController(True, False, False, Res) Then 'force delete myself back to finished erase state, allows me to StoreHomeID
            Res.ErrorString = "<b>Error, failed to send the ERASE CONTROLLER command to " & Me.gFriendlyName & "</b>"
            Res.Result = False
            Return False
        End If
        ' OperationTime is stamped both before and after the 7000 wait, so Res records the time
        ' each stage finished.
        Res.OperationTime = Date.Now

        Util.DoWait(7000)
        Res.OperationTime = Date.Now

        'cleared of my network connection, install my new NODE IN MY MAIN (myself) and my HOMEID FOR MY NETWORK
        FUNC_ID_As = Me.FUNC_ID_ZW_StoreHomeID(NewNetwork.HomeIDRaw, NewNodeNumber)
        OkToRestoreZWaveNetwork = True
        If Not Me.WaitForFinish(FUNC_ID_As, "Synchronize_Interface") Then
            Util.LogError(Me.gFriendlyName & ": Sending controller HomeID and Node information to interface (RNIFCD)")
            Res.ErrorString = "<b>Error, failed to send controller HomeID and Node information to " & Me.gFriendlyName & "</b>"
            Res.Result = False
            Return False
        End If

        'Now, and only NOW, can I contact the other interfaces
        Util.DoWait(4000)

        'reset and find out what main node I am, and if I do have a main node, if it is on the same network
        FUNC_ID_SERIAL_API_SOFT_RESET()
        ' The wait after the soft reset comes before any query, so that GetControllerInfo talks to
        ' the restarted interface.
        Util.DoWait(SOFT_RESET_TIME)

        Dim ControllerInfoStatus As Boolean = False
        ' On Windows a SIGMA_UZB skips this read and counts it as a success, so the retry below is
        ' skipped too. In that case the controller info is first read again at the final
        ' GetControllerInfo call, after synchronization.
        If IsLinux Then
            ControllerInfoStatus = GetControllerInfo(True, True)
        Else
            If Me.gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                ControllerInfoStatus = True 'assume we will figure it out this way, later we process by hand
            Else
                ControllerInfoStatus = GetControllerInfo(True, True)
            End If
        End If
        ' One retry is made after a wait of 1000; a second failure ends the move.
        If Not ControllerInfoStatus Then
            Util.DoWait(1000)
            ControllerInfoStatus = GetControllerInfo(True, True)
        End If

        If Not ControllerInfoStatus Then
            Util.LogError(Me.gFriendlyName & ": Failed to get Controller Info after setting the new network parameters.")
            Res.ErrorString = "<b>Error, Failed to get Controller Info after setting the new network parameters.</b>"
            Res.Result = False
            Return False
        End If

        Dim SelfNode As clsZWaveRoot_3dot0 = Nothing
        Try
            ' Falls back to the local root stored under the controller's current node number when
            ' Root is Nothing. Any exception leaves SelfNode as Nothing, and the registration
            ' below is then skipped.
            SelfNode = Me.Root
            If SelfNode Is Nothing Then SelfNode = Me.LocalRoot(Me.CTRL_Node)
        Catch ex As Exception
        End Try

        If (SelfNode IsNot Nothing) AndAlso (NewZWMain IsNot Nothing) Then
            Try
                ' Failing to add the node is only logged at debug level and the move continues. On
                ' success the target's main interface is soft reset and re-read with
                ' RecheckNetwork and ResetAllNodes both set, so it reloads its node list including
                ' the added controller.
                If Not NewZWMain.Add_Node_to_Installer_Interface(SelfNode) Then
                    Util.LogDebug("Newly Erased Controller (" & Me.gFriendlyName & ") failed to be added to the main interface.")
                    'now, lets soft reset the interface so the controller I have erased will get forced to hail again
                Else
                    NewZWMain.FUNC_ID_SERIAL_API_SOFT_RESET()
                    Util.DoWait(NewZWMain.SOFT_RESET_TIME)

                    NewZWMain.GetControllerInfo(True, True)


                End If
            Catch ex As Exception
            End Try
        End If


        ' Synchronization is the last step that can fail; Res.Result becomes True only after it
        ' succeeds.
        If Not Me.Synchronize_This_Interface_with_Main(Res) Then
            Util.LogError(Me.gFriendlyName & ": Synchronization with the main interface failed.")
            Res.ErrorString = "<b>Error, Synchronization of " & Me.gFriendlyName & " with the main interface failed.</b>"
            Res.Result = False
            Return False
        End If

        Res.Result = True

        ' The result of this final re-read is ignored; the move has already been reported as
        ' successful.
        Me.GetControllerInfo(True, True) ' final  reset

        Util.DoWait(3000)


        'Nodes
        If Me.CTRL_SerialAPIVersion >= 4 Then 'get getcapabilities if we can
            FUNC_ID_As = Nothing
            FUNC_ID_As = Me.FUNC_ID_SERIAL_API_GET_CAPABILITIES()
            Me.WaitForFinish(FUNC_ID_As, "Move_This_To_Network", True)
        End If

        ' Adds this controller to the target's main interface a second time, using the first root
        ' found: the target network's root for the new node, then this interface's Root if its
        ' NodeID matches, then the local root for that node. If none of them exists, nothing is
        ' added.
        If NewZWMain IsNot Nothing Then
            'add myself to my-new-netID's network's installer main interface
            If NewNetwork.ZWRoot(NewNodeNumber) IsNot Nothing Then
                NewZWMain.Add_Node_to_Installer_Interface(NewNetwork.ZWRoot(NewNodeNumber))
            ElseIf (Me.Root IsNot Nothing) AndAlso (Me.Root.NodeID = NewNodeNumber) Then
                NewZWMain.Add_Node_to_Installer_Interface(Me.Root)
            ElseIf Me.LocalRoot(NewNodeNumber) IsNot Nothing Then
                NewZWMain.Add_Node_to_Installer_Interface(Me.LocalRoot(NewNodeNumber))
            End If
        End If

        ' The finished message goes into Res.Status; earlier steps report only through ErrorString
        ' and the logs.
        Res.Status.Add("<b>FINISHED moving interface " & Me.gFriendlyName & ".</b>")
        Return True
    End Function


    Private Sub GetControllerInfo_CheckNodeInMain()
    End Sub

    ''' <summary>
    ''' Requests, in order, the memory ID, the controller capabilities (retried once after 3000 ms),
    ''' the init data, the serial API capabilities when the version is 4 or higher, and the protocol
    ''' info for each known node. It then refreshes the network node list and security.
    ''' RecheckNetwork adds a call to DM.Network_Check_Change, and ResetAllNodes first clears Exists
    ''' on local roots 1 to 232. Returns True only when the required requests are answered.
    ''' </summary>
    Friend Function GetControllerInfo(ByVal RecheckNetwork As Boolean, ByVal ResetAllNodes As Boolean) As Boolean
        'Just FUNC_ID_ZW_GET_... any and all init info.

        ' inCGI is the busy flag that GetControllerInfo_Simple shares. Every path out of the Try,
        ' including the Catch, goes through either the success return or SoftExit, and both clear
        ' this flag again.
        If Not Take_inCGI() Then Return False

        Util.LogDebug(" ")
        Util.LogDebug("PROCEDURE: GetControllerInfo - START")
        Util.LogDebug(" ")

        ' Every call pays this fixed 2000 ms pause while holding the busy flag, including calls
        ' that end early.
        Threading.Thread.Sleep(2000)

        Dim FUNC_ID_As As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim OK As Boolean = False
        Dim Nd As Byte

        Me.GotSOF = False

        Try

            ' Each shutdown check jumps to SoftExit, which clears InitFull and the busy flag.
            If HSPI.mvarShutDown Then GoTo SoftExit

            If Me.initTime = Nothing Then GoTo SoftExit 'if 0, don't do anything

            ' Waits for the frame queue to be created for at most 99 calls of DoWait(20): the loop
            ' ends once i exceeds 98.0 (4.9 × 20).
            If Me.FramesQ Is Nothing Then
                Dim i As Integer = 0
                Do
                    Util.DoWait(20)
                    i += 1
                    If HSPI.mvarShutDown Then GoTo SoftExit
                Loop Until (Me.FramesQ IsNot Nothing) Or i > 4.9 * 20
            End If
            If Me.FramesQ Is Nothing Then GoTo SoftExit

            ' Gives queued frames up to 99 calls of DoWait(10) to drain, then goes on whether or
            ' not the queue is empty.
            If Me.FramesQ.Count > 0 Then
                Dim i As Integer = 0
                Do
                    Util.DoWait(10)
                    If HSPI.mvarShutDown Then GoTo SoftExit
                    i += 1
                Loop Until (Me.FramesQ.Count < 1) Or (i > 4.9 * 20)
            End If

            ' InitFull stays False for the rest of the query, so callers that check it treat the
            ' interface as not initialized until this method succeeds.
            Me.InitFull = False
            Me.GotSOF = False

            Util.LogDebug("PROCEDURE: GetControllerInfo - MEMORY_GET_ID")
            'Get My ID from INTERFACE!
            FUNC_ID_As = FUNC_ID_MEMORY_GET_ID(True)
            ' No retry is made for the memory ID request; a timeout fails the whole read.
            If Not WaitForFinish(FUNC_ID_As, "GetControllerInfo", True) Then
                Util.LogDebug(Me.gFriendlyName & ": The " & Me.gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (1), retrying...")
                Util.LogInfo("Note: Only one system may connect to an Ethernet interface at one time. If 2 systems are connecting to your Z-Wave interface, HomeSeer will not connect.")
                GoTo SoftExit
            End If

            Dim CurrentNetwork As clsZWNetwork_V3dot0 = Nothing
            Dim NetworkStuff As clsZWDataManager.clsZWStuff = Nothing
            Try
                CurrentNetwork = Me.MyNetwork
            Catch ex As Exception
                CurrentNetwork = Nothing
            End Try
            If CurrentNetwork IsNot Nothing Then NetworkStuff = CurrentNetwork.GetStuff

            FUNC_ID_As = FUNC_ID_ZW_GetControllerCapabilities(True)
            ' Capabilities are the only required request that gets a second attempt, after a 3000
            ' ms pause.
            If Not WaitForFinish(FUNC_ID_As, "GetControllerInfo_1", True) Then
                System.Threading.Thread.Sleep(3000)
                FUNC_ID_As = FUNC_ID_ZW_GetControllerCapabilities(True)
                If Not WaitForFinish(FUNC_ID_As, "GetControllerInfo_1", True) Then
                    Util.LogError(Me.gFriendlyName & ": The " & Me.gFriendlyName & " interface did not respond to the request for the controller capabilities - it may be disconnected or malfunctioning (3).")
                    GoTo SoftExit
                End If
            End If

            If ResetAllNodes Then
                ' Nd is a Byte and node IDs run from 1 to 232. An exception on one node is
                ' ignored, so the remaining nodes are still reset.
                For Nd = 1 To 232
                    Try
                        If LocalRoot(Nd) IsNot Nothing Then LocalRoot(Nd).Exists = False
                    Catch ex As Exception
                    End Try
                Next
            End If

            If HSPI.mvarShutDown Then GoTo SoftExit

            Util.LogDebug("PROCEDURE: GetControllerInfo - FUNC_ID_SERIAL_API_GET_INIT_DATA")
            'get All Data Controller knows
            FUNC_ID_As = FUNC_ID_SERIAL_API_GET_INIT_DATA()
            ' A missing init data answer aborts the read, while a missing serial API capabilities
            ' answer below only logs a warning.
            If Not WaitForFinish(FUNC_ID_As, "GetControllerInfo_2") Then
                Util.LogWarning("In Z-Wave init(A), no response getting initialization information.")
                GoTo SoftExit
            End If

            If CTRL_SerialAPIVersion >= 4 Then 'get getcapabilities if we can
                Util.LogDebug("PROCEDURE: GetControllerInfo - FUNC_ID_SERIAL_API_GET_CAPABILITIES")
                FUNC_ID_As = Nothing
                FUNC_ID_As = FUNC_ID_SERIAL_API_GET_CAPABILITIES()
                If Not WaitForFinish(FUNC_ID_As, Me.gFriendlyName & " InitProc", True) Then
                    Util.LogWarning(Me.gFriendlyName & " Warning - no response in time for the CAPABILITIES list for this controller.")
                End If
            End If

            If RecheckNetwork Then
                Try
                    DM.Network_Check_Change()
                Catch ex As Exception
                End Try
            End If

            CurrentNetwork = Nothing
            NetworkStuff = Nothing

            Try
                ' The network is fetched again after the optional network check. The read aborts
                ' if either the network or its GetStuff result is Nothing.
                CurrentNetwork = Me.MyNetwork
            Catch ex As Exception
                CurrentNetwork = Nothing
            End Try
            If CurrentNetwork IsNot Nothing Then NetworkStuff = CurrentNetwork.GetStuff

            If (CurrentNetwork Is Nothing) OrElse (NetworkStuff Is Nothing) Then
                GoTo SoftExit
            End If

            'get all Node Info from Network 
            '---------------------------
            'first just start everyone at the bottom

            Nd = 1
            ' Nd ends at 233, which still fits in a Byte, so the increment never overflows.
            Do
                If HSPI.mvarShutDown Then GoTo SoftExit
                Try
                    ' The controller's own node always gets a local root, preferring the network's
                    ' shared ZWRoot object and otherwise building a new root from the controller
                    ' node and raw HomeID.
                    If Nd = Me.CTRL_Node Then
                        If Me.MyNetwork.ZWRoot(Nd) IsNot Nothing Then
                            If LocalRoot(Nd) Is Nothing Then LocalRoot(Nd) = Me.MyNetwork.ZWRoot(Nd)
                        End If
                        If LocalRoot(Nd) Is Nothing Then LocalRoot(Nd) = New clsZWaveRoot_3dot0(Me.CTRL_Node, Me.CTRL_HomeIDRaw)
                    End If
                Catch ex As Exception
                End Try
                If LocalRoot(Nd) IsNot Nothing Then
                    ' Apart from the controller's own node, only roots with Exists set are
                    ' queried. After a ResetAllNodes pass, that means only nodes whose flag was
                    ' set again after the reset.
                    If LocalRoot(Nd).Exists Or Nd = Me.CTRL_Node Then
                        Util.LogDebug("PROCEDURE: GetControllerInfo - FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO for node " & Nd.ToString)
                        'Get Info on one Node
                        FUNC_ID_As = FUNC_ID_ZW_GetNodeProtocolInfo(Nd, True)

                        ' The result is ignored, so a node that does not answer never fails the
                        ' method.
                        WaitForFinish(FUNC_ID_As, "GetControllerInfo Node=" & Nd.ToString)
                    End If
                End If
                Nd += 1
            Loop Until (Nd > 232)


            ' Errors while refreshing the node list are ignored; the controller read still counts
            ' as complete.
            Try
                CurrentNetwork.UpdateNodeList()
                Dim t As Integer = CurrentNetwork.NodeCount
            Catch ex As Exception
            End Try

            If HSPI.mvarShutDown Then GoTo SoftExit

            'Init the security cc
            If Not gZWave Is Nothing Then
                If Not gZWave.ZWMain Is Nothing Then
                    If gZWave.ZWMain.InitCOM Then

                        If CTRL_SerialAPIVersion > 2 Then
                            'try to get it for 300 series securtiy (500 series uses the actual library )
                            Try
                                Init_ZWSecurity()
                            Catch exc As Exception
                                ' InitFull was cleared above and is set again only after this
                                ' block, so the warning is logged unless something in between sets
                                ' it.
                                If Not Me.InitFull Then
                                    Util.LogWarning(Me.gFriendlyName & ": Z-Wave Security failed Init(A): " & exc.Message)
                                    Util.LogWarning(Me.gFriendlyName & ": Your Z-Wave interface library version could not be determined so HomeSeer attempted to initialize security services for communication with nodes using the secure command class, but was unsuccessful.  Communication with devices using secure command classes will not be successful.")
                                End If
                            End Try
                        End If

                    End If
                End If
            End If

            GetControllerInfo_CheckNodeInMain()

            Util.LogDebug(Me.gFriendlyName & ": PROCEDURE: GetControllerInfo - FINISHED OK")

            ' Reached only when every required request was answered; this is the one place where
            ' the method marks the interface as fully initialized.
            Me.InitFull = True

        Catch ex As Exception
            ' Any unexpected exception is logged at debug level and takes the same SoftExit path
            ' as a failed request.
            Util.LogDebug(Me.gFriendlyName & ": PROCEDURE: GetControllerInfo - FINISHED (ERROR): " & ex.Message)
            GoTo SoftExit
        End Try

        inCGI = False
        Return True

SoftExit:

        ' SoftExit is the common failure exit: it frees the busy flag, clears InitFull and returns
        ' False.
        inCGI = False

        Util.LogDebug(Me.gFriendlyName & ": PROCEDURE: GetControllerInfo - FINISHED (ERROR)")

        Me.InitFull = False

        Return False

    End Function

End Class

End Namespace
