' Creates or refreshes the HomeSeer child devices of one Z-Wave node, one for each child
' command-class record held by the node's root data. For each record it first drops certain
' manufacturer/product combinations. It then looks for an existing child device. If one is found,
' it merges the root's and the record's data into it; if not, it creates, names, registers and
' links a new HomeSeer device. Both paths then share the same post-processing (dimming, status,
' energy, basic, value/status pairs, polling, images) and are saved. The caller's Total and
' Successful counters and the Res abort flag are shared across the whole loop.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave.CommandClasses


Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' Returns True when at least one child was processed, or when none was but the sync type is
    ''' Light; otherwise returns False. Total grows by one for each child record, and records
    ''' excluded by the product rules take that one back. Successful grows only when a child reaches
    ''' the end of the post-processing. Both counters are ByRef and are never reset here, so a
    ''' caller can add up several nodes. A failed HomeSeer device creation ends the whole method
    ''' with False.
    ''' </summary>
    Friend Function Devices_20_CreateChildDevices_Util(ByRef CD As clsDevicesInfo, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, ByRef Successful As Integer, ByRef Total As Integer) As Boolean
        Const ProcName As String = "Devices_20_CreateChildDevices_Util"

        Dim Debug_String As String

        Util.LogDebug(ProcName, Nothing, "")

        ' In a Boolean function Return Nothing yields False, so a missing node or a node with no
        ' child classes reports False without logging.
        If (CD Is Nothing) Then Return Nothing
        If CD.ChildClassesCount = 0 Then Return Nothing
        ' The root HomeSeer device is required because new children are associated with it and
        ' copy its location.
        If (CD.FoundDevice Is Nothing) Then
            Util.LogError("Child devices for node " & CD.Node_ID.ToString & " cannot be created or verified as the parent/root device is invalid.", Res, "")
            Return False
        End If
        Debug_String = ""

        Dim MyStuff As New SortedList
        Dim DidHS4 As Boolean

        DidHS4 = False

        Dim CurZWChildClass As clsZWaveDataV3dot0 = Nothing
        Dim CurZWDevice As clsZWaveDevice = Nothing

        Dim DevMfgString As String
        Dim Value1 As String
        Dim Value2 As String

        Dim FinalName As String

        Dim ZWDevicePresentInHS As Boolean
        Dim EnergyDev As Boolean
        DevMfgString = ""
        Value1 = ""
        Value2 = ""
        FinalName = ""
        EnergyDev = False

        Dim DevSubString As String = ""
        Dim ZWCCColl As List(Of clsZWaveDataV3dot0)
        Dim ZWCC As Types

        Dim DeviceCreated As Integer

        ' Any exception not caught by an inner Try lands in the Catch at the end, which logs it
        ' and falls through to Return Nothing (False).
        Try

            ZWCCColl = CD.ChildClasses

            If ZWCCColl Is Nothing Then Return False
            If ZWCCColl.Count < 1 Then Return False

            ' Each iteration handles one child record from start to finish, including saving,
            ' before the next record is looked at.
            For Each CurZWChildClass In ZWCCColl

            ' Total is counted before the null check and before the exclusion rules. Null records,
            ' zero-button scene records and the skip below that does not decrement therefore stay
            ' counted in Total but never reach Successful. Example: 5 records with 1 excluded by
            ' rule add 4 to Total.
            Total += 1
            If CurZWChildClass Is Nothing Then Continue For
            If MyStuff Is Nothing Then
                MyStuff = New SortedList
            Else
                MyStuff.Clear()
            End If
            DidHS4 = False
            ZWCC = 0

            ' An abort is checked before each child; otherwise the operation timestamp is
            ' refreshed so the caller can see progress.
            If (Not Res Is Nothing) Then
                If Res.Abort = True Then
                    'User termination request (manual cancel).
                    Util.LogWarning("Z-Wave Sync, Child-Class-Create was aborted early by the user.", Res, "")
                    Return False
                Else
                    Res.OperationTime = Date.Now
                End If
            End If

            ' Exclusion table: these command-class/manufacturer/product-ID/product-type
            ' combinations never get a child device, and Total is decremented so they do not count
            ' as attempts.
            If (CurZWChildClass.CommandClass = Types.SwitchMultilevel AndAlso CD.Manufacturer_ID = &HC AndAlso CD.Manufacturer_Prod_ID = &H1 AndAlso CD.Manufacturer_Prod_Type = &H4) Then
                Total -= 1
                Continue For
            ElseIf ((CurZWChildClass.CommandClass = Types.SensorBinary AndAlso CD.Manufacturer_ID = &HC AndAlso (CD.Manufacturer_Prod_ID = &HB Or CD.Manufacturer_Prod_ID = &HC) AndAlso CD.Manufacturer_Prod_Type = &H201)) Then

                Total -= 1
                Continue For

            ElseIf ((CurZWChildClass.CommandClass = Types.SensorBinary AndAlso CD.Manufacturer_ID = &HC AndAlso CD.Manufacturer_Prod_ID = &HA AndAlso CD.Manufacturer_Prod_Type = &H201)) Then

                Total -= 1
                Continue For
            ElseIf ((CurZWChildClass.CommandClass = Types.SensorBinary AndAlso CD.Manufacturer_ID = &HC AndAlso CD.Manufacturer_Prod_ID = &H9 AndAlso CD.Manufacturer_Prod_Type = &H201)) Then

                Total -= 1
                Continue For

            ElseIf ((CurZWChildClass.CommandClass = Types.SensorBinary AndAlso CD.Manufacturer_ID = &HC AndAlso CD.Manufacturer_Prod_ID = &H8 AndAlso CD.Manufacturer_Prod_Type = &H201)) Then

                Total -= 1
                Continue For

            ElseIf ((CurZWChildClass.CommandClass = Types.SensorBinary AndAlso CD.Manufacturer_ID = &H63 AndAlso CD.Manufacturer_Prod_ID = &H3032 AndAlso CD.Manufacturer_Prod_Type = &H4953)) Then

                Total -= 1
                Continue For

            ElseIf ((CurZWChildClass.CommandClass = Types.SensorBinary AndAlso CD.Manufacturer_ID = &H63 AndAlso CD.Manufacturer_Prod_ID = &H3133 AndAlso CD.Manufacturer_Prod_Type = &H4953)) Then

                Total -= 1
                Continue For
            ElseIf ((CurZWChildClass.CommandClass = Types.Lock AndAlso CD.Manufacturer_ID = &H8B)) Then

                Total -= 1
                Continue For
            ElseIf ((CurZWChildClass.CommandClass = Types.SwitchMultilevel AndAlso CD.Manufacturer_ID = &H10F AndAlso CD.Manufacturer_Prod_ID = &H2000 AndAlso CD.Manufacturer_Prod_Type = &H203)) Then

                Total -= 1
                Continue For
            ElseIf ((CurZWChildClass.CommandClass = Types.SwitchBinary AndAlso CD.Manufacturer_ID = &H287 AndAlso CD.Manufacturer_Prod_ID = &H71 AndAlso CD.Manufacturer_Prod_Type = &H4)) Then

                Total -= 1
                Continue For
            End If

            ' For the same two products whose binary-sensor children are excluded above, a
            ' Notification child is also dropped when its first event type is 1. Notification
            ' children with any other first event type still go on.
            If (CD.Manufacturer_ID = &HC AndAlso (CD.Manufacturer_Prod_ID = &HB Or CD.Manufacturer_Prod_ID = &HC) AndAlso CD.Manufacturer_Prod_Type = &H201) Then
                If CurZWChildClass.CommandClass = Types.Notification Then
                    If Not CurZWChildClass.Notification_Event_Types Is Nothing Then
                        If CurZWChildClass.Notification_Event_Types.Count > 0 Then
                            If CurZWChildClass.Notification_Event_Types()(0) = 1 Then
                                Total -= 1
                                Continue For
                            End If
                        End If
                    End If
                End If
            End If
            ' Here Continue For runs without decrementing, so this record stays in Total.
            If (CD.Manufacturer_ID = &HC AndAlso CD.Manufacturer_Prod_ID = &HB AndAlso CD.Manufacturer_Prod_Type = &H202 AndAlso CurZWChildClass.CommandClass = Types.SensorBinary) Then 'This device reports more children than it actually has!
                Continue For
            End If

                CurZWDevice = Nothing
                Dim DevMfgStringNEW As String
                Dim SecondDeviceFlag As String

                ' The lookup depends on the class. Scene buttons are matched by node and button
                ' number, multilevel sensors by instance, type and subtype, and everything else
                ' also by scale. A lookup exception is treated as "not found", which sends the
                ' child down the creation path.
                Try
                    If CurZWChildClass.CommandClass = Types.SceneControllerConfig Then
                        ' Button numbers start at 1; a zero button has no device to match or name,
                        ' so the record is skipped with a warning.
                        If CurZWChildClass.Scene_Button < 1 Then
                            Util.LogWarning("Cannot process child device for node " & CD.Node_ID.ToString & ", CC=" & CurZWChildClass.CommandClass.ToString & " as the button number is zero.", Res, "")
                            Continue For
                        End If
                        CurZWDevice = Find_Associated_Button_Device(CD.Node_ID, CurZWChildClass.Scene_Button)
                    ElseIf CurZWChildClass.CommandClass = Types.SensorMultiLevel Then
                        CurZWDevice = Find_Associated_Device_by_ccType_Subtype(CD.Node_ID, CurZWChildClass.CommandClass, CurZWChildClass.CommandClass_Instance, CurZWChildClass.ccs_Type, CurZWChildClass.ccs_SubType)
                    Else
                        CurZWDevice = Find_Associated_Device_by_ccType_Real(CD.Node_ID, CurZWChildClass.CommandClass, CurZWChildClass.CommandClass_Instance, CurZWChildClass.ccs_Type, CurZWChildClass.ccs_SubType, CurZWChildClass.ccs_Scale)
                    End If
                Catch ex As Exception
                    CurZWDevice = Nothing
                End Try

            ' The naming variables are reset per child so a label from the previous record cannot
            ' leak into this one. Value2 always starts as the cleaned command-class name and
            ' serves as the fallback name and as the device type string.
            DevMfgString = ""
            Value1 = ""
            Value2 = ""
            FinalName = ""
            DevMfgString = MfgIDToString(CD.Manufacturer_ID)
            Value2 = Util.CleanZWCommandClass(CurZWChildClass.CommandClass)
            EnergyDev = False

            ' Existing-device path: the child's stored Z-Wave data is filled or overridden from
            ' the root (CD) and from this child record, then saved.
            If (Not CurZWDevice Is Nothing) Then
                ZWDevicePresentInHS = True

                'HS devices exist, update them

                If CurZWDevice.ZWRoot.Node_Location_Retrieved Is Nothing Then
                    CurZWDevice.ZWRoot.Node_Location_Retrieved = ""
                End If
                If CurZWDevice.ZWRoot.Node_Name_Retrieved Is Nothing Then
                    CurZWDevice.ZWRoot.Node_Name_Retrieved = ""
                End If
                If CD.Node_Location_Retrieved Is Nothing Then
                    CD.Node_Location_Retrieved = ""
                End If
                If CD.Node_Name_Retrieved Is Nothing Then
                    CD.Node_Name_Retrieved = ""
                End If
                ' Net effect: the root's location wins whenever the root has one, and the child
                ' keeps its own only when the root's is blank. Example: child "Kitchen", root ""
                ' keeps "Kitchen"; child "Kitchen", root "Hall" becomes "Hall".
                If String.IsNullOrEmpty(CurZWDevice.ZWRoot.Node_Location_Retrieved.Trim) Then
                    'If the dest device doesn't report a location, then use the root / composite-device location.
                    CurZWDevice.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
                ElseIf Not String.IsNullOrEmpty(CD.Node_Location_Retrieved.Trim) Then
                    CurZWDevice.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
                End If

                ' Same precedence as the location: the root's name replaces the child's unless the
                ' root's name is blank.
                If String.IsNullOrEmpty(CurZWDevice.ZWRoot.Node_Name_Retrieved.Trim) Then
                    'If the dest device doesn't report a name, then use the root / composite-device name.
                    CurZWDevice.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
                ElseIf Not String.IsNullOrEmpty(CD.Node_Name_Retrieved.Trim) Then
                    CurZWDevice.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
                End If


                ' CCBasic is only ever raised here, never cleared, for an existing device.
                If CurZWChildClass.CCBasic Then CurZWDevice.ZWData.CCBasic = True

                ' A value of zero from the record means "not reported", so only positive type,
                ' subtype and scale values overwrite what is stored.
                If (CurZWChildClass.ccs_Type > 0) Then
                    CurZWDevice.ZWData.ccs_Type = CurZWChildClass.ccs_Type
                End If
                If (CurZWChildClass.ccs_SubType > 0) Then
                    CurZWDevice.ZWData.ccs_SubType = CurZWChildClass.ccs_SubType
                End If
                If (CurZWChildClass.ccs_Scale > 0) Then
                    CurZWDevice.ZWData.ccs_Scale = CurZWChildClass.ccs_Scale
                End If
                ' When the record carries a scale, all status pairs on the HomeSeer device are
                ' cleared; Devices_92_VSVG_Pairs further down then builds the pairs afresh.
                If (CurZWChildClass.ScaleSet) Then
                    CurZWDevice.ZWData.ScaleSet = True
                    If (Not (CurZWDevice.HSDV Is Nothing)) Then
                        hs.DeviceVSP_ClearAll(CurZWDevice.dvRef, True)
                    End If
                End If
                ' The event-type list is stored under the notification type taken from the stored
                ' ccs_Type, which may have just been updated above.
                If (Not CurZWChildClass.Notification_Event_Types Is Nothing) Then
                    If CurZWChildClass.Notification_Event_Types.Count > 0 Then
                        CurZWDevice.ZWData(CType(CurZWDevice.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = CurZWChildClass.Notification_Event_Types.ToArray
                    End If
                End If
                ' Associations are copied from the root only when the root reported its group
                ' limits and has a non-empty group list. Assignment exceptions are swallowed so
                ' they do not stop the merge.
                If CD.Got_Assoc_Group_Limits AndAlso (Not CD.Associations Is Nothing) AndAlso (CD.Associations.Num_Ass_Groups_Reported > 0) Then
                    If (Not CD.Associations.AssGroupList Is Nothing) Then
                        If CD.Associations.AssGroupList.Count > 0 Then
                            Try
                                CurZWDevice.ZWRoot.Associations = CD.Associations
                            Catch exAss As Exception
                            End Try

                        End If
                    End If
                ElseIf CD.Got_Assoc_Group_Limits AndAlso (Not CD.Associations Is Nothing) AndAlso (CD.Associations.Num_Ass_Groups_Reported > 0) Then
                    If (Not CD.Associations.AssGroupList Is Nothing) Then
                        If CD.Associations.AssGroupList.Count > 0 Then
                            Try
                                CurZWDevice.ZWRoot.Associations = CD.Associations
                            Catch exAss As Exception
                            End Try

                        End If
                    End If
                End If

                CurZWDevice.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo

                ' The command-class version is filled only while the stored one is still 0, so an
                ' already known version is never overwritten.
                If (CurZWDevice.ZWData.CommandClass_Version = 0) Then
                    If (CurZWChildClass.CommandClass_Version > 0) Then
                        CurZWDevice.ZWData.CommandClass_Version = CurZWChildClass.CommandClass_Version
                    End If
                End If
                ' The three manufacturer fields are copied as a set, and only when the child has
                ' no manufacturer yet and the root has one.
                If CurZWDevice.ZWRoot.Manufacturer_ID = 0 AndAlso CD.Manufacturer_ID > 0 Then
                    CurZWDevice.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                    CurZWDevice.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                    CurZWDevice.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                ElseIf CurZWDevice.ZWRoot.Manufacturer_ID = 0 AndAlso CD.Manufacturer_ID > 0 Then
                    CurZWDevice.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                    CurZWDevice.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                    CurZWDevice.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                End If

                ' Version info is copied from the root only while the child's Z-Wave version is
                ' still 0.0 and the root's is not.
                If (CurZWDevice.ZWRoot.Node_Version_Info._ZWave = 0.0 And CD.Node_Version_Info._ZWave <> 0) Then
                    CurZWDevice.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
                End If


                ' Meter support is filled only when missing: the child record's object is
                ' preferred and the root's is the fallback.
                If (CurZWDevice.ZWData.Meter_Support_Obj Is Nothing) Then
                    If (CurZWChildClass.Meter_Support_Obj Is Nothing) Then
                        CurZWDevice.ZWData.Meter_Support_Obj = CD.Meter_Support_Obj
                    Else
                        CurZWDevice.ZWData.Meter_Support_Obj = CurZWChildClass.Meter_Support_Obj
                    End If
                End If

                ' Precedence for the supported-value list: keep the device's own if it is
                ' non-empty, else take the record's if non-empty, else take the root's.
                If (Not CurZWDevice.ZWData.Support_UShort Is Nothing) AndAlso (CurZWDevice.ZWData.Support_UShort.Count > 0) Then
                    'Save what's on the ChildDevice
                ElseIf (Not CurZWChildClass.Support_UShort Is Nothing) AndAlso (CurZWChildClass.Support_UShort.Count > 0) Then
                    CurZWDevice.ZWData.Support_UShort = CurZWChildClass.Support_UShort
                Else
                    CurZWDevice.ZWData.Support_UShort = CD.Support_UShort
                End If

                ' The stored record limit is replaced from the record only while it is below zero;
                ' the user-code count is replaced whenever the record reports a positive count.
                If (CurZWDevice.ZWData.Door_Lock_Logging_Max_Records < 0) Then
                    CurZWDevice.ZWData.Door_Lock_Logging_Max_Records = CurZWChildClass.Door_Lock_Logging_Max_Records
                End If
                If (CurZWChildClass.User_Codes_Count > 0) Then
                    CurZWDevice.ZWData.User_Codes_Count = CurZWChildClass.User_Codes_Count
                End If

                ' Wake-up data is taken from the root when the child's is marked invalid or has
                ' both minimum and maximum time at zero.
                If (CurZWDevice.ZWRoot.WakeUp_Support.ValidData = False) OrElse (CurZWDevice.ZWRoot.WakeUp_Support.Minimum_Time = 0 And CurZWDevice.ZWRoot.WakeUp_Support.Maximum_Time = 0) Then
                    CurZWDevice.ZWRoot.WakeUp_Support = CD.WakeUp_Support
                End If
                If CD.ZWPlusInfo.Populated_Valid Then
                    CurZWDevice.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo
                End If

                ' The alarm, sensor-alarm and multilevel-sensor lists follow one pattern: keep the
                ' device's list if non-empty, else the record's if non-empty, else the root's. For
                ' alarm types, the root fallback is its notification type list.
                If (CurZWDevice.ZWData.Alarm_Types Is Nothing OrElse CurZWDevice.ZWData.Alarm_Types.Count < 1) Then
                    If CurZWChildClass.Alarm_Types Is Nothing OrElse CurZWChildClass.Alarm_Types.Count < 1 Then
                        CurZWDevice.ZWData.Alarm_Types = CD.Notification_Types
                    Else
                        CurZWDevice.ZWData.Alarm_Types = CurZWChildClass.Alarm_Types
                    End If
                End If

                If (CurZWDevice.ZWData.Sensor_Alarm_Types Is Nothing OrElse CurZWDevice.ZWData.Sensor_Alarm_Types.Count < 1) Then
                    If CurZWChildClass.Sensor_Alarm_Types Is Nothing OrElse CurZWChildClass.Sensor_Alarm_Types.Count < 1 Then
                        CurZWDevice.ZWData.Sensor_Alarm_Types = CD.Sensor_Alarm_Types
                    Else
                        CurZWDevice.ZWData.Sensor_Alarm_Types = CurZWChildClass.Sensor_Alarm_Types
                    End If
                End If

                If (CurZWDevice.ZWData.Sensor_Multilevel_Types Is Nothing OrElse CurZWDevice.ZWData.Sensor_Multilevel_Types.Count < 1) Then
                    If CurZWChildClass.Sensor_Multilevel_Types Is Nothing OrElse CurZWChildClass.Sensor_Multilevel_Types.Count < 1 Then
                        CurZWDevice.ZWData.Sensor_Multilevel_Types = CD.Sensor_Multilevel_Types
                    Else
                        CurZWDevice.ZWData.Sensor_Multilevel_Types = CurZWChildClass.Sensor_Multilevel_Types
                    End If
                End If
                ' Endpoint capabilities and multi-instance info are copied from the root only when
                ' the child has none and the root has something non-empty.
                If (CurZWDevice.ZWRoot.Multi_Channel_Endpoint_Caps Is Nothing) OrElse (CurZWDevice.ZWRoot.Multi_Channel_Endpoint_Caps.Count < 1) Then
                    If (CD.Multi_Channel_Endpoint_Caps Is Nothing = False) AndAlso (CD.Multi_Channel_Endpoint_Caps.Count > 0) Then
                        CurZWDevice.ZWRoot.Multi_Channel_Endpoint_Caps = CD.Multi_Channel_Endpoint_Caps
                    ElseIf (CD.Multi_Channel_Endpoint_Caps Is Nothing = False) AndAlso (CD.Multi_Channel_Endpoint_Caps.Count > 0) Then
                        CurZWDevice.ZWRoot.Multi_Channel_Endpoint_Caps = CD.Multi_Channel_Endpoint_Caps
                    End If
                End If
                If (CurZWDevice.ZWRoot.Multi_Instance_Info.MICC = 0) Then
                    If (CD.Multi_Instance_Info.MICC <> 0) AndAlso (CD.Multi_Instance_Info.MICCCount > 0) Then
                        CurZWDevice.ZWRoot.Multi_Instance_Info = CD.Multi_Instance_Info
                    ElseIf (CD.Multi_Instance_Info.MICC <> 0) AndAlso (CD.Multi_Instance_Info.MICCCount > 0) Then
                        CurZWDevice.ZWRoot.Multi_Instance_Info = CD.Multi_Instance_Info
                    End If
                End If
                ' MyNetwork holds per-node multi-channel state shared by all of the node's
                ' devices. It is refreshed from the root when its status is unknown or its
                ' endpoint count is 0, but only if the root itself knows its status.
                If (MyNetwork.Multi_Channel(CurZWDevice.Node_ID) = Multi_Channel_Status.Unknown) OrElse (MyNetwork.Multi_Channel_Endpoints(CurZWDevice.Node_ID) = 0) Then
                    If CD.Multi_Channel <> Multi_Channel_Status.Unknown Then
                        MyNetwork.Multi_Channel(CurZWDevice.Node_ID) = CD.Multi_Channel
                        MyNetwork.Multi_Channel_Endpoints(CurZWDevice.Node_ID) = CD.Multi_Channel_Endpoints
                    End If
                End If

                ' SecuritySchemeDone is only ever raised on the child, never cleared.
                If CD.SecuritySchemeDone And (CurZWDevice.ZWRoot.SecuritySchemeDone = False) Then
                    'Once the root knows what security scheme to apply, then so should every child device which needs it.
                    CurZWDevice.ZWRoot.SecuritySchemeDone = True
                End If

                    ' Saves the merged record right away with errors ignored; it is saved again
                    ' after post-processing near the end of the loop.
                    Try
                        Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CurZWDevice, CurZWDevice.dvRef)
                    Catch ex As Exception

                    End Try

            Else
                'Device didn't already exist in HS
                ZWDevicePresentInHS = False
                ' Creation path. Value1 becomes the preferred label per command class; a class
                ' left without a label falls back to Value2 when FinalName is built.
                Select Case CurZWChildClass.CommandClass
                    Case Types.SwitchMultilevel
                        ' The multilevel-switch label depends on a product check on the root: "Fan
                        ' Speed" for the matching product, otherwise "Light".
                        If IsHSFC200(CD) Then
                            Value1 = "Fan Speed"
                        Else
                            Value1 = "Light"
                        End If

                    Case Types.DoorLock
                        ' A door lock that also supports user codes has its user count read from
                        ' the node's API and stored on the root device. No label is set here, so
                        ' the name falls back to the class name.
                        If CD.ZWRoot.CheckClass(Types.UserCode) Then
                            Dim ZWAPYFix As ZWaveAPI
                            ZWAPYFix = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
                            Dim UserCodesNumber As Integer
                            UserCodesNumber = ZWAPYFix.App.USER_CODE_USERS_NUMBER_GET(CD.Node_ID, -1)
                            Dim RootDevice As clsZWaveDevice = Find_Root_Device_Using_ZWave_NodeID(CD.Node_ID)
                            RootDevice.ZWData.User_Codes_Count = UserCodesNumber
                        End If

                    Case Types.IrrigationSystem
                        Value1 = "Irrigation Valve"


                    Case Types.SensorMultiLevel

                        ' The sensor-type name is used as the label; an empty or null result falls
                        ' back to the cleaned class name.
                        Value1 = Util.Get_Multilevel_Sensor_Type_String(CType(CurZWChildClass.ccs_Type, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type))
                        If (Value1 Is Nothing) Then Value1 = ""
                        If (String.IsNullOrEmpty(Value1.Trim)) Then Value1 = Util.CleanZWCommandClass(CurZWChildClass.CommandClass)

                    Case Types.Meter
                        Dim MeterName As String = ""

                        ' For a populated meter, the report scale is converted to the
                        ' supported-scale index to look up the scale label, and the meter type
                        ' name with " Meter" goes into Value2. An empty scale label becomes the
                        ' class name plus " Scale " and the raw scale number.
                        If CurZWChildClass.Meter_Support_Obj Is Nothing = False Then
                            If CurZWChildClass.Meter_Support_Obj.Populated Then

                                Dim MeterScale As Byte
                                Dim ReportScale As Byte = CurZWChildClass.ccs_Scale
                                MeterScale = Util.Convert_Meter_Report_to_Support(CurZWChildClass.Meter_Support_Obj.Meter_Type, CurZWChildClass.ccs_Scale)
                                MeterName = Get_Meter_Type_String(CurZWChildClass.Meter_Support_Obj.Meter_Type) & " Meter"
                                Value1 = Get_Meter_Supported_Scale_String(CurZWChildClass.Meter_Support_Obj.Meter_Type, MeterScale)
                                If (Value1 Is Nothing) Then Value1 = ""
                                If (String.IsNullOrEmpty(Value1.Trim)) Then Value1 = Util.CleanZWCommandClass(CurZWChildClass.CommandClass) & " Scale " & CurZWChildClass.ccs_Scale.ToString
                                ' An electric meter reporting scale 0 or 2 is flagged as an energy
                                ' device. Example: an electric meter with ccs_Scale 2 sets
                                ' EnergyDev, so Devices_70_DoEnergyDevice runs for it after
                                ' creation.
                                If (CurZWChildClass.Meter_Support_Obj.Meter_Type = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter) Then
                                    If ReportScale = 0 Then 'or KVAh because they use the same value
                                        EnergyDev = True
                                    ElseIf ReportScale = 2 Then
                                        EnergyDev = True
                                    End If
                                End If
                            End If
                        End If
                        ' Value2 is replaced only by a non-blank meter name; otherwise it keeps
                        ' the cleaned class name.
                        If (MeterName Is Nothing) Then MeterName = ""
                        If (String.IsNullOrEmpty(MeterName.Trim) = False) Then
                            Value2 = MeterName
                        End If

                    Case Types.ThermostatSetPoint

                        Dim T_Setpoint_Name As String

                        ' A ccs_Type outside the setpoint enum gets no label at all and falls back
                        ' to the class name. A defined type whose name is blank or contains
                        ' "undefined" drops the child entirely, without creating a device.
                        Dim CType_As_Setpoint_Name As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type = CType(CurZWChildClass.ccs_Type, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
                        If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type), CType_As_Setpoint_Name) = True Then

                            T_Setpoint_Name = ZWave_Utils.Thermostat_Setpoint_Mode_Name(CType_As_Setpoint_Name)

                            If T_Setpoint_Name Is Nothing Then T_Setpoint_Name = ""
                            If String.IsNullOrEmpty(T_Setpoint_Name.Trim) OrElse T_Setpoint_Name.ToLower.Contains("undefined") Then
                                If Globals.gDebugLog Then
                                    Util.LogDebug("Error, a thermostat setpoint for node " & CD.Node_ID.ToString & " is defined improperly and cannot be used.", Res, "")
                                End If
                                Continue For
                            End If

                            ' Value2 keeps the unmodified setpoint name as the type string, while
                            ' Value1 may be renamed for one product. Example: "Heating 1" gives
                            ' Value1 "Pool Setpoint" and Value2 "Heating 1 Setpoint".
                            Value2 = T_Setpoint_Name & " Setpoint"

                            If IsIntermaticPE653(CD) Then
                                T_Setpoint_Name = T_Setpoint_Name.Replace("Furnace", "Spa")
                                T_Setpoint_Name = T_Setpoint_Name.Replace("Heating 1", "Pool")
                            End If

                            Value1 = T_Setpoint_Name & " Setpoint"
                        End If

                    Case Types.Notification
                        ' A notification type of 0 leaves Value1 empty, so the name falls back to
                        ' the class name.
                        If (CurZWChildClass.ccs_Type > 0) Then
                            Value1 = Get_Notification_Type_String(CType(CurZWChildClass.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), CD)
                        End If

                    Case Types.SensorAlarm
                        Value1 = Get_Alarm_Sensor_Type_String(CType(CurZWChildClass.ccs_Type, ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES), CD)

                    Case Types.SceneControllerConfig
                        Value1 = "Scene Controller Button " & CurZWChildClass.Scene_Button.ToString

                    Case Types.ColorControl
                        ' Only color records with ccs_Type 1 get a label. Manufacturers &H1E and
                        ' &HC get a plain "Color Control ". Others get "Color Control " (or "Night
                        ' Light " after a product check) plus the capability enum name with
                        ' underscores turned into spaces and " Channel". Subtype 9 becomes "Custom
                        ' RGB".
                        If CurZWChildClass.ccs_Type = 1 Then
                            Dim ColorEnum As ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID
                            ColorEnum = CType(CurZWChildClass.ccs_SubType, ZW_ConstantsEnums.COLOR_CONTROL_CAPABILITY_ID)
                            If CD.Manufacturer_ID = &H1E Or CD.Manufacturer_ID = &HC Then
                                Value1 = "Color Control "
                            Else
                                Value1 = "Color Control "
                                If (IsAEONSmartDimmer6(CD)) Then
                                    Value1 = "Night Light "
                                End If
                                If (CurZWChildClass.ccs_SubType = 9) Then
                                    Value1 = "Custom RGB"
                                Else
                                    Value1 = Value1 & ColorEnum.ToString.Replace("_", " ") & " Channel"
                                End If
                            End If

                        End If

                    Case Types.SwitchBinary
                        ' Product checks pick special labels for binary switches; everything else
                        ' is labeled "Switch".
                        If IsLeakGopher(CD) Then
                            Value1 = "Water Valve"
                            DevSubString = ""
                        ElseIf (CD.ZWRoot.Manufacturer_ID = &H14F And CD.Manufacturer_Prod_ID = &H3135 And CD.Manufacturer_Prod_Type = &H5749) Then
                            Value1 = "Irrigation System Enable"
                            DevSubString = ""
                        ElseIf (CD.ZWRoot.Manufacturer_ID = &HC) And (CD.Manufacturer_Prod_ID = &H1) And (CD.Manufacturer_Prod_Type = &H202) Then
                            Value1 = "Beeper"
                        ElseIf (CD.ZWRoot.Manufacturer_ID = &H60) And (CD.Manufacturer_Prod_ID = &H3) And (CD.Manufacturer_Prod_Type = &HC) Then
                            Value1 = "Siren"
                        Else
                            Value1 = "Switch"
                        End If


                    Case Types.SensorBinary
                        ' The binary-sensor type's enum name becomes a suffix for the name; an
                        ' undefined value gives its number, and "Reserved" is dropped. The
                        ' products matched below replace the label with a fixed one and drop the
                        ' suffix.
                        DevSubString = CType(CurZWChildClass.ccs_Type, ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE).ToString
                        If DevSubString = "Reserved" Then DevSubString = ""
                        Select Case CD.Manufacturer_ID
                            Case &H10F
                                If CD.Manufacturer_Prod_Type = &H800 And (CD.Manufacturer_Prod_ID = &H2001 Or CD.Manufacturer_Prod_ID = &H1001) Then
                                    Value1 = "Motion Sensor"

                                    DevSubString = ""
                                End If
                            Case &H86
                                If CD.Manufacturer_Prod_Type = &H2 And CD.Manufacturer_Prod_ID = &H5 Then
                                    Value1 = "Motion Sensor"

                                    DevSubString = ""
                                End If
                                If CD.Manufacturer_Prod_Type = &H102 And CD.Manufacturer_Prod_ID = &H61 Then
                                    Value1 = "Contact Closure Sensor"

                                    DevSubString = ""
                                End If
                            Case &H14A
                                If CD.Manufacturer_Prod_Type = &H1 And CD.Manufacturer_Prod_ID = &H3 Then
                                    Value1 = "Door Sensor"
                                    DevSubString = ""
                                ElseIf CD.Manufacturer_Prod_Type = &H1 And CD.Manufacturer_Prod_ID = &H1 Then
                                    Value1 = "Motion Sensor"
                                    DevSubString = ""
                                End If
                            Case &H14F
                                If CD.Manufacturer_Prod_Type = &H2002 And CD.Manufacturer_Prod_ID = &H203 Then
                                    Value1 = "Motion Sensor"
                                    DevSubString = ""
                                ElseIf CD.Manufacturer_Prod_Type = &H2001 And CD.Manufacturer_Prod_ID = &H102 Then
                                    Value1 = "Door Sensor"
                                    DevSubString = ""
                                End If
                        End Select

                    Case Types.SoundSwitch
                        Value1 = "Sound Control"

                        DevSubString = ""

                End Select

                    ' A non-empty default name from the settings page for this
                    ' manufacturer/product/class overrides all composed labels.
                    DevMfgStringNEW = Globals.MyHSPI.SettingsPage.GetDefaultChildNameForUI(CD.Manufacturer_ID, CD.Manufacturer_Prod_ID, CD.Manufacturer_Prod_Type, CurZWChildClass.CommandClass)

                    If (DevMfgStringNEW <> "") Then
                        FinalName = DevMfgStringNEW
                    Else
                        ' Otherwise the name is Value1 (or Value2 if Value1 is blank), then the
                        ' sub-type suffix, then the instance number when it is above 0. Example:
                        ' Value1 "Motion Sensor" with instance 2 gives "Motion Sensor 2".
                        If Value1 Is Nothing Then Value1 = ""
                        If String.IsNullOrEmpty(Value1.Trim) Then
                            FinalName = Value2
                        Else
                            FinalName = Value1
                        End If
                        If (DevSubString) <> "" Then
                            'Generally, this is before the instance is appended
                            FinalName = FinalName & " " & DevSubString
                            DevSubString = ""
                        End If

                        If (CurZWChildClass.CommandClass_Instance > 0) Then
                            FinalName = FinalName & " " & CurZWChildClass.CommandClass_Instance.ToString
                        End If
                    End If

