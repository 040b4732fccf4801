' Matches an incoming Z-Wave frame (node ID, instance, payload bytes) to one of the device objects
' kept for that node, and also supplies lookup helpers over the network device list and a few
' outgoing set commands. Find_Device_From_Frame_Received gets every device of the node through
' Find_Devices_Using_ZWave_NodeID. It settles single-device nodes, Basic frames and Scene
' Activation frames first, then narrows the devices by command class. When several candidates
' share the class, it parses the report to learn its type or scale and hands that to
' Find_Associated_Device_by_ccType_Real. The lookup helpers scan MyNetwork.MyDevices in list order
' and treat the device flagged PARENT as the node's root. The set functions build a frame with
' FrameGenerator and pass it to the send routines.
Imports HomeSeerAPI

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Imports HSPI_ZWave.ZW_ConstantsEnums

Namespace HSPI_ZWave
Partial Friend Class clsZwave

	''' <summary>
	''' Frame(0) is compared against command class numbers and Frame(1) against a command byte
	''' within that class. Every rejection path returns Nothing instead of throwing: an invalid
	''' node, a missing or short frame, no devices, or no match.
	''' </summary>
	Friend Function Find_Device_From_Frame_Received(ByVal NodeID As Byte, ByVal Instance As Byte, ByVal Frame As Byte()) As clsZWaveDevice
		If InvalidNode(NodeID) Then Return Nothing

		' At least two bytes are required because several branches below read Frame(1) without
		' checking the length again.
		If Frame Is Nothing Then
			Return Nothing
		ElseIf Frame.Length < 2 Then
			Return Nothing
		End If

		Dim devices() As clsZWaveDevice = Nothing

		' Any exception from the lookup counts as "no devices", so a failure is handled the same
		' as a node with nothing registered.
		Try
			devices = Find_Devices_Using_ZWave_NodeID(NodeID)
		Catch ex As Exception
			devices = Nothing
		End Try

		If devices Is Nothing Then Return Nothing

		' With exactly one device, no parsing is needed. A Basic frame (32) always goes to it, and
		' a Scene Activation frame (43) goes to it only if its own class is one of the three scene
		' classes. Any other frame must carry the device's own command class.
		If devices.Count < 1 Then
			Return Nothing
		ElseIf devices.Count = 1 Then
			If Frame(0) = 32 Then
				Return devices(0)
			ElseIf Frame(0) = 43 Then
                Select Case devices(0).ZWData.CommandClass
					Case Types.SceneActivation, Types.SceneActuatorConfiguration, Types.SceneControllerConfiguration
						Return devices(0)
				End Select
                Return Nothing
			ElseIf Frame(0) = devices(0).ZWData.CommandClass Then
				Return devices(0)
            Else
                Return Nothing  'Cannot process the report frame yet...
            End If
        End If

        'We now have multiple devices
        If Frame(0) = 32 Then
            ' Basic frame with several devices, first pass: look for a device flagged CCBasic.
            ' With Instance below 1 the first such device in list order wins. Otherwise its
            ' CommandClass_Instance must equal Instance, so for example instance 2 picks the
            ' CCBasic device whose instance is 2.
            For Each zd As clsZWaveDevice In devices
                If zd Is Nothing Then
                    'just skip
                ElseIf zd.ZWData.CCBasic Then
                    'Only check parent for CCBasic set commands...Instance will be-1 in this case.
                    If Instance < 1 Then Return zd
                    'Else, make sure that the instance matches
                    If zd.ZWData IsNot Nothing AndAlso zd.ZWData.CommandClass_Instance = Instance Then Return zd
                End If
            Next

            ' Second pass for Basic frames: when no CCBasic device matched, the frame goes to the
            ' node's parent device, or Nothing if no device is flagged PARENT.
            For Each zd As clsZWaveDevice In devices
                If zd Is Nothing Then
                    'just skip
                ElseIf zd.PARENT Then
                    Return zd
                End If
            Next
            Return Nothing
        End If

        'If in here, we have multiple devices and we are NOT a CCBasic frame
        Dim parent As clsZWaveDevice = Nothing  'Fix CC32 Basic for HSM100 - 4Jan2020

        ' Scene Activation with several devices needs Frame(1) = 1, a third byte holding the scene
        ' number, and a root that supports Scene Controller Configuration or is one of the listed
        ' models. For example, frame {43, 1, 5} returns the scene child whose
        ' Get_Scene_Number_From_Device gives 5.
        If Frame(0) = Types.SceneActivation Then
            If Frame(1) <> 1 Then Return Nothing
            If Frame.Length < 3 Then Return Nothing
            If Not devices(0).ZWRoot.CheckClass(Types.SceneControllerConfiguration) And Not IsAeonPanicButton(devices(0)) And Not IsAeonKeyFob(devices(0)) And Not IsFibaroDimmer2(devices(0)) Then Return Nothing
            Dim sn As Byte = Frame(2)
            ' Scene number 0 is rejected here, which also keeps it from matching children whose
            ' scene lookup returns 0 for "no scene".
            If sn = 0 Then Return Nothing

            For Each zd As clsZWaveDevice In devices
                If zd Is Nothing Then Continue For
                ' The parent is remembered during the scan so it can take the frame when no scene
                ' child matches.
                If zd.PARENT Then parent = zd
                Select Case zd.ZWData.CommandClass
                    Case Types.SceneActivation, Types.SceneActuatorConfiguration, Types.SceneControllerConfiguration
                        'As of 3 May 2017, we now have issues with Fibaro Dimmer2s in here.  We have to feed the frame down to the child
                        'This will be the only CC that will ever use this child.  The 'On' child code handles everything below that.
                        If IsFibaroDimmer2(devices(0)) Then
                            Return zd  '3 May 2017 - Test logic
                        End If
                        ' The scene number is compared against the number configured on each
                        ' child, in list order, so the first child with that number wins.
                        If Get_Scene_Number_From_Device(zd) = sn Then Return zd
                End Select
            Next
            'We are a Scene Activation frame, but we couldn't find the device to match the scene.  Probably need to send this down to the 
            'parent node and let it deal with it
            If parent IsNot Nothing Then Return parent
            Return Nothing
        End If

        'We now have multiple devices that don't match CC 32 or CC 43
        Dim multidevs As New List(Of clsZWaveDevice)
        ' Only devices whose own command class equals Frame(0) are kept. Devices with class 0
        ' never qualify. The parent is recorded again because it is the final fallback for classes
        ' not handled in the Select below.
        For Each zd As clsZWaveDevice In devices
            If zd Is Nothing Then Continue For
            If zd.PARENT Then parent = zd  '- 4Jan2020  Fix CC32 Basic for HSM100
            If (zd.ZWData.CommandClass) > 0 Then
                If zd.ZWData.CommandClass = Frame(0) Then multidevs.Add(zd)
            End If
        Next

        ' A single class match is returned without parsing the report. With no match the result is
        ' Nothing, not the parent.
        If multidevs.Count = 1 Then
            Return multidevs(0)
        ElseIf multidevs.Count = 0 Then
            Return Nothing
        End If

        'In here, multidevs have more than one entry
        Dim device As clsZWaveDevice = Nothing

		' Several devices share this class, so each branch parses the report to find a
		' distinguishing type or scale. A branch returns Nothing when its Frame(1) check fails or
		' its parser reports failure.
		Select Case Frame(0)
            ' Switch frames carry no type, so only class and instance separate the candidates.
            Case Types.SwitchBinary, Types.SwitchMultilevel
				Try
                    device = Find_Associated_Device_by_ccType_Real(NodeID, Frame(0), Instance)
                Catch ex As Exception
                    device = Nothing
                End Try
                Return device
            Case Types.SensorMultilevel
				' Only frames whose second byte is 5 are handled for this class. Anything else
				' returns Nothing, not the parent.
				If Frame(1) <> 5 Then Return Nothing

                Dim dbg As String = ""
                device = Nothing
                Dim zd As clsZWaveDevice = Nothing
                Try
                    zd = Find_First_Device_Using_ZWave_NodeID(NodeID)
				Catch ex As Exception
					zd = Nothing
				End Try

                ' For an HSM100 node, the frame goes through Fix_Bad_3_dot_5_HSM100 before it is
                ' parsed, so the parser sees the frame as that routine leaves it.
                If zd IsNot Nothing Then
                    If IsHSM100(zd) Then
                        Fix_Bad_3_dot_5_HSM100(Frame)
                    End If
                End If

                Dim ret As Boolean
                Dim dvalue As Double
                Dim scale As Byte
                Dim Sensor_Type As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
                ' The parser returns the sensor type and scale. The sensor type becomes xType, so
                ' for example a node with two multilevel children is resolved by each child's
                ' ccs_Type.
                ret = Handle_Sensor_Multilevel_Report(Frame, dvalue, scale, dbg, Sensor_Type)

				If ret = True Then
					Try
                        device = Find_Associated_Device_by_ccType_Real(NodeID, Frame(0), Instance, CByte(Sensor_Type))
                    Catch ex As Exception
                        device = Nothing
                    End Try
                    If device IsNot Nothing Then
                        ' The first report for a device whose ScaleSet is False fixes ccs_Scale
                        ' from the frame. It then clears the device's value/status pairs and
                        ' rebuilds them for that scale. ScaleSet stays True even if either call
                        ' throws, because those exceptions are swallowed.
                        If Not device.ZWData.ScaleSet Then
                            device.ZWData.ccs_Scale = scale
                            device.ZWData.ScaleSet = True
                            Try
                                hs.DeviceVSP_ClearAll(device.dvRef, True)
                            Catch ex As Exception

                            End Try
                            Try
                                Devices_92_VSVG_Pairs(device)  'Manual Scale went in on 25-11-2009
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
                Return device
            Case Types.Notification
                ' Notification frames need second byte 5. The parsed notification type is used as
                ' xType, so children of the same node are told apart by their ccs_Type.
                If Frame(1) <> 5 Then Return Nothing
                device = Nothing
                Dim sn As Byte()
                Dim bvalue As Boolean
                Dim NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
                Dim NotificationStatus As Byte
                Dim NotificationStatusChange As Byte
                Dim Notification_sn As Byte
                Dim NotificationEvent As Byte
                Dim Notification_Param As Byte
                sn = Nothing
                bvalue = False

                Dim ret As Boolean = Handle_Notification_Report(Frame, NodeID, NotificationType, NotificationStatus, NotificationStatusChange, Notification_sn, NotificationEvent, sn, Notification_Param, bvalue)

				If ret = True Then
					Try
                        device = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, CByte(NotificationType))
                    Catch ex As Exception
                        device = Nothing
                    End Try
                End If
                Return device
            Case Types.Meter
                ' Meter frames need second byte 2. Meter type and precision come out of
                ' Handle_Meter_Report and are used in the lookup below.
                If Frame(1) <> 2 Then Return Nothing
                device = Nothing
                Dim value As Double = 0.0
                Dim prevalue As Double = 0.0
                Dim delta As Integer = 0
                Dim parameters As String = ""
                Dim precision As Byte = 15
                Dim scale As Byte = 0
                Dim MeterType As METER_REPORT_METER_TYPE
                Dim MeterValue As ZW_METER_RATES
                Dim Version As Byte

                'CC Version
				Version = 0
				Dim devices_for_class() As clsZWaveDevice = Nothing
                Try
                    ' 255 marks the version as unknown. In that case the highest
                    ' CommandClass_Version among this node's meter devices is used. If none is
                    ' above 0, it stays 255.
                    Version = MyNetwork.CCVersion(NodeID, Types.Meter)
                Catch ex As Exception
                    Version = 255
                End Try

                ' Worked example of the fallback: if the node's meter devices report
                ' CommandClass_Version 2 and 3, Version becomes 3. If all report 0, or none exist,
                ' Version returns to 255.
                If Version = 255 Then
                    Version = 0
                    devices_for_class = Find_Devices_Using_NodeID_and_Class(NodeID, Types.Meter)
                    If devices_for_class IsNot Nothing Then
                        If devices_for_class.Count > 0 Then
                            For Each zd As clsZWaveDevice In devices_for_class
                                If zd Is Nothing Then
                                    'Skip it
                                ElseIf zd.ZWData.CommandClass_Version > Version Then
                                    Version = zd.ZWData.CommandClass_Version
                                End If
                            Next
                        End If
                    End If
                    If Version = 0 Then Version = 255
                End If

                'Set the CC Version, find the real device(s) for this report...
                SyncLock Me.FindDeviceLock
                    ' Parsing and the lookup run while FindDeviceLock is held, so this section
                    ' does not interleave with any other code that takes the same lock.
                    Dim cc As Boolean = False
                    Dim dv As clsZWaveDevice = Nothing

                    cc = ZWApplication.Handle_Meter_Report(Version, Frame, value, prevalue, delta, parameters, precision, MeterType, MeterValue, dv)

                    ' Parser success or failure is logged only when gDeviceDebug is on.
                    If gDeviceDebug Then
                        If cc Then
                            Util.LogInfo("Handle_Meter_Report OK")
                        Else
                            Util.LogInfo("Handle_Meter_Report Failed")
                        End If
                    End If

                    If cc Then
                        Try
                            ' The meter type is matched against ccs_Type. The precision value from
                            ' the parser is what gets compared with each device's ccs_Scale.
                            device = Find_Associated_Device_by_ccType_Type_Scale(NodeID, Frame(0), Instance, MeterType, precision)
                        Catch ex As Exception
                            device = Nothing
                        End Try
                    End If
                End SyncLock
                Return device
            Case Types.SensorAlarm
                ' Sensor alarm frames need second byte 2. The parsed alarm type selects the device
                ' through ccs_Type.
                If Frame(1) <> 2 Then Return Nothing
                device = Nothing
                Dim st As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
                Dim lvl As Byte = 0
                Dim pr As Integer = 0
                Dim ret As Boolean = ZWApplication.Handle_SensorAlarm_Report(Frame, st, lvl, pr)
				If ret = True Then
					Try
                        device = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, CByte(st))
                    Catch ex As Exception
                        device = Nothing
                    End Try
                End If
                Return device
			Case Types.SensorBinary
                ' Binary sensor frames need second byte 3 and a fourth byte. That fourth byte is
                ' used as xType, so it is matched against ccs_Type.
                If Frame(1) <> 3 Then Return Nothing
                device = Nothing
				If Frame.Length < 4 Then Return Nothing
				Dim mode As Byte = Frame(3)
                Try
                    device = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, mode)
                Catch ex As Exception
                    device = Nothing
                End Try
                Return device
            Case Types.ThermostatSetpoint
                ' Thermostat setpoint frames need second byte 3. The parsed setpoint type selects
                ' the device. Value, units and precision are parsed but not used here.
                If Frame(1) <> 3 Then Return Nothing
                device = Nothing
                Dim value As Double
                Dim reqprecision As Integer = 0
                Dim units As String = ""
                Dim sensortype As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type
                Dim precision, scale As Byte
				Dim ret As Boolean = ZWave_Utils.Handle_Thermostat_Setpoint_Report(Frame, value, reqprecision, units, sensortype, scale, precision)
				If ret = True Then
					Try
                        device = Find_Associated_Device_by_ccType_Type(NodeID, Frame(0), Instance, sensortype)
                    Catch ex As Exception
                        device = Nothing
                    End Try
                End If
                Return device
        End Select

        ' Classes not listed above, when several devices share them, fall back to the parent. This
        ' is Nothing if no device is flagged PARENT.
        Return parent
    End Function

    ''' <summary>
    ''' Returns 0 to mean "no scene": for a missing device, ZWData or scene, for a root without
    ''' Scene Controller Configuration, or on an exception. Manual scenes use only HomeScene. Other
    ''' scenes use HomeScene, then AspireScene. Only the low 8 bits are kept, so HomeScene 261 gives
    ''' 261 And 255 = 5.
    ''' </summary>
    Friend Function Get_Scene_Number_From_Device(ByRef zd As clsZWaveDevice) As Byte
        If zd Is Nothing Then Return 0
        If zd.ZWData Is Nothing Then Return 0
        Dim zs As clsZWScene = zd.ZWData.Scene
        If zs Is Nothing Then Return 0
        If Not zd.ZWRoot.CheckClass(Types.SceneControllerConfiguration) Then Return 0
        Try
            If zs.IsManual Then
                If zs.HomeScene > 0 Then Return CByte(zs.HomeScene And 255)
                Return 0
            End If
            If zs.HomeScene > 0 Then Return CByte(zs.HomeScene And 255)
            If zs.AspireScene > 0 Then Return CByte(zs.AspireScene And 255)
        Catch ex As Exception
            Return 0
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns the first device flagged PARENT with this node ID and ignores children. A missing
    ''' network or list gives Nothing, and exceptions are logged and also give Nothing.
    ''' </summary>
    Friend Function Find_First_Device_Using_ZWave_NodeID(ByVal nodeid As Byte) As clsZWaveDevice
        Try
            If MyNetwork() Is Nothing Then Return Nothing
            Dim DevList As List(Of clsZWaveDevice) = MyNetwork.MyDevices

            If DevList Is Nothing Then Return Nothing

            If DevList.Count < 1 Then Return Nothing

            For Each dev As clsZWaveDevice In DevList
                If dev Is Nothing Then Continue For

                If dev.PARENT Then
                    If dev.Node_ID = nodeid Then Return dev
                End If
            Next

        Catch ex As Exception
            Util.LogError("FindDeviceForZwaveNodeId: " & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects every device of the node, parent and children, in list order. It returns an empty
    ''' array when none match, and Nothing only when an exception was caught and logged. Callers
    ''' here check for both cases.
    ''' </summary>
    Friend Function Find_Devices_Using_ZWave_NodeID(ByVal nodeid As Byte) As clsZWaveDevice()
        Dim retTable As New List(Of clsZWaveDevice)
        Dim _dev As clsZWaveDevice = Nothing

        Try
            Dim DevList As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevices

            For Each _dev In DevList
                If _dev Is Nothing Then
                    Continue For
                End If

                If _dev.Node_ID = nodeid Then retTable.Add(_dev)
            Next

            Return retTable.ToArray

        Catch ex As Exception
            Util.LogError("FindDeviceForZwaveNodeId: " & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Like Find_First_Device_Using_ZWave_NodeID, but the node ID is validated first and there is
    ''' no separate check for an empty list.
    ''' </summary>
    Friend Function Find_Root_Device_Using_ZWave_NodeID(ByVal nodeid As Byte) As clsZWaveDevice
        If InvalidNode(nodeid) Then Return Nothing

        Dim _dev As clsZWaveDevice = Nothing

        Try
            Dim DevList As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevices

            For Each _dev In DevList
                If _dev Is Nothing Then
                    Continue For
                End If

                If _dev.Node_ID = nodeid Then
                    If _dev.PARENT Then Return _dev
                End If
            Next

            Return Nothing

        Catch ex As Exception
            Util.LogError("FindRootDeviceForZwaveNodeId: " & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps devices whose node ID matches and whose own command class equals CC. The Meter branch
    ''' above uses this to find the highest CommandClass_Version. It returns an empty array when
    ''' none match and Nothing after a logged exception.
    ''' </summary>
    Friend Function Find_Devices_Using_NodeID_and_Class(ByVal nodeid As Byte, ByVal CC As Types) As clsZWaveDevice()
        Dim retTable As New List(Of clsZWaveDevice)

        Dim _dev As clsZWaveDevice = Nothing

        Try
            Dim DevList As List(Of clsZWaveDevice) = Me.MyNetwork.MyDevices
            For Each _dev In DevList
                If _dev Is Nothing Then
                    Continue For
                End If

                If _dev.Node_ID = nodeid And _dev.ZWData.CommandClass = CC Then retTable.Add(_dev)
            Next

            Return retTable.ToArray

        Catch ex As Exception
            Util.LogError("Find_Devices_Using_NodeID_and_Class: " & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Only this wrapper catches exceptions, logging them when gDebugLog is on. The other wrappers
    ''' below rely on the Try inside the _Real function and on their callers.
    ''' </summary>
    Friend Function Find_Associated_Device_by_ccType(ByVal NodeID As Byte, ByVal ccType As Types, ByVal Instance As Integer) As clsZWaveDevice
        Try
            Return Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance)
        Catch ex As Exception
            If gDebugLog Then
                Util.LogDebug("Exception in Find Associated Device by ccType: " & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches on class, instance and type. Subtype and scale stay at -1, which means "do not
    ''' compare".
    ''' </summary>
    Friend Function Find_Associated_Device_by_ccType_Type(ByVal NodeID As Byte, ByVal ccType As Types, ByVal Instance As Integer, ByVal xType As Integer) As clsZWaveDevice
        Return Me.Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance, xType)
    End Function

    Friend Function Find_Associated_Device_by_ccType_Subtype(ByVal NodeID As Byte, ByVal ccType As Types, ByVal Instance As Integer, ByVal xType As Integer, ByVal xSubType As Integer) As clsZWaveDevice
        Return Me.Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance, xType, xSubType)
    End Function

    ''' <summary>
    ''' Subtype is left at its default, so only type and scale are compared.
    ''' </summary>
    Friend Function Find_Associated_Device_by_ccType_Type_Scale(ByVal NodeID As Byte, ByVal ccType As Types, ByVal Instance As Integer, ByVal xType As Integer, ByVal xScale As Integer) As clsZWaveDevice
        Return Me.Find_Associated_Device_by_ccType_Real(NodeID, ccType, Instance, xType, , xScale)
    End Function
    ''' <summary>
    ''' Scans every device of the node and applies each filter in turn. Later matches overwrite
    ''' possibledv, so the last device in list order that passes every filter is returned. A value
    ''' of -1 for xType, xSubType or xScale skips that comparison.
    ''' </summary>
    Friend Function Find_Associated_Device_by_ccType_Real(ByVal NodeID As Byte, ByVal ccType As Types, ByVal Instance As Integer, Optional ByVal xType As Integer = -1, Optional ByVal xSubType As Integer = -1, Optional ByVal xScale As Integer = -1) As clsZWaveDevice
		Try
			Dim table() As clsZWaveDevice
			Dim i As Integer
            Dim possibledv As clsZWaveDevice = Nothing
            'Note: xType is the Type of sensor, 0x01, etc...set to -1 if not valid
            If MyNetwork() Is Nothing Then
                Return Nothing
            End If
            If MyNetwork.HomeIDRaw Is Nothing Then Return Nothing

            table = Find_Devices_Using_ZWave_NodeID(NodeID)
			If table Is Nothing Then
				Return Nothing
			ElseIf table.Length < 1 Then
				Return Nothing
            End If
            For i = 0 To table.Length - 1
                ' A device with another class is skipped, except that a request for Basic also
                ' accepts devices flagged CCBasic.
                If table(i).ZWData.CommandClass <> ccType Then
                    'In this case, we also check for the Basic class in root node.  This insures that we are getting the root node and not CC45
                    If table(i).ZWData.CCBasic And ccType = Types.Basic Then
                        'Just passthru
                    Else
                        Continue For
                    End If
                End If
                If gDeviceDebug Then
                    Util.LogInfo("Find, Looking for " & Instance.ToString & ":" & xType.ToString & ":" & xSubType.ToString & ":" & xScale.ToString & _
                                 " Compare " & table(i).ZWData.CommandClass_Instance.ToString & ":" & table(i).ZWData.ccs_Type.ToString & _
                                 ":" & table(i).ZWData.ccs_SubType.ToString & ":" & table(i).ZWData.ccs_Scale.ToString & " for " & Util.DeviceName(table(i)))
                End If
                ' A positive Instance must equal the device's CommandClass_Instance. With Instance
                ' below 1, the instance checks further down apply instead.
                If Instance > 0 Then
                    If table(i).ZWData.CommandClass_Instance <> Instance Then Continue For
                End If
                ' For these energy meters, a device with the same instance and matching scale but
                ' a different type becomes possibledv before the type filter runs. It is therefore
                ' returned if no later device passes every filter. For example, xType 1 with scale
                ' 0 can yield the instance's type-2, scale-0 device.
                If IsAEONHomeEnergyMeterG2orG5(table(i)) Then
                    'Instance 2 is KWh on G2 V2 devices, Instance 3 on V3
					If Instance = table(i).ZWData.CommandClass_Instance And Not (xType = table(i).ZWData.ccs_Type) And (table(i).ZWData.ccs_Scale = xScale) Then
                        possibledv = table(i)
                        If gDeviceDebug Then
                            Util.LogInfo("Returning possibledv for Find_Associated_Device_by_ccType")
                        End If
                    End If
                End If
                ' Without an instance, children with a positive instance on these models are
                ' skipped before the type, subtype and scale filters.
                If Instance < 1 Then
                    If table(i).ZWData.CommandClass_Instance > 0 Then
                        If IsZOOZZen16OrZen17(table(i)) Or IsZOOZZen20(table(i)) Then
                            Continue For
                        End If
                    End If
                End If
                ' A subtype, type or scale of -1 means "any". Otherwise each value must equal the
                ' device's stored ccs_ value.
                If xSubType > -1 Then
                    If Not table(i).ZWData.ccs_SubType = xSubType Then Continue For
                End If
                If xType > -1 Then
                    If Not table(i).ZWData.ccs_Type = xType Then Continue For
                End If
                If xScale > -1 Then
                    If Not table(i).ZWData.ccs_Scale = xScale Then Continue For
                End If
                ' Without an instance, only devices with CommandClass_Instance 0 are accepted.
                ' EverSpring ST814 children are the exception and pass with any instance, so the
                ' last one in the list wins.
                If Instance < 1 Then
                    If table(i).ZWData.CommandClass_Instance > 0 Then
                        If IsEverSpringST814(table(i)) Then
                            'We will allow the last one in...
                        Else
                            'All others are not...
                            Continue For
                        End If
                    End If
                End If
                possibledv = table(i)
            Next
            Return possibledv
        Catch ex As Exception
            If gDebugLog Then
                Util.LogDebug("Exception in Find Associated Device by ccType(R) (" & Util.Erl().ToString & "): " & ex.Message)
            End If
            Return Nothing
        End Try
    End Function

	''' <summary>
	''' Finds the child device of the node whose Scene_Button equals Button. Parents and devices
	''' without ZWData are skipped. Nothing is returned when the device manager holds no devices,
	''' when the list is empty, or when nothing matches.
	''' </summary>
	Friend Function Find_Associated_Button_Device(ByVal NodeID As Integer, ByVal Button As Byte) As clsZWaveDevice
		Dim _device As clsZWaveDevice = Nothing

		If DM.Device_Count < 1 Then Return Nothing

		Dim DevList As List(Of clsZWaveDevice) = MyNetwork().MyDevices


		If DevList Is Nothing Then Return Nothing

		If DevList.Count < 1 Then Return Nothing

		Try
            For Each _device In DevList

                If _device Is Nothing Then Continue For

                If _device.Node_ID = NodeID Then
                    If _device.CHILD Then
                        If _device.ZWData IsNot Nothing Then
                            If _device.ZWData.Scene_Button = Button Then Return _device
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Util.LogError("Error, exception in Find Button Device for node " & NodeID.ToString & ", Button " & Button.ToString & " = " & ex.Message)
        End Try

        Return Nothing
    End Function

	''' <summary>
	''' The Scene Activation frame is built once, then multicast to the parsed node list. An
	''' unparseable or empty list returns 0 without sending. Otherwise the result of
	''' Send_To_NodeList_Real is returned.
	''' </summary>
	Friend Function Set_Scene_Activate(ByVal NodeList As String, ByVal scene_id As Integer, ByVal dimming_duration As Integer, ByVal No_Queue As Boolean) As Integer
		Dim frame() As Byte = FrameGenerator.Zw_SceneActivationSetFrame(scene_id, dimming_duration)
        Util.LogInfo("Control: HomeSeer issued a Z-Wave Scene Activation command for scene ID " & scene_id.ToString & " which will be multicast and sent to scene nodes from the list: " & NodeList)
        Dim arr As List(Of Byte) = Convert_NodeList_String_to_Byte_List(NodeList)
		If arr Is Nothing Then Return 0
		If arr.Count = 0 Then Return 0
		Return Send_To_NodeList_Real(arr.ToArray, frame, False)
	End Function

    ''' <summary>
    ''' Sends the same Basic Set frame to every entry in the collection and returns
    ''' Send_To_Collection's result.
    ''' </summary>
    Friend Function Set_Basic_Real(ByVal SetValue As Byte, ByRef NodeList As List(Of ZWExecSet), ByVal noqueue As Boolean) As Integer
        Dim frame() As Byte = FrameGenerator.Zw_BasicSetFrame(SetValue)
        Return Send_To_Collection(NodeList, frame, noqueue, False)
    End Function

    ''' <summary>
    ''' Returns -1 for a missing list and 0 for an empty one. Each pair's SetValueIfSuccess is set
    ''' to the requested value before the Basic Set frame is sent to the rebuilt list.
    ''' </summary>
    Friend Function Set_Basic_Real(ByVal SetValue As Byte, ByRef NodeList As List(Of ScenePair), ByVal noqueue As Boolean) As Integer
        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return 0
        Dim scenepairs As New List(Of ScenePair)
        For Each sp As ScenePair In NodeList
            sp.SetValueIfSuccess = SetValue
            scenepairs.Add(sp)
        Next
        Dim frame() As Byte = FrameGenerator.Zw_BasicSetFrame(SetValue)
        Return Send_To_Collection(scenepairs, frame, noqueue)
    End Function

    ''' <summary>
    ''' The value is reduced to two levels: anything below 1 sends 0, anything else sends 255. For
    ''' example, 50 becomes 255.
    ''' </summary>
    Friend Function Set_SwitchBinary_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ZWExecSet), ByVal noqueue As Boolean) As Integer
        Dim value As Byte
        If SetValue < 1 Then
            value = 0
        Else
            value = 255
        End If
        Dim frame() As Byte = FrameGenerator.Zw_SwitchBinarySetFrame(value)
        Return Send_To_Collection(NodeList, frame, noqueue, False)
    End Function

    ''' <summary>
    ''' Same overload pattern as the ScenePair Basic version: -1 for no list, 0 for an empty one.
    ''' Each pair's SetValueIfSuccess gets the same 0-or-255 value as the frame.
    ''' </summary>
    Friend Function Set_SwitchBinary_Real(ByVal SetValue As Integer, ByVal NodeList As List(Of ScenePair), ByVal noqueue As Boolean) As Integer
        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return 0
        Dim value As Byte
        If SetValue < 1 Then
            value = 0
        Else
            value = 255
        End If
        Dim scenepairs As New List(Of ScenePair)
        For Each sp As ScenePair In NodeList
            sp.SetValueIfSuccess = If(SetValue < 1, 0, 255)
            scenepairs.Add(sp)
        Next
        Dim frame() As Byte = FrameGenerator.Zw_SwitchBinarySetFrame(value)
        Return Send_To_Collection(scenepairs, frame, noqueue)
    End Function

End Class

End Namespace
