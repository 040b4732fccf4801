' Defines enums for Z-Wave region codes, NVM backup operations and security header types. It also
' holds the worker routine of clsAddRemReplicate, which drives add, remove, controller-change and
' learn-mode operations against the controller API. MainProc first checks that Operation, and the
' mode field that operation uses, are defined enum values, and sets ProcError and returns on the
' first bad value. It then calls the matching FUNC_ID_ method on mvarAPI, waits through
' WaitForFinish, and reads the response stored in mvarAPI.Response under the key it got back.
' Abort operations reuse the OpRet and OpResponse fields left by an earlier start to mark the
' response aborted and end the protocol, so results live in fields rather than return values.
Imports System
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Threading.Thread
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.IO.Ports
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums


Namespace HSPI_ZWave
Partial Class ZWaveAPI
#Region "Enums"

    ''' <summary>
    ''' Values are not contiguous: they run 0 to 8, then jump to 32 and 33, so a cast from a raw
    ''' number can land on no member.
    ''' </summary>
    Public Enum ZW_REGION
        EU = 0
        US = 1
        Australia = 2
        Hong_Kong = 3
        Malaysia = 4
        India = 5
        Israel = 6
        Russia = 7
        China = 8
        Japan = 32
        Korea = 33
    End Enum

    ''' <summary>
    ''' Declared As Byte so each value fits one byte; the members are listed out of numeric order
    ''' but cover 0 through 3.
    ''' </summary>
    Public Enum NVM_BACKUP_OPERATION As Byte
        NVM_OPEN = &H0
        NVM_CLOSE = &H3
        NVM_WRITE = &H2
        NVM_READ = &H1
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a default-initialised value of this type (0) matches no member.
    ''' </summary>
    Friend Enum SecurityHeaderType
        Nonce_Request = 1
        Nonce = 2
        Message = 3
        Message_with_NReq = 4
    End Enum

#End Region

#Region "Instance Classes"

    Friend Partial Class clsAddRemReplicate

        ''' <summary>
        ''' Members are numbered from 0 in declaration order, so _Unset_ is 9 and an unassigned
        ''' field of this type reads as Add_Node_to_Network; _Unset_ only marks "not chosen" where
        ''' it is assigned explicitly.
        ''' </summary>
        Public Enum eAddRemRep_Op
            Add_Node_to_Network
            Add_Node_to_Network_ABORT
            Remove_Node_from_Network
            Remove_Node_from_Network_ABORT
            Add_Node_to_Network_Replicate_Send
            Controller_Change_Replicate_Send_Shift_Primary
            Controller_Change_Replicate_Send_Shift_Primary_ABORT

            'Set_Learn_Replicate_Receive, uses modes and sides. See LEARN_MODE_Mode for details.
            Set_Learn_Replicate_Receive
            Set_Learn_Replicate_Receive_ABORT
            _Unset_
        End Enum


        '
        'FINISH_PROTOCOL
        '
        '###REPLICATE_SEND
        '$1 = mode and 0x0F If this is set to 0x05 (ADD_NODE_ANY), the controller will search for a node to include. If set to 0x01 (ADD_NODE_SLAVE), the controller will search for a new slave to include. If set to 0x03 (ADD_NODE_CONTROLLER), the controller will search for a new master to include. Otherwise, the include controller will be disabled.
        '$2 = $MY_NODE_ID
        '###ENDNODE
        '
        '###REMOVE_SEND
        '$1 = mode Whether the controller is in inclusion or exclusion mode.
        '$2 = $MY_NODE_ID 
        '
        '
        '

        Private Sub MainProc()

            ' Registration happens before any check, so it also takes place on every early exit
            ' below.
            Util.ManagedThreadAdd(MainProcThread)

            ' An explicit _Unset_ is rejected before the range check.
            If Me.Operation = eAddRemRep_Op._Unset_ Then
                ProcError = True
                Exit Sub
            End If

            ' Guards against integers cast into the enum that name no member, such as 10.
            If System.Enum.IsDefined(GetType(eAddRemRep_Op), Me.Operation) = False Then
                ProcError = True
                Exit Sub
            End If

            ' Each start operation requires its own mode field to be a defined member of the
            ' matching ZW_ControllerConst enum; the ABORT operations need no mode.
            Select Case Operation
                Case eAddRemRep_Op.Add_Node_to_Network, eAddRemRep_Op.Add_Node_to_Network_Replicate_Send
                    If System.Enum.IsDefined(GetType(ZW_ControllerConst.ADD_NODE_NETWORK_mode), Me.mvarANNmode) = False Then
                        ProcError = True
                        Exit Sub
                    End If
                Case eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary
                    If System.Enum.IsDefined(GetType(ZW_ControllerConst.CONTROLLER_CHANGE_mode), Me.mvarCCmode) = False Then
                        ProcError = True
                        Exit Sub
                    End If
                Case eAddRemRep_Op.Remove_Node_from_Network
                    If System.Enum.IsDefined(GetType(ZW_ControllerConst.REMOVE_NODE_NETWORK_mode), Me.mvarRNNmode) = False Then
                        ProcError = True
                        Exit Sub
                    End If
                Case eAddRemRep_Op.Set_Learn_Replicate_Receive
                    If System.Enum.IsDefined(GetType(ZW_ControllerConst.LEARN_MODE_Mode), Me.mvarSLmode) = False Then
                        ProcError = True
                        Exit Sub
                    End If
                Case eAddRemRep_Op.Add_Node_to_Network_ABORT, eAddRemRep_Op.Remove_Node_from_Network_ABORT, eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary_ABORT, eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                    'no other params needed
                Case Else
                    ProcError = True
                    Exit Sub
            End Select

            Dim doRelease As Boolean = False

            ' This method never clears ProcError, so a True left in the field from before the call
            ' also stops the work here.
            If ProcError = True Then
                Exit Sub
            End If

            Select Case Operation
                ' OpRet still holds the key from the earlier Remove start, so the aborted flag is
                ' written back to the entry that start created before the remove protocol is
                ' terminated.
                Case eAddRemRep_Op.Remove_Node_from_Network_ABORT
                    If Not (OpResponse Is Nothing) Then
                        OpResponse.Error_Abort = True
                        Me.mvarAPI.Response.Item(OpRet) = OpResponse
                    End If
                    mvarAPI.RemoveProtocolTerminate()
                    doRelease = True
                Case eAddRemRep_Op.Remove_Node_from_Network
                    ' OpRet carries FuncID and SendID and is the key used to look up the reply in
                    ' mvarAPI.Response.
                    OpRet = mvarAPI.FUNC_ID_ZW_RemoveNodeFromNetwork()

                    ' A FuncID that is not a defined FUNC member counts as a failed start.
                    If System.Enum.IsDefined(GetType(FUNC), OpRet.FuncID) = False Then
                        ProcError = True
                        Exit Sub
                    End If

                    ' Waits twice: first a wait labelled START whose last flag is True, then the
                    ' final wait; only the second result goes into Finished.
                    mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/REMOVE_NODE -- START", True, True)
                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/REMOVE_NODE", True, False)
                    OpResponse = mvarAPI.Response.Item(OpRet)

                    ' A missing entry under the OpRet key is treated as an error and leaves
                    ' OpResponse Nothing.
                    If OpResponse Is Nothing Then
                        ProcError = True
                        Exit Sub
                    End If

                    If OpResponse.Error_Abort = True Then
                        doRelease = False
                    Else
                        doRelease = True
                    End If


                Case eAddRemRep_Op.Add_Node_to_Network_ABORT
                    ' SendID is picked in this order: OpRet if it came from
                    ' ZW_ADD_NODE_TO_NETWORK, else OpResponse if that did, else FinishFuncID. For
                    ' example, OpRet from another function and OpResponse from add-node with
                    ' SendID 5 gives 5.
                    Dim SendID As Byte = Me.FinishFuncID

                    If OpRet.FuncID = FUNC.ZW_ADD_NODE_TO_NETWORK Then
                        SendID = OpRet.SendID
                    Else
                        'there is always a response (at least txstatus), but no way to iniate until putative response above
                        If OpResponse IsNot Nothing Then
                            If OpResponse.FuncID = FUNC.ZW_ADD_NODE_TO_NETWORK Then
                                SendID = OpResponse.SendID
                            End If
                        End If
                    End If

                    ' Any nonzero SendID forces mvarFinishProtocol on; zero leaves the field at
                    ' whatever value it already had.
                    If SendID > 0 Then
                        mvarFinishProtocol = True
                    End If

                    If mvarFinishProtocol = True Then
                        ' Finishes the chosen send, then pauses 2000 ms before the fixed finish
                        ' for id 1 below.
                        mvarAPI.AddProtocolWaitForFinish(SendID)
                        Util.DoWait(2000)
                    End If

                    'add/remove always increments the NodeIDBase by 1 and sends just that node
                    mvarAPI.AddProtocolWaitForFinish(1)

                    doRelease = True


                Case eAddRemRep_Op.Add_Node_to_Network, eAddRemRep_Op.Add_Node_to_Network_Replicate_Send

                    ' Same start/wait/lookup pattern as removal, but with a single wait.
                    OpRet = mvarAPI.FUNC_ID_ZW_AddNodeToNetwork()

                    If System.Enum.IsDefined(GetType(FUNC), OpRet.FuncID) = False Then
                        ProcError = True
                        Exit Sub
                    End If
                    '

                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/ADD_NODE", True, False)
                    OpResponse = mvarAPI.Response.Item(OpRet)

                    If OpResponse Is Nothing Then
                        ProcError = True
                        Exit Sub
                    End If

                    If OpResponse.Error_Abort = True Then
                        doRelease = False
                    Else
                        doRelease = True
                    End If

                    If doRelease = True Then
                        ' Saves the new node only when status is DONE, NewRoot is still empty and
                        ' a class list arrived, so only the first completed node is kept.
                        If OpResponse.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                            If Me.NewRoot Is Nothing Then
                                If OpResponse.ADD_NODE_Classes IsNot Nothing Then
                                    SaveNewRoot(OpResponse)
                                End If
                            End If
                        End If
                    End If

                    ' Runs on every path that got this far, including an aborted response.
                    mvarAPI.AddProtocolTerminate()

                Case eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary

                    ' Starts a controller change; its response is checked the same way as for
                    ' add-node.
                    OpRet = mvarAPI.FUNC_ID_ZW_ControllerChange()

                    If System.Enum.IsDefined(GetType(FUNC), OpRet.FuncID) = False Then
                        ProcError = True
                        Exit Sub
                    End If

                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/CONTROLLER_CHANGE", True, False)
                    OpResponse = mvarAPI.Response.Item(OpRet)

                    If OpResponse Is Nothing Then
                        ProcError = True
                        Exit Sub
                    End If

                    If OpResponse.Error_Abort = True Then
                        doRelease = False
                    Else
                        doRelease = True
                    End If

                    If doRelease = True Then
                        ' A protocol-done status with a nonzero node ID saves even if NewRoot is
                        ' already set; the add-node DONE status in the ElseIf saves only while
                        ' NewRoot is empty.
                        If OpResponse.Error_Abort = False AndAlso OpResponse.StatusReturn.CONTROLLER_CHANGE_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE Then
                            If OpResponse.StatusReturn.CONTROLLER_CHANGE_NodeID > 0 Then
                                If OpResponse.ADD_NODE_Classes IsNot Nothing Then
                                    SaveNewRoot(OpResponse)
                                End If
                            End If
                        ElseIf OpResponse.Error_Abort = False AndAlso OpResponse.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
                            If Me.NewRoot Is Nothing Then
                                If OpResponse.ADD_NODE_Classes IsNot Nothing Then
                                    SaveNewRoot(OpResponse)
                                End If
                            End If
                        End If
                    End If

                    mvarAPI.AddProtocolTerminate()


                Case eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary_ABORT

                    Dim SendID As Byte
                    ' FinishFuncID is the fallback SendID, used only when there is no stored
                    ' response and OpRet did not come from ZW_CONTROLLER_CHANGE.
                    SendID = Me.FinishFuncID

                    ' A stored response is marked aborted, stored again under the key built from
                    ' its own FuncID and SendID, and its SendID is the one waited on.
                    If Not (OpResponse Is Nothing) Then
                        OpResponse.Error_Abort = True
                        mvarAPI.Response(ResponseKey(OpResponse.FuncID, OpResponse.SendID)) = OpResponse
                        mvarAPI.ControllerChangeProtocolWaitForFinish(OpResponse.SendID)
                    Else
                        If OpRet.FuncID = FUNC.ZW_CONTROLLER_CHANGE Then
                            mvarAPI.ControllerChangeProtocolWaitForFinish(OpRet.SendID)
                        Else
                            mvarAPI.ControllerChangeProtocolWaitForFinish(SendID)
                        End If
                    End If

                    ' A 500 ms pause separates the finish wait from terminating the
                    ' controller-change protocol.
                    Util.DoWait(500)
                    mvarAPI.ControllerChangeProtocolTerminate()
                    doRelease = True
                Case eAddRemRep_Op.Set_Learn_Replicate_Receive

                    ' Learn mode is started with the mode checked earlier in mvarSLmode.
                    OpRet = mvarAPI.FUNC_ID_ZW_SetLearnMode(mvarSLmode)

                    If System.Enum.IsDefined(GetType(FUNC), OpRet.FuncID) = False Then
                        ProcError = True
                        Exit Sub
                    End If


                    Finished = mvarAPI.WaitForFinish(OpRet, "clsAddRemReplicate/MainProc/SET_LEARN", True, False)
                    OpResponse = mvarAPI.Response.Item(OpRet)

                    If OpResponse Is Nothing Then
                        ProcError = True
                        Exit Sub
                    End If

                    If OpResponse.Error_Abort = True Then
                        doRelease = False
                    Else
                        doRelease = True
                    End If

                    If doRelease = True Then
                        ' On LEARN_MODE_DONE the status passes through RECEIVE_APP_INFO and ends
                        ' as STARTED; any other status also gives STARTED, and an aborted response
                        ' gives REPLICATION_ERROR.
                        If OpResponse.Error_Abort = False AndAlso OpResponse.StatusReturn.LEARN_MODE_Status = ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE Then
                            ' The node data is saved only with a nonzero assigned node ID and a
                            ' class list present.
                            If OpResponse.StatusReturn.SET_LEARN_MODE_NodeID > 0 Then
                                If OpResponse.ADD_NODE_Classes IsNot Nothing Then
                                    SaveNewRoot(OpResponse)
                                End If
                            End If

                            mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO
                            mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                        Else
                            mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
                        End If
                    Else
                        mvarAPI.m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_ERROR
                    End If


                Case eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT
                    ' Like the remove abort, but the aborted response is stored under a key built
                    ' from its own FuncID and SendID rather than under OpRet.
                    If Not (OpResponse Is Nothing) Then
                        OpResponse.Error_Abort = True
                        mvarAPI.Response(ResponseKey(OpResponse.FuncID, OpResponse.SendID)) = OpResponse
                    End If
                    mvarAPI.LearnModeProtocolTerminate()
                    doRelease = True

            End Select

        End Sub

    End Class

#End Region


End Class
End Namespace
