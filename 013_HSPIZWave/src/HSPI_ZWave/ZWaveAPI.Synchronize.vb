' Brings a secondary installer-library Z-Wave interface into line with the network's MAIN
' interface, and picks a free node ID from the network node list. The sync method checks its
' preconditions first. It then walks node IDs 1 to 232 and copies any root node information that
' differs from MAIN onto this interface. Along the way it makes sure this interface's own
' controller node exists in MAIN. A second pass removes failed nodes that this interface still
' holds but MAIN reports as not existing. Finally it soft-resets the interface if anything was
' stored and re-reads controller data. Progress and errors go into the ControllerFunction passed
' in: Status collects messages, and ErrorString and Result report failure.
Imports Microsoft.VisualBasic.CompilerServices
Imports Scheduler
Imports System.Web.Script.Serialization
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Zensys.ZWave.Enums
Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI


    ''' <summary>
    ''' Returns True once both passes and the refresh complete. Every early exit returns False and,
    ''' except the node-information storing failure, also sets Res.Result to False and
    ''' Res.ErrorString. An in-progress failure can leave some nodes already stored or removed,
    ''' because work done before the failure is not undone.
    ''' </summary>
    Friend Function Synchronize_This_Interface_with_Main(ByRef Res As ControllerFunction) As Boolean
        If (Res Is Nothing) Then Return False
        Dim ZW1 As ZWaveAPI = Nothing
        Dim FoundNewInterface As Boolean = False
        Dim Frame1 As Response_Frame_Object = Nothing
        Dim RespKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Net1 As clsZWNetwork_V3dot0
        Dim Root1 As clsZWaveRoot_3dot0
        Dim RootDiff As Boolean
        Dim Sum1 As Integer
        If (gZWave Is Nothing) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the Z-Wave Class Object is invalid."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        If (gZWave.ZWMain Is Nothing) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the network's MAIN interface is invalid."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        ZW1 = gZWave.ZWMain
        ' MAIN must be fully initialized before its LocalRoot table is used as the reference copy
        ' in both passes.
        If (ZW1.InitFull = False) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the MAIN interface is not initialized."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        ' Only an installer-library interface is modified here; any other library type aborts
        ' before anything is sent.
        If (m_LibType <> Zensys.ZWave.Enums.Libraries.inSTALLER) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not an installer library interface and cannot be modified outside of replication."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        If (InitFull = False) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the interface is not in an initialized state."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        Net1 = Nothing
        Try
            ' An exception from MyNetwork is treated the same as a missing network, so the next
            ' check handles both cases.
            Net1 = MyNetwork() 'So we can use capability flags etc from the network
        Catch ex As Exception
            Net1 = Nothing
        End Try
        If (Net1 Is Nothing) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the main network object could not be found."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        If (gFriendlyName Is Nothing) Then gFriendlyName = ""
        ' A blank name on an interface whose controller node matches MAIN's is shown as "(Main)"
        ' in the later messages.
        If (String.IsNullOrEmpty(gFriendlyName.Trim) And gZWave.ZWMain.CTRL_Node = Me.CTRL_Node) Then
            gFriendlyName = "(Main)"
        End If
        ' This check comes after the name fallback, so even this message carries a readable name.
        If (ZW1.Equals(Me)) Then
            Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as it is the MAIN interface and cannot be synchronized with itself."
            LogError(Res.ErrorString, Nothing, "")
            Res.Result = False
            Return False
        End If
        Root1 = Nothing
        RootDiff = False
        Try
            Dim NodeID As Byte = 1
            ' NodeID is a Byte. The last pass sets it to 233, which still fits in a Byte, so the
            ' While test ends the loop without overflow.
            While (NodeID <= 232)
                ' This branch runs only for this interface's own controller node, and only when
                ' MAIN has no existing entry for it. The interface's Root is preferred; its
                ' LocalRoot entry is the fallback. Either is used only when its BasicType is above
                ' 0.
                If (NodeID = CTRL_Node) AndAlso (ZW1.LocalRoot(NodeID) Is Nothing OrElse ZW1.LocalRoot(NodeID).Exists = False) Then
                    'MAIN interface reports that interface (RNIFCD) doesn't exist as a node
                    Dim NewRoot As clsZWaveRoot_3dot0 = Nothing
                    If (Root IsNot Nothing AndAlso Root.BasicType > 0) Then
                        NewRoot = Root
                    ElseIf (LocalRoot(NodeID) IsNot Nothing AndAlso LocalRoot(NodeID).BasicType > 0) Then
                        NewRoot = LocalRoot(NodeID)
                    End If
                    If (NewRoot IsNot Nothing) Then
                        ' If adding fails, MAIN is soft-reset and the add is tried once more after
                        ' SOFT_RESET_TIME plus one extra second. A second failure or an exception
                        ' aborts the whole synchronization. When neither root qualifies, nothing
                        ' is added and the checks below skip the node.
                        If (ZW1.Add_Node_to_Installer_Interface(NewRoot) = True) Then
                            ZW1.LocalRoot(NodeID) = NewRoot
                            GoTo nextnode
                        Else
                            Try
                                ZW1.FUNC_ID_SERIAL_API_SOFT_RESET()
                                DoWait(ZW1.SOFT_RESET_TIME)
                                DoWait(1000)
                                If (ZW1.Add_Node_to_Installer_Interface(NewRoot) = True) Then
                                    ZW1.LocalRoot(NodeID) = NewRoot
                                    GoTo nextnode
                                Else
                                    Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as the node for this interface could not be added to the MAIN interface successfully."
                                    LogError(Res.ErrorString, Res, "#FF0000")
                                    Res.Result = False
                                    Return False
                                End If
                            Catch ex As Exception
                                Res.ErrorString = "Could not synchronize Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") as there was an exception adding the node for this interface to the MAIN interface: " & ex.Message
                                LogError(Res.ErrorString, Res, "#FF0000")
                                Res.Result = False
                                Return False
                            End Try
                        End If
                    End If
                End If
                ' Nodes that MAIN has no entry for, or marks as not existing, are left untouched
                ' on this interface.
                If (ZW1.LocalRoot(NodeID) Is Nothing) Then
                    GoTo nextnode
                End If
                If (ZW1.LocalRoot(NodeID).Exists = False) Then
                    GoTo nextnode
                End If
                ' The six descriptor fields are summed. A MAIN root whose fields are all 0 gives
                ' 0, meaning there is no node information to copy, so the node is skipped.
                Sum1 = 0
                Sum1 += ZW1.LocalRoot(NodeID).Capability
                Sum1 += ZW1.LocalRoot(NodeID).Security
                Sum1 += ZW1.LocalRoot(NodeID).Reserved
                Sum1 += ZW1.LocalRoot(NodeID).BasicType
                Sum1 += ZW1.LocalRoot(NodeID).GenericType
                Sum1 += ZW1.LocalRoot(NodeID).SpecificType
                If (Sum1 = 0) Then
                    GoTo nextnode
                End If
                RootDiff = False
                ' A blank local root is created with MAIN's raw home ID so the field comparison
                ' below has something to compare against.
                If (Me.LocalRoot(NodeID) Is Nothing) Then
                    Me.LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, ZW1.CTRL_HomeIDRaw)
                End If
                ' The comparison stops at the first difference. Existence comes first, then
                ' Capability, Security, BasicType, GenericType and SpecificType. Reserved is not
                ' compared, although it is copied when storing.
                If (ZW1.LocalRoot(NodeID).Exists = True) And (Me.LocalRoot(NodeID).Exists = False) Then
                    RootDiff = True
                ElseIf (ZW1.LocalRoot(NodeID).Capability <> Me.LocalRoot(NodeID).Capability) Then
                    RootDiff = True
                ElseIf (ZW1.LocalRoot(NodeID).Security <> Me.LocalRoot(NodeID).Security) Then
                    RootDiff = True
                ElseIf (ZW1.LocalRoot(NodeID).BasicType <> Me.LocalRoot(NodeID).BasicType) Then
                    RootDiff = True
                ElseIf (ZW1.LocalRoot(NodeID).GenericType <> Me.LocalRoot(NodeID).GenericType) Then
                    RootDiff = True
                ElseIf (ZW1.LocalRoot(NodeID).SpecificType <> Me.LocalRoot(NodeID).SpecificType) Then
                    RootDiff = True
                ElseIf (ZW1.MyNetwork Is Nothing OrElse MyNetwork() Is Nothing) Then
                    RootDiff = True
                Else
                    ' Supported command classes are compared only when both lists exist. The
                    ' comparison is by length, then element by element in order. For example,
                    ' lists of 5 and 6 entries differ, and two equal-length lists with the same
                    ' classes in a different order also differ.
                    If (ZW1.MyNetwork.Classes_Supported(NodeID) IsNot Nothing AndAlso MyNetwork().Classes_Supported(NodeID) IsNot Nothing) Then
                        If (ZW1.MyNetwork.Classes_Supported(NodeID).Length <> MyNetwork().Classes_Supported(NodeID).Length) Then
                            RootDiff = True
                        Else
                            For I As Integer = 0 To ZW1.MyNetwork.Classes_Supported(NodeID).Length - 1
                                If (ZW1.MyNetwork.Classes_Supported(NodeID)(I) <> MyNetwork().Classes_Supported(NodeID)(I)) Then
                                    RootDiff = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    ' Controlled command classes are compared only when the supported lists
                    ' matched. The same length-then-order rule applies.
                    If (RootDiff = False) Then
                        If (ZW1.MyNetwork Is Nothing OrElse MyNetwork() Is Nothing) Then
                            RootDiff = True
                        ElseIf (ZW1.MyNetwork.Classes_Controlled(NodeID) IsNot Nothing AndAlso MyNetwork().Classes_Controlled(NodeID) IsNot Nothing) Then
                            If (ZW1.MyNetwork.Classes_Controlled(NodeID).Length <> MyNetwork().Classes_Controlled(NodeID).Length) Then
                                RootDiff = True
                            Else
                                For I As Integer = 0 To ZW1.MyNetwork.Classes_Controlled(NodeID).Length - 1
                                    If (ZW1.MyNetwork.Classes_Controlled(NodeID)(I) <> MyNetwork().Classes_Controlled(NodeID)(I)) Then
                                        RootDiff = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Identical node information needs no store, so the node is skipped here.
                    If (RootDiff = False) Then GoTo nextnode
                End If
                Try
                    ' Root1 is read again from MAIN and checked again. A missing root, an all-zero
                    ' sum or an exception skips the node instead of aborting the pass.
                    Root1 = ZW1.LocalRoot(NodeID)
                    If (Root1 Is Nothing) Then
                        RootDiff = False
                        GoTo nextnode
                    End If
                    Sum1 = 0
                    Sum1 += Root1.Capability
                    Sum1 += Root1.Security
                    Sum1 += Root1.Reserved
                    Sum1 += Root1.BasicType
                    Sum1 += Root1.GenericType
                    Sum1 += Root1.SpecificType
                    If (Sum1 = 0) Then
                        RootDiff = False
                        GoTo nextnode
                    End If
                Catch ex As Exception
                    RootDiff = False
                    GoTo nextnode
                End Try
                If (RootDiff = False) Then
                    'The Root information compares the same between this interface and the MAIN, so nothing needs to be updated here
                    GoTo nextnode
                End If
                'Root information is different, so store on this interface
                Try
                    ' MAIN's field values are written into this interface's node table.
                    ' FoundNewInterface records that the interface changed, which triggers the
                    ' soft reset after both passes.
                    RespKey = FUNC_ID_ZW_StoreNodeInfo(NodeID, Root1.Capability, Root1.Security, Root1.Reserved, Root1.BasicType, Root1.GenericType, Root1.SpecificType, True)
                    FoundNewInterface = True
                    ' A failed or timed-out store aborts the synchronization. Nodes stored before
                    ' this one stay stored.
                    If (WaitForFinish(RespKey, "Synchronize_Interface_2", False, False) = False) Then
                        LogError(Me.gFriendlyName & ": Sending controller node information for " & NodeID.ToString & " to interface (RNIFCD)", Nothing, "")
                        Res.ErrorString = "<b>Error, failed to send controller node information to " & Me.gFriendlyName & " for node " & NodeID.ToString & "</b>"
                        Res.Status.Add(Res.ErrorString)
                        Res.Result = False
                        Return False
                    End If
                    Res.Status.Add("Sent information for node " & NodeID.ToString & " to " & Me.gFriendlyName & " successfully.")
                    ' A short pause separates consecutive store requests to the interface.
                    DoWait(100)
                Catch ex As Exception
                    LogError(Me.gFriendlyName & ": Exception sending controller node information to interface(" & Erl().ToString & ") (RNIFCD) : " & ex.Message, Nothing, "")
                    Res.ErrorString = "<b>Error, exception sending controller node information to interface " & Me.gFriendlyName & ": </b>" & ex.Message
                    Res.Result = False
                    Return False
                End Try
