Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' The command classes the network holds for the node, the non-secure list before the secure
    ''' one, each class once. Nothing when the node or its network is unknown.
    ''' </summary>
    Private Function Devices_06_NodeClassFeatures_GetClasses(ByRef CD As clsDevicesInfo, ByRef Res As ControllerFunction) As Types()
        If CD Is Nothing OrElse CD.ZWRoot Is Nothing Then Return Nothing
        Dim zNet As clsZWNetwork_V3dot0 = DM.Network_Get_30(CD.ZWRoot.HomeID)
        If zNet Is Nothing OrElse InvalidNode(CD.Node_ID) Then Return Nothing

        Dim Classes As New List(Of Types)
        If zNet.Classes_Present(CD.Node_ID) AndAlso zNet.Classes_Supported(CD.Node_ID) IsNot Nothing Then Classes.AddRange(zNet.Classes_Supported(CD.Node_ID))
        If zNet.Secure_Classes_Present(CD.Node_ID) AndAlso zNet.Classes_Supported_Secure(CD.Node_ID) IsNot Nothing Then Classes.AddRange(zNet.Classes_Supported_Secure(CD.Node_ID))
        If Classes.Count = 0 Then LogDebug("Node " & CD.Node_ID.ToString & " has no command class list.")
        Return Classes.Distinct.ToArray
    End Function

    ''' <summary>
    ''' A multi channel node (version 2 or later): asks for its end points and the classes of each
    ''' (kept in Multi_Channel_Endpoint_Caps; on a scan other than Full, caps already held are
    ''' used), then creates a child per valid class of each end point, and one for each valid root
    ''' class that no end point has. False when the node, its class list or the end point report
    ''' is missing.
    ''' </summary>
    Private Function Devices_06_XDS_NodeClassFeatures_Multi_CHANNEL(ByVal CDIndex As Integer,
                                                                 ByRef Classes() As Types,
                                                                 ByRef DidMulti As Boolean,
                                                                 ByRef NoQueue As Boolean,
                                                                 ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
                                                                 ByRef Res As ControllerFunction) As Boolean
        Dim Dev As clsDevicesInfo = Nothing
        Try
            Dev = DirectCast(colDevicesCreate(CDIndex), clsDevicesInfo)
        Catch ex As Exception
            Dev = Nothing
        End Try
        If Res IsNot Nothing AndAlso Res.Abort Then Return False
        LogDebug("Devices_06_NodeClassFeatures_Multi_CHANNEL")
        If Dev Is Nothing OrElse Classes Is Nothing Then Return False

        Try
            Dim myZwaveIF As ZWaveAPI = DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)
            If Dev.Multi_Channel_Endpoint_Caps Is Nothing OrElse Dev.Multi_Channel_Endpoint_Caps.Count = 0 OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full Then
                ' End Point Report: class, command 8, flags, then the number of end points in
                ' bits 0-6.
                Dim EPReport As Byte() = myZwaveIF.App.MULTI_CHANNEL_MULTI_CHANNEL_END_POINT_GET(Dev.Node_ID)
                If EPReport Is Nothing OrElse EPReport.Length < 4 OrElse EPReport(0) <> Types.Multi_Channel OrElse EPReport(1) <> 8 Then Return False
                Dim Caps As New List(Of Class_NoObfuscation.MCPacket)
                For EP As Byte = 1 To CByte(EPReport(3) And &H7F)
                    ' Capability Report: class, command 10, end point, generic and specific
                    ' class, then the classes; those after the mark are only controlled.
                    Dim CapReport As Byte() = myZwaveIF.App.MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_GET(Dev.Node_ID, EP)
                    If CapReport Is Nothing OrElse CapReport.Length < 5 OrElse CapReport(0) <> Types.Multi_Channel OrElse CapReport(1) <> 10 Then Continue For
                    Dim Cap As New Class_NoObfuscation.MCPacket With {.EP = CByte(CapReport(2) And &H7F), .Generic = CapReport(3), .Specific = CapReport(4), .CC = New List(Of Types)}
                    For Each b As Byte In CapReport.Skip(5)
                        If b = Types.COMMAND_CLASS_MARK Then Exit For
                        Cap.CC.Add(CType(b, Types))
                    Next
                    Caps.Add(Cap)
                Next
                Dev.Multi_Channel_Endpoint_Caps = Caps
                Try
                    colDevicesCreate(CDIndex) = Dev
                Catch ex As Exception
                End Try
            End If

            For Each Cap As Class_NoObfuscation.MCPacket In Dev.Multi_Channel_Endpoint_Caps
                For Each CC As Types In Cap.CC
                    If Not Valid_Device_Command_Class(CC) Then Continue For
                    DidMulti = True
                    LogInfo("Processing Information for Node " & Dev.Node_ID.ToString & " Multi-CHANNEL Command Class of " & CC.ToString.Replace("COMMAND_CLASS_", "") & ", End Point " & Cap.EP.ToString)
                    Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, CC, NoQueue, SyncScanType, Res, Cap.EP)
                Next
            Next
            For Each CC As Types In Classes
                If Not Valid_Device_Command_Class(CC) Then Continue For
                If Dev.Multi_Channel_Endpoint_Caps.Any(Function(c) c.CC.Contains(CC)) Then Continue For
                DidMulti = True
                Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, CC, NoQueue, SyncScanType, Res, -1)
            Next
        Catch ex As Exception
            LogWarning("Exception getting multi-channel information for node " & Dev.Node_ID.ToString & ":=" & ex.Message, Res)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A node with several device classes and no end points: one child per valid class, each
    ''' class once (DeviceMCList holds those done).
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_Util_NonMulti(ByVal CDIndex As Integer,
                                                             ByRef Classes() As Types,
                                                             ByRef DeviceMCList As SortedList,
                                                             ByRef NoQueue As Boolean,
                                                             ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
                                                             ByRef Res As ControllerFunction)
        If Classes Is Nothing Then Exit Sub
        For Each CC As Types In Classes
            If Res IsNot Nothing AndAlso Res.Abort Then Exit Sub
            If Not Valid_Device_Command_Class(CC) OrElse DeviceMCList.ContainsKey(CC) Then Continue For
            DeviceMCList.Add(CC, CC)
            Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, CC, NoQueue, SyncScanType, Res, -1)
        Next
    End Sub

    ''' <summary>Queues an item for the node's next wake-up: a configuration value, or the association source and group.</summary>
    Friend Sub Devices_WakeUp_Add_To_WakeUp_Command_Class_Queue(ByRef zd As clsZWaveDevice, ByVal Value As Integer, ByVal ItemType As ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types, ByVal Source As Byte, ByVal Group As Byte)
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
        zd.ZWRoot.WakeUp_CQ.Enqueue(New clsWakeUp_Queue_Item With {.item_type = ItemType, .config_value = Value, .assoc_source = Source, .assoc_group = Group})
    End Sub

    ''' <summary>
    ''' Reads a Door Lock Logging Record Report (class, command 4, record number, year (2 bytes),
    ''' month, day, record status in bits 5-7 with the hour, minute, second, event type, user id,
    ''' user code length). Empty is True for a record status of 0; Time stays as it was then, or
    ''' when the date is not valid. False for a short frame.
    ''' </summary>
    Private Shared Function Handle_Door_Lock_Logging_Record_Report(ByVal Frame() As Byte, ByRef Empty As Boolean, ByRef Index As Byte, ByRef Time As DateTime,
                                                                   ByRef EventType As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT, ByRef UserID As Byte,
                                                                   ByRef UserCodeLength As Byte, ByRef TimeBytes As Byte()) As Boolean
        If Frame Is Nothing OrElse Frame.Length < 13 Then Return False
        Index = Frame(2)
        TimeBytes = Frame.Skip(3).Take(7).ToArray
        Empty = (Frame(7) >> 5) = 0
        If Not Empty Then
            Try
                Time = New DateTime(Frame(3) * 256 + Frame(4), Frame(5), Frame(6), Frame(7) And &H1F, Frame(8), Frame(9))
            Catch ex As ArgumentOutOfRangeException
            End Try
        End If
        EventType = CType(Frame(10), ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT)
        UserID = Frame(11)
        UserCodeLength = Frame(12)
        Return True
    End Function

End Class
End Namespace
