' Builds the working list that a Z-Wave sync uses to create or update HomeSeer devices, with one
' clsDevicesInfo record for each live node, held in colDevicesCreate. Devices_01_CreateList reads
' the network's node list and tries to match each node to an existing device. It first looks for a
' root device with the same node ID and node type, then searches every device tied to that node
' ID. Cached root data and child data are copied into the record so the node does not have to be
' queried again. The shared CreatingDevices flag is raised while the loop runs, and Res carries
' log output, a per-node timestamp and the user's abort request.
Imports HomeSeerAPI
Imports Newtonsoft
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices
Imports Scheduler

Imports Zensys.ZWave


Namespace HSPI_ZWave
Partial Class clsZwave
#Region "CreateDevice"

    ''' <summary>
    ''' Returns CountNew, which only grows for unmatched nodes when SyncScanType is From_Import, so
    ''' every other scan type returns 0 even when new nodes were seen. When ThisOne is given, only
    ''' the node with its Node_ID is recorded, and the record is filled from ThisOne's own data
    ''' without any device lookup.
    ''' </summary>
    Friend Function Devices_01_CreateList(ByRef Res As ControllerFunction, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef ThisOne As clsZWaveDevice = Nothing) As Integer

        Dim MyType As Zensys.ZWave.GenericDevices.Types
        Dim DevInfo As clsDevicesInfo = Nothing
        Dim NodeID As Byte
        Dim DevExists As Boolean
        Dim NodeList() As clsZWaveRoot_3dot0
        Dim MyNW As clsZWNetwork_V3dot0
        Dim CountNew As Integer = 0
        Dim Relations() As clsZWaveDevice
        Dim MainDV As clsZWaveDataV3dot0
        Dim Node As clsZWaveRoot_3dot0 = Nothing
        Dim FoundParent As clsZWaveDevice = Nothing
        If Res Is Nothing Then LogDebug("Devices_CreateList called with a Res = NOTHING")
        ' colDevicesCreate is reused across calls. It is built once as a synchronized wrapper
        ' around colWrapper and cleared on later calls, so each run starts with an empty list.
        If colDevicesCreate Is Nothing Then
            colWrapper = New System.Collections.ArrayList
            colDevicesCreate = ArrayList.Synchronized(colWrapper)
        Else
            colDevicesCreate.Clear()
        End If
        DevInfo = Nothing
        MyNW = Nothing
        Relations = Nothing
        MainDV = Nothing

        If MyNetwork IsNot Nothing Then LogInfo("Getting Z-Wave node list for network " & MyNetwork.HomeID & "...", Res)
        LogDebug(" ")
        LogDebug("PROCEDURE: Devices_Createlist - Started")
        LogDebug(" ")

        If MyNetwork Is Nothing Then
            NodeList = Nothing
        Else
            If ThisOne Is Nothing Then
                ' Only a full scan that is not an import refreshes the controller info and retries
                ' GetNodeList once when the first list is empty. Imports and single-device calls
                ' take whatever list is already there.
                If SyncScanType <> ZW_ConstantsEnums.SyncType.From_Import Then
                    NodeList = MyNetwork.GetNodeList

                    If NodeList Is Nothing OrElse NodeList.Count <= 0 Then
                        MyNetwork.gZWave.ZWMain.GetControllerInfo_SimpleUpdate(True)
                        NodeList = MyNetwork.GetNodeList
                    End If
                Else
                    NodeList = MyNetwork.GetNodeList
                End If
            Else
                NodeList = MyNetwork.GetNodeList
            End If
        End If

        ' With no network or no nodes, nothing is added and 0 is returned, leaving
        ' colDevicesCreate empty.
        If NodeList Is Nothing OrElse NodeList.Count <= 0 Then
            LogWarning("No nodes were found in the Z-Wave interface.", Res)
            Devices_01_CreateList = 0
            CreatingDevices = False
            Exit Function
        End If

        LogInfo("Found " & NodeList.Length.ToString & " Z-Wave nodes", Res)
        CreatingDevices = True


        LogInfo("Syncing Z-Wave nodes with device list...", Res)
        CountNew = 0


        'get ready to create the device list

        Dim parentDevs As List(Of clsZWaveDevice) = MyNetwork.MyDevicesParents
        'create the device list
        Try
            For Each Node In NodeList

                If Node Is Nothing Then Continue For
                ' This parses as (Node.Exists = True) = False, so nodes not marked as existing are
                ' skipped.
                If Node.Exists = True = False Then Continue For

                FoundParent = Nothing
                DevInfo = New clsDevicesInfo

                If Not Res Is Nothing Then
                    ' OperationTime is refreshed for every node visited, before the abort check.
                    Res.OperationTime = Date.Now
                End If

                If Not Res Is Nothing Then
                    ' Abort ends the loop but keeps the records gathered so far, and CountNew is
                    ' still logged and returned.
                    If Res.Abort Then LogWarning("Z-Wave Node Sync was aborted early by the user.", Res) : Exit For
                End If


                If Not ThisOne Is Nothing Then
                    ' With ThisOne set, every other node is skipped, so at most one record is
                    ' added.
                    If ThisOne.Node_ID <> Node.NodeID Then Continue For



                    If ThisOne.Node_ID = Node.NodeID Then
                        DevInfo.Node_ID = Node.NodeID
                        DevInfo.ZWRoot = Node
                        DevInfo.FoundDevice = ThisOne
                        DevInfo.Found = True

                        ' Any failure during this copy is swallowed, so the record is still added
                        ' with whatever fields were filled before the throw.
                        Try
                            Try
                                DevInfo.Associations = ThisOne.ZWRoot.Associations
                            Catch ex As Exception
                            End Try

                            DevInfo.Got_Assoc_Group_Limits = ThisOne.ZWRoot.Got_Assoc_Group_Limits

                            DevInfo.Manufacturer_ID = ThisOne.ZWRoot.Manufacturer_ID
                            DevInfo.Manufacturer_Prod_ID = ThisOne.ZWRoot.Manufacturer_Prod_ID
                            DevInfo.Manufacturer_Prod_Type = ThisOne.ZWRoot.Manufacturer_Prod_Type

                            DevInfo.Node_Location_Retrieved = ThisOne.ZWRoot.Node_Location_Retrieved
                            DevInfo.Node_Name_Retrieved = ThisOne.ZWRoot.Node_Name_Retrieved
                            ' Version info goes through CopyFrom into the record's existing
                            ' Node_Version_Info object rather than by assignment.
                            DevInfo.Node_Version_Info.CopyFrom(ThisOne.ZWRoot.Node_Version_Info)

                            DevInfo.WakeUp_Support = ThisOne.ZWRoot.WakeUp_Support

                            DevInfo.Notification_Types = ThisOne.ZWData.Alarm_Types

                            ' Meter support is taken only from a parent device, and only when
                            ' present, so a missing object leaves the record's value untouched.
                            If ThisOne.PARENT Then
                                If Not ThisOne.ZWData.Meter_Support_Obj Is Nothing Then DevInfo.Meter_Support_Obj = ThisOne.ZWData.Meter_Support_Obj
                            End If

                            DevInfo.Support_UShort = ThisOne.ZWData.Support_UShort

                            DevInfo.Sensor_Multilevel_Types = ThisOne.ZWData.Sensor_Multilevel_Types
                            DevInfo.Sensor_Alarm_Types = ThisOne.ZWData.Sensor_Alarm_Types

                            DevInfo.Multi_Channel_Endpoint_Caps = ThisOne.ZWRoot.Multi_Channel_Endpoint_Caps
                            DevInfo.Multi_Instance_Info = ThisOne.ZWRoot.Multi_Instance_Info

                            DevInfo.SecuritySchemeDone = ThisOne.ZWRoot.SecuritySchemeDone

                            DevInfo.ZWPlusInfo = ThisOne.ZWRoot.ZWPlusInfo

                            Try
                                ' Either security class marks the record as a security device. Or
                                ' evaluates both CheckClass calls, and a throw in either is
                                ' ignored, leaving SecurityDevice as it was.
                                If ThisOne.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY) Or ThisOne.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY_2) Then
                                    DevInfo.SecurityDevice = True
                                End If
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception

                        End Try
                        colDevicesCreate.Add(DevInfo)

                        ' Jumping to NextNode skips the controller-interface check and the
                        ' CountNew logic that other nodes go through below.
                        GoTo NextNode

                    End If
                End If

                NodeID = Node.NodeID
                DevInfo.Node_ID = Node.NodeID
                DevInfo.ZWRoot = Node
                DevExists = False

                ' With no devices in DM or no known parent devices, the root lookup is skipped and
                ' the node goes straight to the broader search at Node1 with DevExists False.
                If DM.Device_Count < 1 Then
                    GoTo Node1
                End If

                If MyNetwork Is Nothing Then GoTo Node1
                If parentDevs Is Nothing Then GoTo Node1
                If parentDevs.Count < 1 Then GoTo Node1

                Try
                    MyType = Node.Node_Type
                    ' A root found for this node ID counts as a match only if its stored node type
                    ' equals the type the node reports now. A type change, or an exception, drops
                    ' the node to the broader search.
                    FoundParent = Find_Root_Device_Using_ZWave_NodeID(NodeID)
                    If FoundParent IsNot Nothing Then
                        If FoundParent.ZWRoot.Node_Type = MyType Then DevExists = True
                    End If
                Catch ex As Exception
                    DevExists = False
                End Try

                ' On a match, the root's cached data is copied into the record. ZWRoot stays the
                ' live node from the list unless it was Nothing.
                If DevExists = True And FoundParent IsNot Nothing Then
                    DevInfo.FoundDevice = FoundParent
                    DevInfo.Found = True
                    Try
                        If DevInfo.ZWRoot Is Nothing Then
                            DevInfo.ZWRoot = FoundParent.ZWRoot
                        End If

                        Try
                            DevInfo.Associations = FoundParent.ZWRoot.Associations
                        Catch ex As Exception
                        End Try

                        DevInfo.Got_Assoc_Group_Limits = FoundParent.ZWRoot.Got_Assoc_Group_Limits

                        DevInfo.Manufacturer_ID = FoundParent.ZWRoot.Manufacturer_ID
                        DevInfo.Manufacturer_Prod_ID = FoundParent.ZWRoot.Manufacturer_Prod_ID
                        DevInfo.Manufacturer_Prod_Type = FoundParent.ZWRoot.Manufacturer_Prod_Type

                        DevInfo.Node_Location_Retrieved = FoundParent.ZWRoot.Node_Location_Retrieved
                        DevInfo.Node_Name_Retrieved = FoundParent.ZWRoot.Node_Name_Retrieved
                        DevInfo.Node_Version_Info.CopyFrom(FoundParent.ZWRoot.Node_Version_Info)

                        DevInfo.WakeUp_Support = FoundParent.ZWRoot.WakeUp_Support


                        DevInfo.Notification_Types = FoundParent.ZWData.Alarm_Types

                        If FoundParent.PARENT Then
                            If Not FoundParent.ZWData.Meter_Support_Obj Is Nothing Then DevInfo.Meter_Support_Obj = FoundParent.ZWData.Meter_Support_Obj
                        End If

                        DevInfo.Support_UShort = FoundParent.ZWData.Support_UShort

                        DevInfo.Sensor_Multilevel_Types = FoundParent.ZWData.Sensor_Multilevel_Types
                        DevInfo.Sensor_Alarm_Types = FoundParent.ZWData.Sensor_Alarm_Types

                        DevInfo.Multi_Channel_Endpoint_Caps = FoundParent.ZWRoot.Multi_Channel_Endpoint_Caps
                        DevInfo.Multi_Instance_Info = FoundParent.ZWRoot.Multi_Instance_Info
                        DevInfo.SecuritySchemeDone = FoundParent.ZWRoot.SecuritySchemeDone

                        Try
                            If FoundParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY) Or FoundParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY_2) Then
                                DevInfo.SecurityDevice = True
                            End If
                        Catch ex As Exception

                        End Try

                    Catch ex As Exception

                    End Try
                Else
                    'the device we expected to exist and be the parent does not exist... 
                    'go ahead and look for all devices related to this node
                End If
