' Builds and queues single Z-Wave serial API request frames: capabilities, version, neighbour and
' direct-range checks, failed-node checks, last working route, and the SUC node ID. Each private
' builder lays out a byte frame of length, ZW_REQUEST and function ID plus its parameters,
' attaches it to a new Response_Frame_Object, queues it with ZWaveAPIEnqueue and returns
' ZW_Response_Frame_Keys (FuncID plus SendID) naming that request. Each Friend wrapper calls its
' builder, blocks in WaitForFinish on those keys, then reads the reply through Response(keys) and
' maps StatusReturn to a TripleBoolean, a count or a route object. The only state kept between
' calls is the SetSUCNodeID_FuncID counter and SetSUCNodeID_Node.
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums


Namespace HSPI_ZWave
Partial Class ZWaveAPI


#Region "ZWave Memory 100 Series"

    ' Memory 100 Series 

#End Region

#Region "Messages"

    ' Send ZWave Message

    Friend Function FUNC_ID_SERIAL_API_GET_CAPABILITIES() As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        ' Queues the serial API capabilities request and returns its keys without waiting for the
        ' reply; the caller must wait and read Response(keys) itself. The result is built in the
        ' function-name variable rather than a local.
        Dim RetVal() As Byte
        ReDim RetVal(2)
        Dim Resp As Response_Frame_Object = Nothing

        FUNC_ID_SERIAL_API_GET_CAPABILITIES = Nothing

        Try
            ' The first byte is the frame's own byte count: ReDim RetVal(2) gives indexes 0 to 2,
            ' so the length written is 3.
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_SERIAL_API_GET_CAPABILITIES '7

            Resp = New Response_Frame_Object
            Resp.FuncID = FUNC.FUNC_ID_SERIAL_API_GET_CAPABILITIES

            FUNC_ID_SERIAL_API_GET_CAPABILITIES.FuncID = Resp.FuncID
            FUNC_ID_SERIAL_API_GET_CAPABILITIES.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length

            ' This request is always queued with priority True, whatever the caller wants; the
            ' other builders take priority from their Priority argument.
            ZWaveAPIEnqueue(Resp, True)

            Return FUNC_ID_SERIAL_API_GET_CAPABILITIES

        Catch ex As Exception

            ' On an exception the request object, if one was made, is flagged Error_Abort and the
            ' keys set so far are still returned. If the failure came before Resp was created, the
            ' result is Nothing.
            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return FUNC_ID_SERIAL_API_GET_CAPABILITIES
            Else
                Return Nothing
            End If


        End Try


    End Function

    ''' <summary>
    ''' Queues the version request as a three-byte frame with SendID 0 and returns the keys without
    ''' waiting. Unlike the capabilities builder, Resp is created before the Try, so the catch
    ''' always finds a request object to flag.
    ''' </summary>
    Private Function FUNC_ID_ZW_GET_VERSION(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        'Startup Stage 1.1 - Request Version Application

        Dim RetVal() As Byte
        ReDim RetVal(2)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        FUNC_ID_ZW_GET_VERSION = Nothing

        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_GET_VERSION '21

            Resp.FuncID = FUNC.FUNC_ID_ZW_GET_VERSION

            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function


    ''' <summary>
    ''' Sends an are-neighbours request for the two nodes and blocks until it finishes. Result:
    ''' t_True or f_False from ARE_NODES_NEIGHBOURS_Return when the reply is complete; e_Error for
    ''' bad keys, a failed wait, no response object or an incomplete reply.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_AreNodesNeighbours(ByVal Node1 As Byte, ByVal Node2 As Byte) As ZW_ConstantsEnums.TripleBoolean
        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        retkeys = FUNC_ID_ZW_AreNodesNeighbours(Node1, Node2, True)
        ' Keys whose FuncID is not a defined FUNC member mean the request was never formed
        ' properly, so it returns at once instead of waiting on keys no reply can match.
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        ' WaitForFinish blocks on the keys; False means the request did not finish, and the
        ' response store is then not read at all.
        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_AreNodesNeighbours", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        ' The keys returned by the builder index the response store, so the same FuncID and SendID
        ' pair must be used for the lookup as for the wait.
        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then
                If Response_Frame_Object.StatusReturn.ARE_NODES_NEIGHBOURS_Return = True Then
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If


    End Function


    ''' <summary>
    ''' Frame is five bytes: length 5, ZW_REQUEST, the are-neighbours function ID, then Node1 and
    ''' Node2 in that order. SendID stays 0, so the keys only tell requests apart by function.
    ''' </summary>
    Private Function FUNC_ID_ZW_AreNodesNeighbours(ByVal Node1 As Byte, ByVal Node2 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Dim RetVal() As Byte
        ReDim RetVal(4)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        FUNC_ID_ZW_AreNodesNeighbours = Nothing
        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_ARE_NODES_NEIGHBOURS ' 188  BC
            RetVal(3) = Node1
            RetVal(4) = Node2

            Resp.FuncID = FUNC.FUNC_ID_ZW_ARE_NODES_NEIGHBOURS
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length

            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Asks how many neighbours Node1 has. NeighborCount is set to 0 first, so on every path other
    ''' than t_True the caller sees 0. The Priority argument is not passed on; the builder is called
    ''' with False.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_GetNeighborCount(ByVal Node1 As Byte, ByRef NeighborCount As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        NeighborCount = 0

        retkeys = FUNC_ID_ZW_GetNeighborCount(Node1, False)

        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_GetNeighborCount", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then

                ' The raw return is checked against two named outcomes first:
                ' NEIGHBORS_COUNT_FAILED maps to e_Error and NEIGHBORS_ID_INVALID maps to f_False.
                If Response_Frame_Object.StatusReturn.GET_NEIGHBOR_COUNT_Return = ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return.NEIGHBORS_COUNT_FAILED Then
                    Return ZW_ConstantsEnums.TripleBoolean.e_Error
                ElseIf Response_Frame_Object.StatusReturn.GET_NEIGHBOR_COUNT_Return = ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return.NEIGHBORS_ID_INVALID Then
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                Else
                    ' Any other value is taken as the count itself, and values above 231 are
                    ' rejected as e_Error. For example a raw value of 5 gives NeighborCount = 5
                    ' and t_True, while 240 leaves the count at 0 and returns e_Error.
                    If CByte(Response_Frame_Object.StatusReturn.GET_NEIGHBOR_COUNT_Return) > 231 Then
                        Return ZW_ConstantsEnums.TripleBoolean.e_Error
                    End If
                    NeighborCount = CByte(Response_Frame_Object.StatusReturn.GET_NEIGHBOR_COUNT_Return)
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                End If

            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

    End Function

    ''' <summary>
    ''' Four-byte frame: length 4, ZW_REQUEST, the neighbour-count function ID, Node1. The keys
    ''' carry SendID 0.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetNeighborCount(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Dim RetVal() As Byte
        ReDim RetVal(3)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        FUNC_ID_ZW_GetNeighborCount = Nothing
        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_GET_NEIGHBOR_COUNT ' 187  BB
            RetVal(3) = Node1

            Resp.FuncID = FUNC.FUNC_ID_ZW_GET_NEIGHBOR_COUNT
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length

            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Asks whether Node1 is marked failed. IS_FAILED_NODE_Return True gives t_True and False gives
    ''' f_False. Bad keys, a failed wait, no response or an incomplete reply give e_Error. The
    ''' builder is always called with priority False.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_isFailedNode(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        retkeys = FUNC_ID_ZW_isFailedNode(Node1, False)
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_isFailedNode", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then

                If Response_Frame_Object.StatusReturn.IS_FAILED_NODE_Return = True Then
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If

            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If

        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

    End Function

    ''' <summary>
    ''' Four-byte frame: length 4, ZW_REQUEST, the is-failed-node function ID, Node1. It is queued
    ''' without clearing any earlier reply.
    ''' </summary>
    Private Function FUNC_ID_ZW_isFailedNode(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Dim RetVal() As Byte
        ReDim RetVal(3)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        FUNC_ID_ZW_isFailedNode = Nothing

        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_IS_FAILED_NODE_ID ' 98   '62
            RetVal(3) = Node1

            Resp.FuncID = FUNC.FUNC_ID_ZW_IS_FAILED_NODE_ID
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Same wait-and-map pattern as the failed-node check, reading
    ''' IS_NODE_WITHIN_DIRECT_RANGE_Return. Only a complete reply can yield t_True or f_False;
    ''' everything else is e_Error.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_IsNodeWithinDirectRange(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        retkeys = FUNC_ID_ZW_IsNodeWithinDirectRange(Node1, False)
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_IsNodeWithinDirectRange", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then

                If Response_Frame_Object.StatusReturn.IS_NODE_WITHIN_DIRECT_RANGE_Return = True Then
                    Return ZW_ConstantsEnums.TripleBoolean.t_True
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If

            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If

        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

    End Function

    ''' <summary>
    ''' Four-byte frame: length 4, ZW_REQUEST, the direct-range function ID, Node1, queued with
    ''' SendID 0 keys.
    ''' </summary>
    Private Function FUNC_ID_ZW_IsNodeWithinDirectRange(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Dim RetVal() As Byte
        ReDim RetVal(3)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        FUNC_ID_ZW_IsNodeWithinDirectRange = Nothing

        Resp = New Response_Frame_Object

        Try

            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_IS_NODE_WITHIN_DIRECT_RANGE ' 93    '5D
            RetVal(3) = Node1

            Resp.FuncID = FUNC.FUNC_ID_ZW_IS_NODE_WITHIN_DIRECT_RANGE
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the node's last working route as a clsLast_Working_Route, or Nothing on any failure.
    ''' Nothing covers bad keys, a failed wait, a missing or incomplete response, a False return
    ''' flag, and a route object whose GotData stays False after SetData.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_GetLastWorkingRoute(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As clsLast_Working_Route
        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        retkeys = FUNC_ID_ZW_GetLastWorkingRoute(Node1, False)
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return Nothing
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_GetLastWorkingRoute", True, False)
        If Outcome = False Then
            Return Nothing
        End If

        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then
                If Response_Frame_Object.StatusReturn.GET_LAST_WORKING_ROUTE_Return = True Then
                    Dim LastRoute As New clsLast_Working_Route
                    ' The raw route from StatusReturn is passed to SetData. The object is handed
                    ' out only if GotData reports that it accepted it.
                    LastRoute.SetData(Response_Frame_Object.StatusReturn.GET_LAST_WORKING_ROUTE_Route)
                    If LastRoute.GotData = True Then
                        Return LastRoute
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

            Else
                Return Nothing
            End If

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Four-byte frame: length 4, ZW_REQUEST, the get-last-working-route function ID, Node1. This
    ''' is the one builder here that resets the response store before queuing.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetLastWorkingRoute(ByVal Node1 As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        FUNC_ID_ZW_GetLastWorkingRoute = Nothing
        Dim RetVal() As Byte
        ReDim RetVal(3)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_GET_LAST_WORKING_ROUTE '146
            RetVal(3) = Node1

            Resp.FuncID = FUNC.FUNC_ID_ZW_GET_LAST_WORKING_ROUTE
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length

            ' Response.Reset runs on the keys before the frame is queued. Doing it after
            ' ZWaveAPIEnqueue could reset a reply that arrived in between. Since SendID is 0, any
            ' earlier request for this function shares the same keys.
            Response.Reset(Retframekeys)
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys
        Catch ex As Exception
            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sets the last working route for NodeID through up to four repeaters at the given speed.
    ''' Here, unlike most wrappers, Priority is passed through. A complete reply yields t_True or
    ''' f_False; anything else yields e_Error.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_SetLastWorkingRoute(ByVal NodeID As Byte, ByVal Repeater0 As Byte, ByVal Repeater1 As Byte, ByVal Repeater2 As Byte, ByVal Repeater3 As Byte, ByVal RouteSpeed As ZW_ConstantsEnums.LWR_Route_Speed, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean
        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing
        retkeys = FUNC_ID_ZW_SetLastWorkingRoute(NodeID, Repeater0, Repeater1, Repeater2, Repeater3, RouteSpeed, Priority)
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_SetLastWorkingRoute", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Response_Frame_Object = Response(retkeys)
        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then
                If Response_Frame_Object.StatusReturn.SET_LAST_WORKING_ROUTE_Return = True Then
                    ' Success also requires the node echoed in the reply to equal NodeID. A True
                    ' return for a different node counts as f_False, the same as a False return.
                    If Response_Frame_Object.StatusReturn.SET_LAST_WORKING_ROUTE_Node = NodeID Then
                        Return ZW_ConstantsEnums.TripleBoolean.t_True
                    Else
                        Return ZW_ConstantsEnums.TripleBoolean.f_False
                    End If
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.f_False
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

    End Function

    ''' <summary>
    ''' Nine-byte frame: length 9, ZW_REQUEST, the set-last-working-route function ID, NodeID,
    ''' Repeater0 to Repeater3 in order, then the speed byte.
    ''' </summary>
    Private Function FUNC_ID_ZW_SetLastWorkingRoute(ByVal NodeID As Byte, ByVal Repeater0 As Byte, ByVal Repeater1 As Byte, ByVal Repeater2 As Byte, ByVal Repeater3 As Byte, ByVal RouteSpeed As ZW_ConstantsEnums.LWR_Route_Speed, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        FUNC_ID_ZW_SetLastWorkingRoute = Nothing
        Dim RetVal() As Byte
        ReDim RetVal(8)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_SET_LAST_WORKING_ROUTE ' 147 '93
            RetVal(3) = NodeID
            RetVal(4) = Repeater0
            RetVal(5) = Repeater1
            RetVal(6) = Repeater2
            RetVal(7) = Repeater3
            ' Only the low three bits of RouteSpeed are sent. A value of 9 (binary 1001) goes out
            ' as 1, and 7 goes out unchanged.
            RetVal(8) = CByte(CByte(RouteSpeed) And 7)

            Resp.FuncID = FUNC.FUNC_ID_ZW_SET_LAST_WORKING_ROUTE
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reads the SUC node ID into the ByRef NodeID. It returns t_True whenever a complete reply
    ''' arrives, with no check on the value, and never returns f_False. On e_Error NodeID is left as
    ''' the caller passed it.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_GetSUCNodeID(ByRef NodeID As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean

        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        retkeys = FUNC_ID_ZW_GetSUCNodeID(Priority)
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_GetSUCNodeID", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then
                ' The node ID is copied from StatusReturn only after Complete is confirmed, so a
                ' partial reply never overwrites the caller's value.
                NodeID = Response_Frame_Object.StatusReturn.GET_SUC_NODE_ID_Node
                Return ZW_ConstantsEnums.TripleBoolean.t_True
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

    End Function

    ''' <summary>
    ''' Three-byte frame: length 3, ZW_REQUEST, the get-SUC-node-ID function ID, with SendID 0 keys.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetSUCNodeID(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        Dim RetVal() As Byte
        ReDim RetVal(2)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        FUNC_ID_ZW_GetSUCNodeID = Nothing

        Resp = New Response_Frame_Object

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_GET_SUC_NODE_ID ' 86  '0x56

            Resp.FuncID = FUNC.FUNC_ID_ZW_GET_SUC_NODE_ID
            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try


    End Function

    Private Function FUNC_ID_ZW_SetRoutingInfo(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Return Nothing

    End Function

    Private Function FUNC_ID_ZW_SetRoutingMAX(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Return Nothing

    End Function

    ''' <summary>
    ''' Sets SUCNodeID as the SUC, with MakeSIS turned into a 1 or 0 capabilities byte.
    ''' SET_SUC_NODEID_Return True with status SET_SUCCEEDED gives t_True, and True with any other
    ''' status gives f_False. A False return flag gives e_Error here, unlike the last-working-route
    ''' wrapper, which maps it to f_False.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_SetSUCNodeID(ByVal SUCNodeID As Byte, ByVal MakeSIS As Boolean, ByVal SUCStateEnable As Boolean, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.TripleBoolean

        Dim Outcome As Boolean = False
        Dim retkeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
        Dim Response_Frame_Object As Response_Frame_Object = Nothing

        ' IIf returns Object, so the 1 or 0 is converted back with CByte before it goes into the
        ' Capabilities byte.
        retkeys = FUNC_ID_ZW_SetSUCNodeID(SUCNodeID, CByte(IIf(MakeSIS, 1, 0)), SUCStateEnable, Priority)
        If Not [Enum].IsDefined(GetType(FUNC), retkeys.FuncID) Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Outcome = WaitForFinish(retkeys, "Friend_FUNC_ID_ZW_SetSUCNodeID", True, False)
        If Outcome = False Then
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If

        Response_Frame_Object = Response(retkeys)

        If Response_Frame_Object Is Nothing = False Then
            If Response_Frame_Object.Complete = True Then
                If Response_Frame_Object.StatusReturn.SET_SUC_NODEID_Return = True Then
                    If Response_Frame_Object.StatusReturn.SET_SUC_NODEID_Status = ZW_ControllerConst.SET_SUC_NODEID_Status.SET_SUCCEEDED Then
                        Return ZW_ConstantsEnums.TripleBoolean.t_True
                    Else
                        Return ZW_ConstantsEnums.TripleBoolean.f_False
                    End If
                Else
                    Return ZW_ConstantsEnums.TripleBoolean.e_Error
                End If
            Else
                Return ZW_ConstantsEnums.TripleBoolean.e_Error
            End If
        Else
            Return ZW_ConstantsEnums.TripleBoolean.e_Error
        End If


    End Function
    ''' <summary>
    ''' Eight-byte frame: length 8, ZW_REQUEST, the set-SUC function ID, SUCNodeID, the enable flag
    ''' as 1 or 0, a zero byte, Capabilities, then a per-call sequence byte. Unlike the other
    ''' builders, its keys use that sequence byte as SendID.
    ''' </summary>
    Private Function FUNC_ID_ZW_SetSUCNodeID(ByVal SUCNodeID As Byte, ByVal Capabilities As Byte, ByVal SUCStateEnable As Boolean, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys


        Dim RetVal() As Byte
        ReDim RetVal(7)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing


        FUNC_ID_ZW_SetSUCNodeID = Nothing

        Resp = New Response_Frame_Object

        ' SetSUCNodeID_FuncID is class state that cycles 1 to 255. At 255 it is set to 0 before
        ' the increment, so the next value is 1 and the Byte add never overflows. Starting from 0,
        ' the first call sends 1.
        If SetSUCNodeID_FuncID = &HFF Then
            SetSUCNodeID_FuncID = 0
        End If
        SetSUCNodeID_FuncID += CByte(1)

        ' The target node is saved in the class-level SetSUCNodeID_Node before the frame is built,
        ' so it is recorded even if building the frame then throws.
        SetSUCNodeID_Node = SUCNodeID

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_SET_SUC_NODE_ID '84 '54
            RetVal(3) = SUCNodeID
            RetVal(4) = CByte(IIf(SUCStateEnable, 1, 0))
            RetVal(5) = 0
            RetVal(6) = Capabilities
            ' The same sequence value goes in the last frame byte, in Resp.SendID and in the
            ' returned keys. A reply can then be matched to this call rather than to an earlier
            ' set-SUC request.
            RetVal(7) = SetSUCNodeID_FuncID

            Resp.FuncID = FUNC.FUNC_ID_ZW_SET_SUC_NODE_ID
            Resp.SendID = SetSUCNodeID_FuncID

            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = SetSUCNodeID_FuncID

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function


    ''' <summary>
    ''' Three-byte controller-capabilities request. Resp is created inside the Try, so an exception
    ''' before that point returns Nothing instead of keys.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetControllerCapabilities(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim RetVal() As Byte
        ReDim RetVal(2)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        FUNC_ID_ZW_GetControllerCapabilities = Nothing

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES '5

            Resp = New Response_Frame_Object
            Resp.FuncID = FUNC.FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES

            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ' In this file only this builder and FUNC_ID_MEMORY_GET_ID set FuncTimeout; this one
            ' uses 19000 and the memory-ID request uses 10000.
            Resp.FuncTimeout = 19000
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function
    ''' <summary>
    ''' Queues the memory get-ID request as a three-byte frame and writes three debug lines around
    ''' the announcement. It returns keys with SendID 0 and does not wait for the answer.
    ''' </summary>
    Private Function FUNC_ID_MEMORY_GET_ID(Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        'Startup Stage 1.2 - Memory Get ID

        Dim RetVal() As Byte
        ReDim RetVal(2)
        Dim Resp As Response_Frame_Object = Nothing
        Dim Retframekeys As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing

        FUNC_ID_MEMORY_GET_ID = Nothing

        Try
            RetVal(0) = CByte(RetVal.Length) 'Lenght
            RetVal(1) = ZWMsg.ZW_REQUEST  ' 0
            RetVal(2) = ZCF.FUNC_ID_MEMORY_GET_ID '32

            ' The blank LogDebug calls before and after frame the request message in the debug
            ' log, and they run unconditionally, not behind gDebugLog.
            LogDebug("  ", Nothing, "")
            LogDebug("Requesting FUNC_ID_MEMORY_GET_ID...", Nothing, "")
            LogDebug("  ", Nothing, "")

            Resp = New Response_Frame_Object
            Resp.FuncID = FUNC.FUNC_ID_MEMORY_GET_ID
            Resp.SendID = 0
            Resp.FuncTimeout = 10000

            Retframekeys.FuncID = Resp.FuncID
            Retframekeys.SendID = 0

            Resp.Outgoing = RetVal
            Resp.OutgoingLen = RetVal.Length
            ZWaveAPIEnqueue(Resp, Priority)

            Return Retframekeys

        Catch ex As Exception

            ' Only this builder logs its exception; the message and stack trace are written with
            ' the gFriendlyName prefix and only when gDebugLog is on. The flag-and-return handling
            ' after it matches the other builders.
            If gDebugLog Then
                LogDebug(gFriendlyName & ": " & "Error in FUNC_ID_MEMORY_GET_ID: " & ex.Message & ex.StackTrace, Nothing, "")
            End If

            If Resp IsNot Nothing Then
                Resp.Error_Abort = True
                Return Retframekeys
            Else
                Return Nothing
            End If

        End Try

    End Function

#End Region

End Class
End Namespace