nextnode:
                NodeID += 1
            End While
        Catch ex As Exception
            ' Any exception not caught inside the first pass ends the synchronization with an
            ' error.
            LogError(Me.gFriendlyName & ": Sending controller node information to interface(" & Erl().ToString & ") (RNIFCD): " & ex.Message, Nothing, "")
            Res.ErrorString = "<b>Error Sending controller node information to interface (RNIFCD): </b>" & ex.Message
            Res.Result = False
            Return False
        End Try

        Dim NeedsRemoval As Boolean = False
        ' Active has indexes 0 to 233, so any node ID passing ValidNode can be marked. It flags
        ' every ID present in MAIN's node list.
        Dim Active(233) As Boolean
        Try
            Dim Nodes() As clsZWaveRoot_3dot0 = Nothing
            Try
                ' An empty node list triggers one refresh of MAIN's controller info, followed by a
                ' second read of the list.
                Nodes = ZW1.MyNetwork.GetNodeList
                If (Nodes Is Nothing OrElse Nodes.Count = 0) Then
                    ZW1.GetControllerInfo_SimpleUpdate(True, 0)
                    Nodes = ZW1.MyNetwork.GetNodeList
                End If
                If (Nodes IsNot Nothing AndAlso Nodes.Count > 0) Then
                    For Each Root1 In Nodes
                        If (Root1 Is Nothing) Then Continue For
                        If (ValidNode(Root1.NodeID) = False) Then Continue For
                        Active(Root1.NodeID) = True
                    Next
                End If
            Catch ex As Exception
                Nodes = Nothing
            End Try
            ' Removal decisions depend on MAIN's node list, so without it the method aborts rather
            ' than guess.
            If (Nodes Is Nothing OrElse Nodes.Count = 0) Then
                Res.ErrorString = "<b>Error, failed to get network node information to synchronize interfaces.</b>"
                LogError(Res.ErrorString, Res, "#FF0000")
                Res.Status.Add(Res.ErrorString)
                Res.Result = False
                Return False
            End If
            Dim NodeID As Byte = 1
            Dim FoundRoot As Boolean
            ' Second pass over IDs 1 to 232. A node becomes a removal candidate only if this
            ' interface has an existing root for it and the ID is in MAIN's node list.
            Do
                NeedsRemoval = False
                FoundRoot = False
                If (Me.LocalRoot(NodeID) Is Nothing) Then
                    GoTo nextnode2
                End If
                If (Active(NodeID) = False) Then
                    GoTo nextnode2
                End If
                If (Me.LocalRoot(NodeID).Exists = False) Then
                    GoTo nextnode2
                End If
                ' Any list entry for this ID marked Exists keeps the node on this interface.
                For I As Integer = 0 To Nodes.Length - 1
                    If (Nodes(I) Is Nothing) Then Continue For
                    If (Nodes(I).NodeID = NodeID) Then
                        If (Nodes(I).Exists = True) Then
                            'Node is set as existing
                            FoundRoot = True
                            Exit For
                        End If
                    End If
                Next
                If (FoundRoot = True) Then
                    'The node exists for this interface in the Main interface, so don't remove from this one
                    GoTo nextnode2
                End If
                ' Removal is needed only when MAIN's own LocalRoot for the ID is missing or marked
                ' not existing.
                If (ZW1.LocalRoot(NodeID) Is Nothing) Then
                    NeedsRemoval = True
                ElseIf (ZW1.LocalRoot(NodeID).Exists = False) Then
                    NeedsRemoval = True
                End If
                If (NeedsRemoval = False) Then
                    GoTo nextnode2
                End If
                'Node needs to be removed from this interface, so remove
                Dim Retried As Boolean = False