Node1:
                ' Reached when the root lookup failed or was skipped. This search accepts any
                ' usable parent for the node, whatever its type.
                If DevExists = False Then
                    Dim FoundDevices() As clsZWaveDevice = Nothing
                    Dim FoundDevicesP As New List(Of clsZWaveDevice)
                    ' Gathers every device tied to this node ID, roots and children alike.
                    FoundDevices = Find_Devices_Using_ZWave_NodeID(NodeID)
                    'at this point, we have the Root Devices and some children that we might relate back to...

                    If FoundDevices Is Nothing Then
                        'nothing was found
                        GoTo Node2
                    End If
                    If FoundDevices.Length < 1 Then
                        'nothing was found
                        GoTo Node2
                    End If
                    Dim DV As clsZWaveDevice
                    Dim DevDescribe As String = ""
                    For Each DV In FoundDevices
                        If DV Is Nothing Then Continue For
                        ' Only devices with a positive dvRef and a HomeSeer device object are
                        ' usable. Each one is described in DevDescribe for the warning below, and
                        ' only parents become candidates.
                        If DV.dvRef > 0 AndAlso DV.HSDV IsNot Nothing Then
                            If DV.PARENT Then
                                FoundDevicesP.Add(DV)
                            End If
                            If String.IsNullOrEmpty(DevDescribe) Then
                                DevDescribe = "[ID=" & DV.dvRef.ToString & "Type=" & DV.ZWRoot.Node_Type.ToString & " Name=" & DeviceName(DV) & "]"
                            Else
                                DevDescribe = DevDescribe & ", [ID=" & DV.dvRef.ToString & "Type=" & DV.ZWRoot.Node_Type.ToString & " Name=" & DeviceName(DV) & "]"
                            End If
                        Else
                            'what if all we have is an object...but is not assocated with a device?
                            'it is okay to delete the device object...
                            If DV.dvRef > 0 Then
                                ' A device object that has a reference but no HomeSeer device
                                ' behind it is deleted through DM during the scan.
                                DM.Device_Delete(DV)
                            End If
                        End If
                    Next
                    ' Exactly one usable parent is adopted. With none, DevExists stays False. With
                    ' two or more, none is adopted and the conflict is logged, so the node is
                    ' treated as new.
                    If FoundDevicesP.Count = 1 Then
                        DevExists = True
                        FoundParent = FoundDevicesP(0)
                        DevInfo.FoundDevice = FoundParent
                        DevInfo.Found = True
                        Try
                            Try
                                DevInfo.Associations = FoundParent.ZWRoot.Associations
                            Catch ex As Exception
                            End Try
                            DevInfo.Got_Assoc_Group_Limits = FoundParent.ZWRoot.Got_Assoc_Group_Limits
                            DevInfo.Manufacturer_ID = FoundParent.ZWRoot.Manufacturer_ID
                            DevInfo.Manufacturer_Prod_ID = FoundParent.ZWRoot.Manufacturer_Prod_ID
                            DevInfo.Manufacturer_Prod_Type = FoundParent.ZWRoot.Manufacturer_Prod_Type
                            DevInfo.Node_Location_Retrieved = FoundParent.ZWRoot.Node_Location_Retrieved
                            DevInfo.Node_Name_Retrieved = FoundParent.ZWRoot.Node_Name_Retrieved
                            DevInfo.Node_Version_Info.CopyFrom(FoundParent.ZWRoot.Node_Version_Info)

                            DevInfo.WakeUp_Support = FoundParent.ZWRoot.WakeUp_Support

                            ' Unlike the root-lookup path, ZWRoot is replaced by the adopted
                            ' parent's stored root instead of the node from the list.
                            DevInfo.ZWRoot = FoundParent.ZWRoot
                            Try
                                If FoundParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY) Or FoundParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY_2) Then
                                    DevInfo.SecurityDevice = True
                                End If
                            Catch ex As Exception

                            End Try

                        Catch ex As Exception

                        End Try
                    Else
                        If FoundDevicesP.Count > 1 Then
                            If String.IsNullOrEmpty(DevDescribe.Trim) Then
                                LogInfo("Multiple devices were found indicating that they were for node " & NodeID.ToString & " but they were eliminated as not having a corresponding HomeSeer device.")
                            Else
                                ' The listing covers every usable device found for the node,
                                ' children included, not just the competing parents.
                                LogWarning("Multiple devices were found indicating that they were for node " & NodeID.ToString & ", and some may have been eliminated as not having a corresponding HomeSeer device...")
                                LogWarning("... However, more than one indicated they were ROOT (Parent) nodes, and so these devices can NOT be used - new devices will be created for node " & NodeID.ToString)
                                LogWarning("... Devices found include: " & DevDescribe)
                            End If

                        End If
                    End If
                End If
