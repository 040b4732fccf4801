' Wraps Z-Wave GET requests for one device in helpers that return a Boolean, a number or nothing.
' Most helpers check the device object, its data and its node ID first. They then call a
' lower-level GET that returns raw report bytes, and judge the reply by its length or by a
' five-byte "ERROR" reply. Some helpers save results through DoDBConfigItem or pass report bytes
' to Set_New_Level_Enqueue. The association check loads every group once before it looks for the
' controller node. The queued indicator get puts an entry on the API command queue and polls until
' it completes.
Imports System.Threading
Imports HomeSeerAPI
Imports System.Text
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Returns False for a null device, an invalid node or a missing parent. Association data lives
    ''' on the parent record, so a child device is replaced by its parent before any query, and the
    ''' parent is the record that gets saved.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_GET_All_Associations(ByRef zd As clsZWaveDevice, Priority As Boolean) As Boolean

        If zd Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

        Dim ParentZD As clsZWaveDevice = Nothing

        If zd.PARENT = True Then
            ParentZD = zd
        Else
            ParentZD = zd.GetParent
        End If

        If ParentZD Is Nothing Then Return False

        LogInfo("Getting association information for " & DeviceName(zd), Nothing, "")

        ' For devices where IsDanfossRETBZ is true, no request is sent. One group is recorded
        ' locally and the method reports success.
        If clsZwave.IsDanfossRETBZ(ParentZD) Then
            ParentZD.ZWRoot.Associations.Num_Ass_Groups_Reported = 1
            ParentZD.ZWRoot.Associations.AddGroup(1)
            Return True
        End If

        Try

            ' XDS_Get_All_Associations does the actual fetching. The first save sits outside the
            ' inner Try, so an exception from it reaches the outer Catch and the method returns
            ' False even after a successful fetch.
            Dim Result As Boolean = XDS_Get_All_Associations(ParentZD, Priority)

            If Result = True Then
                DoDBConfigItem(DBDoWhat.SaveZWDevice, ParentZD, ParentZD.dvRef)
                Try
                    DoDBConfigItem(DBDoWhat.SaveZWDevice, ParentZD, ParentZD.dvRef)
                Catch ex As Exception

                End Try

            End If

            Return Result

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 without sending when the device does not list the Version class. Otherwise it
    ''' returns the byte from VERSION_VERSION_COMMAND_CLASS_GET, bypassing the queue when the
    ''' manufacturer ID is 59.
    ''' </summary>
    Friend Function VERSION_VERSION_CLASS_GET_CD(ByRef CD As clsDevicesInfo, CC2Get As Zensys.ZWave.CommandClasses.Types) As Byte

        If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.Version) = False Then
            Return 0
        End If

        Dim NoQueue As Boolean = False
        If CD.Manufacturer_ID = 59 Then
            NoQueue = True
        End If

        Return VERSION_VERSION_COMMAND_CLASS_GET(CD.Node_ID, CC2Get, NoQueue)

    End Function

    ''' <summary>
    ''' Device-based form of the version get. It uses the root record's class list and manufacturer
    ''' ID, so the queue choice here comes from the manufacturer ID test.
    ''' </summary>
    Friend Function VERSION_VERSION_CLASS_GET_Device(ByRef zd As clsZWaveDevice, CC2Get As Zensys.ZWave.CommandClasses.Types, Optional NoQueue As Boolean = False) As Byte

        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Version) = False Then
            Return 0
        End If

        Dim NoQueueDevice As Boolean = False
        If zd.ZWRoot.Manufacturer_ID = 59 Then
            NoQueueDevice = True
        End If

        Return VERSION_VERSION_COMMAND_CLASS_GET(zd.Node_ID, CC2Get, NoQueueDevice)

    End Function

    ''' <summary>
    ''' Returns -1 for a null device, an invalid node or missing ZWData, and otherwise whatever the
    ''' lower-level call returns. Only non-negative results are cached in
    ''' Door_Lock_Logging_Max_Records and saved. A failed save is ignored, and the count is still
    ''' returned.
    ''' </summary>
    Friend Function DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(ByRef zd As clsZWaveDevice, eWait As ZW_ConstantsEnums.eWaitOrNot, Optional Instance As Integer = -1) As Short

        If zd Is Nothing Then Return -1
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return -1
        If zd.ZWData Is Nothing Then Return -1

        Dim MaxNumRecords As Short = -1

        MaxNumRecords = DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(zd.Node_ID, eWait, Instance)

        If MaxNumRecords > -1 Then
            zd.ZWData.Door_Lock_Logging_Max_Records = MaxNumRecords
            Try
                DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            Catch ex As Exception

            End Try

        End If

        Return MaxNumRecords

    End Function

    ''' <summary>
    ''' Tells whether the controller node is in the given association group of the parent device.
    ''' Groups are loaded first if needed, then the cached list is searched. After that the group is
    ''' either queried again or taken from the cache, depending on Associations_Need_Updating, and
    ''' searched once more.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(ByRef zd As clsZWaveDevice, group As Byte, Optional Priority As Boolean = False, Optional SkipNonListeners As Boolean = False) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        ' Each link of the API chain is tested for Nothing, and the node must exist in LocalRoot,
        ' before any association work starts.
        If zd.API(Nothing) Is Nothing Then Return False
        If zd.API(Nothing).LocalRoot(zd.Node_ID) Is Nothing Then Return False
        If zd.API(Nothing).LocalRoot(zd.Node_ID).Exists = False Then Return False

        Dim ParentZD As clsZWaveDevice = Nothing

        If zd.PARENT = True Then
            ParentZD = zd
        Else
            ParentZD = zd.GetParent
        End If

        If ParentZD Is Nothing Then Return False

        ' When group limits are unknown, every group is fetched first. With SkipNonListeners set,
        ' a non-listening device returns False without any request.
        If ParentZD.ZWRoot.Got_Assoc_Group_Limits = False Then
            If SkipNonListeners And ParentZD.API(Nothing).gZWave.IsListener(ParentZD) = False Then
                'don't even bother, this device can not be associated
                Return False
            End If

            If ASSOCIATION_ASSOCIATION_GET_All_Associations(ParentZD, Priority) = False Then Return False
        End If

        Dim CTRL_Node As Byte = ParentZD.API(Nothing).CTRL_Node
        ' CTRL_Node is the node ID that must appear in the group for a True result.
        If ZWave_Utils.InvalidNode(CTRL_Node) Then Return False 'invalid node returned for controller!

        If ParentZD.ZWRoot.Associations Is Nothing Then Return False
        'Gets the full list of associations previously retrieved...
        Dim Actual_Associations() As Class_NoObfuscation.AssNodeEnd = ParentZD.ZWRoot.Associations.AssGroup_GetAssociations(group)
        If Actual_Associations Is Nothing Then Return False
        ' A missing or empty cached group returns False here. Such a group never reaches the
        ' refresh step below.
        If Actual_Associations.Length < 1 Then Return False

        Dim Home As New Class_NoObfuscation.AssNodeEnd
        Home.Node = CTRL_Node
        ' Contains relies on AssNodeEnd equality. The loop that follows matches on Node alone, so
        ' an entry for the controller node with other field values still counts.
        If Actual_Associations.Contains(Home) Then Return True

        For Each Item As Class_NoObfuscation.AssNodeEnd In Actual_Associations
            If Item.Node = CTRL_Node Then Return True
        Next

        Dim Get_Results As ZW_ConstantsEnums.Get_Associations_Return

        If Associations_Need_Updating(ParentZD, group) Then

            ' A group that needs updating on a non-listening device is not queried when
            ' SkipNonListeners is set. The answer then comes from the cached group list, and any
            ' exception there gives False.
            If SkipNonListeners And ParentZD.API(Nothing).gZWave.IsListener(ParentZD) = False Then
                Try
                    If ParentZD.ZWRoot.Associations(group).Associations.Contains(Home) Then Return True

                    For Each Item As Class_NoObfuscation.AssNodeEnd In ParentZD.ZWRoot.Associations(group).Associations
                        If Item.Node = CTRL_Node Then Return True
                    Next
                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End If

            ' The IIf chooses a multi-channel association get when the parent supports
            ' Multi_Channel_Association. A failed get returns False instead of falling back to the
            ' cache.
            Get_Results = ASSOCIATION_ASSOCIATIONS_GET(ParentZD, group, IIf(ParentZD.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Multi_Channel_Association), True, False))
            If Get_Results.Success = False Then
                Return False
            End If
        Else
            ' No refresh is needed, so the cached group is copied to an array and searched the
            ' same way as a fresh reply.
            Get_Results.NodeList = ParentZD.ZWRoot.Associations(group).Associations.ToArray

            If Get_Results.NodeList Is Nothing Then Return False
            If Get_Results.NodeList.Length < 1 Then Return False
        End If

        If Get_Results.NodeList.Contains(Home) Then Return True

        For Each Item As Class_NoObfuscation.AssNodeEnd In Get_Results.NodeList
            If Item.Node = CTRL_Node Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' With DoNotQueueCommand set, INDICATOR_INDICATOR_GET is called directly. Otherwise up to
    ''' three attempts are made through the command queue. Each attempt resets and re-enqueues the
    ''' same entry, signals mvarAPI.ARE and polls for completion. The result is the first
    ''' non-negative returned_level, or -1.
    ''' </summary>
    Friend Function INDICATOR_INDICATOR_GET_queued(nodeid As Byte, eWait As ZW_ConstantsEnums.eWaitOrNot, Optional DoNotQueueCommand As Boolean = False) As Integer
        Dim lmsg As String = "Get_Indicator_Real, nodeid: " & nodeid.ToString & ", DoNotQ=" & DoNotQueueCommand.ToString
        LogDebug(lmsg, Nothing, "")
        If DoNotQueueCommand Then
            Return INDICATOR_INDICATOR_GET(nodeid, eWait, -1)
        End If

        Dim entry As New zwque_entry
        Try
            For x As Integer = 1 To 3
                ' The entry object is reused across attempts, so completed must be cleared before
                ' each enqueue. Otherwise the wait loop would exit at once on a retry.
                entry.completed = False
                entry.command_type = ZW_ConstantsEnums.command_type_values.GET_INDICATOR
                entry.NodeID = nodeid
                entry.wait = IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)
                entry.zd = Nothing
                entry.Func_ID = &H87

                mvarAPI.zwCmdQ.Enqueue(entry)
                mvarAPI.ARE.Set()

                Dim SW As New Stopwatch
                SW.Start()

                ' Checks completion, then waits 50 ms, until 120000 ms (two minutes) have passed.
                ' An entry that never completes costs the full two minutes per attempt, about six
                ' minutes in all.
                Do
                    If entry.completed = True Then Exit Do
                    DoWait(50)
                Loop While SW.ElapsedMilliseconds < 120000

                ' A negative level counts as failure and triggers the next attempt, even when the
                ' entry completed.
                If entry.returned_level >= 0 Then Return CInt(entry.returned_level)

            Next
        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            LogError("Z-Wave Get_Indicator_Real failed, " & ex.Message, Nothing, "")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Sends a manufacturer-specific get without priority. The result is True only when the reply's
    ''' first byte is &amp;H72. Nothing, an empty reply, an ERROR reply or any other header gives
    ''' False.
    ''' </summary>
    Friend Function MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET_Boolean(node_id As Integer) As Boolean

        Dim Data As Byte() = MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(node_id, False)

        If Data Is Nothing OrElse Data.Length < 1 Then Return False

        If Data.Length = 5 Then
            ' A five-byte reply that reads ERROR in any letter case is the failure marker. It is
            ' tested before the header byte.
            If System.Text.Encoding.Default.GetString(Data).ToUpper = "ERROR" Then Return False

        End If

        If Data(0) = &H72 Then
            Return True
        Else
            LogDebug("Return from Get_Manufacturer_ID for node " & node_id.ToString & " is " & ZWaveAPI.Debug_Frame(Data), Nothing, "")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Formats the device's neighbors as text, using Get_Neighbor_List_Array for the node IDs. For
    ''' neighbors 2, 5 and 9 the result is "3 Neighbors: 2, 5, 9", or "2, 5, 9" with BareList. Guard
    ''' failures and exceptions come back as message text, not as an empty string.
    ''' </summary>
    Friend Function Get_Neighbor_List(ByRef zd As clsZWaveDevice, Optional ByVal BareList As Boolean = False) As String
        Dim s As String = ""

        If zd Is Nothing Then Return "Invalid Z-Wave Device"
        ' These guards repeat the array function's checks but return an explanation, which also
        ' happens when BareList is set.
        If zd.ZWRoot.Neighbor_Info Is Nothing Then Return "No Neighbor Information Available"
        If zd.ZWRoot.Neighbor_Info.Length < 1 Then Return "No Neighbor Information"

        Dim Neighbors() As Byte = Nothing
        Dim Num_Neighbors As Integer = 0

        Try
            Neighbors = Get_Neighbor_List_Array(zd)

            If Neighbors Is Nothing Then
                Num_Neighbors = 0
            Else
                Num_Neighbors = Neighbors.Count
            End If

            If Num_Neighbors = 0 Then
                If BareList Then Return ""
                Return "No Neighbors"
            End If

            If Num_Neighbors = 1 Then
                s = Neighbors(0).ToString
                If BareList Then Return s
                Return "One Neighbor: " & s
            End If

            s = ""
            For Each Neighbor As Byte In Neighbors
                ' An empty s marks the first item, so the list gets no leading separator.
                If s.Trim = "" Then
                    s = Neighbor.ToString
                Else
                    s = s & ", " & Neighbor.ToString
                End If
            Next

            If BareList Then Return s

            Return Num_Neighbors.ToString & " Neighbors: " & s

        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Neighbor_Info is a bitmask: bit y of byte x means node x*8+y+1 is a neighbor. For example,
    ''' Neighbor_Info(1) = &amp;H05 sets bits 0 and 2, which gives nodes 9 and 11. Bytes 0 to 28
    ''' cover nodes 1 to 232. The device's own node is always skipped.
    ''' </summary>
    Friend Function Get_Neighbor_List_Array(ByRef zd As clsZWaveDevice) As Byte()

        Dim Neighbors As New List(Of Byte)
        If zd Is Nothing Then Return Neighbors.ToArray
        If zd.ZWRoot.Neighbor_Info Is Nothing Then Return Neighbors.ToArray
        If zd.ZWRoot.Neighbor_Info.Length < 1 Then Return Neighbors.ToArray

        ' An array shorter than 29 bytes throws an index exception part way through. The Catch
        ' then returns the neighbors collected before the failure.
        Try
            Dim x As Integer
            Dim y As Integer

            Dim NodeID As Byte

            For x = 0 To 28
                For y = 0 To 7
                    ' The largest value is 28*8+8 = 232, so CByte cannot overflow.
                    NodeID = CByte(x * 8 + (y + 1))
                    If NodeID = zd.Node_ID Then Continue For
                    ' Each case tests the mask 1 shifted left by y, pairing bit y with node
                    ' x*8+y+1.
                    Select Case y
                        Case 0
                            If (zd.ZWRoot.Neighbor_Info(x) And &H1) <> 0 Then Neighbors.Add(NodeID)
                        Case 1
                            If (zd.ZWRoot.Neighbor_Info(x) And &H2) <> 0 Then Neighbors.Add(NodeID)
                        Case 2
                            If (zd.ZWRoot.Neighbor_Info(x) And &H4) <> 0 Then Neighbors.Add(NodeID)
                        Case 3
                            If (zd.ZWRoot.Neighbor_Info(x) And &H8) <> 0 Then Neighbors.Add(NodeID)
                        Case 4
                            If (zd.ZWRoot.Neighbor_Info(x) And &H10) <> 0 Then Neighbors.Add(NodeID)
                        Case 5
                            If (zd.ZWRoot.Neighbor_Info(x) And &H20) <> 0 Then Neighbors.Add(NodeID)
                        Case 6
                            If (zd.ZWRoot.Neighbor_Info(x) And &H40) <> 0 Then Neighbors.Add(NodeID)
                        Case 7
                            If (zd.ZWRoot.Neighbor_Info(x) And &H80) <> 0 Then Neighbors.Add(NodeID)
                    End Select

                Next y
            Next x

            Return Neighbors.ToArray
        Catch ex As Exception
            Return Neighbors.ToArray
        End Try

    End Function

    ''' <summary>
    ''' Sends a version 1 notification get built from AlarmType. The result is True when a reply of
    ''' at least four bytes arrives that is not exactly "ERROR". An exception from the frame builder
    ''' or the get counts as no reply.
    ''' </summary>
    Friend Function NOTIFICATION_NOTIFICATION_GET_V1_Boolean(ByRef zd As clsZWaveDevice, AlarmType As Integer, Priority As Boolean) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Alarm_V1 called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        Dim Data() As Byte = Nothing

        Try
            Data = NOTIFICATION_NOTIFICATION_GET_V1(zd.Node_ID, NOTIFICATION_NOTIFICATION_GET_V1_Frame(AlarmType), zd.ZWData.CommandClass_Instance, Priority)
        Catch ex As Exception
            Data = Nothing
        End Try

        If Not Data Is Nothing Then
            ' The shorter-than-four test comes first, so the ERROR test applies only to replies of
            ' exactly five bytes.
            If Data.Length < 4 Then 'the reports
                LogDebug("GetSet_Alarm_V1 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
                Return False
            ElseIf Data.Length = 5 Then
                If System.Text.Encoding.Default.GetString(Data) = "ERROR" Then Return False
            End If
        Else
            LogDebug("GetSet_Alarm_V1 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Version 2 form of the notification get. It needs at least nine reply bytes and logs short or
    ''' missing replies. There is no Try here, so exceptions from the frame builder or the get reach
    ''' the caller.
    ''' </summary>
    Friend Function NOTIFICATION_NOTIFICATION_GET_V2_Boolean(ByRef zd As clsZWaveDevice, AlarmType As Byte, ZWAlarmType As Byte, Priority As Boolean) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Alarm_V2 called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        Dim Data() As Byte = Nothing


        Data = NOTIFICATION_NOTIFICATION_GET_V2(zd.Node_ID, NOTIFICATION_NOTIFICATION_GET_V2_Frame(AlarmType, ZWAlarmType), zd.ZWData.CommandClass_Instance, Priority)
        If Not Data Is Nothing Then
            If Data.Length < 9 Then 'the reports
                LogDebug("GetSet_Alarm_V2 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
                Return False
            ElseIf Data.Length = 5 Then
                If System.Text.Encoding.Default.GetString(Data) = "ERROR" Then Return False
            End If
        Else
            LogDebug("GetSet_Alarm_V2 called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads a door lock's mode and returns byte 2 of the report. It returns -1 for a null device
    ''' or invalid node, and -3 for a missing or short reply. With DoNotWait it returns -1 on the
    ''' BASIC_GET path and 0 on the normal path. A lock that Schlage_Lock reports as Version1 is
    ''' read with a secure BASIC_GET instead. That result becomes a report frame, which is enqueued
    ''' so it is handled like a real door lock report.
    ''' </summary>
    Friend Function DOOR_LOCK_DOOR_LOCK_OPERATION_GET_Branch(ByRef zd As clsZWaveDevice, eWait As ZW_ConstantsEnums.eWaitOrNot, Priority As Boolean) As Integer

        If zd Is Nothing Then Return -1

        Dim Lock_Type As ZW_ConstantsEnums.Schlage_Lock_Enum = ZW_ConstantsEnums.Schlage_Lock_Enum.Unknown
        Dim NID As Integer = zd.Node_ID
        ' Schlage_Lock is consulted only for manufacturer ID 59, and it runs before the node ID
        ' check below.
        If zd.ZWRoot.Manufacturer_ID = 59 Then
            Lock_Type = mvarAPI.gZWave.Schlage_Lock(zd)
        End If

        Dim Data() As Byte = Nothing

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Door_Lock called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return -1
        End If

        If Lock_Type = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
            Dim R As Integer = BASIC_BASIC_GET(NID, eWait, ZW_ConstantsEnums.ZWSecureTrans.Secure)
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return -1 'next time this device does a change we'll know more

            ' Traced: R = 0 gives Door_Unsecured, and any positive R gives Door_Secured. R = -1
            ' becomes the five ERROR bytes, which are shorter than seven, so the result is -3.
            If R < 0 Then
                LogDebug("GetSet_Door_Lock failed with BASIC_GET... Nothing left to do but give up.", Nothing, "")
                Data = ASCIIEncoding.Default.GetBytes("ERROR")
            Else
                Dim Mode As ZW_ConstantsEnums.DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE
                If R = 0 Then
                    Mode = ZW_ConstantsEnums.DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE.Door_Unsecured
                Else
                    Mode = ZW_ConstantsEnums.DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE.Door_Secured
                End If

                ' The Mode byte is the first argument to Zw_DoorLockOperationReportFrame. The
                ' other arguments are fixed values.
                Data = FrameGenerator.Zw_DoorLockOperationReportFrame(CByte(Mode), 17, 2, 0, 0)

            End If
        Else
            Data = DOOR_LOCK_DOOR_LOCK_OPERATION_GET(NID, eWait, zd.ZWData.CommandClass_Instance, Priority)
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return 0

        End If

        Dim Ignore As Boolean = False

        If Not Data Is Nothing Then
            ' Seven bytes is the minimum accepted length, which keeps the later read of Data(2)
            ' within range.
            If Data.Length < 7 Then
                If gDebugLog Then LogDebug("GetSet_Door_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was too short.", Nothing, "")
                If Lock_Type = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
                    If gDebugLog Then LogDebug("GetSet_Door_Lock failed, but this is a Schlage and so now attempting BASIC_GET", Nothing, "")
                End If
                Ignore = True
            End If
        Else
            LogDebug("GetSet_Door_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")
            Ignore = True
        End If

        ' -3 means a missing reply, or a reply under 7 bytes, from the door lock or BASIC_GET request.
        If Ignore Then Return -3

        If Lock_Type = ZW_ConstantsEnums.Schlage_Lock_Enum.Version1 Then
            ' Only the report built from BASIC_GET is enqueued here. Replies from
            ' DOOR_LOCK_DOOR_LOCK_OPERATION_GET are only returned.
            mvarAPI.gZWave.Set_New_Level_Enqueue(zd, Zensys.ZWave.CommandClasses.Types.Door_Lock, Data, zd.ZWData.CommandClass_Instance)
        End If

        Return Data(2)

    End Function

    ''' <summary>
    ''' Checks the lock state for success or failure. Caller-supplied Data of three or more bytes is
    ''' checked without sending a request. Otherwise LOCK_LOCK_GET is called, and the node ID is
    ''' validated only in that case.
    ''' </summary>
    Friend Function LOCK_LOCK_GET_Boolean(ByRef zd As clsZWaveDevice, eWait As ZW_ConstantsEnums.eWaitOrNot, Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim INeedToGet As Boolean = False
        If Not Data Is Nothing Then
            If Data.Length < 3 Then INeedToGet = True
        Else
            INeedToGet = True
        End If

        Dim node As Integer = zd.Node_ID

        If INeedToGet And ZWave_Utils.InvalidNode(node) Then
            LogDebug("GetSet_Lock called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        If INeedToGet = True Then
            Data = LOCK_LOCK_GET(node, eWait, zd.ZWData.CommandClass_Instance, Priority)
        End If

        If Not Data Is Nothing Then
            ' The ERROR test comes before the length test. A five-byte reply that is not "ERROR"
            ' is accepted.
            If Data.Length = 5 Then
                If System.Text.Encoding.Default.GetString(Data) = "ERROR" Then Return False
            ElseIf Data.Length < 3 Then
                LogDebug("GetSet_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
                Return False
            End If
            Return True
        Else
            LogDebug("GetSet_Lock called for " & DeviceName(zd.dvRef) & ", the request was made but the return was NOTHING.", Nothing, "")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fetches manufacturer information and passes it to SaveManufacID only when the first byte is
    ''' &amp;H72. A Nothing or empty reply logs a warning. A reply with any other first byte is
    ''' dropped without a log entry.
    ''' </summary>
    Friend Sub MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET_Sub(ByRef zd As clsZWaveDevice, Priority As Boolean)

        If zd Is Nothing Then Return

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return

        Dim Data As Byte() = MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(zd.Node_ID, Priority)

        If Data Is Nothing Then
            LogWarning("Failed to get manufacturer information from " & DeviceName(zd.dvRef) & " (Node " & zd.Node_ID.ToString & ")", Nothing, "")
            Return
        ElseIf Data.Length < 1 Then
            LogWarning("Failed to get manufacturer information from " & DeviceName(zd.dvRef) & " (Node " & zd.Node_ID.ToString & ")", Nothing, "")
            Return
        End If

        If Data(0) = &H72 Then SaveManufacID(zd, Data)

    End Sub

    ''' <summary>
    ''' Requests a meter reading with a frame built from ccs_Scale and two zeros. The result is True
    ''' for a reply of five or more bytes that is not exactly "ERROR".
    ''' </summary>
    Friend Function METER_METER_GET_Boolean(ByRef zd As clsZWaveDevice, eWait As ZW_ConstantsEnums.eWaitOrNot, Priority As Boolean) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then
            LogDebug("GetSet_Meter called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        Dim Data() As Byte = Nothing

        Data = METER_METER_GET(zd.Node_ID, eWait, METER_METER_GET_Frame(zd.ZWData.ccs_Scale, 0, 0), zd.ZWData.CommandClass_Instance, Priority)
        If Not Data Is Nothing Then
            If Data.Length = 5 Then
                If System.Text.Encoding.Default.GetString(Data) = "ERROR" Then Return False
            ElseIf Data.Length < 5 Then
                LogDebug("GetSet_Meter called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")
                Return False
            End If
            Return True
        Else
            LogDebug("GetSet_Meter called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reuses caller-supplied Data when it has at least seven bytes, and otherwise sends
    ''' SCREEN_MD_SCREEN_MD_GET. A valid report is passed to Set_New_Level_Enqueue as Screen_Meter
    ''' data, and failures end the sub after a debug log.
    ''' </summary>
    Friend Sub SCREEN_MD_SCREEN_MD_GET_Sub(ByRef zd As clsZWaveDevice, eWait As ZW_ConstantsEnums.eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing)

        If zd Is Nothing Then Return

        Dim INeedToGet As Boolean = False

        If Not Data Is Nothing Then
            If Data.Length < 7 Then INeedToGet = True
        Else
            INeedToGet = True
        End If

        Dim node As Integer = zd.Node_ID
        If INeedToGet And ZWave_Utils.InvalidNode(node) Then
            LogDebug("GetSet_ScreenMD called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return
        End If

        If INeedToGet Then
            Data = SCREEN_MD_SCREEN_MD_GET(node, eWait, zd.ZWData.CommandClass_Instance)
        End If

        ' INeedToGet is reused here as a failure flag, so the enqueue runs only for a reply of
        ' seven or more bytes.
        INeedToGet = False
        If Not Data Is Nothing Then
            If Data.Length < 7 Then
                LogDebug("GetSet_ScreenMD called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")
                INeedToGet = True
            End If
        Else
            LogDebug("GetSet_ScreenMD called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
            INeedToGet = True
        End If

        If INeedToGet Then Return

        mvarAPI.gZWave.Set_New_Level_Enqueue(zd, Zensys.ZWave.CommandClasses.Types.Screen_Meter, Data, zd.ZWData.CommandClass_Instance)

    End Sub

    ''' <summary>
    ''' Rejects a Sensor value that is not defined in ZW_SENSOR_ALARM_TYPES before anything else.
    ''' Caller-supplied Data of seven or more bytes is checked without a request. Otherwise
    ''' SENSOR_ALARM_SENSOR_ALARM_GET is called, and the result is True for a reply of seven or more
    ''' bytes.
    ''' </summary>
    Friend Function SENSOR_ALARM_SENSOR_ALARM_GET_Boolean(ByRef zd As clsZWaveDevice, Sensor As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES, Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES), Sensor) Then Return False

        Dim INeedToGet As Boolean = False

        If Not Data Is Nothing Then
            If Data.Length < 7 Then INeedToGet = True
        Else
            INeedToGet = True
        End If

        Dim node As Integer = zd.Node_ID
        If INeedToGet And ZWave_Utils.InvalidNode(node) Then
            LogDebug("GetSet_SensorAlarm called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing, "")
            Return False
        End If

        If INeedToGet Then
            Data = SENSOR_ALARM_SENSOR_ALARM_GET(node, Sensor, zd.ZWData.CommandClass_Instance, Priority)
        End If

        If Not Data Is Nothing Then
            ' The five-byte ERROR test runs first. Any other reply under seven bytes falls to the
            ' short-reply branch and returns False.
            If Data.Length = 5 Then
                If System.Text.Encoding.Default.GetString(Data) = "ERROR" Then Return False
            ElseIf Data.Length < 7 Then
                LogDebug("GetSet_SensorAlarm called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing, "")
                Return False
            End If
            Return True
        Else
            LogDebug("GetSet_SensorAlarm called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing, "")
            Return False
        End If

    End Function

End Class
End Namespace
