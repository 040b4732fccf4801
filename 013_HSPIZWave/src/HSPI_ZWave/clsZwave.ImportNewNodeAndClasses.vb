' Prepares one Z-Wave node for HomeSeer device creation or sync.
' Devices_01_CreateList_ImportNewNode resets the shared colDevicesCreate list and adds a single
' clsDevicesInfo for the node. When an existing HomeSeer root device matches, that entry is filled
' from the device and its child endpoints. Devices_02_Classes then walks the list, decides which
' entries still lack command class data, and calls Devices_02_CDS_Classes_Util to ping each of
' those nodes and request its node information through the interface. The list must be built
' before Devices_02_Classes runs, because that method exits when the list is empty.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Timers
Imports HomeSeerAPI
Imports HSPI_ZWave
Imports Scheduler
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.GenericDevices
Imports Newtonsoft.Json
#End Region

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Devices in Database"

#Region "My Network"



#End Region

#End Region

#Region "Create New HomeSeer Devices"


   '** Create a new instance of the network device info list
   '** When Create Devices is initially done
   Friend Function Devices_01_CreateList_ImportNewNode(ByRef Res As ControllerFunction, ByVal TheNode As Byte) As Integer
      ' Counts nodes that still need new HomeSeer devices. Only the one node is examined, so it
      ' ends as 0 or 1.
      Dim status As Integer
      Dim ThisNodeType As Zensys.ZWave.GenericDevices.Types

      ' Holds everything gathered about the node. It is the only entry this method adds to
      ' colDevicesCreate.
      Dim CDI As clsDevicesInfo

      Dim ChgNode As clsZWNetwork_V3dot0
      Dim CD_ZWDev() As clsZWaveDevice
      ' Endpoint record read from CDI by its five-part key, filled from a stored child device,
      ' then written back under the same key.
      Dim ZWD_Endpoint As clsZWaveDataV3dot0
      ' The interface's view of the node. It becomes CDI.ZWRoot and supplies the node type used to
      ' match stored devices.
      Dim zwii As clsZWaveRoot_3dot0
      Dim CDList As List(Of clsZWaveDevice)
      Dim ZWDev As clsZWaveDevice

      ' A missing Res is only logged. Later reads of its properties are guarded by null checks, so
      ' the method carries on without it.
      If (Res Is Nothing) Then
         Util.LogDebug("Devices_CreateList called with a Res = NOTHING")
      End If

      ' A rejected node number returns 0 before the shared list is touched, so colDevicesCreate
      ' keeps whatever an earlier run left in it.
      If (InvalidNode(TheNode)) Then
         Util.LogError("Sync/Import was called with an invalid node number of the new node to be added.  Cannot continue.", Res)
         Devices_01_CreateList_ImportNewNode = 0
         Globals.CreatingDevices = False
         Exit Function
      End If

      ' The list is shared with Devices_02_Classes. It is created once as a synchronized ArrayList
      ' wrapper and cleared on later calls, so entries from an earlier run do not mix with this
      ' one.
      If colDevicesCreate Is Nothing Then
         colWrapper = New ArrayList
         colDevicesCreate = ArrayList.Synchronized(colWrapper)
      Else
         colDevicesCreate.Clear()
      End If

      CDI = Nothing
      ChgNode = Nothing
      CD_ZWDev = Nothing
      ZWD_Endpoint = Nothing

      Util.LogDebug(" ")
      Util.LogDebug("PROCEDURE: Devices_Createlist - Started")
      Util.LogDebug(" ")

      ' Raised here and lowered at each exit below. The abort jump and both exception handlers all
      ' fall through to ExitCreate_Now, which lowers it.
      Globals.CreatingDevices = True

      status = 0

      zwii = Nothing
      ' The node must be known to the interface and marked as existing; otherwise there is nothing
      ' to import and the method returns 0.
      zwii = ZWMain.LocalRoot(TheNode)

      If zwii Is Nothing OrElse zwii.Exists = False Then
         Util.LogWarning("The new node (" & TheNode.ToString & ") was not found in the Z-Wave interface.", Res)
         Devices_01_CreateList_ImportNewNode = 0
         Globals.CreatingDevices = False
         Exit Function
      End If

      CDList = Nothing
      CDList = MyNetwork.MyDevices

      ZWDev = Nothing


      Try
         ZWDev = Nothing

         CDI = New clsDevicesInfo

         ' Refreshes the operation timestamp and honours a user abort. The abort jumps past the
         ' list add, so the function returns 0 and leaves colDevicesCreate empty.
         If Res IsNot Nothing Then
            Try
               Res.OperationTime = DateTime.Now
               If Res.Abort Then
                  Util.LogWarning("Z-Wave Node Sync was aborted early by the user.", Res)
                  GoTo ExitCreate_Now  ' Forces an exit when abort is requested
               End If
            Catch ex As Exception
            End Try
         End If

         ' Copy of the interface's node id, used by both device searches below.
         Dim this_node As Byte = zwii.NodeID
         Dim InHSWithSameNode As Boolean = False

         CDI.Node_ID = zwii.NodeID
         CDI.ZWRoot = zwii
         ThisNodeType = zwii.Node_Type

         ' The root lookup is only tried when the database and the network's device list are both
         ' non-empty. When it is skipped, InHSWithSameNode stays False and the broader search
         ' below decides instead.
         If Not (Globals.DM.Device_Count < 1) Then

            If MyNetwork() IsNot Nothing AndAlso CDList IsNot Nothing AndAlso CDList.Count >= 1 Then
               Try
                  ' A stored root is accepted only if its node type equals the type the interface
                  ' reports now. A node re-included as a different kind of device falls through to
                  ' the broader search.
                  ZWDev = Find_Root_Device_Using_ZWave_NodeID(this_node)
                  If ZWDev IsNot Nothing Then
                     If ZWDev.ZWRoot.Node_Type = ThisNodeType Then InHSWithSameNode = True
                  End If
               Catch
                  InHSWithSameNode = False
               End Try

               ' Copies the stored root-level and data-level details into the entry, so later
               ' steps start from what HomeSeer already knows about the node.
               If InHSWithSameNode And ZWDev IsNot Nothing Then
                  CDI.FoundDevice = ZWDev
                  CDI.Found = True
                  Try
                     ' Found HomeSeer Devices with node information, get the current information.
                     If CDI.ZWRoot Is Nothing Then CDI.ZWRoot = ZWDev.ZWRoot
                     Try
                        ' An association read failure is ignored so that the remaining fields
                        ' still get copied.
                        CDI.Associations = ZWDev.ZWRoot.Associations
                     Catch
                     End Try
                     CDI.Got_Assoc_Group_Limits = ZWDev.ZWRoot.Got_Assoc_Group_Limits
                     CDI.Manufacturer_ID = CType(ZWDev.ZWRoot.Manufacturer_ID, UShort)
                     CDI.Manufacturer_Prod_ID = ZWDev.ZWRoot.Manufacturer_Prod_ID
                     CDI.Manufacturer_Prod_Type = ZWDev.ZWRoot.Manufacturer_Prod_Type
                     CDI.Node_Location_Retrieved = ZWDev.ZWRoot.Node_Location_Retrieved
                     CDI.Node_Name_Retrieved = ZWDev.ZWRoot.Node_Name_Retrieved
                     CDI.Node_Version_Info.CopyFrom(ZWDev.ZWRoot.Node_Version_Info)
                     CDI.WakeUp_Support = ZWDev.ZWRoot.WakeUp_Support
                     CDI.ZWPlusInfo = ZWDev.ZWRoot.ZWPlusInfo
                     CDI.Notification_Types = ZWDev.ZWData.Alarm_Types

                     ' Get the Meter object information for this custom class.
                     CDI.Meter_Support_Obj = ZWDev.ZWData.Meter_Support_Obj

                     CDI.Support_UShort = ZWDev.ZWData.Support_UShort
                     CDI.Sensor_Multilevel_Types = ZWDev.ZWData.Sensor_Multilevel_Types
                     CDI.Sensor_Alarm_Types = ZWDev.ZWData.Sensor_Alarm_Types
                     CDI.Multi_Channel_Endpoint_Caps = ZWDev.ZWRoot.Multi_Channel_Endpoint_Caps
                     CDI.Multi_Instance_Info = ZWDev.ZWRoot.Multi_Instance_Info
                     ' Look for any class versions that were recorded for each device
                     Try
                        ' Either security command class marks the entry as a secure device.
                        If ZWDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SECURITY) Or ZWDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SECURITY_2) Then
                           CDI.SecurityDevice = True
                        End If
                     Catch ex As Exception
                     End Try
                  Catch ex As Exception
                  End Try
               End If

            End If
         End If

         ' Fallback search: every stored device for this node id is examined, whatever its node
         ' type.
         If InHSWithSameNode = False Then
            Dim Dev_Array() As clsZWaveDevice = Nothing
            Dim Dev_List As New List(Of clsZWaveDevice)
            Dim CD_Names As String

            Dev_Array = Find_Devices_Using_ZWave_NodeID(this_node)

            If Dev_Array IsNot Nothing AndAlso Dev_Array.Length > 0 Then
               CD_Names = ""
               ' Entries with a HomeSeer reference and a live HomeSeer device are kept; only
               ' parents become candidates, but every kept entry is added to CD_Names for the
               ' warnings. Entries with a reference but no HomeSeer device are deleted from the
               ' plugin database.
               For Each devItem In Dev_Array

                  If devItem Is Nothing Then ' This shouldn't ever happen.
                  Else
                     If devItem.dvRef > 0 AndAlso devItem.HSDV IsNot Nothing Then
                        If devItem.PARENT Then Dev_List.Add(devItem)
                        If String.IsNullOrEmpty(CD_Names) Then
                           CD_Names = "[ID=" & devItem.dvRef.ToString & " Type=" & devItem.ZWRoot.Node_Type.ToString & " Name=" & Util.DeviceName(devItem) & "]"
                        Else
                           CD_Names = CD_Names & ", [ID=" & devItem.dvRef.ToString & " Type=" & devItem.ZWRoot.Node_Type.ToString & " Name=" & Util.DeviceName(devItem) & "]"
                        End If
                     Else
                        If devItem.dvRef > 0 Then ' We need to delete the device in the Database that does not have a corresponding HS device.
                           Globals.DM.Device_Delete(devItem)
                        End If
                     End If
                  End If
               Next

               ' Exactly one parent candidate is adopted as the found root. For example, one
               ' parent plus two child endpoints gives Dev_List.Count = 1, while two parents give
               ' 2 and neither is used. This branch copies fewer fields than the root-lookup
               ' branch (no ZW+ info, notification, meter or sensor types).
               If Dev_List.Count = 1 Then
                  InHSWithSameNode = True
                  ZWDev = Dev_List(0)
                  CDI.FoundDevice = ZWDev
                  CDI.Found = True
                  Try
                     ' Found HomeSeer Devices with node information, get the current information.
                     Try
                        CDI.Associations = ZWDev.ZWRoot.Associations
                     Catch
                     End Try
                     CDI.Got_Assoc_Group_Limits = ZWDev.ZWRoot.Got_Assoc_Group_Limits
                     CDI.Manufacturer_ID = CType(ZWDev.ZWRoot.Manufacturer_ID, UShort)
                     CDI.Manufacturer_Prod_ID = ZWDev.ZWRoot.Manufacturer_Prod_ID
                     CDI.Manufacturer_Prod_Type = ZWDev.ZWRoot.Manufacturer_Prod_Type
                     CDI.Node_Location_Retrieved = ZWDev.ZWRoot.Node_Location_Retrieved
                     CDI.Node_Name_Retrieved = ZWDev.ZWRoot.Node_Name_Retrieved
                     CDI.Node_Version_Info.CopyFrom(ZWDev.ZWRoot.Node_Version_Info)
                     CDI.WakeUp_Support = ZWDev.ZWRoot.WakeUp_Support
                     ' Look for any class versions that were recorded for each device
                     Try
                        If ZWDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SECURITY) Or ZWDev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SECURITY_2) Then
                           CDI.SecurityDevice = True
                        End If
                     Catch ex As Exception
                     End Try
                  Catch ex As Exception
                  End Try
               ElseIf Dev_List.Count > 1 Then
                  ' With more than one parent, no device is adopted, so the node counts as new and
                  ' fresh devices will be created for it.
                  If String.IsNullOrEmpty(CD_Names.Trim) Then
                     Util.LogInfo($"Multiple devices were found indicating that they were for node {this_node.ToString} but they were eliminated as not having a corresponding HomeSeer device.")
                  Else
                     Util.LogWarning($"Multiple devices were found indicating that they were for node {this_node.ToString}, and some may have been eliminated as not having a corresponding HomeSeer device...")
                     Util.LogWarning($"... However, more than one indicated they were ROOT (Parent) nodes, and so these devices can NOT be used - new devices will be created for node {this_node.ToString}")
                     Util.LogWarning($"... Devices found include: {CD_Names}")
                  End If
               End If
            End If

         End If

         ' Found is reset from InHSWithSameNode, so it is True only when one of the two branches
         ' above adopted a device.
         CDI.Found = InHSWithSameNode

         ' Child endpoint records are copied only when the adopted device is a parent. This fills
         ' CDI's endpoint entries so the creation step can see which endpoints already exist.
         If InHSWithSameNode AndAlso CDI.FoundDevice IsNot Nothing AndAlso CDI.FoundDevice.PARENT Then
            ' Find the endpoint devices so we don't duplicate them later.
            Try
               CD_ZWDev = Find_Associated_Devices_Device(CDI.Node_ID, CDI.FoundDevice)
            Catch ex As Exception
               CD_ZWDev = Nothing
            End Try

            If CD_ZWDev IsNot Nothing AndAlso CD_ZWDev.Count > 0 Then
               For Each ZW_Dev As clsZWaveDevice In CD_ZWDev
                  Try
                     If ZW_Dev Is Nothing Then Continue For
                     ' Always skip the Parent device, they are not in the CDI endpoints.
                     If ZW_Dev.PARENT Then Continue For
                     If ZW_Dev.ZWData Is Nothing Then Continue For
                     ' The CDI indexer is keyed by command class, instance, ccs_Type, ccs_SubType
                     ' and ccs_Scale. The record read here is written back under the same key at
                     ' the end of the loop body.
                     ZWD_Endpoint = CDI(ZW_Dev.ZWData.CommandClass, ZW_Dev.ZWData.CommandClass_Instance, ZW_Dev.ZWData.ccs_Type, ZW_Dev.ZWData.ccs_SubType, ZW_Dev.ZWData.ccs_Scale)
                     ZWD_Endpoint.Alarm_Types = ZW_Dev.ZWData.Alarm_Types

                     Try
                        ' Root-level fields such as associations, manufacturer ids and version
                        ' info are copied again from each child's ZWRoot, so the last child
                        ' processed supplies their final values.
                        CDI.Associations = ZW_Dev.ZWRoot.Associations
                     Catch
                     End Try

                     ZWD_Endpoint.CCBasic = ZW_Dev.ZWData.CCBasic
                     ZWD_Endpoint.ccs_Type = ZW_Dev.ZWData.ccs_Type
                     If ZW_Dev.ZWData.Notification_Event_Types IsNot Nothing AndAlso ZW_Dev.ZWData.Notification_Event_Types.Count > 0 Then
                        ' Notification event types are stored against ccs_Type, which was copied
                        ' from the child just above, so the key matches the child's type.
                        ZWD_Endpoint.Notification_Event_Types_Any(ZWD_Endpoint.ccs_Type) = ZW_Dev.ZWData.Notification_Event_Types.ToArray
                     End If

                     ZWD_Endpoint.ccs_SubType = ZW_Dev.ZWData.ccs_SubType
                     ZWD_Endpoint.ccs_Scale = ZW_Dev.ZWData.ccs_Scale
                     ZWD_Endpoint.ScaleSet = ZW_Dev.ZWData.ScaleSet
                     ' Every copied endpoint is marked as a child of the root.
                     ZWD_Endpoint.Relationship = Enums.eRelationship.Child
                     ZWD_Endpoint.CommandClass = ZW_Dev.ZWData.CommandClass
                     ZWD_Endpoint.CommandClass_Instance = ZW_Dev.ZWData.CommandClass_Instance
                     ZWD_Endpoint.CommandClass_Version = ZW_Dev.ZWData.CommandClass_Version
                     ZWD_Endpoint.GotCCVersion = ZW_Dev.ZWData.GotCCVersion

                     CDI.Manufacturer_ID = CType(ZW_Dev.ZWRoot.Manufacturer_ID, UShort)
                     CDI.Manufacturer_Prod_ID = ZW_Dev.ZWRoot.Manufacturer_Prod_ID
                     CDI.Manufacturer_Prod_Type = ZW_Dev.ZWRoot.Manufacturer_Prod_Type

                     ' Get the Meter object information for this custom class.
                     ZWD_Endpoint.Meter_Support_Obj = ZW_Dev.ZWData.Meter_Support_Obj

                     CDI.Multi_Channel_Endpoint_Caps = ZW_Dev.ZWRoot.Multi_Channel_Endpoint_Caps
                     CDI.Multi_Instance_Info = ZW_Dev.ZWRoot.Multi_Instance_Info
                     CDI.Node_Location_Retrieved = ZW_Dev.ZWRoot.Node_Location_Retrieved
                     CDI.Node_Name_Retrieved = ZW_Dev.ZWRoot.Node_Name_Retrieved
                     CDI.Node_Version_Info.CopyFrom(ZW_Dev.ZWRoot.Node_Version_Info)
                     ZWD_Endpoint.Scene_Button = ZW_Dev.ZWData.Scene_Button
                     ZWD_Endpoint.Sensor_Alarm_Types = ZW_Dev.ZWData.Sensor_Alarm_Types
                     ZWD_Endpoint.Sensor_Multilevel_Types = ZW_Dev.ZWData.Sensor_Multilevel_Types
                     ZWD_Endpoint.Support_UShort = ZW_Dev.ZWData.Support_UShort

                     ' Get the value of the root WakeUp_Support for the node being synced.
                     CDI.WakeUp_Support = ZW_Dev.ZWRoot.WakeUp_Support

                     ' Get new or updated door lock logging records and user codes count on import or create.
                     ZWD_Endpoint.Door_Lock_Logging_Max_Records = ZW_Dev.ZWData.Door_Lock_Logging_Max_Records
                     ZWD_Endpoint.User_Codes_Count = ZW_Dev.ZWData.User_Codes_Count

                     CDI(ZW_Dev.ZWData.CommandClass, ZW_Dev.ZWData.CommandClass_Instance, ZW_Dev.ZWData.ccs_Type, ZW_Dev.ZWData.ccs_SubType, ZW_Dev.ZWData.ccs_Scale) = ZWD_Endpoint
                  Catch ex As Exception
                     ' If any copy step fails, the partial endpoint is dropped by writing Nothing
                     ' under its key. A failure while dropping it is ignored.
                     If ZW_Dev IsNot Nothing Then
                        Try
                           CDI(ZW_Dev.ZWData.CommandClass, ZW_Dev.ZWData.CommandClass_Instance, ZW_Dev.ZWData.ccs_Type, ZW_Dev.ZWData.ccs_SubType, ZW_Dev.ZWData.ccs_Scale) = Nothing
                        Catch
                        End Try
                     End If
                  End Try

               Next
            End If
         End If

         ' The controller interface's own node is flagged as not listening, which makes
         ' Devices_02_Classes skip it in its counting pass.
         If IsControllerInterface(CDI.Node_ID) Then CDI.NotListening = True

         ' After a successful run the list holds exactly this one entry.
         colDevicesCreate.Add(CDI)

         ' status becomes 1 only when no existing device was adopted, meaning devices must be
         ' created.
         If InHSWithSameNode = False Then ' Node not found in HomeSeer tree
            status += 1
         End If

         Util.LogInfo("Synchronize nodes finished. Number of device nodes to be created/added = " & status.ToString, Res)

      Catch ex2 As Threading.ThreadAbortException
      Catch ex As Exception
         ' Other exceptions are logged with Util.Erl. A thread abort is swallowed silently. Both
         ' paths fall through to ExitCreate_Now and return the status reached so far.
         Util.LogError("Exception synchronizing nodes (" & Util.Erl.ToString & "), error is: " & ex.Message, Res)
      End Try