Node2:

                ' Found mirrors DevExists, so it is True only when one of the matching paths
                ' accepted a parent.
                DevInfo.Found = DevExists

                ' Child data is collected only when the matched device is a parent.
                If Not DevInfo.FoundDevice Is Nothing Then
                    If DevInfo.FoundDevice.PARENT Then

                        Try
                            ' A failed relations lookup is treated the same as finding none.
                            Relations = Find_Associated_Devices_Device(DevInfo.Node_ID, DevInfo.FoundDevice)
                        Catch ex As Exception
                            Relations = Nothing
                        End Try
                        If Not Relations Is Nothing Then
                            If Relations.Count > 0 Then
                                Dim DV As clsZWaveDevice
                                For Each DV In Relations
                                    Try

                                        If DV Is Nothing Then Continue For
                                        ' Parents and devices without ZWData are skipped. Each
                                        ' remaining child fills one sub-record in DevInfo, keyed
                                        ' by command class, instance, ccs_Type, subtype and scale.
                                        If DV.PARENT = True Then Continue For
                                        If DV.ZWData Is Nothing = True Then Continue For

                                        ' Reads the sub-record for this child's key through
                                        ' DevInfo's default indexed property, fills it below, and
                                        ' stores it back under the same key once all fields are
                                        ' set.
                                        MainDV = DevInfo(DV.ZWData.CommandClass, DV.ZWData.CommandClass_Instance, DV.ZWData.ccs_Type, DV.ZWData.ccs_SubType, DV.ZWData.ccs_Scale)
                                        MainDV.Alarm_Types = DV.ZWData.Alarm_Types

                                        Try
                                            ' Node-wide fields on DevInfo, such as associations,
                                            ' manufacturer IDs and version info, are overwritten
                                            ' by each child in turn, so the last child processed
                                            ' supplies the final values.
                                            DevInfo.Associations = DV.ZWRoot.Associations
                                        Catch ex As Exception
                                        End Try
                                        MainDV.CCBasic = DV.ZWData.CCBasic
                                        MainDV.ccs_Type = DV.ZWData.ccs_Type
                                        If Not DV.ZWData.Notification_Event_Types Is Nothing Then
                                            If DV.ZWData.Notification_Event_Types.Count > 0 Then
                                                ' Event types are filed under the child's ccs_Type
                                                ' and copied only when the child has at least one.
                                                MainDV.Notification_Event_Types(MainDV.ccs_Type) = DV.ZWData.Notification_Event_Types.ToArray
                                            End If
                                        End If

                                        MainDV.ccs_SubType = DV.ZWData.ccs_SubType
                                        MainDV.ccs_Scale = DV.ZWData.ccs_Scale

                                        MainDV.ScaleSet = DV.ZWData.ScaleSet
                                        ' Every sub-record built from the relations is marked as a
                                        ' child relationship.
                                        MainDV.Relationship = HomeSeerAPI.Enums.eRelationship.Child

                                        MainDV.CommandClass = DV.ZWData.CommandClass
                                        MainDV.CommandClass_Instance = DV.ZWData.CommandClass_Instance
                                        MainDV.CommandClass_Version = DV.ZWData.CommandClass_Version
                                        MainDV.GotCCVersion = DV.ZWData.GotCCVersion


                                        DevInfo.Manufacturer_ID = DV.ZWRoot.Manufacturer_ID
                                        DevInfo.Manufacturer_Prod_ID = DV.ZWRoot.Manufacturer_Prod_ID
                                        DevInfo.Manufacturer_Prod_Type = DV.ZWRoot.Manufacturer_Prod_Type


                                        MainDV.Meter_Support_Obj = DV.ZWData.Meter_Support_Obj
                                        DevInfo.Multi_Channel_Endpoint_Caps = DV.ZWRoot.Multi_Channel_Endpoint_Caps
                                        DevInfo.Multi_Instance_Info = DV.ZWRoot.Multi_Instance_Info
                                        DevInfo.Node_Location_Retrieved = DV.ZWRoot.Node_Location_Retrieved
                                        DevInfo.Node_Name_Retrieved = DV.ZWRoot.Node_Name_Retrieved
                                        DevInfo.Node_Version_Info.CopyFrom(DV.ZWRoot.Node_Version_Info)
                                        MainDV.Scene_Button = DV.ZWData.Scene_Button
                                        MainDV.Sensor_Alarm_Types = DV.ZWData.Sensor_Alarm_Types
                                        MainDV.Sensor_Multilevel_Types = DV.ZWData.Sensor_Multilevel_Types
                                        MainDV.Support_UShort = DV.ZWData.Support_UShort
                                        DevInfo.WakeUp_Support = DV.ZWRoot.WakeUp_Support

                                        MainDV.Door_Lock_Logging_Max_Records = DV.ZWData.Door_Lock_Logging_Max_Records
                                        MainDV.User_Codes_Count = DV.ZWData.User_Codes_Count

                                        DevInfo(DV.ZWData.CommandClass, DV.ZWData.CommandClass_Instance, DV.ZWData.ccs_Type, DV.ZWData.ccs_SubType, DV.ZWData.ccs_Scale) = MainDV

                                    Catch ex As Exception
                                        ' On any failure, the child's key is set to Nothing so a
                                        ' partly filled sub-record is not kept. If clearing it
                                        ' also throws, that is ignored and the loop moves to the
                                        ' next child.
                                        If Not DV Is Nothing Then
                                            Try
                                                DevInfo(DV.ZWData.CommandClass, DV.ZWData.CommandClass_Instance, DV.ZWData.ccs_Type, DV.ZWData.ccs_SubType, DV.ZWData.ccs_Scale) = Nothing
                                            Catch ex4 As Exception
                                            End Try
                                        End If
                                        Continue For
                                    End Try
                                Next
                            End If
                        End If
                    End If
                End If


                ' The node that is the controller interface itself is flagged NotListening.
                If IsControllerInterface(DevInfo.Node_ID) Then DevInfo.NotListening = True

                ' Every node that reaches here gets exactly one record, whether or not a device
                ' was matched.
                colDevicesCreate.Add(DevInfo)

                If DevExists = False Then
                    ' Only imports count unmatched nodes as new.
                    If SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then
                        CountNew = CountNew + 1
                    End If

                End If
NextNode:
            Next

            LogInfo("Synchronize nodes finished. Number of device nodes to be created/added = " & CountNew.ToString, Res)

        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            ' Any other exception stops the scan and is logged with the Erl() value and the
            ' message. Records added before the failure stay in colDevicesCreate.
            LogError("Exception synchronizing nodes (" & Erl().ToString & "), error is: " & ex.Message, Res)
        End Try

        ' Clears the flag raised before the loop. A ThreadAbortException is rethrown by the
        ' runtime after its empty handler, so that path does not reach this line.
        CreatingDevices = False

        Return CountNew
    End Function


#End Region
End Class
End Namespace
