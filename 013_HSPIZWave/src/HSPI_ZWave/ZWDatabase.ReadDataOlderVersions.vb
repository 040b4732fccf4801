' Reads one Z-Wave data record from an SQLite row stored by versions 3.0 and older, and turns it
' into a version 3.0 data object. The function scans the row's columns by name for the device
' reference, the stored object version and the serialized object bytes. It then picks a decoder.
' Version 2.1 bytes go through clsZWaveData. Any other version is tried as the 2.2 layout, then
' the storage layout, then the 2.0 storage layout. Per-device fields land on the new data object,
' while per-node fields move onto the root object held by the network from DM, which is written
' back and flagged modified. Failures leave the ByRef result as Nothing and return False.
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports Newtonsoft.Json

Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application
Imports Scheduler

Namespace HSPI_ZWave
         Partial Class ZWDatabase

#Region "Z-Wave Database Object I/O - Old versions 3.0 and older"

#Region "Reading"

        ''' <summary>
        ''' Returns True with ZW filled when the current row decodes. ZW is replaced rather than
        ''' updated, so any object the caller passes in is discarded. The reader must already sit on
        ''' a record, because every column is read from the current row and the reader is never
        ''' advanced here. Every failure path sets ZW to Nothing before returning False, except the
        ''' version 2.0 branch and the final 2.0 storage attempts.
        ''' </summary>
        Private Function SQLReader_ZWData_OlderVersions(ByRef ZW As clsZWaveDataV3dot0, ByRef SQLreader As SQLiteDataReader) As Boolean
            '3.0 or older

            'Read a ZWData object from the database
            Try
                ' Receives the raw serialized object from the object_data column. It is reused as
                ' the input for every decoder attempt below, so each fallback reads the same
                ' bytes.
                Dim tmp As Byte()
                ' Local copy of the device reference. ZW is replaced several times below, and this
                ' copy is what gets queued in ToDelete. It stays 0 when the row has no dvref
                ' column.
                Dim dvRef As Integer

                ' Stored object version. It stays 0 when the row has no object_version column.
                ' Then neither the 2 nor the 2.1 test matches, so decoding starts with the 2.2
                ' layout, and the final version test still marks the result Dirty.
                Dim DBV As Double

                ' The two four-byte home IDs differ only in their last byte. This gives the
                ' initial 3.0 root and the root handed to the older-format constructors separate
                ' identities. The real root later comes from the network, or is built from the
                ' stored home ID.
                Dim RootHomeID(3) As Byte
                RootHomeID(0) = &HAA
                RootHomeID(1) = &HBB
                RootHomeID(2) = &HCC
                RootHomeID(3) = &HDD

                Dim RootZERO(3) As Byte
                RootZERO(0) = &HAA
                RootZERO(1) = &HBB
                RootZERO(2) = &HCC
                RootZERO(3) = &HDE

                ' vDev and theExtraData are used only in the 2.1 path, as a second source for the
                ' node ID and home ID when the network has no matching root.
                Dim vDev As Scheduler.Classes.DeviceClass = Nothing
                Dim theExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing

                ' x is the 3.0 root that the conversions copy node-level fields onto
                ' (manufacturer, neighbors, versions, associations). Each path reassigns it to the
                ' network's root before copying, so fields never stay on this initial instance
                ' after a successful conversion.
                Dim x As New clsZWaveRoot_3dot0(255, RootHomeID)
                ' xZero only seeds the constructors of the older data classes. Their contents are
                ' then overwritten by deserialization, so this root carries no information of its
                ' own.
                Dim xZero As New clsZWaveRoot(255, RootZERO)

                ' Targets for the two storage-layout fallbacks. They stay Nothing unless the
                ' earlier decoders fail and set the matching workaround flag.
                Dim zws As clsZWaveDataSTORAGE = Nothing
                Dim zws2dot0 As clsZWaveDataSTORAGE_2dot0 = Nothing

                ' An instance must exist before the column scans, because the version check reads
                ' ZW.Version and ZW.dvRef and ReadDB fills ZW.dvRef directly.
                ZW = New clsZWaveDataV3dot0(x, 99999)

                tmp = Nothing

                'Get the dvRef
                For i As Integer = 0 To SQLreader.FieldCount - 1
                    ' Column names are compared in lower case, so the schema's capitalisation does
                    ' not matter. Exit For stops at the first column named dvref, and a second one
                    ' would be ignored.
                    Select Case SQLreader.GetName(i).ToLower
                        Case "dvref"
                            ReadDB(ZW.dvRef, SQLreader, i)
                            dvRef = ZW.dvRef
                            Exit For
                    End Select
                Next

                'Get the DB version
                For i As Integer = 0 To SQLreader.FieldCount - 1
                    Select Case SQLreader.GetName(i).ToLower
                        Case "object_version"
                            ReadDB(DBV, SQLreader, i)

                            ' A mismatch is only logged, not rejected. For example, a stored 2.1
                            ' against a current version of 3.0 writes a debug line and is then
                            ' converted further down. Whether the row loads is decided by the
                            ' decoders.
                            If DBV <> ZW.Version Then
                                Dim nodeStr As String
                                Try
                                    ' Building the reference text sits in its own Try so that
                                    ' logging can never abort the read. If it throws, the message
                                    ' shows "(Unknown)" instead.
                                    nodeStr = "Ref=" & ZW.dvRef.ToString
                                Catch ex As Exception
                                    nodeStr = "(Unknown)"
                                End Try

                                If gDebugLog Then LogDebugDB("There is a Z-Wave Data object with an unsupported version in the database - it MAY NOT be loaded! Data: " & nodeStr)
                            End If
                            Exit For
                    End Select
                Next

                ' A fresh blank object with the version of the current class. If the row has no
                ' object_data column, the loop below never matches, and this blank object is
                ' returned with True.
                ZW = New clsZWaveDataV3dot0(x, 999999)
                ' Scratch deserialization targets for the 2.1 and 2.2 layouts. Their fields are
                ' copied onto ZW and x after a successful decode.
                Dim ZW2_1 As New clsZWaveData(xZero, 999998)
                Dim ZW2_2 As New clsZWaveDataV2dot2(xZero, 999997)
                ' The network that owns the root node. Each conversion path looks it up by the
                ' decoded home ID. The root is written back into it, and it is flagged modified at
                ' the end of that path.
                Dim ZNET2 As clsZWNetwork_V3dot0 = Nothing

                ' Only the object_data column is processed. The Exit For after the Try ends the
                ' scan once the first such column has been handled, whether the conversion
                ' succeeded or not.
                For index As Integer = 0 To SQLreader.FieldCount - 1
                    Select Case SQLreader.GetName(index).ToLower
                        Case "object_data"
                            ' A missing or zero-length payload is rejected before any decoder
                            ' runs. ZW is cleared in both cases so the caller cannot mistake the
                            ' blank object for a loaded one.
                            ReadDB(tmp, SQLreader, index)

                            'Deserialize the object
                            If tmp Is Nothing Then
                                'Read the Object into field
                                ZW = Nothing
                                Return False
                            ElseIf tmp.Length < 1 Then
                                ZW = Nothing
                                Return False
                            End If

                            ' Every exception inside the conversion is caught by the handler after
                            ' the version branches. That handler logs it to both the debug and
                            ' error logs, clears ZW and returns False.
                            Try

                                '############ CONVERSION OF VERSION 2.0 TO VERSION 3.0 ##################
                                If DBV <> ZW.Version AndAlso DBV = 2 Then
                                    'This is the version 3 loading data source, therefore version 2 is not supported here
                                    'This should not happen.  The data should have been converted while reading V2 data into V3 data on the first pass through - read db V2 into V2.2, then convert V2.2 into V3.0
                                    'You could convert version 2 - but only into version 2.1, not version 3.0.  To fix this, update to V2.1 and exit, get V2.1 loaded properly and then close and go to V3.0
                                    LogError("Error, version 2.0 Z-Wave data encountered and the current version is " & ZW.Version.ToString & " backward compatibility is only supported one version back.  You will need to open the Z-Wave database with an early version so that it can be migrated to 2.1 and then open it with this version to migrate it to 2.2.")
                                    ' Exit Function returns the Boolean default False, because the
                                    ' function's return value was never assigned. Clearing ZW
                                    ' first tells the caller that nothing was loaded.
                                    ZW = Nothing
                                    Exit Function
                                End If

                                '############ CONVERSION OF VERSION 2.1 TO VERSION 3.0 ##################
                                If DBV <> ZW.Version AndAlso DBV = 2.1 Then
                                    'Trying to load the databases from v2.1 database into v3.0 structure
                                    Try
                                        ' The 2.1 bytes are decoded into ZW2_1. A False result or
                                        ' an exception stops the conversion before any network or
                                        ' root is touched, so nothing shared is modified.
                                        If Not DeSerializeObject(tmp, ZW2_1, "[Read Data_OLD(A)]", True) Then
                                            LogError("Error, could not deserialize version 2.1 Z-Wave object data for conversion to 2.2.")
                                            Return False
                                        End If
                                    Catch ex As Exception
                                        LogError("Error, could not deserialize version 2.1 Z-Wave object data for conversion to 2.2:=" & ex.Message)
                                        Return False
                                    End Try

                                    Try
                                        ' The network is found by the home ID that the 2.1 object
                                        ' carries. Without it there is nowhere to store the
                                        ' updated root, so the row is rejected rather than
                                        ' converted partially.
                                        ZNET2 = DM.Network_Get_30(ZW2_1.HomeID)
                                    Catch ex As Exception
                                        ZNET2 = Nothing
                                    End Try
                                    If ZNET2 Is Nothing Then
                                        LogError("Error, could not get a network object for the conversion of a 2.1 Z-Wave data object to 2.2.")
                                        Return False
                                    End If

                                    Try
                                        ' The root already known to the network is preferred, so
                                        ' that converted node fields merge into the node the
                                        ' running network uses. A missing entry or a lookup
                                        ' exception leaves x Nothing and starts the fallbacks.
                                        x = ZNET2.ZWRoot(ZW2_1.RootNodeID)
                                    Catch ex As Exception
                                        x = Nothing
                                    End Try
                                    If x Is Nothing Then
                                        'Try to get root node from the dv ref of the object being converted
                                        vDev = Nothing
                                        Try
                                            ' Second source for the root is the HomeSeer device
                                            ' named by the object's own dvRef. Its plug-in extra
                                            ' data can hold the node ID and home ID. Each empty
                                            ' branch below simply leaves x Nothing.
                                            vDev = hs.GetDeviceByRef(ZW2_1.dvRef)
                                        Catch ex As Exception
                                            vDev = Nothing
                                        End Try
                                        If vDev Is Nothing Then
                                        Else
                                            theExtraData = vDev.PlugExtraData_Get(hs)
                                            If theExtraData Is Nothing Then
                                            Else
                                                ' The extra data is used only when it has at least
                                                ' 20 named entries and its key list contains the
                                                ' lower-case names homeid and node_id. The values
                                                ' are then read with the mixed-case names.
                                                If theExtraData.NamedCount < 20 Then
                                                Else
                                                    Dim StringKeys() As String = Nothing
                                                    StringKeys = theExtraData.GetNamedKeys
                                                    If StringKeys Is Nothing OrElse StringKeys.Count < 2 Then
                                                    ElseIf Not StringKeys.Contains("HomeID".ToLower) Then
                                                    ElseIf Not StringKeys.Contains("Node_ID".ToLower) Then
                                                    Else
                                                        '2 strings, HomeID and Node_ID, no problem
                                                        Dim r_Str As String = ""
                                                        ' Assigning Nothing to a Byte gives 0. If reading
                                                        ' Node_ID throws, the root below is still built,
                                                        ' with node 0.
                                                        Dim r_Node As Byte = Nothing
                                                        Dim r_HmID(3) As Byte

                                                        Try
                                                            r_Node = theExtraData.GetNamed("Node_ID")
                                                        Catch ex As Exception
                                                            r_Node = Nothing
                                                        End Try
                                                        r_Str = theExtraData.GetNamed("HomeID").ToString

                                                        ' The trimmed HomeID text must be exactly eight
                                                        ' characters before HomeIDRawFromString converts it.
                                                        ' For example, a ten-character value with one space
                                                        ' at each end trims to eight and passes, while seven
                                                        ' characters skip the root.
                                                        If r_Str.Trim.Length <> 8 Then
                                                        Else
                                                            r_HmID = HomeIDRawFromString(r_Str)
                                                            ' ValidHomeID is the last gate. If the raw bytes
                                                            ' fail it, x stays Nothing and the next fallback
                                                            ' builds root 255 from the data's own home ID.
                                                            If Not ValidHomeID(r_HmID) Then
                                                            Else
                                                                Try
                                                                    x = New clsZWaveRoot_3dot0(r_Node, r_HmID)
                                                                Catch ex As Exception
                                                                    x = Nothing
                                                                End Try
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Last resort: a root with node ID 255 on the 2.1 object's
                                    ' home ID. The error is logged first, so the substitution
                                    ' shows up in the log even when this construction succeeds.
                                    If x Is Nothing Then
                                        LogError("Error, could not get a ROOT object for the conversion of a 2.1 Z-Wave data object to 2.2.  The converted Z-Wave data object will have a node ID of 0.")
                                        Try
                                            x = New clsZWaveRoot_3dot0(255, HomeIDRawFromString(ZW2_1.HomeID))
                                        Catch ex As Exception
                                            x = Nothing
                                        End Try
                                    End If

                                    ' With no root at all, the device reference is queued for
                                    ' deletion. The list is created on first use. Because the
                                    ' local dvRef comes from the dvref column, a row without that
                                    ' column queues 0.
                                    If x Is Nothing Then
                                        If ToDelete Is Nothing Then ToDelete = New List(Of Integer)
                                        ToDelete.Add(dvRef)
                                        Return False
                                    End If

                                    ' The new data object is built on the chosen root and keeps
                                    ' the 2.1 device reference. Each line below sends a field
                                    ' either to ZW (per device) or to x (per node).
                                    ZW = New clsZWaveDataV3dot0(x, ZW2_1.dvRef)
                                    ZW.AdditionalDisplayData = ZW2_1.AdditionalDisplayData
                                    ZW.Alarm_Types = ZW2_1.Alarm_Types
                                    ' Each nonzero group that has a detail entry is recreated on
                                    ' the root with its MaxThisGroup. Each member node byte
                                    ' becomes an AssNodeEnd with endpoint 0. For example, group 1
                                    ' holding nodes 5 and 7 becomes (5,0) and (7,0). An exception
                                    ' ends the loop silently, and groups added before it stay.
                                    If ZW2_1.Associations IsNot Nothing Then
                                        Try
                                            x.Associations.Num_Ass_Groups_Reported = ZW2_1.Associations.Num_Ass_Groups_Reported
                                            If ZW2_1.Associations.AssGroupList IsNot Nothing AndAlso
                                                ZW2_1.Associations.AssGroupList.Length > 0 Then

                                                Dim theAssGroup As clsAssInformation.clsAssDetail = Nothing
                                                Dim theGroupPopulation() As Byte = Nothing
                                                Dim theMultiGroup As clsAssInformationV2.clsAssDetailMulti = Nothing
                                                Dim theMultiAssNodeEnd As AssNodeEnd = Nothing

                                                For Each grp As Byte In ZW2_1.Associations.AssGroupList
                                                    If grp = 0 Then Continue For
                                                    If ZW2_1.Associations.Item(grp) Is Nothing Then Continue For
                                                    theGroupPopulation = ZW2_1.Associations.AssGroup_GetAssociations(grp)
                                                    x.Associations.AddGroup(grp)
                                                    x.Associations.Item(grp).MaxThisGroup = ZW2_1.Associations.Item(grp).MaxThisGroup

                                                    If theGroupPopulation IsNot Nothing AndAlso theGroupPopulation.Length > 0 Then
                                                        For Each theNode As Byte In theGroupPopulation
                                                            theMultiAssNodeEnd = New AssNodeEnd
                                                            theMultiAssNodeEnd.Node = theNode
                                                            theMultiAssNodeEnd.Endpoint = 0
                                                            x.Associations.Item(grp).AddAssNode(theMultiAssNodeEnd)
                                                        Next
                                                    End If
                                                Next
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If

                                    ' Plain value copies onto the data object. The names match one
                                    ' to one between the 2.1 and 3.0 classes, except mvRelate,
                                    ' which becomes Relationship further down.
                                    ZW.CCBasic = ZW2_1.CCBasic
                                    ZW.ccs_Scale = ZW2_1.ccs_Scale
                                    ZW.ccs_SubType = ZW2_1.ccs_SubType
                                    ZW.ccs_Type = ZW2_1.ccs_Type
                                    ZW.Climate_Control_Setback = ZW2_1.Climate_Control_Setback
                                    ZW.CommandClass = ZW2_1.CommandClass
                                    ZW.CommandClass_Instance = ZW2_1.CommandClass_Instance
                                    ZW.CommandClass_Version = ZW2_1.CommandClass_Version
                                    ZW.Door_Lock_Logging_Max_Records = ZW2_1.Door_Lock_Logging_Max_Records
                                    ZW.GotCCVersion = ZW2_1.GotCCVersion
                                    ZW.LevelChangeDecrease = ZW2_1.LevelChangeDecrease
                                    ' IgnorantNonListener is a node property in 3.0, so it is set
                                    ' on the root rather than on ZW, even though it sits between
                                    ' data-object lines.
                                    x.IgnorantNonListener = ZW2_1.IgnorantNonListener
                                    ZW.LevelChangeStart = ZW2_1.LevelChangeStart
                                    ZW.LevelChangeStartLevel = ZW2_1.LevelChangeStartLevel

                                    ' Manufacturer identifiers describe the node, so they go to
                                    ' the root. Every data object sharing that root therefore sees
                                    ' the same values.
                                    x.Manufacturer_ID = ZW2_1.Manufacturer_ID
                                    x.Manufacturer_Prod_ID = ZW2_1.Manufacturer_Prod_ID
                                    x.Manufacturer_Prod_Type = ZW2_1.Manufacturer_Prod_Type

                                    ZW.Meter_Energy_Rate = ZW2_1.Meter_Energy_Rate
                                    ' Endpoint capability packets are appended to any list the
                                    ' root already holds instead of replacing it. The list is
                                    ' created only when the root has none.
                                    If ZW2_1.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso ZW2_1.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                        If x.Multi_Channel_Endpoint_Caps Is Nothing Then x.Multi_Channel_Endpoint_Caps = New List(Of MCPacket)
                                        For Each t As Class_NoObfuscation.MCPacket In ZW2_1.Multi_Channel_Endpoint_Caps
                                            x.Multi_Channel_Endpoint_Caps.Add(t)
                                        Next
                                    End If
                                    ' Assigned as a whole object, unlike the storage path, which
                                    ' copies MICC and MICCCount field by field.
                                    x.Multi_Instance_Info = ZW2_1.Multi_Instance_Info

                                    ' The meter support object is converted by serializing it and
                                    ' deserializing the bytes into a clsMETER_SUPPORTED. Payloads
                                    ' of 10 bytes or fewer are ignored. Any failure is swallowed,
                                    ' leaving ZW's own value in place.
                                    If ZW2_1.Meter_Support_Obj IsNot Nothing Then
                                        Try
                                            Dim d() As Byte = Nothing
                                            If SerializeObject(ZW2_1.Meter_Support_Obj, d) Then
                                                If d IsNot Nothing AndAlso d.Length > 10 Then
                                                    Dim v As New clsMETER_SUPPORTED

                                                    If DeSerializeObject(d, v, "[Read Data_OLD(B)]", False) Then
                                                        ZW.Meter_Support_Obj = v
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    x.Neighbor_Info = ZW2_1.Neighbor_Info
                                    ' Here the neighbor timestamp is set to Date.MinValue instead
                                    ' of being copied. The 2.2 and storage paths copy it from the
                                    ' stored object.
                                    x.Neighbor_Info_Updated = Date.MinValue

                                    x.Node_Location_Retrieved = ZW2_1.Node_Location_Retrieved
                                    x.Node_Name_Retrieved = ZW2_1.Node_Name_Retrieved
                                    Dim vv As String = ""
                                    vv = ZW2_1.Node_Version
                                    ' The stored version text is split by ZWave_Lib_Version and
                                    ' ZWave_App_Version into the library and application parts of
                                    ' the root's version info. A blank or whitespace-only value
                                    ' leaves the root's existing version info untouched.
                                    If vv IsNot Nothing AndAlso Not String.IsNullOrEmpty(vv.Trim) Then
                                        x.Node_Version_Info._ZWave = ZWave_Lib_Version(vv)
                                        x.Node_Version_Info._App = ZWave_App_Version(vv)
                                    End If
                                    ZW.Poll_Failures = ZW2_1.Poll_Failures
                                    ' Poll changes are appended, and the list is created only when
                                    ' ZW has none. A null or empty source leaves ZW.PollChanges as
                                    ' the constructor made it.
                                    If ZW2_1.PollChanges IsNot Nothing AndAlso ZW2_1.PollChanges.Count > 0 Then
                                        If ZW.PollChanges Is Nothing Then ZW.PollChanges = New List(Of Class_NoObfuscation.PollChange)
                                        For Each t As Class_NoObfuscation.PollChange In ZW2_1.PollChanges
                                            ZW.PollChanges.Add(t)
                                        Next
                                    End If

                                    ZW.PollCounter = ZW2_1.PollCounter
                                    ZW.PollRate = ZW2_1.PollRate

                                    ' The only renamed field in this path. The 2.1 relationship
                                    ' lives in mvRelate, while the 3.0 object calls it
                                    ' Relationship.
                                    ZW.Relationship = ZW2_1.mvRelate

                                    ZW.ScaleSet = ZW2_1.ScaleSet
                                    ZW.ScaleText = ZW2_1.ScaleText

                                    ' Same serialize-and-deserialize conversion as the meter
                                    ' object, this time into a clsZWScene constructed with the
                                    ' stored raw home ID. Short payloads and failures leave
                                    ' ZW.Scene unchanged.
                                    If ZW2_1.Scene IsNot Nothing Then
                                        Try
                                            Dim d() As Byte = Nothing
                                            If SerializeObject(ZW2_1.Scene, d) Then
                                                If d IsNot Nothing AndAlso d.Length > 10 Then
                                                    Dim v As New clsZWScene(ZW2_1.HomeIDRaw)

                                                    If DeSerializeObject(d, v, "[Read Data_OLD(C)]", False) Then
                                                        ZW.Scene = v
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    ZW.Scene_Button = ZW2_1.Scene_Button


                                    ZW.SceneName = ZW2_1.SceneName
                                    x.SecuritySchemeDone = ZW2_1.SecuritySchemeDone
                                    ZW.Sensor_Alarm_Types = ZW2_1.Sensor_Alarm_Types
                                    ZW.Sensor_Multilevel_Types = ZW2_1.Sensor_Multilevel_Types

                                    If ZW2_1.Notification_Event_Types IsNot Nothing AndAlso ZW2_1.Notification_Event_Types.Count > 0 Then
                                        ' The stored notification event list is placed under the
                                        ' entry for this object's ccs_Type. Only that one entry of
                                        ' Notification_Event_Types is set.
                                        ZW.Notification_Event_Types(ZW2_1.ccs_Type) = ZW2_1.Notification_Event_Types.ToArray
                                    End If

                                    x.Set_Remote_Interface = ZW2_1.Set_Remote_Interface
                                    ZW.Support_Byte = ZW2_1.Support_Byte
                                    ZW.Support_UShort = ZW2_1.Support_UShort
                                    ZW.User_Codes_Count = ZW2_1.User_Codes_Count

                                    x.WakeUp_Support = ZW2_1.WakeUp_Support

                                    'Now I have to save the root node back in the network now that it was modified
                                    'The update to 2.2 - 2.1 will be saved in the 3.0 network
                                    ZNET2.ZWRoot(x.NodeID) = x
                                    ' Setting Modified after storing the root under its own NodeID
                                    ' is what carries the node-level changes into the network.
                                    ' Without these two lines, the copied fields would exist only
                                    ' on x.
                                    ZNET2.Modified = True

                                Else
                                    'Not version 2.1
                                    Dim Need_2n1_WorkAround_To_Root As Boolean = False

                                    ' This branch handles every stored version other than 2.1,
                                    ' including rows already at the current version. It tries the
                                    ' 2.2 layout first. A failed decode or any exception sets the
                                    ' flag that moves on to the storage layout.
                                    Try
                                        If x Is Nothing Then x = New clsZWaveRoot_3dot0(255, RootHomeID)
                                        'ZWDATA LOADER FOR V2.2
                                        ZW2_2 = New clsZWaveDataV2dot2(xZero, 99999)

                                        ' A failed 2.2 decode is not an error here. It only raises
                                        ' the workaround flag, so the same bytes are retried as
                                        ' the storage layout below.
                                        If Not DeSerializeObject(tmp, ZW2_2, "[Read Data_OLD(D)]", True) Then
                                            'WORKAROUND FOR FORMATCHANGE4 - 2.2R6 - part of 100325-2
                                            Need_2n1_WorkAround_To_Root = True
                                        Else

                                            Try
                                                ' The network is looked up by the 2.2 object's home
                                                ' ID. A missing network rejects the row outright
                                                ' instead of trying the storage layouts.
                                                ZNET2 = DM.Network_Get_30(ZW2_2.HomeID)
                                            Catch ex As Exception
                                                ZNET2 = Nothing
                                            End Try
                                            If ZNET2 Is Nothing Then
                                                LogError("Error, could not get a network object for the conversion of a 2.2 Z-Wave data object to 3.0.")
                                                Return False
                                            End If

                                            Try
                                                x = ZNET2.ZWRoot(ZW2_2.RootNodeID)
                                            Catch ex As Exception
                                                x = Nothing
                                            End Try
                                            ' The 2.2 object carries both the root node ID and the
                                            ' raw home ID, so a missing network root is rebuilt
                                            ' directly from them. No device extra-data lookup is
                                            ' needed, unlike the 2.1 path.
                                            If x Is Nothing Then
                                                Try
                                                    x = New clsZWaveRoot_3dot0(ZW2_2.RootNodeID, ZW2_2.HomeIDRaw)
                                                Catch ex As Exception
                                                    x = Nothing
                                                End Try
                                            End If
                                            If x Is Nothing Then
                                                LogError("Error, could not get a root object for the conversion of a 2.2 Z-Wave data object to 3.0.")
                                                Return False
                                            End If


                                            ZW = New clsZWaveDataV3dot0(x, ZW2_2.dvRef)
                                            ZW.AdditionalDisplayData = ZW2_2.AdditionalDisplayData
                                            ZW.Alarm_Types = ZW2_2.Alarm_Types
                                            ' 2.2 group members are already AssNodeEnd values with
                                            ' their endpoints, so each is added as-is instead of
                                            ' being wrapped with endpoint 0. Exceptions still end
                                            ' the loop silently.
                                            If ZW2_2.Associations IsNot Nothing Then
                                                Try
                                                    x.Associations.Num_Ass_Groups_Reported = ZW2_2.Associations.Num_Ass_Groups_Reported
                                                    If ZW2_2.Associations.AssGroupList IsNot Nothing AndAlso
                                                ZW2_2.Associations.AssGroupList.Length > 0 Then

                                                        Dim theAssGroup As clsAssInformation.clsAssDetail = Nothing
                                                        Dim theGroupPopulation() As Byte = Nothing
                                                        Dim theMultiGroup As clsAssInformationV2.clsAssDetailMulti = Nothing
                                                        Dim theMultiAssNodeEnd As AssNodeEnd = Nothing
                                                        Dim theMultiAssNodes() As AssNodeEnd = Nothing

                                                        For Each grp As Byte In ZW2_2.Associations.AssGroupList
                                                            If grp = 0 Then Continue For
                                                            If ZW2_2.Associations.Item(grp) Is Nothing Then Continue For
                                                            theMultiAssNodes = ZW2_2.Associations.AssGroup_GetAssociations(grp)
                                                            x.Associations.AddGroup(grp)
                                                            x.Associations.Item(grp).MaxThisGroup = ZW2_2.Associations.Item(grp).MaxThisGroup

                                                            If theMultiAssNodes IsNot Nothing AndAlso theMultiAssNodes.Length > 0 Then
                                                                For Each theNode As AssNodeEnd In theMultiAssNodes
                                                                    x.Associations.Item(grp).AddAssNode(theNode)
                                                                Next
                                                            End If
                                                        Next
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If

                                            ZW.CCBasic = ZW2_2.CCBasic
                                            ZW.ccs_Scale = ZW2_2.ccs_Scale
                                            ZW.ccs_SubType = ZW2_2.ccs_SubType
                                            ZW.ccs_Type = ZW2_2.ccs_Type
                                            ZW.Climate_Control_Setback = ZW2_2.Climate_Control_Setback
                                            ZW.CommandClass = ZW2_2.CommandClass
                                            ZW.CommandClass_Instance = ZW2_2.CommandClass_Instance
                                            ZW.CommandClass_Version = ZW2_2.CommandClass_Version
                                            ZW.Door_Lock_Logging_Max_Records = ZW2_2.Door_Lock_Logging_Max_Records
                                            ZW.GotCCVersion = ZW2_2.GotCCVersion
                                            ZW.LevelChangeDecrease = ZW2_2.LevelChangeDecrease
                                            x.IgnorantNonListener = ZW2_2.IgnorantNonListener
                                            ZW.LevelChangeStart = ZW2_2.LevelChangeStart
                                            ZW.LevelChangeStartLevel = ZW2_2.LevelChangeStartLevel

                                            x.Manufacturer_ID = ZW2_2.Manufacturer_ID
                                            x.Manufacturer_Prod_ID = ZW2_2.Manufacturer_Prod_ID
                                            x.Manufacturer_Prod_Type = ZW2_2.Manufacturer_Prod_Type

                                            ZW.Meter_Energy_Rate = ZW2_2.Meter_Energy_Rate
                                            If ZW2_2.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso ZW2_2.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                                If x.Multi_Channel_Endpoint_Caps Is Nothing Then x.Multi_Channel_Endpoint_Caps = New List(Of MCPacket)
                                                For Each t As Class_NoObfuscation.MCPacket In ZW2_2.Multi_Channel_Endpoint_Caps
                                                    x.Multi_Channel_Endpoint_Caps.Add(t)
                                                Next
                                            End If
                                            x.Multi_Instance_Info = ZW2_2.Multi_Instance_Info

                                            If ZW2_2.Meter_Support_Obj IsNot Nothing Then
                                                Try
                                                    Dim d() As Byte = Nothing
                                                    If SerializeObject(ZW2_2.Meter_Support_Obj, d) Then
                                                        If d IsNot Nothing AndAlso d.Length > 10 Then
                                                            Dim v As New clsMETER_SUPPORTED

                                                            If DeSerializeObject(d, v, "[Read Data_OLD(E)]", False) Then
                                                                ZW.Meter_Support_Obj = v
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            x.Neighbor_Info = ZW2_2.Neighbor_Info
                                            ' Unlike the 2.1 path, the neighbor timestamp is
                                            ' copied from the stored object.
                                            x.Neighbor_Info_Updated = ZW2_2.Neighbor_Info_Updated

                                            x.Node_Location_Retrieved = ZW2_2.Node_Location_Retrieved
                                            x.Node_Name_Retrieved = ZW2_2.Node_Name_Retrieved
                                            Dim vv As String = ""
                                            vv = ZW2_2.Node_Version
                                            If vv IsNot Nothing AndAlso Not String.IsNullOrEmpty(vv.Trim) Then
                                                x.Node_Version_Info._ZWave = ZWave_Lib_Version(vv)
                                                x.Node_Version_Info._App = ZWave_App_Version(vv)
                                            End If
                                            ZW.Poll_Failures = ZW2_2.Poll_Failures
                                            If ZW2_2.PollChanges IsNot Nothing AndAlso ZW2_2.PollChanges.Count > 0 Then
                                                If ZW.PollChanges Is Nothing Then ZW.PollChanges = New List(Of Class_NoObfuscation.PollChange)
                                                For Each t As Class_NoObfuscation.PollChange In ZW2_2.PollChanges
                                                    ZW.PollChanges.Add(t)
                                                Next
                                            End If

                                            ZW.PollCounter = ZW2_2.PollCounter
                                            ZW.PollRate = ZW2_2.PollRate

                                            ZW.Relationship = ZW2_2.mvRelate

                                            ZW.ScaleSet = ZW2_2.ScaleSet
                                            ZW.ScaleText = ZW2_2.ScaleText

                                            If ZW2_2.Scene IsNot Nothing Then
                                                Try
                                                    Dim d() As Byte = Nothing
                                                    If SerializeObject(ZW2_2.Scene, d) Then
                                                        If d IsNot Nothing AndAlso d.Length > 10 Then
                                                            Dim v As New clsZWScene(ZW2_2.HomeIDRaw)

                                                            If DeSerializeObject(d, v, "[Read Data_OLD(F)]", False) Then
                                                                ZW.Scene = v
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            ZW.Scene_Button = ZW2_2.Scene_Button


                                            ZW.SceneName = ZW2_2.SceneName
                                            x.SecuritySchemeDone = ZW2_2.SecuritySchemeDone
                                            ZW.Sensor_Alarm_Types = ZW2_2.Sensor_Alarm_Types
                                            ZW.Sensor_Multilevel_Types = ZW2_2.Sensor_Multilevel_Types

                                            If ZW2_2.Notification_Event_Types IsNot Nothing AndAlso ZW2_2.Notification_Event_Types.Count > 0 Then
                                                ZW.Notification_Event_Types(ZW2_2.ccs_Type) = ZW2_2.Notification_Event_Types.ToArray
                                            End If

                                            x.Set_Remote_Interface = ZW2_2.Set_Remote_Interface
                                            ZW.Support_Byte = ZW2_2.Support_Byte
                                            ZW.Support_UShort = ZW2_2.Support_UShort
                                            ZW.User_Codes_Count = ZW2_2.User_Codes_Count

                                            x.WakeUp_Support = ZW2_2.WakeUp_Support

                                            'Now save the root node back in the network now that it was modified
                                            'The update to 2.2 - 2.1 will be saved in the 3.0 network
                                            ZNET2.Modified = True
                                            ' Stores the updated root under its NodeID. This is
                                            ' done after Modified is set, which is the reverse
                                            ' order of the 2.1 path; both values are in place once
                                            ' the block ends.
                                            ZNET2.ZWRoot(x.NodeID) = x

                                        End If
                                    Catch ex As Exception
                                        ' Any exception in the 2.2 attempt routes to the storage
                                        ' layout. Fields already copied onto x before the
                                        ' exception are not undone, and the next decoder writes
                                        ' over them.
                                        Need_2n1_WorkAround_To_Root = True
                                    End Try

                                    ' Second-level fallback flag. It is raised when the storage
                                    ' layout also fails to decode, and sends the bytes to the 2.0
                                    ' storage layout.
                                    Dim Need_1_WorkAround_To_Root As Boolean = False
                                    If Need_2n1_WorkAround_To_Root Then
                                        Try
                                            zws = New clsZWaveDataSTORAGE
                                            ' A False result or exception moves on to the 2.0
                                            ' storage layout. zws still holds the new instance
                                            ' made just before, so it is not Nothing afterwards.
                                            If Not DeSerializeObject(tmp, zws, "[Read Data_OLD(G)]", True) Then
                                                Need_1_WorkAround_To_Root = True
                                            End If
                                        Catch ex As Exception
                                            Need_1_WorkAround_To_Root = True
                                        End Try

                                        If zws IsNot Nothing Then
                                            ' A node ID that InvalidNode rejects is replaced by
                                            ' 255 before the lookup. For example, a stored invalid
                                            ' ID makes both the network root lookup and the
                                            ' rebuilt root use node 255.
                                            If InvalidNode(zws.mvarNodeID) Then zws.mvarNodeID = 255

                                            Try
                                                ' This layout carries only the raw home ID, so the
                                                ' network is found with DM.Network_Get instead of
                                                ' Network_Get_30. A missing network rejects the row.
                                                ZNET2 = DM.Network_Get(zws.HomeIDRaw)
                                            Catch ex As Exception
                                                ZNET2 = Nothing
                                            End Try
                                            If ZNET2 Is Nothing Then
                                                LogError("Error, could not get a network object for the conversion of a 2.1_Storage Z-Wave data object to 3.0.")
                                                Return False
                                            End If

                                            Try
                                                x = ZNET2.ZWRoot(zws.mvarNodeID)
                                            Catch ex As Exception
                                                x = Nothing
                                            End Try
                                            If x Is Nothing Then
                                                Try
                                                    x = New clsZWaveRoot_3dot0(zws.mvarNodeID, zws.HomeIDRaw)
                                                Catch ex As Exception
                                                    x = Nothing
                                                End Try
                                            End If
                                            If x Is Nothing Then
                                                LogError("Error, could not get a root object for the conversion of a 2.1_Storage Z-Wave data object to 3.0.")
                                                Return False
                                            End If

                                            ZW = New clsZWaveDataV3dot0(x, zws.dvRef)
                                            ZW.AdditionalDisplayData = zws.AdditionalDisplayData
                                            ZW.Alarm_Types = zws.Alarm_Types
                                            If zws.Associations IsNot Nothing Then
                                                Try
                                                    x.Associations.Num_Ass_Groups_Reported = zws.Associations.Num_Ass_Groups_Reported
                                                    If zws.Associations.AssGroupList IsNot Nothing AndAlso
                                                    zws.Associations.AssGroupList.Length > 0 Then

                                                        Dim theAssGroup As clsAssInformation.clsAssDetail = Nothing
                                                        Dim theGroupPopulation() As Byte = Nothing
                                                        Dim theMultiGroup As clsAssInformationV2.clsAssDetailMulti = Nothing
                                                        Dim theMultiAssNodeEnd As AssNodeEnd = Nothing
                                                        Dim theMultiAssNodes() As Byte = Nothing

                                                        ' Storage-layout members are plain node bytes, so
                                                        ' each becomes an AssNodeEnd with endpoint 0, as in
                                                        ' the 2.1 path. For example, nodes 3 and 9 in group
                                                        ' 2 become (3,0) and (9,0).
                                                        For Each grp As Byte In zws.Associations.AssGroupList
                                                            If grp = 0 Then Continue For
                                                            If zws.Associations.Item(grp) Is Nothing Then Continue For
                                                            theMultiAssNodes = zws.Associations.AssGroup_GetAssociations(grp)
                                                            x.Associations.AddGroup(grp)
                                                            x.Associations.Item(grp).MaxThisGroup = zws.Associations.Item(grp).MaxThisGroup

                                                            If theMultiAssNodes IsNot Nothing AndAlso theMultiAssNodes.Length > 0 Then
                                                                For Each theNode As Byte In theMultiAssNodes
                                                                    theMultiAssNodeEnd = New AssNodeEnd
                                                                    theMultiAssNodeEnd.Node = theNode
                                                                    theMultiAssNodeEnd.Endpoint = 0
                                                                    x.Associations.Item(grp).AddAssNode(theMultiAssNodeEnd)
                                                                Next
                                                            End If
                                                        Next
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            ZW.CCBasic = zws.CCBasic
                                            ' The storage layout's mvarSomeScale, mvarSomeSubType
                                            ' and mvarSomeType become the ccs_Scale, ccs_SubType
                                            ' and ccs_Type fields of the 3.0 object.
                                            ZW.ccs_Scale = zws.mvarSomeScale
                                            ZW.ccs_SubType = zws.mvarSomeSubType
                                            ZW.ccs_Type = zws.mvarSomeType
                                            ZW.Climate_Control_Setback = zws.Climate_Control_Setback
                                            ZW.CommandClass = zws.CommandClass
                                            ZW.CommandClass_Instance = zws.CommandClass_Instance
                                            ZW.CommandClass_Version = zws.CommandClass_Version
                                            ZW.Door_Lock_Logging_Max_Records = zws.Door_Lock_Logging_Max_Records
                                            ZW.GotCCVersion = zws.GotCCVersion
                                            ZW.LevelChangeDecrease = zws.LevelChangeDecrease
                                            x.IgnorantNonListener = zws.IgnorantNonListener
                                            ZW.LevelChangeStart = zws.LevelChangeStart
                                            ZW.LevelChangeStartLevel = zws.LevelChangeStartLevel

                                            x.Manufacturer_ID = zws.Manufacturer_ID
                                            x.Manufacturer_Prod_ID = zws.Manufacturer_Prod_ID
                                            x.Manufacturer_Prod_Type = zws.Manufacturer_Prod_Type

                                            ZW.Meter_Energy_Rate = zws.Meter_Energy_Rate
                                            If zws.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso zws.Multi_Channel_Endpoint_Caps.Count > 0 Then
                                                If x.Multi_Channel_Endpoint_Caps Is Nothing Then x.Multi_Channel_Endpoint_Caps = New List(Of MCPacket)
                                                Dim theMCP As MCPacket = Nothing
                                                ' Each stored packet is rebuilt as a new MCPacket.
                                                ' Its command-class bytes are added one by one to a
                                                ' typed list, so three stored bytes give three
                                                ' entries. A null or empty byte list leaves CC empty
                                                ' but still adds the packet.
                                                For Each t As MCPacketSTORAGE In zws.Multi_Channel_Endpoint_Caps
                                                    theMCP = New MCPacket
                                                    theMCP.CC = New List(Of Zensys.ZWave.CommandClasses.Types)
                                                    If t.CC IsNot Nothing AndAlso t.CC.Count > 0 Then
                                                        For Each tType As Byte In t.CC
                                                            theMCP.CC.Add(tType)
                                                        Next
                                                    End If
                                                    theMCP.EP = t.EP
                                                    theMCP.Generic = t.Generic
                                                    theMCP.Specific = t.Specific
                                                    x.Multi_Channel_Endpoint_Caps.Add(theMCP)
                                                Next
                                            End If

                                            ' The multi-instance data is copied field by field
                                            ' into the root's existing object, because the storage
                                            ' type differs from the 3.0 type.
                                            Dim miPack As MIPacketSTORAGE = zws.Multi_Instance_Info
                                            x.Multi_Instance_Info.MICC = miPack.MICC
                                            x.Multi_Instance_Info.MICCCount = miPack.MICCCount

                                            If zws.Meter_Support_Obj IsNot Nothing Then
                                                Try
                                                    Dim d() As Byte = Nothing
                                                    If SerializeObject(zws.Meter_Support_Obj, d) Then
                                                        If d IsNot Nothing AndAlso d.Length > 10 Then
                                                            Dim v As New clsMETER_SUPPORTED

                                                            If DeSerializeObject(d, v, "[Read Data_OLD(H)]", False) Then
                                                                ZW.Meter_Support_Obj = v
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            x.Neighbor_Info = zws.Neighbor_Info
                                            x.Neighbor_Info_Updated = zws.Neighbor_Info_Updated

                                            x.Node_Location_Retrieved = zws.Node_Location_Retrieved
                                            x.Node_Name_Retrieved = zws.Node_Name_Retrieved
                                            Dim vv As String = ""
                                            vv = zws.Node_Version
                                            If vv IsNot Nothing AndAlso Not String.IsNullOrEmpty(vv.Trim) Then
                                                x.Node_Version_Info._ZWave = ZWave_Lib_Version(vv)
                                                x.Node_Version_Info._App = ZWave_App_Version(vv)
                                            End If
                                            ZW.Poll_Failures = zws.Poll_Failures
                                            If zws.PollChanges IsNot Nothing AndAlso zws.PollChanges.Count > 0 Then
                                                If ZW.PollChanges Is Nothing Then ZW.PollChanges = New List(Of Class_NoObfuscation.PollChange)
                                                For Each t As Class_NoObfuscation.PollChange In zws.PollChanges
                                                    ZW.PollChanges.Add(t)
                                                Next
                                            End If

                                            ZW.PollCounter = zws.PollCounter
                                            ZW.PollRate = zws.PollRate

                                            ' The storage layout already names this field
                                            ' Relationship, so no mapping from mvRelate is needed
                                            ' here.
                                            ZW.Relationship = zws.Relationship

                                            ZW.ScaleSet = zws.ScaleSet
                                            ZW.ScaleText = zws.ScaleText

                                            If zws.Scene IsNot Nothing Then
                                                Try
                                                    Dim d() As Byte = Nothing
                                                    If SerializeObject(zws.Scene, d) Then
                                                        If d IsNot Nothing AndAlso d.Length > 10 Then
                                                            Dim v As New clsZWScene(zws.HomeIDRaw)

                                                            If DeSerializeObject(d, v, "[Read Data_OLD(I)]", False) Then
                                                                ZW.Scene = v
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            ZW.Scene_Button = zws.Scene_Button


                                            ZW.SceneName = zws.SceneName
                                            x.SecuritySchemeDone = zws.SecuritySchemeDone

                                            ' The storage layout keeps sensor types as Integers,
                                            ' and CByte narrows each one. A value outside 0 to
                                            ' 255, such as 300, throws OverflowException, which
                                            ' the outer handler turns into a rejected row with ZW
                                            ' cleared.
                                            Dim tmpBytes As New List(Of Byte)

                                            If zws.Sensor_Alarm_Types IsNot Nothing AndAlso zws.Sensor_Alarm_Types.Length > 0 Then
                                                For Each b As Integer In zws.Sensor_Alarm_Types
                                                    tmpBytes.Add(CByte(b))
                                                Next
                                                ZW.Sensor_Alarm_Types = tmpBytes.ToArray
                                            End If
                                            ' The shared buffer must be emptied between the two
                                            ' arrays. Otherwise the multilevel list would start
                                            ' with every alarm type already collected.
                                            tmpBytes.Clear()
                                            If zws.Sensor_Multilevel_Types IsNot Nothing AndAlso zws.Sensor_Multilevel_Types.Length > 0 Then
                                                For Each b As Integer In zws.Sensor_Multilevel_Types
                                                    tmpBytes.Add(CByte(b))
                                                Next
                                                ZW.Sensor_Multilevel_Types = tmpBytes.ToArray
                                            End If

                                            ' Keyed by mvarSomeType, the same value copied into
                                            ' ccs_Type above, so the events land under this
                                            ' object's own type.
                                            If zws.mvarNotificationEventTypes IsNot Nothing AndAlso zws.mvarNotificationEventTypes.Count > 0 Then
                                                ZW.Notification_Event_Types(zws.mvarSomeType) = zws.mvarNotificationEventTypes.ToArray
                                            End If

                                            x.Set_Remote_Interface = zws.Set_Remote_Interface
                                            ZW.Support_Byte = zws.Support_Byte
                                            ZW.Support_UShort = zws.Support_UShort
                                            ZW.User_Codes_Count = zws.User_Codes_Count

                                            x.WakeUp_Support = zws.WakeUp_Support

                                            'Now save the root node back in the network now that it was modified
                                            ZNET2.Modified = True
                                            ' Stores the updated root under its NodeID after
                                            ' Modified is set, the same order as the 2.2 path.
                                            ZNET2.ZWRoot(x.NodeID) = x

                                        End If
                                    End If

                                    ' Final layout attempt. A decode failure or exception returns
                                    ' False at once, and Convert_STORAGE_to_DATA performs the
                                    ' whole conversion. A Nothing result from it also rejects the
                                    ' row.
                                    If Need_1_WorkAround_To_Root Then
                                        Try
                                            zws2dot0 = New clsZWaveDataSTORAGE_2dot0
                                            If Not DeSerializeObject(tmp, zws2dot0, "[Read Data_OLD(J)]", True) Then
                                                Return False
                                            End If
                                        Catch ex As Exception
                                            Return False
                                        End Try

                                        If zws2dot0 IsNot Nothing Then
                                            ' The same invalid-node rule as the storage layout
                                            ' applies: an ID that InvalidNode rejects becomes 255
                                            ' before conversion.
                                            If InvalidNode(zws2dot0.mvarNodeID) Then zws2dot0.mvarNodeID = 255

                                            ZW = Convert_STORAGE_to_DATA(zws2dot0)

                                            If ZW Is Nothing Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                ' Written to both the debug log (when enabled) and the error log.
                                ' This covers exceptions from any decoder or copy that was not
                                ' caught by its own inner Try.
                                If gDebugLog Then LogDebugDB("Exception deserializing ZW Data from the database: " & ex.Message)
                                LogError("Exception deserializing ZW Data from the database: " & ex.Message)
                                ZW = Nothing
                                Return False
                            End Try

                            ' Ends the column scan after the first object_data column, whether or
                            ' not the conversion above succeeded.
                            Exit For
                    End Select
                Next

                ' Marks the object for rewriting whenever the stored version differs from the
                ' current one. A row without an object_version column has DBV of 0, so it is
                ' marked too.
                If DBV <> ZW.Version Then ZW.Dirty = True

                ' Reached after a successful conversion, or with the blank object when no
                ' object_data column exists.
                Return True
            Catch ex As Exception
                ' Outer safety net for reader or column errors outside the conversion Try. The
                ' exception is logged only when debug logging is on, and the caller receives
                ' Nothing with False.
                If gDebugLog Then LogDebugDB("Exception in SQLReader for ZW Data Record: " & ex.Message)
                ZW = Nothing
                Return False
            End Try

        End Function

#End Region

#End Region


    End Class

End Namespace