ExitCreate_Now:
      Globals.CreatingDevices = False

      ' Returns 0 for an adopted node or any early exit, and 1 for a node that needs new devices.
      Return status

   End Function


#End Region


   ''' <summary>
   ''' Goes through all the devices and determines if the class information has been deleted, if so, tries to re-create it.
   ''' </summary>
   ''' <param name="NoQueue"></param>
   ''' <param name="SyncScanType"></param>
   ''' <param name="Res"></param>
   ''' <remarks></remarks>

   Friend Sub Devices_02_Classes(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, ByVal Force As Boolean)

      ' Nothing to do without a network or without entries built by
      ' Devices_01_CreateList_ImportNewNode.
      If MyNetwork() Is Nothing Then Exit Sub
      If colDevicesCreate Is Nothing Then Exit Sub
      If colDevicesCreate.Count < 1 Then Exit Sub


      Dim CDI As clsDevicesInfo = Nothing
      ' Number of entries whose class data must be fetched. The second pass runs only when this is
      ' above 0.
      Dim CDTotalActions As Integer

      Dim i, x As Integer
      Dim FoundProblem As Boolean = False

      ' Counts entries that are neither skipped as found-on-import nor not-listening. A value of 1
      ' later enables the unsecure-add handling at the end.
      Dim NodeCount As Integer = 0


      '** Look to see how many actions we need to take, if we need to take any
      x = colDevicesCreate.Count - 1
      For i = 0 To x

         ' Entries are read defensively; an unreadable or empty slot is skipped rather than ending
         ' the pass.
         Try
            CDI = colDevicesCreate(i)
         Catch ex As Exception
            CDI = Nothing
         End Try
         If CDI Is Nothing Then Continue For
         ' If We found something to sync, continue
         If CDI.Found And SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then Continue For
         ' The interface can not do a Class Data Sync
         If CDI.NotListening Then Continue For
         ' Set the node count
         NodeCount = NodeCount + 1
         ' If we are creating more than one device, Found will have a node_id value
         ' if we want to skip retrieval for this one.
         If CDI.StopCreate Then Continue For

         ' Only import and full syncs count problems. A node counts when the network has no class
         ' data for it, no supported list, or fewer than two classes. For example, a supported
         ' list holding one class adds one action.
         If SyncScanType = ZW_ConstantsEnums.SyncType.From_Import OrElse SyncScanType = ZW_ConstantsEnums.SyncType.Full Then
            FoundProblem = False
            If Not MyNetwork.Classes_Present(CDI.Node_ID) Then FoundProblem = True
            If MyNetwork.Classes_Supported(CDI.Node_ID) Is Nothing Then
               ' Indicates that we do not have a node in the network with this node ID.
               FoundProblem = True
            Else
               If MyNetwork.Classes_Supported(CDI.Node_ID).Count < 2 Then FoundProblem = True
            End If
            If FoundProblem Then
               CDTotalActions = CDTotalActions + 1
            End If
         End If
      Next

      ' Logs the count in singular or plural form; zero logs nothing.
      If CDTotalActions = 1 Then
         Util.LogInfo("Device synchronization needs to get Z-Wave class information for one node.", Res)
      ElseIf CDTotalActions > 1 Then
         Util.LogInfo($"Device synchronization needs to get Z-Wave class information for {CDTotalActions.ToString} nodes.", Res)
      End If

      ' The fetch pass runs only if the counting pass found work, so sync types other than import
      ' and full never reach it.
      If CDTotalActions > 0 Then
         '** If we have something to fix, Get the class info for the devices
         x = colDevicesCreate.Count - 1
         For i = 0 To x

            Try
               CDI = colDevicesCreate(i)
            Catch ex As Exception
               CDI = Nothing
            End Try

            If CDI Is Nothing Then Continue For
            ' Security is recorded from the network's class list before any fetch, so entries
            ' skipped below as already found still get the flag.
            Try
               If MyNetwork.Classes_Present(CDI.Node_ID) Then
                  If (MyNetwork.Classes_Supported(CDI.Node_ID).Contains(CommandClass.Security) Or MyNetwork.Classes_Supported(CDI.Node_ID).Contains(CommandClass.Security_2)) Then
                     CDI.SecurityDevice = True
                     colDevicesCreate(i) = CDI
                  End If
               End If
            Catch
            End Try
            ' Skip getting the class information if a device was found.
            If CDI.Found = True AndAlso MyNetwork.Classes_Present(CDI.Node_ID) Then Continue For
            ' If we are creating more than one device, Found will have a node_id value
            ' Skip getting the class information if we found a device
            If CDI.StopCreate Then Continue For

            FoundProblem = False
            If Not MyNetwork.Classes_Present(CDI.Node_ID) Then FoundProblem = True
            If MyNetwork.Classes_Supported(CDI.Node_ID) Is Nothing Then
               ' Indicates that we do not have a node in the network with this node ID.
               FoundProblem = True
            Else
               If MyNetwork.Classes_Supported(CDI.Node_ID).Count < 2 Then FoundProblem = True
            End If
            ' For import and full syncs, every entry that reaches this point is fetched, even when
            ' its class data already looks complete.
            If FoundProblem = False Then
               If SyncScanType = ZW_ConstantsEnums.SyncType.From_Import Then FoundProblem = True
               If SyncScanType = ZW_ConstantsEnums.SyncType.Full Then FoundProblem = True
            End If
            If FoundProblem = True Then

               Util.LogInfo($"Getting class information for node {CDI.Node_ID.ToString}...")
               ' A failed fetch stops device creation for the node. A controller-type root, or a
               ' node that is not a listener, is also flagged NotListening. A controller root is
               ' neither marked StopCreate nor queued for a wake-up sync.
               If Not Devices_02_CDS_Classes_Util(i, SyncScanType, NoQueue) Then
                  If CDI.ZWRoot.BasicType = 1 And CDI.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.Generic_Controller Then
                     CDI.NotListening = True
                  Else
                     If Not IsListener(CDI.Node_ID) Then
                        CDI.NotListening = True
                     End If
                     CDI.StopCreate = True
                     If CDI.Found Then
                        If CDI.FoundDevice IsNot Nothing Then
                           If CDI.FoundDevice.ZWRoot.CheckClass(CommandClass.WakeUp) Then
                              ' This is needed if we want it to be redone automatically.
                              Devices_80_QueueWakeUpSync(CDI.FoundDevice)
                           End If
                        End If
                     End If
                  End If

                  Try
                     colDevicesCreate(i) = CDI
                  Catch
                  End Try
                  ' No warning is logged for the controller interface's own node.
                  If Not IsControllerInterface(CDI.Node_ID) Then
                     Util.LogWarning($"Failed to retrieve Z-Wave class information for node {CDI.Node_ID.ToString}, device synchronization/creation will not continue for this node.", Res)
                  End If

               End If
               ' Security is checked again after the fetch, both from the network's class list and
               ' from the entry's own CheckClass, since the fetch may have changed the node's
               ' data.
               Try
                  If MyNetwork.Classes_Present(CDI.Node_ID) Then
                     If (MyNetwork.Classes_Supported(CDI.Node_ID).Contains(CommandClass.Security) Or MyNetwork.Classes_Supported(CDI.Node_ID).Contains(CommandClass.Security_2)) Then
                        CDI.SecurityDevice = True
                        colDevicesCreate(i) = CDI
                     End If
                  End If
               Catch
               End Try

               Try
                  If CDI.CheckClass(CommandClass.Security) Or CDI.CheckClass(CommandClass.Security_2) Then
                     CDI.SecurityDevice = True
                  End If
               Catch
               End Try

               colDevicesCreate(i) = CDI
               ' Each fetched node refreshes the operation timestamp unless the user has aborted.
               If Res IsNot Nothing Then
                  If Not (Res.Abort) Then Res.OperationTime = DateTime.Now
               End If

            End If

         Next
      End If

      ' If we retrieved class information for the interface, then clear the Secured Inclusion CC flag.
      If NodeCount = 1 Then
         ' CDI here holds the entry the loops read last, which is the single list entry when
         ' Devices_01_CreateList_ImportNewNode built the list. The node's secure state is cleared
         ' only during an unsecure add from the controller page.
         If Globals.MyHSPI IsNot Nothing AndAlso Globals.MyHSPI.ControllerPage IsNot Nothing Then
            If Globals.MyHSPI.ControllerPage.MyManageModeInProgress AndAlso Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
               CDI.ZWRoot.ClearSecure()
            End If
         End If
      End If

   End Sub

#Region "Update Messages - Utilities"

   ''' <summary>
   ''' Gets the class and version information for each node.
   ''' </summary>
   ''' <param name="CDIndex">The index of the devicesinfo to get the class data</param>
   ''' <param name="NoQueue">Forces this routine and those after this to not be queued</param>
   ''' <param name="CDIn">A device info to process instead of one from the list of devices. (used when CDIndex is less than 0)</param>
   ''' <returns>True if it got the class information, false otherwise.</returns>
   ''' <remarks></remarks>
   Private Function Devices_02_CDS_Classes_Util(ByVal CDIndex As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByVal NoQueue As Boolean = False, Optional ByRef CDIn As clsDevicesInfo = Nothing) As Boolean

      Dim CDI As clsDevicesInfo = Nothing
      Dim ZWIFNode As ZWaveAPI

      ' A negative index means process CDIn instead of a list slot. CDIn is ByRef so the entry can
      ' be handed back to the caller.
      If CDIndex < 0 Then
         If CDIn Is Nothing Then Return False
         CDI = CDIn
      Else
         Try
            CDI = colDevicesCreate(CDIndex)
         Catch ex As Exception
            CDI = Nothing
         End Try
      End If
      ' Without an entry or its root there is nothing to query, so the result is False.
      If CDI Is Nothing Then Return False
      If CDI.ZWRoot Is Nothing Then Return False

      Dim HaveNodeInfo As Boolean = False

      ZWIFNode = Nothing
      Dim ClassDataAvailable As Boolean = False

      ' The function value starts as False, so the Exit Function paths below report failure.
      Devices_02_CDS_Classes_Util = False

      ' Finds the interface for this node on the network's home id. If none is found, the method
      ' exits with False.
      ZWIFNode = Globals.DM.GetNodeIF(CDI.Node_ID, MyNetwork.HomeID)
      Util.LogDebug("Devices_01_Classes_Util STARTING for node " & CDI.Node_ID.ToString & ", SyncScanType=" & SyncScanType.ToString)

      Try
         If ZWIFNode Is Nothing Then
            Exit Function
         End If
         ' When the interface network already holds class data for the node, the node info request
         ' below is skipped.
         If (ZWIFNode.MyNetwork IsNot Nothing) AndAlso ZWIFNode.MyNetwork.Classes_Present(CDI.Node_ID) Then
            Util.LogDebug("Devices_01_Classes_Util for node " & CDI.Node_ID.ToString & ", have_class_info is already TRUE")
            ClassDataAvailable = True
         End If

         Util.LogInfo($"Checking if we can reach node {CDI.Node_ID.ToString}")
         ' A no-operation ping must succeed first. An unreachable node is marked NotListening and
         ' written back, and the method returns False without requesting node info.
         Dim NopResult As Boolean = ZWIFNode.App.NO_OPERATION_NO_OPERATION_SET(CDI.Node_ID, True)
         If Not NopResult Then
            Util.LogInfo($"Cannot reach node {CDI.Node_ID.ToString}, will not import any information about this node.")
            CDI.NotListening = True
            Try
               colDevicesCreate(CDIndex) = CDI
            Catch
            End Try

            Exit Function
         End If

         ' HaveNodeInfo becomes the request's result, or True when class data was already present.
         If ClassDataAvailable = False Then
            'Perform request on Node info
            Util.LogDebug("Devices_01_Classes_Util for node " & CDI.Node_ID.ToString & ", REQUESTING NODEINFO")
            HaveNodeInfo = ZWIFNode.App.DS_Get_Protocol_NodeInfo(CDI.Node_ID)
         Else
            HaveNodeInfo = True
         End If
         ' If the interface now holds the node's classes, CDI.ZWRoot is replaced with the
         ' interface's local root, so later steps read the refreshed data.
         If ZWIFNode.MyNetwork IsNot Nothing AndAlso ZWIFNode.MyNetwork.Classes_Present(CDI.Node_ID) Then
            Util.LogDebug("Devices_01_Classes_Util for node " & CDI.Node_ID.ToString & ", Setting classes from ZWInterface.")
            CDI.ZWRoot = ZWIFNode.LocalRoot(CDI.Node_ID)
            HaveNodeInfo = True
         Else
            ' Otherwise a controller-type root is flagged NotListening, and in the CDIn case the
            ' entry is handed back through the ByRef parameter.
            If CDI.ZWRoot.BasicType = 1 And CDI.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.Generic_Controller Then
               CDI.NotListening = True
            End If
            If CDIndex < 0 Then
               If CDIn IsNot Nothing Then
                  CDIn = CDI
               End If
            End If
         End If

         ' Writes the entry back to its slot. With a negative CDIndex this write throws and is
         ' ignored, so CDIn is the only way the result returns.
         Try
            colDevicesCreate(CDIndex) = CDI
         Catch ex1 As Exception
         End Try
      Catch ex As Exception
         ' Exceptions are only logged. The result is whatever HaveNodeInfo had reached before the
         ' failure.
         Util.LogDebug("ERROR: Exception in Devices_01_Classes_Util: " & ex.Message)
      End Try

      ' True means node info was obtained or was already present, even if the interface still
      ' lacks class data for the node.
      Return HaveNodeInfo

   End Function

#End Region

End Class
End Namespace