Retry_Node_Remove:
                Res.Status.Add("Attempting to remove node " & NodeID.ToString & " from interface: " & Me.gFriendlyName)
                ' A NO OPERATION that gets a response means the device still answers, so it is
                ' kept. Otherwise two more NO OPERATION frames are sent, with their results
                ' ignored, before the failed-node removal request.
                If (App.NO_OPERATION_NO_OPERATION_SET(NodeID, True) = True) Then
                    LogWarning(Me.gFriendlyName & ": Node " & NodeID.ToString & " does not exist in the main network and received a response to a NULL OPERATION from interface: " & Me.gFriendlyName & ", thus it is not being removed.", Nothing, "")
                    Res.Status.Add("<b>Warning, Node " & NodeID.ToString & " does not exist in the main interface and received a response to a NULL OPERATION from interface: " & Me.gFriendlyName & ", thus it is not being removed.")
                Else
                    App.NO_OPERATION_NO_OPERATION_SET(NodeID, True)
                    App.NO_OPERATION_NO_OPERATION_SET(NodeID, True)
                    ' The status used below comes from the stored response frame, or is
                    ' FAILURE_Unknown when no frame is stored. The value set on a failed wait is
                    ' replaced by this step.
                    Dim Result1 As ZW_ControllerConst.REMOVE_FAILED_NODE_Status = ZW_ControllerConst.REMOVE_FAILED_NODE_Status._Undefined_
                    RespKey = Nothing
                    RespKey = FUNC_ID_ZW_RemoveFailedNode(NodeID)
                    If (WaitForFinish(RespKey, "Synchronize_Interface of " & Me.gFriendlyName, False, False) = True) Then
                        'We got a response
                    Else
                        Result1 = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_NOT_REMOVED
                    End If
                    Frame1 = Nothing
                    Frame1 = Response(RespKey)
                    If (Frame1 Is Nothing) Then
                        Result1 = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.FAILURE_Unknown
                    Else
                        Result1 = Frame1.StatusReturn.REMOVE_FAILED_NODE_Status
                    End If
                    ' Each outcome is only logged and added to Status; none of them aborts the
                    ' synchronization.
                    If (Result1 = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_NODE_OK) Then
                        LogWarning("Node " & NodeID.ToString & " Could not be removed from " & Me.gFriendlyName & " as it reports that it is operational. Does the device still exist in the network?", Nothing, "")
                        Res.Status.Add("<b>Node " & NodeID.ToString & " Could not be removed from " & Me.gFriendlyName & " as it reports that it is operational. Does the device still exist in the network?</b>")
                    ElseIf (Result1 = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_NOT_REMOVED) Then
                        'Though the main interface reports it is not valid in the network, dont remove it (or allow the node to be replaced), as it may just be that the device should be
                        'replaced instead and NOT removed from the network.

                        Dim ST1 As String = Me.gFriendlyName & ": Node " & NodeID.ToString & " does not exist in the main interface and failed to be removed from interface: " & Me.gFriendlyName & ". Does the device still exist in the network?"
                        LogWarning(ST1, Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & NodeID.ToString & " does not exist in the main interface and failed to be removed from interface: " & Me.gFriendlyName & ". Does the device still exist in the network?</b>")
                    ElseIf (Result1 = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REMOVED) Then
                        LogInfo(Me.gFriendlyName & ": Node " & NodeID.ToString & " was removed from interface " & Me.gFriendlyName, Nothing, "")
                        Res.Status.Add("Node " & NodeID.ToString & " was removed from interface " & Me.gFriendlyName)
                    ElseIf (CInt(Result1) = 99) Then
                        LogWarning(Me.gFriendlyName & ": Warning, Node " & NodeID.ToString & " was attempted to be removed from interface " & Me.gFriendlyName & ", and received an unknown result: " & Result1.ToString & ", which indicates the controller is in a bad state - restarting the controller and will try again.", Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & NodeID.ToString & " was attempted to be removed from interface " & Me.gFriendlyName & ", and received an unknown result: " & Result1.ToString & ", which indicates the controller is in a bad state - restarting the controller and will try again.</b>")
                        If (Retried = True) Then GoTo nextnode2
                        Retried = True
                        'As a remedy, since these SiGMA calls may not work correctly while the controller is busy, do a soft reset and then re-attempt node removal
                        FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(SOFT_RESET_TIME)
                        GoTo Retry_Node_Remove
                    Else
                        LogWarning(Me.gFriendlyName & ": Warning, Node " & NodeID.ToString & " was attempted to be removed from interface " & Me.gFriendlyName & ", and received an unknown result: " & Result1.ToString, Nothing, "")
                        Res.Status.Add("<b>Warning, Node " & NodeID.ToString & " was attempted to be removed from interface " & Me.gFriendlyName & ", and received an unknown result: " & Result1.ToString & "</b>")
                    End If
                End If
