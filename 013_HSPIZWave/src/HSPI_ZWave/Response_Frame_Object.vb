Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
''' <summary>
''' One Serial API request and what came back for it: the frame sent, the response or callback
''' frame, and its status. ZWaveAPI keeps it in Response under its function and callback id until
''' the caller has read it.
''' </summary>
<Serializable()> Friend Class Response_Frame_Object
    Friend FuncID As FUNC
    Friend SendID As Byte
    Friend Outgoing() As Byte
    Friend OutgoingLen As Integer
    ''' <summary>The last frame received for this request, from its length byte on.</summary>
    Friend Frame() As Byte
    Friend StatusBytes() As Byte
    Friend StatusReturn As New StatusReturn
    Friend Node_Affected As Byte
    Friend Command As Zensys.ZWave.CommandClasses.Types
    ''' <summary>Milliseconds to wait for completion; set by ZWaveAPI for each function.</summary>
    Friend FuncTimeout As Integer
    Friend SendMultiCount As Integer
    Private mvarStarted As Boolean
    Private StartedAt As Date
    Friend Received As Boolean
    Friend Complete As Boolean
    Friend Error_Abort As Boolean

    ''' <summary>Set when the request goes to the controller; Runtime counts from then.</summary>
    Friend Property Started As Boolean
        Get
            Return mvarStarted
        End Get
        Set(value As Boolean)
            If value AndAlso Not mvarStarted Then StartedAt = Date.Now
            mvarStarted = value
        End Set
    End Property

    Friend ReadOnly Property Runtime As TimeSpan
        Get
            If Not mvarStarted Then Return TimeSpan.Zero
            Return Date.Now.Subtract(StartedAt)
        End Get
    End Property

    ''' <summary>
    ''' The command classes of the node that an add node callback reported: StatusBytes holds its
    ''' node information (basic, generic and specific class, then the classes). Nothing when there
    ''' are none.
    ''' </summary>
    Friend ReadOnly Property ADD_NODE_Classes As Byte()
        Get
            If StatusBytes Is Nothing OrElse StatusBytes.Length < 4 Then Return Nothing
            Return StatusBytes.Skip(3).ToArray
        End Get
    End Property
End Class

''' <summary>
''' The status of a request: Status is the callback's status byte, Retrn the response's return
''' byte, SetNode a node the frame names and SetBytes its data; the named members read them as
''' each function defines them.
''' </summary>
<Serializable()> Friend Class StatusReturn
    Private mvarStatus As Byte
    Friend StatusSet As Boolean
    Friend Retrn As Byte
    Friend SetNode As Byte
    Friend SetBytes() As Byte
    Friend CONTROLLER_CHANGE_Adding_Controller As Boolean
    Friend ADD_NODE_NETWORK_Adding_Controller As Boolean
    Friend ADD_NODE_NETWORK_Adding_Slave As Boolean
    Friend REMOVE_NODE_NETWORK_Removing_Controller As Boolean
    Friend REMOVE_NODE_NETWORK_Removing_Slave As Boolean
    Friend GET_LAST_WORKING_ROUTE_ReturnBytes() As Byte
    Friend SET_LAST_WORKING_ROUTE_ReturnBytes() As Byte

    Friend Property Status As Byte
        Get
            Return mvarStatus
        End Get
        Set(value As Byte)
            mvarStatus = value
            StatusSet = True
        End Set
    End Property

    Friend ReadOnly Property SEND_DATA_Status As ZW_ControllerConst.SEND_DATA_Status
        Get
            Return CType(Status, ZW_ControllerConst.SEND_DATA_Status)
        End Get
    End Property
    Friend ReadOnly Property SEND_DATA_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property ADD_NODE_NETWORK_Status As ZW_ControllerConst.ADD_NODE_NETWORK_Status
        Get
            Return CType(Status, ZW_ControllerConst.ADD_NODE_NETWORK_Status)
        End Get
    End Property
    Friend ReadOnly Property ADD_NODE_NETWORK_NodeID As Byte
        Get
            Return SetNode
        End Get
    End Property
    Friend ReadOnly Property REMOVE_NODE_NETWORK_Status As ZW_ControllerConst.REMOVE_NODE_NETWORK_Status
        Get
            Return CType(Status, ZW_ControllerConst.REMOVE_NODE_NETWORK_Status)
        End Get
    End Property
    Friend ReadOnly Property REMOVE_NODE_NETWORK_NodeID As Byte
        Get
            Return SetNode
        End Get
    End Property
    Friend ReadOnly Property CONTROLLER_CHANGE_Status As ZW_ControllerConst.ADD_NODE_NETWORK_Status
        Get
            Return CType(Status, ZW_ControllerConst.ADD_NODE_NETWORK_Status)
        End Get
    End Property
    Friend ReadOnly Property CONTROLLER_CHANGE_NodeID As Byte
        Get
            Return SetNode
        End Get
    End Property
    Friend ReadOnly Property LEARN_MODE_Status As ZW_ControllerConst.LEARN_MODE_Status
        Get
            Return CType(Status, ZW_ControllerConst.LEARN_MODE_Status)
        End Get
    End Property
    Friend ReadOnly Property SET_LEARN_MODE_NodeID As Byte
        Get
            Return SetNode
        End Get
    End Property
    Friend ReadOnly Property REQUEST_NODE_NEIGHBOR_UPDATE_status As ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status
        Get
            Return CType(Status, ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status)
        End Get
    End Property
    Friend ReadOnly Property REQUEST_NETWORK_UPDATE_Status As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status
        Get
            Return CType(Status, ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status)
        End Get
    End Property
    Friend ReadOnly Property REQUEST_NETWORK_UPDATE_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property REMOVE_FAILED_NODE_Status As ZW_ControllerConst.REMOVE_FAILED_NODE_Status
        Get
            Return CType(Status, ZW_ControllerConst.REMOVE_FAILED_NODE_Status)
        End Get
    End Property
    Friend ReadOnly Property REMOVE_FAILED_NODE_Return As ZW_ControllerConst.REMOVE_FAILED_NODE_return
        Get
            Return CType(Retrn, ZW_ControllerConst.REMOVE_FAILED_NODE_return)
        End Get
    End Property
    Friend ReadOnly Property STORE_NODE_INFO_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property ASSIGN_RETURN_ROUTE_Status As ZW_ControllerConst.SEND_DATA_Status
        Get
            Return CType(Status, ZW_ControllerConst.SEND_DATA_Status)
        End Get
    End Property
    Friend ReadOnly Property ASSIGN_RETURN_ROUTE_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property DELETE_RETURN_ROUTE_Status As ZW_ControllerConst.SEND_DATA_Status
        Get
            Return CType(Status, ZW_ControllerConst.SEND_DATA_Status)
        End Get
    End Property
    Friend ReadOnly Property DELETE_RETURN_ROUTE_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property SET_SUC_NODEID_Status As ZW_ControllerConst.SET_SUC_NODEID_Status
        Get
            Return CType(Status, ZW_ControllerConst.SET_SUC_NODEID_Status)
        End Get
    End Property
    Friend ReadOnly Property SET_SUC_NODEID_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property SendSUCID_Status As ZW_ControllerConst.SEND_DATA_Status
        Get
            Return CType(Status, ZW_ControllerConst.SEND_DATA_Status)
        End Get
    End Property
    Friend ReadOnly Property SendSUCID_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    ''' <summary>The number of random bytes the response holds.</summary>
    Friend ReadOnly Property GET_RANDOM_Status As Byte
        Get
            Return Status
        End Get
    End Property
    Friend ReadOnly Property GET_RANDOM_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property GET_NEIGHBOR_COUNT_Return As ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return
        Get
            Return CType(Retrn, ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return)
        End Get
    End Property
    Friend ReadOnly Property ARE_NODES_NEIGHBOURS_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property IS_FAILED_NODE_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property IS_NODE_WITHIN_DIRECT_RANGE_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property REQUEST_NODE_INFO_Return As Boolean
        Get
            Return Retrn <> 0
        End Get
    End Property
    Friend ReadOnly Property GET_SUC_NODE_ID_Node As Byte
        Get
            Return Retrn
        End Get
    End Property
    Friend ReadOnly Property RF_POWER_LEVEL_GET_Return As Byte
        Get
            Return Retrn
        End Get
    End Property
    Friend ReadOnly Property RF_REGION_GET_Return As Byte
        Get
            Return Retrn
        End Get
    End Property
    ''' <summary>The response holds node id, return value, four repeaters and the speed.</summary>
    Friend ReadOnly Property GET_LAST_WORKING_ROUTE_Return As Boolean
        Get
            Return GET_LAST_WORKING_ROUTE_ReturnBytes IsNot Nothing AndAlso GET_LAST_WORKING_ROUTE_ReturnBytes.Length > 1 AndAlso GET_LAST_WORKING_ROUTE_ReturnBytes(1) <> 0
        End Get
    End Property
    Friend ReadOnly Property GET_LAST_WORKING_ROUTE_Route As Byte()
        Get
            Return GET_LAST_WORKING_ROUTE_ReturnBytes
        End Get
    End Property
    ''' <summary>The response holds the node id, then the return value.</summary>
    Friend ReadOnly Property SET_LAST_WORKING_ROUTE_Node As Byte
        Get
            If SET_LAST_WORKING_ROUTE_ReturnBytes Is Nothing OrElse SET_LAST_WORKING_ROUTE_ReturnBytes.Length < 1 Then Return 0
            Return SET_LAST_WORKING_ROUTE_ReturnBytes(0)
        End Get
    End Property
    Friend ReadOnly Property SET_LAST_WORKING_ROUTE_Return As Boolean
        Get
            Return SET_LAST_WORKING_ROUTE_ReturnBytes IsNot Nothing AndAlso SET_LAST_WORKING_ROUTE_ReturnBytes.Length > 1 AndAlso SET_LAST_WORKING_ROUTE_ReturnBytes(1) <> 0
        End Get
    End Property
End Class

''' <summary>
''' The requests waiting for an answer, by function id and callback id. Reading a key that is
''' not there gives Nothing; all access is locked, as the receive and send threads share it.
''' </summary>
Friend Class Response_Manager
    Private ReadOnly Pending As New Dictionary(Of ZW_ConstantsEnums.ZW_Response_Frame_Keys, Response_Frame_Object)
    Private ReadOnly Order As New List(Of ZW_ConstantsEnums.ZW_Response_Frame_Keys)

    Default Friend Property Item(ByVal Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys) As Response_Frame_Object
        Get
            SyncLock Pending
                Return FindOrNothing(Pending, Key)
            End SyncLock
        End Get
        Set(value As Response_Frame_Object)
            SyncLock Pending
                If value Is Nothing Then
                    Reset(Key)
                Else
                    If Not Pending.ContainsKey(Key) Then Order.Add(Key)
                    Pending(Key) = value
                End If
            End SyncLock
        End Set
    End Property

    Friend Sub Reset(ByVal Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys)
        SyncLock Pending
            Pending.Remove(Key)
            Order.Remove(Key)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The latest request of this send function that was sent and has had no response yet: the
    ''' response to a send carries no callback id.
    ''' </summary>
    Friend Function GetSendResultResponseObject(ByVal Func As FUNC) As Response_Frame_Object
        SyncLock Pending
            For i As Integer = Order.Count - 1 To 0 Step -1
                Dim r As Response_Frame_Object = Pending(Order(i))
                If r.FuncID = Func AndAlso r.Started AndAlso Not r.Received Then Return r
            Next
            Return Nothing
        End SyncLock
    End Function
End Class
End Namespace