SkipEE:
                    ' A reference below 1 means HomeSeer creation failed, and the whole method
                    ' returns False. References 1 to 5 are deleted and creation is retried through
                    ' SkipEE, so a child keeps only a reference of 6 or more.
                    DeviceCreated = Util.CreateHomeSeerDevice(FinalName)
                    If DeviceCreated < 1 Then
                        Util.LogError("Error, an attempt was made to create a new HomeSeer child device and it failed - this Z-Wave node cannot be FULLY created.", Res, "")
                        Return False
                    Else
                        If DeviceCreated < 6 Then
                            hs.DeleteDevice(DeviceCreated)
                            GoTo SkipEE
                        End If
                    End If

                    ' Wraps the new HomeSeer reference in a Z-Wave device object tied to this
                    ' network's home ID and the root's node ID.
                    CurZWDevice = New clsZWaveDevice(MyNetwork.HomeIDRaw, CD.Node_ID, DeviceCreated)

                    ' For one product, instances 1 and 2 of the multilevel switch get fixed names
                    ' instead of the numbered ones.
                    If IsAEONSmartDimmer6(CurZWDevice) Then
                        If FinalName = "Switch Multilevel 1" Then
                            FinalName = "Switch Multilevel"
                            CurZWDevice.Name = FinalName
                        End If
                        If FinalName = "Switch Multilevel 2" Then
                            FinalName = "Switch Night Light"
                            CurZWDevice.Name = FinalName
                        End If
                    End If

                    CurZWDevice.ZWData.Relationship = Enums.eRelationship.Child

                    ' If the device manager rejects the new device, the HomeSeer device just
                    ' created is deleted and this child is skipped without counting as successful.
                    If (Not Globals.DM.Device_Add(CurZWDevice)) Then

                        'This device can't be added to homeseer, delete the empty created device that's still present in HS (invisibly)
                        Try
                            If (DeviceCreated > 1) Then
                                hs.DeleteDevice(DeviceCreated)
                            End If
                        Catch ex As Exception

                        End Try

                        Continue For
                    End If
                    ' The interface is set and all status pairs are cleared before the address and
                    ' Z-Wave data are filled in; the pairs are rebuilt later by
                    ' Devices_92_VSVG_Pairs.
                    CurZWDevice.Interface_Set()
                    hs.DeviceVGP_ClearAll(DeviceCreated, True)
                    hs.DeviceVSP_ClearAll(DeviceCreated, True)

                    If (CD.SecuritySchemeDone = True) And (CurZWDevice.ZWRoot.SecuritySchemeDone = False) Then
                        CurZWDevice.ZWRoot.SecuritySchemeDone = True
                    End If

                    CurZWDevice.Address_Set()

                    ' The identifying fields that the lookup functions match on later are copied
                    ' from the record, so the next sync finds this device instead of creating
                    ' another.
                    CurZWDevice.ZWData.CommandClass = CurZWChildClass.CommandClass
                    CurZWDevice.ZWData.CommandClass_Instance = CurZWChildClass.CommandClass_Instance
                    CurZWDevice.ZWData.CommandClass_Version = CurZWChildClass.CommandClass_Version
                    CurZWDevice.ZWData.Scene_Button = CurZWChildClass.Scene_Button
                    CurZWDevice.ZWData.CCBasic = CurZWChildClass.CCBasic

                    ' The label passed for the child's data copy is Value1, or Value2 when Value1
                    ' is blank. The type string is always Value2, the class or meter-type name.
                    If String.IsNullOrEmpty(Value1.Trim) Then
                        Util.DeviceChildDataCopy(CD, CurZWChildClass, CurZWDevice, Value2)
                        CurZWDevice.Device_Type_String = Value2

                    Else
                        Util.DeviceChildDataCopy(CD, CurZWChildClass, CurZWDevice, Value1)
                        CurZWDevice.Device_Type_String = Value2

                    End If

                    ' Notification event types are stored under the notification type only when
                    ' the record carries a positive ccs_Type.
                    If (CurZWChildClass.ccs_Type > 0) Then
                        If Not CurZWChildClass.Notification_Event_Types Is Nothing Then
                            If CurZWChildClass.Notification_Event_Types.Count > 0 Then
                                CurZWDevice.ZWData(CType(CurZWDevice.ZWData.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = CurZWChildClass.Notification_Event_Types.ToArray
                            End If
                        End If
                    End If

                    If (CurZWDevice Is Nothing) Then
                        Util.LogError("New child Z-Wave device creation failed - the device may not be rendered properly by HomeSeer.", Res, "")
                        Continue For
                    End If

                    ' New children show values rather than being status-only.
                    CurZWDevice.MISC_Clear(Enums.dvMISC.STATUS_ONLY)

                    CurZWDevice.MISC_Set(Enums.dvMISC.SHOW_VALUES)


                    ' Links the child to the root's HomeSeer device and gives it the root's two
                    ' location fields.
                    Util.Associate_Devices(CD.FoundDevice, CurZWDevice)

                    SecondDeviceFlag = Util.GetINISetting("Settings", "DefaultLocation", "Z-Wave Interface")

                    CurZWDevice.Location = CD.FoundDevice.Location
                    CurZWDevice.Location2 = CD.FoundDevice.Location2

                    ' The new device is persisted and HomeSeer's device list saved at once; a save
                    ' error is logged but does not stop processing.
                    Try
                        Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CurZWDevice, CurZWDevice.dvRef)
                    Catch ex As Exception
                        Util.LogError("Error, Exception saving child device " & Util.DeviceName(CurZWDevice.dvRef) & ": " & ex.Message, Res, "")
                    End Try
                    hs.SaveEventsDevices()

                End If


                'END OF HS3 DEVICE CREATION.


                Try
                    ' Common post-processing for both new and existing children: multilevel
                    ' switches are marked dimmable, and battery devices have the "set does not
                    ' change last change" flag cleared. Errors are ignored.
                    Select Case CurZWDevice.ZWData.CommandClass
                        Case Types.SwitchMultilevel, Types.SwitchToggleMultilevel
                            CurZWDevice.Can_Dim = True

                        Case Types.Battery
                            CurZWDevice.HSDV.MISC_Clear(hs, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                    End Select

                Catch
                End Try


                ' Applied to existing devices too, so an existing child is also forced to show
                ' values and not be status-only.
                CurZWDevice.HSDV.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
                CurZWDevice.HSDV.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)

                ' Status support follows the listener check on the device.
                If IsListener(CurZWDevice) Then
                    CurZWDevice.Status_Support = True
                Else
                    CurZWDevice.Status_Support = False
                End If

                ' EnergyDev is set only on the creation path for electric meters, so energy setup
                ' runs only for newly created meter children.
                If (EnergyDev) Then
                    Devices_70_DoEnergyDevice(CurZWDevice)
                End If
            Devices_90_CheckBasic(CurZWDevice)

            Devices_92_VSVG_Pairs(CurZWDevice)

            ' Scene controller info is loaded only for newly created button devices that have no
            ' scenes stored yet.
            If Not (ZWDevicePresentInHS) Then
                Try
                    If (CurZWDevice.ZWData IsNot Nothing) AndAlso CurZWDevice.ZWData.CommandClass = Types.SceneControllerConfig AndAlso CurZWDevice.ZWData.Scene_Button > 0 AndAlso CurZWDevice.ZWData.Scene.Count = 0 Then
                        LoadSceneControllerInfo(CurZWDevice, CurZWDevice.ZWData.Scene_Button)
                    End If
                Catch ex As Exception

                End Try

            End If
            ' The present-in-HomeSeer flag is passed along so polling and image setup can treat
            ' new and existing devices differently.
            Devices_96_SetPolling_and_Images(CurZWDevice, ZWDevicePresentInHS)


            Devices_98_SaveHSDeviceData(CurZWDevice, False)

            ' A child counts as successful once the post-processing has run, before the final
            ' save; a failed save below does not undo the count.
            Successful += 1

            Try
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, CurZWDevice, CurZWDevice.dvRef)

            Catch ex As Exception
                Util.LogError("Error, Exception saving child device " & Util.DeviceName(CurZWDevice.dvRef) & ": " & ex.Message, Res, "")
            End Try
            hs.SaveEventsDevices()

            ' A second abort check after each child lets a cancel take effect between children;
            ' the device list is saved before returning False.
            If (Not Res Is Nothing) Then
                If Res.Abort = True Then
                    Util.LogWarning("Z-Wave Sync, Child-Class-Create was aborted early by the user.", Res, "")
                    hs.SaveEventsDevices()

                    Return False
                Else
                    Res.OperationTime = Date.Now
                End If
            End If


            Next CurZWChildClass


            ' If no child succeeded, a Light sync still reports True and any other sync type
            ' reports False. With at least one success the result is True.
            If Successful = 0 Then
                If SyncScanType = ZW_ConstantsEnums.SyncType.Light Then
                    Return True 'This CreateChildDevices task is optional depending on other things; this may not be possible
                Else
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ' The log includes Util.Erl() and the node ID when the root record is known; execution
            ' then reaches Return Nothing, which is False.
            If (Not CD Is Nothing) Then
                Util.LogError("Exception (" & Util.Erl().ToString & ") processing child devices for node " & CD.Node_ID.ToString & " : " & ex.Message, Res, "")
            Else
                Util.LogError("Exception processing child devices: " & ex.Message, Res, "")
            End If
        End Try
        Return Nothing
    End Function

End Class
End Namespace