nextnode2:
                NodeID += 1
            Loop While (NodeID <= 232)
        Catch ex As Exception
            ' Any exception in the removal pass ends the synchronization with an error.
            LogError(Me.gFriendlyName & ": Checking " & gFriendlyName & " for nodes to be removed(" & Erl().ToString & "): " & ex.Message, Nothing, "")
            Res.ErrorString = "<b>Error Checking " & gFriendlyName & " for nodes to be removed: </b>" & ex.Message
            Res.Result = False
            Return False
        End Try

        ' A soft reset is done only when at least one node's information was stored, after a 2
        ' second pause.
        If (FoundNewInterface = True) Then
            DoWait(2000)
            Res.Status.Add("Interface " & gFriendlyName & " is being restarted... Please wait.")
            FUNC_ID_SERIAL_API_SOFT_RESET()
            DoWait(Me.SOFT_RESET_TIME)
        Else
            Res.Status.Add("Interface " & gFriendlyName & " was not changed and does not need to be restarted.")
        End If
        Res.Status.Add("Retrieving controller data from interface " & gFriendlyName & "... Please wait.")
        ' On Linux the controller data is always re-read. On Windows it is skipped only after a
        ' change on a SIGMA_UZB model.
        If (Globals.IsLinux) Then
            GetControllerInfo(False, True)
        Else
            If (FoundNewInterface = True) AndAlso (gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB) Then
                'Skip this, because it screws up the interface sometimes on Windows (leaving dead nodes ID's in the memory of the controller), so we don't want to call this again (or let it after this point)
            Else
                GetControllerInfo(False, True)
            End If
        End If
        DoWait(1000)
        ' Capabilities are requested only from interfaces reporting serial API version 4 or
        ' higher, and the method waits for the reply before finishing.
        If (Me.CTRL_SerialAPIVersion >= 4) Then RespKey = Me.FUNC_ID_SERIAL_API_GET_CAPABILITIES : Me.WaitForFinish(RespKey, "Sync_This_With_Main", True, False)
        Res.Status.Add("<b>FINISHED Synchronizing interface " & gFriendlyName & ".</b>")
        Return True
    End Function

    ''' <summary>
    ''' Returns the first ID from 1 to 232 that meets three conditions: it is not a controller
    ''' interface, it has no existing root in ThisNet, and it is absent from the node list. For
    ''' example, with IDs 1 to 3 in the list and no root for ID 4, it returns 4. It returns -1 on a
    ''' failed precondition, when no ID is free, or on an exception; the Int16 return type leaves
    ''' room for this -1.
    ''' </summary>
    Private Function Find_New_Controller_Node(ByRef ThisNet As clsZWNetwork_V3dot0, ByRef Res As ControllerFunction) As Int16
        'Queries the MAIN network for the NodeList.  It will act on this information if the ZW_GetControllerNodeInfo fails to return an available Node ID.
        Try
            If (ThisNet Is Nothing) Then Return -1
            If (ThisNet.gZWave Is Nothing) Then Return -1
            If (ThisNet.gZWave.ZWMain Is Nothing) Then Return -1
            Dim ZW1 As ZWaveAPI = ThisNet.gZWave.ZWMain
            If (ZW1.InitFull = False) Then Return -1
            Dim Nodes() As clsZWaveRoot_3dot0 = Nothing
            Nodes = ThisNet.GetNodeList
            If (Nodes Is Nothing OrElse Nodes.Count = 0) Then
                ' The refresh goes through MAIN, but the list is then read again from ThisNet. If
                ' it is still empty, no ID can be chosen.
                ZW1.GetControllerInfo_SimpleUpdate(True, 0)
                Nodes = ThisNet.GetNodeList
                If (Nodes Is Nothing OrElse Nodes.Count = 0) Then Return -1
            End If
            Dim Active(233) As Boolean
            For Each Root1 As clsZWaveRoot_3dot0 In Nodes
                If (Root1 Is Nothing) Then Continue For
                If (ValidNode(Root1.NodeID) = False) Then Continue For
                Active(Root1.NodeID) = True
            Next
            For Node As Byte = 1 To 232
                ' The controller-interface and existing-root checks run before the node-list
                ' check, so an ID must pass all three to be returned.
                If (ThisNet.gZWave.IsControllerInterface(Node)) Then Continue For
                If (ThisNet.ZWRoot(Node) IsNot Nothing) Then
                    If (ThisNet.ZWRoot(Node).Exists) Then Continue For
                End If
                If (Active(Node)) Then Continue For
                Return Node
            Next
        Catch ex As Exception
            ' Exceptions are logged into Res and fall through to the -1 result.
            LogError("Exception looking for an available node ID: " & ex.Message, Res, "#FF0000")
        End Try
        Return -1
    End Function

End Class
End Namespace
