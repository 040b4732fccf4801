' Builds or refreshes the HomeSeer root device for one Z-Wave node during a sync, using the node
' record staged in colDevicesCreate at a given index. If that record already points to an existing
' device, the function repairs the link so it points to the parent device and merges newly learned
' node data into it. Otherwise it creates a new HomeSeer device and clsZWaveDevice and copies all
' node data across. It then decides whether the node needs a true root device or whether the root
' should stand in for the node's single child, and sets type, name and status flags. Finally it
' runs the Devices_90 to Devices_98 steps and saves the device and MyNetwork to the database. Each
' section logs to Res and returns False on failure, and the record's FoundDevice is written back
' to colDevicesCreate so later code can find the device for this node.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Newtonsoft.Json

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ' Holds the last device reference created when creating root devices

#Region " Node Creation Functions and Utilities "

    ''' <summary>
    ''' Returns True when the device is built, when it is skipped as already found, or when
    ''' FD.StopCreate aborts part way through. RootDevice is only assigned in the root-decision
    ''' section, so the early exits at the top leave the caller's value unchanged. Res collects
    ''' every log message and has its OperationTime refreshed during the final steps.
    ''' </summary>
    Friend Function Devices_10_CreateRootDevice_Util(ByVal CDIndex As Integer, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, ByRef RootDevice As Boolean) As Boolean
        Devices_10_CreateRootDevice_Util = False

        Dim strMfeg As String = ""
        Dim strNodeType As String = ""
        Dim strDefaultName As String = ""
        Dim strDefaultLocation As String = ""
        ' A value of -1 means no HomeSeer device exists yet for this call, so the cleanup paths
        ' delete a device only when the ref is above zero.
        Dim iDevice_HSRef As Integer = -1
        Dim blnFound As Boolean

        Dim FD As clsDevicesInfo = Nothing
        Dim FoundDevice As clsZWaveDevice
        ' Any failure reading the staged entry, such as a bad index or a wrong type, is treated as
        ' no entry, and the function then returns False without logging.
        Try
            FD = CType(colDevicesCreate(CDIndex), clsDevicesInfo)
        Catch
            FD = Nothing
        End Try
        If FD Is Nothing Then
            Return False
        End If

        FoundDevice = Nothing
        Try
            ' See if we found a device with this Node_ID
            If FD.Found And SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
                Devices_10_CreateRootDevice_Util = True
                Exit Function
            End If

            ' 28/3/09, check the device found is valid, i.e. it is a parent
            ' If we found a device for this node, is it the parent device?
            If FD.Found AndAlso FD.FoundDevice IsNot Nothing Then
                ' The match must be the parent device. If it is a child, the first device with the
                ' same node ID is looked up: it is used if it is a parent, or else its GetParent()
                ' result is used. If neither gives a device, FoundDevice stays Nothing and the
                ' check below treats the node as new.
                If Not FD.FoundDevice.PARENT Then
                    ' No, this is not the parent, get the parent (if it exists)
                    FD.FoundDevice = Nothing

                    Try
                        FoundDevice = Find_First_Device_Using_ZWave_NodeID(FD.Node_ID)
                    Catch ex As Exception
                        FoundDevice = Nothing
                    End Try

                    If FoundDevice IsNot Nothing Then
                        If FoundDevice.PARENT Then
                            ' We need to have two devices referring to the same parent,
                            ' since we have two devices in colDevices for one parent
                            FD.FoundDevice = FoundDevice
                            Try
                                ' The repaired record is stored back at the same index so later
                                ' readers of colDevicesCreate see the parent, and a failed store
                                ' is ignored.
                                colDevicesCreate(CDIndex) = FD
                            Catch ex As Exception
                            End Try
                        Else
                            ' Get the parent
                            Dim FoundDeviceParent As clsZWaveDevice = Nothing
                            FoundDeviceParent = FoundDevice.GetParent()

                            If FoundDeviceParent IsNot Nothing Then
                                FD.FoundDevice = FoundDeviceParent
                                Try
                                    colDevicesCreate(CDIndex) = FD
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                End If

                ' Clearing Found sends execution into the creation branch below, so a node whose
                ' parent could not be resolved gets a new root device instead of merging into a
                ' child.
                If FD.FoundDevice Is Nothing Then
                    FD.Found = False
                    Try
                        colDevicesCreate(CDIndex) = FD
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            ' FD is known to be non-null here because the null case returned earlier.
            LogError("Exception Creating Root Devices (Section 1, Found=" & FD.Found.ToString() & ": " & ex.Message, Res, "")
            Return False
        End Try

        ' Get name details
        Try
            ' The default name and location are computed before branching. A new device always
            ' receives them, while an existing device only receives the name later if its HomeSeer
            ' name is empty.
            strMfeg = MfgIDToString(FD.Manufacturer_ID)

            strNodeType = GetNodeTypeString(FD.ZWRoot.GenericType, FD)

            ' With strMfeg "M", a multilevel switch is named "M Light" rather than "M Switch
            ' Multilevel".
            If strNodeType.ToLower = "switch multilevel" Then strNodeType = "Light"

            ' Check for a custom default root name
            Dim strDefaultRootNameMapped As String = MyHSPI.SettingsPage.GetDefaultRootNameForUI(FD.Manufacturer_ID, FD.Manufacturer_Prod_ID, FD.Manufacturer_Prod_Type)

            ' Precedence: a mapped name from the settings page wins, a thermostat is named by its
            ' type alone, and anything else becomes the manufacturer string, a space and the type.
            If strDefaultRootNameMapped = "" Then
                If strNodeType.ToLower = "thermostat" Then
                    strDefaultName = strNodeType
                Else
                    strDefaultName = strMfeg & " " & strNodeType
                End If
            Else
                strDefaultName = strDefaultRootNameMapped
            End If


            ' Patch for some devices
            Select Case FD.Manufacturer_ID
                Case 335
                    If FD.Manufacturer_Prod_ID = 12597 And FD.Manufacturer_Prod_Type = 22345 Then
                        strDefaultName = "GoControl Irrigation Controller"
                    End If
                Case 134
                    ' Aeon panic button uses the doorbell report?
                    If IsAeonDoorBell(FD) Then strDefaultName = "Aeon Labs Door Bell"

                    ' Aeon keyfob fw1.06 - also aeon panic button fw2.07 (set both)
                    If IsAeonKeyFob(FD) Then strDefaultName = "Aeon Labs KeyFob"
                    If IsAeonPanicButton(FD) Then strDefaultName = "Aeon Labs Panic Button"
            End Select


            ' The INI default location is used only for newly created devices whose node reported
            ' no location of its own.
            strDefaultLocation = GetINISetting("Settings", "DefaultLocation", "Z-Wave")
        Catch ex As Exception
            LogError("Exception Creating Root Devices (Section 2): " & ex.Message, Res, "")
            Return False
        End Try


        ' Populate FD data into the existing FoundDevice (should always be a root device - since it matched on parent only)
        If FD.Found AndAlso FD.FoundDevice IsNot Nothing Then
            Try
                ' It has been found
                FoundDevice = FD.FoundDevice

                ' Don't overwrite device_name or location 1 and 2

                ' 27/8/13 - from v3.0.7.1
                If FD.SecuritySchemeDone And Not FoundDevice.ZWRoot.SecuritySchemeDone Then
                    ' The security-done flag is only ever raised here, never cleared, so a sync
                    ' that skipped security does not undo an earlier one.
                    FoundDevice.ZWRoot.SecuritySchemeDone = True
                End If

                If FoundDevice.HSDV IsNot Nothing Then
                    Dim str As String = FoundDevice.Name
                    ' Only the first five characters are replaced, so the space is kept. For
                    ' example, with strMfeg "M", "Sigma Switch" becomes "M Switch", and names not
                    ' starting with "sigma " in any case are left alone.
                    If str.ToLower.StartsWith("sigma ") Then FoundDevice.Name = strMfeg & str.Substring(5)
                End If

                ' Not cleared - could be that new ones are found, intermittent nodes may report 0 connections even though they have some, to overwrite with nothing could be a bad thing
                Try
                    FoundDevice.ZWRoot.Associations = FD.Associations
                Catch ex As Exception

                End Try

                FoundDevice.ZWRoot.ZWPlusInfo = FD.ZWPlusInfo
                If FoundDevice.ZWRoot.Manufacturer_ID <> FD.Manufacturer_ID Then
                    ' The three manufacturer fields move together and only when the new ID is
                    ' above zero, so the ID, product ID and product type always come from the same
                    ' report.
                    If FD.Manufacturer_ID > 0 Then
                        ' May also get a report of zero from intermittent devices which may clear things
                        FoundDevice.ZWRoot.Manufacturer_ID = FD.Manufacturer_ID
                        FoundDevice.ZWRoot.Manufacturer_Prod_ID = FD.Manufacturer_Prod_ID
                        FoundDevice.ZWRoot.Manufacturer_Prod_Type = FD.Manufacturer_Prod_Type
                    End If
                End If

                ' Copy the version info if it has not been set yet
                If FoundDevice.ZWRoot.Node_Version_Info._ZWave = 0.0F Then
                    ' Version data is copied only while the stored Z-Wave version is still 0.0,
                    ' meaning it was never filled, so later syncs do not replace it.
                    FoundDevice.ZWRoot.Node_Version_Info.CopyFrom(FD.Node_Version_Info)
                End If

                If FD.ZWPlusInfo.Populated_Valid Then
                    FoundDevice.ZWRoot.ZWPlusInfo = FD.ZWPlusInfo
                End If

                ' 30/8/13 - from v3.0.7.1, was not catching the Fibaro
                If Not FoundDevice.ZWRoot.WakeUp_Support.ValidData And FD.WakeUp_Support.ValidData Then
                    ' Copy across wake up settings
                    FoundDevice.ZWRoot.WakeUp_Support = FD.WakeUp_Support
                End If

                ' Saved notifications list for the SET tab
                If FD.Notification_Types IsNot Nothing Then
                    ' Each list below is copied only when it exists and is non-empty, so a sync
                    ' that learned nothing keeps the earlier values. The meter object is the
                    ' exception: it is copied whenever it is not Nothing.
                    If FD.Notification_Types.Length > 0 Then
                        FoundDevice.ZWData.Alarm_Types = FD.Notification_Types
                    End If
                End If

                If FD.Support_UShort IsNot Nothing Then
                    If FD.Support_UShort.Length > 0 Then
                        FoundDevice.ZWData.Support_UShort = FD.Support_UShort
                    End If
                End If

                If FD.Meter_Support_Obj IsNot Nothing Then
                    FoundDevice.ZWData.Meter_Support_Obj = FD.Meter_Support_Obj
                End If

                If FD.Sensor_Multilevel_Types IsNot Nothing Then
                    If FD.Sensor_Multilevel_Types.Length > 0 Then
                        FoundDevice.ZWData.Sensor_Multilevel_Types = FD.Sensor_Multilevel_Types
                    End If
                End If

                If FD.Sensor_Alarm_Types IsNot Nothing Then
                    If FD.Sensor_Alarm_Types.Length > 0 Then
                        FoundDevice.ZWData.Sensor_Alarm_Types = FD.Sensor_Alarm_Types
                    End If
                End If

                ' Copy across multichannel / multi-instance capabilites
                ' NOTE, WE MIGHT OVERWRITE THE CAPABILITIES HERE IF CCS ARE PROCESSED IN REVERSE ORDER
                If FD.Multi_Channel_Endpoint_Caps IsNot Nothing Then
                    If FD.Multi_Channel_Endpoint_Caps.Count > 0 Then
                        FoundDevice.ZWRoot.Multi_Channel_Endpoint_Caps = FD.Multi_Channel_Endpoint_Caps
                    End If
                End If

                ' Multi-instance info is taken only when both the command class and its count are
                ' non-zero.
                If FD.Multi_Instance_Info.MICC <> 0 Then
                    If FD.Multi_Instance_Info.MICCCount > 0 Then
                        FoundDevice.ZWRoot.Multi_Instance_Info = FD.Multi_Instance_Info
                    End If
                End If

                ' 27/8/13 - from v3.0.7.1 to avoid being overwritten somehow
                ' ################ 20/3/13 - from v3.0.6.6 ##########################
                If MyNetwork.Multi_Channel(FoundDevice.Node_ID) = Multi_Channel_Status.Unknown OrElse MyNetwork.Multi_Channel_Endpoints(FoundDevice.Node_ID) = 0 Then
                    ' this is the only place changes to set should be added to clsZWNetwork
                    If FD.Multi_Channel <> Multi_Channel_Status.Unknown Then
                        MyNetwork.Multi_Channel(FoundDevice.Node_ID) = FD.Multi_Channel
                        MyNetwork.Multi_Channel_Endpoints(FoundDevice.Node_ID) = FD.Multi_Channel_Endpoints
                    End If
                End If

                ' 28/3/09, retain a valid Address value
                ' 2/6/09, address may change to Z-Way
                FoundDevice.Address_Set()
            Catch ex As Exception
                LogError("Exception Creating Root Devices (Section 3): " & ex.Message, Res, "")
                Return False
            End Try
        Else
            ' This node has not been created, we must create it and set defaults
            ' Create the root device
            Try
                ' Name and location will not be properly set, since we have nothing populated yet
                iDevice_HSRef = CreateHomeSeerDevice(strDefaultName)
                If iDevice_HSRef < 1 Then
                    ' CreateHomeSeerDevice threw an error which would have been logged in the events
                    LogError("Error, an attempt was made to create a new HomeSeer device and it failed - this Z-Wave node cannot be created.", Res, "")
                    Return False
                Else
                    LastCreatedRootDeviceRef = iDevice_HSRef
                End If

                ' Create root ZW class
                FoundDevice = New clsZWaveDevice(MyNetwork.HomeIDRaw, FD.Node_ID, iDevice_HSRef)

                ' Add the root device to device management
                If Not DM.Device_Add(FoundDevice) Then
                    Try
                        If iDevice_HSRef > 0 Then hs.DeleteDevice(iDevice_HSRef)
                    Catch ex As Exception
                    End Try
                    LogError("Failed to add new Z-Wave device in CreateRootDevice (Ref=" & iDevice_HSRef.ToString & ")", Res, "")
                    Return False
                End If

            Catch ex As Exception
                LogError("Exception Creating Root Devices (Section 4): " & ex.Message, Res, "")
                ' The same cleanup applies when an exception occurs after the HomeSeer device was
                ' created.
                If iDevice_HSRef > 0 Then
                    Try
                        hs.DeleteDevice(iDevice_HSRef)
                    Catch ex2 As Exception
                    End Try
                End If
                Return False
            End Try

            Try
                ' New devices start as Standalone. The root-device branch below changes most of
                ' them to Parent_Root, while the non-root branch leaves them Standalone.
                FoundDevice.ZWData.Relationship = HomeSeerAPI.Enums.eRelationship.Standalone
                hs.SaveEventsDevices()

                FoundDevice.Interface_Set()
                ' Value and graphic pairs are cleared on the new device before setup, and
                ' Devices_92_VSVG_Pairs rebuilds them near the end.
                hs.DeviceVGP_ClearAll(iDevice_HSRef, True)
                hs.DeviceVSP_ClearAll(iDevice_HSRef, True)

                ' Set the address
                FoundDevice.Address_Set()

                ' A blank or whitespace-only retrieved location falls back to the INI default.
                ' Location2 always gets the node number, for example "Node 12" for node 12.
                If String.IsNullOrEmpty(FD.Node_Location_Retrieved.Trim) Then
                    FoundDevice.HSDV.Location(hs) = strDefaultLocation
                Else
                    FoundDevice.HSDV.Location(hs) = FD.Node_Location_Retrieved
                End If
                FoundDevice.HSDV.Location2(hs) = "Node " & FD.Node_ID.ToString

                ' We are now sure that iDevice_HSRef is valid and that we can safely save data
                ' Not copied automatically
                Try
                    FoundDevice.ZWRoot.Associations = FD.Associations
                Catch ex As Exception

                End Try

                ' Copy the node data
                FoundDevice.ZWRoot.Manufacturer_ID = FD.Manufacturer_ID
                FoundDevice.ZWRoot.Manufacturer_Prod_ID = FD.Manufacturer_Prod_ID
                FoundDevice.ZWRoot.Manufacturer_Prod_Type = FD.Manufacturer_Prod_Type

                ' Copy node version info in here too
                FoundDevice.ZWRoot.Node_Version_Info.CopyFrom(FD.Node_Version_Info)

                ' Copy across wake up settings
                FoundDevice.ZWRoot.WakeUp_Support = FD.WakeUp_Support

                ' Saved notifications list for the SET tab
                FoundDevice.ZWData.Support_UShort = FD.Support_UShort

                ' 9/1/09 - Adding support for more notification types
                FoundDevice.ZWData.Alarm_Types = FD.Notification_Types

                ' Copy meter and sensor data (24/2/09)
                FoundDevice.ZWData.Meter_Support_Obj = FD.Meter_Support_Obj
                FoundDevice.ZWData.Sensor_Multilevel_Types = FD.Sensor_Multilevel_Types
                FoundDevice.ZWData.Sensor_Alarm_Types = FD.Sensor_Alarm_Types

                ' Copy across multichannel / multi-instance capabilites
                FoundDevice.ZWRoot.Multi_Channel_Endpoint_Caps = FD.Multi_Channel_Endpoint_Caps

                FoundDevice.ZWRoot.Multi_Instance_Info = FD.Multi_Instance_Info

                ' When the new device's root data compares equal to FD.ZWRoot, the network
                ' multi-channel entries are left as they are; otherwise they take FD's status and
                ' endpoint count.
                If FoundDevice.ZWRoot.Equals(FD.ZWRoot) Then

                Else
                    ' ################ 20/3/13 - from v3.0.6.6 ##########################
                    ' this is the only place changes to set should be added to clsZWNetwork
                    MyNetwork.Multi_Channel(FoundDevice.Node_ID) = FD.Multi_Channel
                    MyNetwork.Multi_Channel_Endpoints(FoundDevice.Node_ID) = FD.Multi_Channel_Endpoints
                    ' ################ 20/3/13 ##########################
                End If

                ' 27/8/13 - Copy across the security done flag (from a previous sync)
                If FD.SecuritySchemeDone And Not FoundDevice.ZWRoot.SecuritySchemeDone Then
                    FoundDevice.ZWRoot.SecuritySchemeDone = True
                End If

                ' HomeSeer is saved once after the device is created and once after its data is
                ' filled.
                hs.SaveEventsDevices()

            Catch ex As Exception
                LogError("Exception Creating Root Devices (Section 5): " & ex.Message, Res, "")
                Return False
            End Try
        End If

        ' Is the root device that we already populated a true root device
        Try
            ' The root decision applies rules in order, and later rules override earlier ones:
            ' more than one command class, a multi-channel class, or a controller with
            ' scene-controller configuration makes it True; a remote switch forces False; a
            ' thermostat forces True. The device-specific checks further down can turn a remote
            ' back into a root.
            RootDevice = False

            If Count_Device_Command_Classes(FD) > 1 Then RootDevice = True
            ' Newer devices have to advertise a COMMAND_CLASS_MULTICHANNEL which has no option but to be a true root!
            If FD.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) Then RootDevice = True

            ' Controllers with scene controller configuration
            If FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_GENERIC_CONTROLLER Or _
                FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_STATIC_CONTROLLER Then
                If FD.CheckClass(CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then RootDevice = True
            End If

            If FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_SWITCH_REMOTE Then RootDevice = False
            If FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_THERMOSTAT Then RootDevice = True

            ' Both branches above normally assign FoundDevice, so this guards the remaining steps,
            ' which all dereference it.
            If FoundDevice Is Nothing Then
                LogError("CreateRootDevice - node " & FD.Node_ID.ToString & " - device was not found and device creation was not successful - cannot continue.", Res, "")
                Return False
            End If

            If IsDanfossRadiator(FoundDevice) Then RootDevice = True
            If IsAeonMinimote(FoundDevice) Or IsAeonPanicButton(FoundDevice) Or IsAeonKeyFob(FoundDevice) Then RootDevice = True

            ' Set the parent, so we can set the arrayindex after the AddRootToColDevices
            FD.FoundDevice = FoundDevice
            Try
                ' Both branches now write the resolved device back into the staged record, so
                ' callers reading colDevicesCreate(CDIndex) afterwards get this node's device.
                colDevicesCreate(CDIndex) = FD
            Catch ex As Exception
            End Try

            ' blnFound records whether the device existed before this call, and it controls
            ' whether names are overwritten. It reflects the reset in the first section, so a node
            ' whose parent could not be resolved counts as new.
            If FD.Found Then
                blnFound = True
            Else
                blnFound = False
            End If

            ' Always reset this info
            If IsListener(FoundDevice) Then
                FoundDevice.Status_Support = True
            Else
                FoundDevice.Status_Support = False
            End If

        Catch ex As Exception
            LogError("Exception Creating Root Devices (Section 6): " & ex.Message, Res, "")
            Return False
        End Try

        If RootDevice Then
            Try
                ' 14/3/13 - from 3.0.6.6
                ' CHANGE - 2/2/12 action added to abort the merging in the control panel
                If FD.StopCreate Then Return True

                If Not FD.Found Then
                    ' First time root has been created
                    LogInfo("Root Node Device " & DeviceName(FoundDevice) & " was created for node " & FD.Node_ID.ToString & " on network " & FoundDevice.HomeID, Res, "")
                End If

                ' For example, a thermostat node gets "Thermostat Root Device" as its type string.
                FoundDevice.Device_Type_String = GetNodeTypeString(FD.ZWRoot.GenericType, FD) & " Root Device"

                If FoundDevice.HSDV IsNot Nothing Then
                    ' Each branch below follows the same naming rule: a new device always gets
                    ' strDefaultName, while an existing one gets it only if its HomeSeer name is
                    ' empty.
                    If IsDanfossRadiator(FoundDevice) Or IsDanfossRETBZ(FoundDevice) Or IsEUROtronicsStellaRadiator(FoundDevice) Then
                        Dim udt2 As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
                        udt2.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                        ' The radiator-style and thermostat branches use the Thermostat API with
                        ' type 99, while the other branches use the Plug_In API with type 999 and
                        ' the generic type as the subtype.
                        udt2.Device_Type = 99

                        FoundDevice.HSDV.DeviceType_Set(hs) = udt2

                        ' Don't clear any name the user has entered
                        If blnFound Then
                            If String.IsNullOrEmpty(FoundDevice.HSDV.Name(hs)) Then FoundDevice.HSDV.Name(hs) = strDefaultName
                        Else
                            FoundDevice.HSDV.Name(hs) = strDefaultName
                        End If

                        ' Only one of the three device checks applies. Each makes the device
                        ' status-only with Status_Support off, and every device in this branch
                        ' shows "No Status".
                        If IsDanfossRadiator(FoundDevice) Then
                            FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
                            FoundDevice.Status_Support = False

                        ElseIf IsEUROtronicsStellaRadiator(FoundDevice) Then
                            FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
                            FoundDevice.Status_Support = False

                        ElseIf IsDanfossRETBZ(FoundDevice) Then
                            FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
                            FoundDevice.Status_Support = False

                        End If

                        hs.SetDeviceString(FoundDevice.dvRef, "No Status", False)

                    ElseIf FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_THERMOSTAT Then
                        Dim udt2 As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
                        udt2.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                        udt2.Device_Type = 99

                        FoundDevice.HSDV.DeviceType_Set(hs) = udt2

                        ' Don't clear any name the user has entered
                        If blnFound Then
                            If String.IsNullOrEmpty(FoundDevice.HSDV.Name(hs)) Then FoundDevice.HSDV.Name(hs) = strDefaultName
                        Else
                            FoundDevice.HSDV.Name(hs) = strDefaultName
                        End If

                        ' Thermostats become Parent_Root and status-only but keep the
                        ' Status_Support value from the listener check.
                        FoundDevice.ZWData.Relationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
                        FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)

                        hs.SetDeviceString(FoundDevice.dvRef, "No Status", False)


                    ElseIf IsAeonMinimote(FoundDevice) Or IsAeonPanicButton(FoundDevice) Or IsAeonKeyFob(FoundDevice) Then
                        ' These handheld devices become status-only with no control popup,
                        ' Status_Support off and an empty status string instead of "No Status".
                        Dim udt2 As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
                        udt2.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                        udt2.Device_Type = 999
                        udt2.Device_SubType = CInt(FD.ZWRoot.GenericType)
                        udt2.Device_SubType_Description = GetNodeTypeString(FD.ZWRoot.GenericType, FD)

                        FoundDevice.HSDV.DeviceType_Set(hs) = udt2

                        ' Don't clear any name the user has entered
                        If blnFound Then
                            If String.IsNullOrEmpty(FoundDevice.HSDV.Name(hs)) Then FoundDevice.HSDV.Name(hs) = strDefaultName
                        Else
                            FoundDevice.HSDV.Name(hs) = strDefaultName
                        End If

                        FoundDevice.ZWData.Relationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
                        FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)

                        FoundDevice.Status_Support = False
                        FoundDevice.HSDV.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)
                        hs.SetDeviceString(FoundDevice.dvRef, "", False)
                    Else
                        ' The general root case becomes Parent_Root with the control popup cleared
                        ' but does not set STATUS_ONLY, so the device may still offer controls.
                        Dim udt2 As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo

                        udt2.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                        udt2.Device_Type = 999
                        udt2.Device_SubType = CInt(FD.ZWRoot.GenericType)
                        udt2.Device_SubType_Description = GetNodeTypeString(FD.ZWRoot.GenericType, FD)

                        FoundDevice.HSDV.DeviceType_Set(hs) = udt2

                        ' Don't clear any name the user has entered
                        If blnFound Then
                            If String.IsNullOrEmpty(FoundDevice.HSDV.Name(hs)) Then FoundDevice.HSDV.Name(hs) = strDefaultName
                        Else
                            FoundDevice.HSDV.Name(hs) = strDefaultName
                        End If

                        FoundDevice.ZWData.Relationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
                        FoundDevice.HSDV.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)

                        hs.SetDeviceString(FoundDevice.dvRef, "No Status", False)
                    End If
                Else
                    ' With no valid HomeSeer device the type and name cannot be set. This is only
                    ' a warning, and the final steps still run.
                    LogWarning("The HomeSeer device for node " & FoundDevice.Node_ID.ToString & " is not valid - some settings cannot be made.", Res, "")
                End If

            Catch ex As Exception
                LogError("Exception Creating Root Devices (Section 7, RootDevice): " & ex.Message, Res, "")
                Return False
            End Try
        Else
            Try
                ' Non root device - make root same as its only child
                FoundDevice.Device_Type_String = GetNodeTypeString(FD.ZWRoot.GenericType, FD)

                Dim udt As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo

                udt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                udt.Device_Type = 999
                udt.Device_SubType = CInt(FD.ZWRoot.GenericType)

                FoundDevice.HSDV.DeviceType_Set(hs) = udt

                FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
                FoundDevice.HSDV.MISC_Clear(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)

                If FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_GENERIC_CONTROLLER Or FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_STATIC_CONTROLLER Then
                    ' A controller with scene-controller configuration keeps status support. Any
                    ' other controller becomes status-only, cannot dim and shows "No Status".
                    If FoundDevice.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                        FoundDevice.Status_Support = True
                    Else
                        FoundDevice.Status_Support = False
                        FoundDevice.HSDV.Can_Dim(hs) = False
                        hs.SetDeviceString(FoundDevice.dvRef, "No Status", False)
                        FoundDevice.HSDV.MISC_Set(hs, HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)

                        Dim ifz As ZWaveAPI = Nothing
                        Dim ifs As clsZWDataManager.clsZWStuff = Nothing

                        Try
                            ifs = DM.IFStuff_Get(MyNetwork.HomeID)
                        Catch
                            ifs = Nothing
                        End Try

                        ' Use the friendly name of the interface that is this controller
                        If ifs IsNot Nothing Then
                            ' Interfaces are scanned for the one whose controller node matches
                            ' this node. The first match ends the loop even if its friendly name
                            ' is empty, and a non-empty friendly name replaces the device name.
                            For ifz_index As Integer = 0 To ifs.IFace_Count_MinusOne
                                ifz = ifs.IFace_Get_ByIndex(ifz_index)
                                If ifz Is Nothing Then Continue For

                                If ValidZWAPI(ifz) Then
                                    If ifz.CTRL_Node = FoundDevice.Node_ID Then
                                        If Not String.IsNullOrEmpty(ifz.gFriendlyName) Then
                                            FoundDevice.HSDV.Name(hs) = ifz.gFriendlyName
                                        End If
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' If no interface supplied a name, the default name fills an empty one.
                        If String.IsNullOrEmpty(FoundDevice.HSDV.Name(hs)) Then FoundDevice.HSDV.Name(hs) = strDefaultName

                    End If
                End If

                If FD.ZWRoot.GenericType = GenericDevices.Types.GENERIC_TYPE_SWITCH_REMOTE Then
                    ' Don't clear any name the user has entered
                    If blnFound Then
                        If String.IsNullOrEmpty(FoundDevice.HSDV.Name(hs)) Then FoundDevice.HSDV.Name(hs) = strDefaultName
                    Else
                        FoundDevice.HSDV.Name(hs) = strDefaultName
                    End If

                    ' Dimming is enabled for manufacturer ID 1, 0 or -1, and for ID 26 only when
                    ' the product type is 17473. Other remotes leave Can_Dim unchanged.
                    If FoundDevice.ZWRoot.Manufacturer_ID = 26 Then
                        If FoundDevice.ZWRoot.Manufacturer_Prod_Type = 17473 Then FoundDevice.HSDV.Can_Dim(hs) = True

                    ElseIf FoundDevice.ZWRoot.Manufacturer_ID = 1 Then
                        FoundDevice.HSDV.Can_Dim(hs) = True

                    ElseIf FoundDevice.ZWRoot.Manufacturer_ID = 0 Or FoundDevice.ZWRoot.Manufacturer_ID = -1 Then
                        FoundDevice.HSDV.Can_Dim(hs) = True

                    End If

                    ' Setting the Indicator class here changes ZWData.CommandClass, which the
                    ' dimmable check after this branch reads.
                    If FoundDevice.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_INDICATOR) Then FoundDevice.ZWData.CommandClass = CommandClasses.Types.COMMAND_CLASS_INDICATOR
                End If

                ' The root takes over its child's data only when exactly one child class exists.
                ' With zero or several, nothing is copied.
                If FD.ChildClassesCount > 0 Then
                    ' Multiple command class instances added
                    Dim czdt As clsZWaveDataV3dot0 = Nothing
                    Dim czdtc As List(Of clsZWaveDataV3dot0) = FD.ChildClasses
                    If czdtc IsNot Nothing Then
                        If czdtc.Count = 1 Then
                            ' We expect only one child class on a basic device
                            czdt = czdtc(0)

                            If czdt IsNot Nothing Then
                                ' from 1.6.22 - set basic device scale values
                                FoundDevice.ZWData.ccs_Scale = czdt.ccs_Scale

                                ' From v3.0.6.2
                                If czdt.ScaleSet And Not FoundDevice.ZWData.ScaleSet Then
                                    ' The first time the child's scale is known, value/status
                                    ' pairs are cleared so Devices_92_VSVG_Pairs rebuilds them
                                    ' with the scale. Once ScaleSet is True this does not happen
                                    ' again.
                                    FoundDevice.ZWData.ScaleSet = True
                                    If FoundDevice.HSDV IsNot Nothing Then
                                        hs.DeviceVSP_ClearAll(FoundDevice.dvRef, True)
                                    End If
                                End If

                                FoundDevice.ZWData.ccs_SubType = czdt.ccs_SubType
                                FoundDevice.ZWData.ccs_Type = czdt.ccs_Type

                                ' Copy across the notification event types
                                If czdt.Notification_Event_Types IsNot Nothing Then
                                    If czdt.Notification_Event_Types.Count > 0 Then
                                        ' Notification event types are stored under the child's
                                        ' ccs_Type, cast to a notification type, so each
                                        ' notification type keeps its own event list.
                                        FoundDevice.ZWData(CType(czdt.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = czdt.Notification_Event_Types.ToArray()
                                    End If
                                End If

                                FoundDevice.ZWData.CommandClass = czdt.CommandClass
                                FoundDevice.ZWData.CommandClass_Instance = czdt.CommandClass_Instance
                                FoundDevice.ZWData.CommandClass_Version = czdt.CommandClass_Version

                                FoundDevice.ZWData.Meter_Support_Obj = czdt.Meter_Support_Obj
                                FoundDevice.ZWRoot.Node_Location_Retrieved = FD.Node_Location_Retrieved
                                ' Name may have changed too
                                FoundDevice.ZWRoot.Node_Name_Retrieved = FD.Node_Name_Retrieved

                                FoundDevice.ZWData.Support_Byte = czdt.Support_Byte
                                FoundDevice.ZWData.Support_UShort = czdt.Support_UShort
                                FoundDevice.ZWRoot.WakeUp_Support = FD.WakeUp_Support

                                FoundDevice.ZWData.Door_Lock_Logging_Max_Records = czdt.Door_Lock_Logging_Max_Records
                                FoundDevice.ZWData.User_Codes_Count = czdt.User_Codes_Count
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                LogError("Exception Creating Root Devices (Section 8, NonRoot): " & ex.Message, Res, "")
                Return False
            End Try
        End If

        ' Dimmable command classes
        Try
            ' Only the two multilevel switch classes turn dimming on, and other classes leave
            ' Can_Dim as set above. Any exception here is ignored so the final steps still run.
            Select Case FoundDevice.ZWData.CommandClass
                Case CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL, CommandClasses.Types.COMMAND_CLASS_SWITCH_TOGGLE_MULTILEVEL
                    FoundDevice.Can_Dim = True
                Case Else
                    ' Ignore all other command classes
            End Select
        Catch ex As Exception
        End Try

        Try
            ' The final steps run in a fixed order: basic class check, value/status pairs,
            ' notification setup, then polling and images, and finally saving HomeSeer data.
            ' blnFound tells the polling step whether the device existed before this call.
            Devices_90_CheckBasic(FoundDevice)

            Devices_92_VSVG_Pairs(FoundDevice)

            ' OperationTime is refreshed after the long steps so the caller's timing sees
            ' progress. This is skipped when Res is Nothing or already aborted.
            If Res IsNot Nothing AndAlso Not Res.Abort Then
                ' Time out will occur before this
                Res.OperationTime = Date.Now
            End If

            Devices_94_EnableNotifications(FoundDevice, SyncScanType, NoQueue, Res)

            If Res IsNot Nothing AndAlso Not Res.Abort Then
                ' Time out will occur before this
                Res.OperationTime = Date.Now
            End If

            Devices_96_SetPolling_and_Images(FoundDevice, blnFound)

            Devices_98_SaveHSDeviceData(FoundDevice, False)

            ' Signal Homeseer of the data changes made
            hs.SaveEventsDevices()
        Catch ex As Exception
            LogError("Exception Creating Root Devices (Section 9, Final Steps): " & ex.Message, Res, "")
            Return False
        End Try

        ' Save to the database
        Try
            ' CHANGE SET SAVE DATABASE AFTER HOMESEER DATA HAS BEEN UPDATED
            DoDBConfigItem(DBDoWhat.SaveZWDevice, FoundDevice, FoundDevice.dvRef)
        Catch ex As Exception
            LogError("Error, Exception saving root device " & DeviceName(FoundDevice.dvRef) & ": " & ex.Message, Res, "")
        End Try

        Try
            ' The network is saved as well because the multi-channel entries in MyNetwork may have
            ' changed above.
            DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
        Catch ex As Exception
            LogError("Error, Exception saving Z-Wave network:" & ex.Message, Res, "")
        End Try

        Return True

    End Function

#End Region

End Class

End Namespace
