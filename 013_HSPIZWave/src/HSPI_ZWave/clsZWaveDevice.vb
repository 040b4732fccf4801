' Wraps one HomeSeer device, identified by its reference number, and binds it to a Z-Wave network
' home ID and node number. Device properties are read and written through a cached DeviceClass,
' which HSDV refetches from hs whenever the cached reference no longer matches; most accessors
' return a default or do nothing when hs or the device is missing. Z-Wave data comes from DM.
' ZWData looks up the record by reference and, if there is none but ZWRoot resolves, creates,
' registers and saves one, so merely reading it can write to the database. SetToNode and
' SetNonNode rebind the home ID and node, then refresh the address and save, while API chooses and
' caches the controller interface to talk through.
Option Explicit On


Namespace HSPI_ZWave
<Serializable()> _
Friend Class clsZWaveDevice
	
	'Previous Energy Value
	Private mvarEnergyPrevValue As Double
	Public Property EnergyPrevValue() As Double
		Get
			EnergyPrevValue = mvarEnergyPrevValue
		End Get
		Set(ByVal Value As Double)
			mvarEnergyPrevValue = Value
		End Set
	End Property
	
	'Last Energy Report Time
	Private mvarEnergyLastReportTime As Date
	Public Property EnergyLastReportTime() As Date
		Get
			EnergyLastReportTime = mvarEnergyLastReportTime
		End Get
		Set(ByVal Value As Date)
			mvarEnergyLastReportTime = Value
		End Set
	End Property
	
	
	''' <summary>
	''' CHILD and PARENT read their flags from ZWData and report False when no data record is
	''' available, including after Deleted is set.
	''' </summary>
	Public ReadOnly Property CHILD() As Boolean
		Get
			If ZWData Is Nothing Then
				CHILD = False
			Else
				CHILD = ZWData.CHILD
			End If
		End Get
	End Property
	
	'Node is a parent
	Public ReadOnly Property PARENT() As Boolean
		Get
			If ZWData Is Nothing Then
				PARENT = False
			Else
				PARENT = ZWData.PARENT
			End If
		End Get
	End Property
	
	
	
	
	
	Private mvarHSDV As Scheduler.Classes.DeviceClass = Nothing
	''' <summary>
	''' Returns the cached DeviceClass while its ref still equals mvarRef; otherwise it refetches
	''' through hs.GetDeviceByRef and keeps the result only if its ref matches. Without hs no fetch
	''' happens, so the result can be Nothing.
	''' </summary>
	Friend Function HSDV() As Scheduler.Classes.DeviceClass
		Dim rebuild As Boolean = False
		If mvarHSDV IsNot Nothing Then
			If Not (mvarHSDV.ref(Nothing) = mvarRef) Then
				rebuild = True
			End If
		End If
		If mvarHSDV Is Nothing Then rebuild = True
		
		If rebuild Then
			If hs IsNot Nothing Then
				Try
					mvarHSDV = hs.GetDeviceByRef(mvarRef)
				Catch ex As Exception
					mvarHSDV = Nothing
				End Try
				If mvarHSDV IsNot Nothing Then
					If Not (mvarHSDV.ref(Nothing) = mvarRef) Then
						mvarHSDV = Nothing
					End If
				End If
			End If
		End If
		
		HSDV = mvarHSDV
	End Function
	
	Private mvarRef As Integer = 0
	''' <summary>
	''' Changing the reference drops the cached DeviceClass so that HSDV refetches it; setting the
	''' same value drops it only when InvalidNode is true for that value.
	''' </summary>
	Friend Property dvRef() As Integer
		Get
			dvRef = mvarRef
		End Get
		Set(ByVal Value As Integer)
			If Not (mvarRef = Value) Then
				mvarHSDV = Nothing
				mvarRef = Value
			Else
				mvarRef = Value
				If InvalidNode(mvarRef) Then
					mvarHSDV = Nothing
				End If
			End If
		End Set
	End Property
	
	
	Friend ReadOnly Property devValue() As Double
		Get
			Try
				' Any failure, including a missing hs, reads as 0.
				devValue = hs.DeviceValueEx(mvarRef)
			Catch ex As Exception
				devValue = 0
			End Try
		End Get
	End Property
	
	Friend ReadOnly Property DeviceType() As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
		Get
			If HSDV() IsNot Nothing Then
				DeviceType = HSDV.DeviceType_Get(hs)
			Else
				DeviceType = Nothing
			End If
		End Get
	End Property
	
	''' <summary>
	''' Writes a plug-in device type with Device_Type 0 and the meter type as subtype. The
	''' description is the enum member name with underscores turned into spaces, so A_B becomes "A
	''' B".
	''' </summary>
	Friend WriteOnly Property DeviceTypeMeter() As ZW_ConstantsEnums.METER_REPORT_METER_TYPE
		Set(ByVal Value As ZW_ConstantsEnums.METER_REPORT_METER_TYPE)
			If hs Is Nothing Then Exit Property
			
			Dim DTI As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
			DTI.Device_API = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
			DTI.Device_Type = 0
			DTI.Device_SubType = CByte(Value)
			DTI.Device_SubType_Description = Value.ToString.Replace("_", " ")
			HSDV.DeviceType_Set(hs) = DTI
		End Set
	End Property
	
	
	Friend ReadOnly Property PlugExtraData_Get() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
		Get
			If HSDV() IsNot Nothing Then
				PlugExtraData_Get = HSDV.PlugExtraData_Get(hs)
			Else
				PlugExtraData_Get = Nothing
			End If
		End Get
	End Property
	
	''' <summary>
	''' Nothing is replaced by a new empty clsPlugExtraData, so the device's extra data is cleared
	''' rather than left as it was.
	''' </summary>
	Friend WriteOnly Property PlugExtraData_Set() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
		Set(ByVal Value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
			If hs Is Nothing Then Exit Property
			If HSDV() Is Nothing Then Exit Property
			
			If Value Is Nothing Then
				Dim clsPED As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
				HSDV.PlugExtraData_Set(hs) = clsPED
			Else
				HSDV.PlugExtraData_Set(hs) = Value
			End If
		End Set
	End Property
	
	''' <summary>
	''' Every call overwrites the interface name with "Z-Wave" and clears the interface instance.
	''' </summary>
	Friend Sub Interface_Set()
		If HSDV() Is Nothing Then Exit Sub
		If hs Is Nothing Then Exit Sub
		
		'we hijack this one we always set it!
		HSDV.[Interface](hs) = "Z-Wave"
		HSDV.InterfaceInstance(hs) = ""
	End Sub
	
	Private mvarLUN As Boolean
	''' <summary>
	''' Name and Location raise this flag when a value differs from the last one seen; only this
	''' setter clears it.
	''' </summary>
	Friend Property NameLocUpdateNeeded() As Boolean
		Get
			NameLocUpdateNeeded = mvarLUN
		End Get
		Set(ByVal Value As Boolean)
			mvarLUN = Value
		End Set
	End Property
	
	
	Private OldName As String = ""
	''' <summary>
	''' A read compares the trimmed name with the last one seen and raises NameLocUpdateNeeded on a
	''' non-empty change; an empty name never raises it. The two branches differ only in whether hs
	''' is passed.
	''' </summary>
	Friend Property Name() As String
		Get
			Name = ""
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then
				Name = HSDV.Name(Nothing)
				If OldName Is Nothing Then OldName = ""
				If Name Is Nothing Then Name = ""
				If (Not String.IsNullOrEmpty(Name.Trim)) And Not (Name.Trim = OldName.Trim) Then
					OldName = Name
					mvarLUN = True
				End If
			Else
				Name = HSDV.Name(hs)
				If OldName Is Nothing Then OldName = ""
				If Name Is Nothing Then Name = ""
				If (Not String.IsNullOrEmpty(Name.Trim)) And Not (Name.Trim = OldName.Trim) Then
					OldName = Name
					mvarLUN = True
				End If
			End If
		End Get
		Set(ByVal Value As String)
			' Nothing becomes "Z-Wave Device " plus the reference, and any trimmed change, even to
			' empty, raises the flag. Example: an old "Lamp" and a new "Lamp " compare equal, so
			' the flag is left alone.
			If Value Is Nothing Then Value = "Z-Wave Device " & dvRef.ToString
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then Exit Property
			HSDV.Name(hs) = Value
			If OldName Is Nothing Then OldName = ""
			If Not (OldName.Trim = Value.Trim) Then
				OldName = Value
				mvarLUN = True
			End If
		End Set
	End Property
	
	Private OldLocation As String = ""
	''' <summary>
	''' Mirrors Name: reads raise the flag on a non-empty trimmed change, and writes turn Nothing
	''' into an empty string and raise the flag on any trimmed change.
	''' </summary>
	Friend Property Location() As String
		Get
			Location = ""
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then
				Location = HSDV.Location(Nothing)
				If OldLocation Is Nothing Then OldLocation = ""
				If Location Is Nothing Then Location = ""
				If (Not String.IsNullOrEmpty(Location.Trim)) And Not (Location.Trim = OldLocation.Trim) Then
					OldLocation = Location
					mvarLUN = True
				End If
			Else
				Location = HSDV.Location(hs)
				If OldLocation Is Nothing Then OldLocation = ""
				If Location Is Nothing Then Location = ""
				If (Not String.IsNullOrEmpty(Location.Trim)) And Not (Location.Trim = OldLocation.Trim) Then
					OldLocation = Location
					mvarLUN = True
				End If
			End If
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then Value = ""
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then Exit Property
			HSDV.Location(hs) = Value
			If OldLocation Is Nothing Then OldLocation = ""
			If Not (OldLocation.Trim = Value.Trim) Then
				OldLocation = Value
				mvarLUN = True
			End If
		End Set
	End Property
	
	Friend Property Location2() As String
		Get
			' Location2 and Address pass values through with no change tracking.
			If HSDV() Is Nothing Then Return ""
			If hs Is Nothing Then
				Location2 = HSDV.Location2(Nothing)
			Else
				Location2 = HSDV.Location2(hs)
			End If
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then Value = ""
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then Exit Property
			HSDV.Location2(hs) = Value
		End Set
	End Property
	
	Friend ReadOnly Property Address() As String
		Get
			If HSDV() Is Nothing Then Return ""
			If hs Is Nothing Then
				Address = HSDV.Address(Nothing)
			Else
				Address = HSDV.Address(hs)
			End If
		End Get
	End Property
	
	''' <summary>
	''' Sets the address to HomeID, a dash and the node number padded to three digits, so node 7
	''' gives "&lt;HomeID&gt;-007". A parent device then has its code cleared, while any other
	''' device keeps a non-blank code. Each HomeSeer write has its own Try, so one failure does not
	''' skip the rest.
	''' </summary>
	Friend Sub Address_Set()
		If hs Is Nothing Then Exit Sub
		If HSDV() Is Nothing Then Exit Sub
		
		If ZWData.PARENT Then
			Try
				HSDV.Address(hs) = HomeID & "-" & Node_ID.ToString("000")
			Catch ex As Exception
				LogError("Exception setting address on PARENT device " & Util.DeviceName(Me) & ": " & ex.Message, Nothing, "")
			End Try
			Try
				HSDV.Code(hs) = ""
			Catch ex As Exception
				
			End Try
		Else
			Dim Code As String = ""
			Try
				Code = HSDV.Code(hs)
			Catch ex As Exception
				Code = ""
			End Try
			
			If Code Is Nothing Then Code = ""
			
			Try
				HSDV.Address(hs) = HomeID & "-" & Node_ID.ToString("000")
			Catch ex As Exception
				LogError("Exception setting address on CHILD device " & Util.DeviceName(Me) & ": " & ex.Message, Nothing, "")
			End Try
			
			' A blank code is replaced by hs.GetNextVirtualCode, and "Z1" is used when that call
			' fails or returns fewer than two characters.
			If String.IsNullOrEmpty(Code.Trim) Then
				
				'Fetch a new virtual code
				Try
					Code = hs.GetNextVirtualCode
				Catch ex As Exception
					Code = ""
				End Try
				If Code Is Nothing Then Code = ""
				If String.IsNullOrEmpty(Code.Trim) Then
					Code = "Z1"
				ElseIf Code.Trim.Length < 2 Then 
					Code = "Z1"
				End If
				
				Try
					HSDV.Code(hs) = Code
				Catch ex As Exception
					
				End Try
			End If
		End If
	End Sub
	
	
	
	Friend Property Device_Type_String() As String
		Get
			If HSDV() Is Nothing Then Return ""
			If hs Is Nothing Then
				Device_Type_String = HSDV.Device_Type_String(Nothing)
			Else
				Device_Type_String = HSDV.Device_Type_String(hs)
			End If
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then Value = ""
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then Exit Property
			' Adds the "Z-Wave " prefix when it is missing, so "Switch " becomes "Z-Wave Switch";
			' a value that already starts with the prefix is stored as given, untrimmed.
			If Not Value.StartsWith("Z-Wave ") Then Value = "Z-Wave " & Value.Trim
			HSDV.Device_Type_String(hs) = Value
		End Set
	End Property
	
	
	Friend Property Can_Dim() As Boolean
		Get
			Can_Dim = False
			If HSDV() Is Nothing Then Exit Property
			Can_Dim = HSDV.Can_Dim(hs)
		End Get
		Set(ByVal Value As Boolean)
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then Exit Property
			HSDV.Can_Dim(hs) = Value
		End Set
	End Property
	
	Friend Property Status_Support() As Boolean
		Get
			Status_Support = False
			If HSDV() Is Nothing Then Exit Property
			Status_Support = HSDV.Status_Support(hs)
		End Get
		Set(ByVal Value As Boolean)
			If HSDV() Is Nothing Then Exit Property
			If hs Is Nothing Then Exit Property
			HSDV.Status_Support(hs) = Value
		End Set
	End Property
	
	Friend Sub MISC_Set(ByVal What As HomeSeerAPI.Enums.dvMISC)
		If HSDV() Is Nothing Then Exit Sub
		If hs Is Nothing Then Exit Sub
		HSDV.MISC_Set(hs, What)
	End Sub
	
	Friend Sub MISC_Clear(ByVal What As HomeSeerAPI.Enums.dvMISC)
		If HSDV() Is Nothing Then Exit Sub
		If hs Is Nothing Then Exit Sub
		HSDV.MISC_Clear(hs, What)
	End Sub
	
	''' <summary>
	''' A missing device or any exception from the check gives False.
	''' </summary>
	Friend Function MISC_Check(ByVal What As HomeSeerAPI.Enums.dvMISC) As Boolean
		If HSDV() Is Nothing Then
			MISC_Check = False
		Else
			Try
				MISC_Check = HSDV.MISC_Check(hs, What)
			Catch ex As Exception
				MISC_Check = False
			End Try
		End If
	End Function
	
	
	''' <summary>
	''' Nothing becomes an empty string, and errors from SetDeviceString are discarded.
	''' </summary>
	Friend Sub Set_String(ByVal Value As String, ByVal Update As Boolean)
		If hs Is Nothing Then Exit Sub
		If HSDV() Is Nothing Then Exit Sub
		If Value Is Nothing Then Value = ""
		
		Try
			hs.SetDeviceString(dvRef, Value, Update)
		Catch ex As Exception
			
		End Try
		
	End Sub
	
	
	Private mvarDeleted As Boolean = False
	''' <summary>
	''' Once this is True, ZWData returns Nothing, so CHILD and PARENT read False and the home ID
	''' properties fall back to the local bytes.
	''' </summary>
	Friend Property Deleted() As Boolean
		Get
			Deleted = mvarDeleted
		End Get
		Set(ByVal Value As Boolean)
			mvarDeleted = Value
		End Set
	End Property
	
	
	
	''' <summary>
	''' A parent returns itself. Otherwise the parent reference comes from hs and is resolved
	''' through DM.Device_Get; the result is Nothing when there is no HomeSeer device, the parent
	''' reference is below 1, or the lookup throws.
	''' </summary>
	Friend Function GetParent() As clsZWaveDevice
		
		If PARENT Then
			GetParent = Me
		ElseIf HSDV() Is Nothing Then 
			GetParent = Nothing
		Else
			Dim PR As Integer = 0
			Try
				PR = hs.GetDeviceParentRefByRef(dvRef)
			Catch ex As Exception
				PR = 0
			End Try
			If PR < 1 Then
				Return Nothing
			Else
				Dim ParentDeviceDriver As clsZWaveDevice = Nothing
				Try
					ParentDeviceDriver = DM.Device_Get(PR)
				Catch ex As Exception
					ParentDeviceDriver = Nothing
				End Try
				Return ParentDeviceDriver
			End If
		End If
	End Function
	
	''' <summary>
	''' Taken from the resolved ZWRoot rather than from the stored node number, so it is 0 whenever
	''' the root cannot be resolved.
	''' </summary>
	Public ReadOnly Property Node_ID() As Byte
		Get
			Try
				
				If ZWRoot Is Nothing Then Return 0
				Return ZWRoot.NodeID
				
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property
	
	Private mvarHomeRaw() As Byte
	
	''' <summary>
	''' Prefers the data record's home ID bytes and falls back to the bytes held here when no record
	''' exists.
	''' </summary>
	Public ReadOnly Property HomeIDRaw() As Byte()
		Get
			Try
				
				If ZWData Is Nothing Then Return mvarHomeRaw
				Return ZWData.HomeIDRaw
				
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Without a data record, the string is built from the local bytes with HomeIDRawToString and a
	''' debug line is logged; any exception gives an empty string.
	''' </summary>
	Public ReadOnly Property HomeID() As String
		Get
			Try
				
				If ZWData Is Nothing Then
					LogDebug("ZWData for device with reference " & dvRef.ToString & " is NOTHING", Nothing, "")
					Return HomeIDRawToString(mvarHomeRaw)
				End If
				Return ZWData.HomeID

			Catch ex As Exception
				Return ""
			End Try
		End Get
	End Property
	
	Private mvarNode As Byte
	
	''' <summary>
	''' Looks the record up in DM by reference. If there is none and a root resolves, it builds a
	''' record from ZWRoot and dvRef, registers it through ZWData_Set and saves the device to the
	''' database, so the first read can write. It returns Nothing when deleted, when no root
	''' resolves, when registration fails, or on any exception; a failed save is only logged.
	''' </summary>
	Public ReadOnly Property ZWData() As clsZWaveDataV3dot0
		Get
			Try
				
				If mvarDeleted Then Return Nothing
				
				Dim ZWDataX As clsZWaveDataV3dot0 = Nothing
				Try
					ZWDataX = DM.Item(Me.dvRef)
				Catch ex As Exception
					ZWDataX = Nothing
				End Try
				
				If ZWDataX Is Nothing Then
					If ZWRoot Is Nothing Then Return Nothing
					ZWDataX = New clsZWaveDataV3dot0(ZWRoot, dvRef)
					If ZWData_Set(ZWDataX) = False Then Return Nothing
					
					Try
						Database_Utils.DoDBConfigItem(DBDoWhat.SaveZWDevice, Me, ZWDataX.dvRef)
					Catch ex As Exception
						
						LogError("Z-Wave device data was NOT successfully written to the database for device " & Util.DeviceName(dvRef) & " (" & dvRef.ToString & ")", Nothing, "")
					End Try
					Return ZWDataX
				Else
					Return ZWDataX
				End If
				
				
				
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Registers DataIn in DM under its reference. It requires a 4-byte home ID and treats all four
	''' bytes zero as unset. It adds the network to DM if it is missing, and fills the network's
	''' empty root slot for this node from the controller's LocalRoot. It fails without a root or
	''' when DataIn.dvRef is below 1.
	''' </summary>
	Friend Function ZWData_Set(ByRef DataIn As clsZWaveDataV3dot0) As Boolean
		
		If mvarHomeRaw Is Nothing Then Return False
		If mvarHomeRaw.Length <> 4 Then Return False
		If mvarHomeRaw(0) = 0 Then
			If mvarHomeRaw(1) = 0 Then
				If mvarHomeRaw(2) = 0 Then
					If mvarHomeRaw(3) = 0 Then
						Return False
					End If
				End If
			End If
		End If
		
		If DM.Network_Exists(mvarHomeRaw) = False Then
			If Not DM.Network_Add_New(mvarHomeRaw) Then Return False
		End If
		
		Dim ThisNetwork As clsZWNetwork_V3dot0 = Nothing
		Try
			ThisNetwork = DM.Network_Get(mvarHomeRaw)
		Catch ex As Exception
			ThisNetwork = Nothing
		End Try
		
		If ThisNetwork Is Nothing Then Return False
		
		Dim LocalRoot As clsZWaveRoot_3dot0 = Nothing
		
		If ThisNetwork.ZWRoot(mvarNode) Is Nothing Then
			If ThisNetwork.gZWave Is Nothing Then Return False
			If ThisNetwork.gZWave.ZWMain Is Nothing Then Return False
			Try
				LocalRoot = ThisNetwork.gZWave.ZWMain.LocalRoot(mvarNode)
			Catch ex As Exception
				LocalRoot = Nothing
			End Try
			
			If LocalRoot IsNot Nothing Then
				ThisNetwork.ZWRoot(mvarNode) = LocalRoot
			End If
		Else
			LocalRoot = ThisNetwork.ZWRoot(mvarNode)
		End If
		
		If LocalRoot Is Nothing Then Return False
		If DataIn.dvRef < 1 Then Return False
		
		Try
			DM.Item(DataIn.dvRef) = DataIn
		Catch ex As Exception
			Return False
		End Try
		
		Return True
	End Function
	
	'Get From Device Manager
	Friend ReadOnly Property ZWRoot() As clsZWaveRoot_3dot0
		Get
			' Uses the same home ID checks as ZWData_Set, plus ValidNode on the stored node. It
			' returns the network's stored root, or else asks the controller's LocalRoot without
			' storing the result back.
			If mvarHomeRaw Is Nothing Then Return Nothing
			If mvarHomeRaw.Length <> 4 Then Return Nothing
			If mvarHomeRaw(0) = 0 Then
				If mvarHomeRaw(1) = 0 Then
					If mvarHomeRaw(2) = 0 Then
						If mvarHomeRaw(3) = 0 Then
							Return Nothing
						End If
					End If
				End If
			End If
			Dim ThisNetwork As clsZWNetwork_V3dot0 = Nothing
			Try
				ThisNetwork = DM.Network_Get(mvarHomeRaw)
			Catch ex As Exception
				ThisNetwork = Nothing
			End Try
			If ThisNetwork Is Nothing Then Return Nothing
			If ValidNode(CInt(mvarNode)) = False Then Return Nothing
			
			If ThisNetwork.ZWRoot(mvarNode) IsNot Nothing Then
				Return ThisNetwork.ZWRoot(mvarNode)
			Else
				If ThisNetwork.gZWave Is Nothing Then Return Nothing
				If ThisNetwork.gZWave.ZWMain Is Nothing Then Return Nothing
				Return ThisNetwork.gZWave.ZWMain.LocalRoot(mvarNode)
			End If
		End Get
	End Property
	
	
	
	''' <summary>
	''' Detaches the device from any node: the node becomes 0, the data record gets SetNonNode, then
	''' the address is refreshed and the device saved. A missing or wrong-length home ID writes
	''' zeros into the array mvarHomeRaw already refers to instead of replacing it.
	''' </summary>
	Friend Sub SetNonNode(ByVal HomeIDRawIn() As Byte)
		
		If HomeIDRawIn Is Nothing Then
			Dim A As Integer
			For A = 0 To 3
				mvarHomeRaw(A) = 0
			Next A
		Else
			If HomeIDRawIn.Length <> 4 Then
				Dim A As Integer
				For A = 0 To 3
					mvarHomeRaw(A) = 0
				Next A
			Else
				mvarHomeRaw = HomeIDRawIn
			End If
		End If
		mvarNode = 0
		
		ZWData.SetNonNode()
		Address_Set()
		Try
			Database_Utils.DoDBConfigItem(DBDoWhat.SaveZWDevice, Me, dvRef)
		Catch ex As Exception
			
		End Try
	End Sub
	
	
	''' <summary>
	''' Binds the device to a network and node. A bad home ID or node throws; the home ID is stored
	''' before the node check, so a throw there leaves the new home ID with the old node. It returns
	''' False when the network is unknown, no root resolves, the reference is below 1, or no data
	''' record is available. Otherwise it refreshes the address, saves and returns True.
	''' </summary>
	Friend Function SetToNode(ByVal HomeIDRawIn() As Byte, ByVal NodeIn As Byte) As Boolean
		
		
		If HomeIDRawIn Is Nothing Then Throw New Exception("SetNode of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
		If HomeIDRawIn.Length <> 4 Then Throw New Exception("SetNode of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
		
		
		
		
		mvarHomeRaw = HomeIDRawIn
		
		If InvalidNode(CInt(NodeIn)) Then Throw New Exception("SetNode of ZWave Device must be provided the Node ID for the network it belongs to.")
		
		Dim ThisNetwork As clsZWNetwork_V3dot0 = Nothing
		Try
			ThisNetwork = DM.Network_Get(mvarHomeRaw)
		Catch ex As Exception
			ThisNetwork = Nothing
		End Try
		
		If ThisNetwork Is Nothing Then Return False
		
		mvarNode = NodeIn
		' Exceptions while binding the data record are swallowed, and the ZWRoot check below
		' decides the result.
		Try
			If ThisNetwork.ZWRoot(NodeIn) Is Nothing Then
				If ThisNetwork.gZWave Is Nothing Then Return False
				If ThisNetwork.gZWave.ZWMain Is Nothing Then Return False
				If ThisNetwork.gZWave.ZWMain.LocalRoot(NodeIn) Is Nothing Then Return False
				
				ZWData.SetToNode(ThisNetwork.gZWave.ZWMain.LocalRoot(NodeIn))
				ThisNetwork.ZWRoot(NodeIn) = ThisNetwork.gZWave.ZWMain.LocalRoot(NodeIn)
			Else
				ZWData.SetToNode(ThisNetwork.ZWRoot(NodeIn))
			End If
		Catch ex As Exception
			
		End Try
		
		If ZWRoot Is Nothing Then
			Return False
		Else
			If mvarRef > 0 Then
				If ZWData Is Nothing Then
					Return False
				End If
			Else
				Return False
			End If
		End If
		
		Address_Set()
		Try
			Database_Utils.DoDBConfigItem(DBDoWhat.SaveZWDevice, Me, dvRef)
		Catch ex As Exception
			
		End Try
		Return True
	End Function
	
	''' <summary>
	''' Chooses the interface for this node. If Net is not given, it is found by home ID or taken as
	''' the only network, and the resolved value is handed back through ByRef. A node entry of 0,
	''' 254 or an invalid value uses the main interface. Otherwise a cached interface is reused when
	''' it is fully initialized and matches the network and node; if not, a fresh one from GetStuff
	''' is cached when fully initialized, falling back to the main interface.
	''' </summary>
	Public Function API(Optional ByRef Net As clsZWNetwork_V3dot0 = Nothing) As ZWaveAPI
		If InvalidNode(mvarNode) Then Return Nothing
		If Not ValidHomeID(mvarHomeRaw) Then Return Nothing
		If Net Is Nothing Then
			If String.IsNullOrEmpty(HomeID.Trim) Then
				If DM.Network_Count = 1 Then
					Net = DM.Network_Get_One()
				End If
			Else
				Net = DM.Network_Get_30(HomeID.Trim.ToUpper)
			End If
		End If
		
		If Net Is Nothing Then Return Nothing
		Dim CN As Byte = Net.Node(mvarNode)
		If CN = 0 Or CN = 254 Or InvalidNode(CInt(CN)) Then
			If Net.gZWave Is Nothing Then Return Nothing
			Return Net.gZWave.ZWMain
		End If
		
		If Not myAPI Is Nothing Then
			If myAPI.InitFull Then
				If myAPI.CTRL_HomeID = Net.HomeID Then
					If Net.Node(mvarNode) = myAPI.CTRL_Node Then
						Return myAPI
					End If
				End If
			End If
		End If
		
		Dim STUFF As clsZWDataManager.clsZWStuff = Nothing
		STUFF = Net.GetStuff
		
		If STUFF Is Nothing Then Return Nothing
		
		Dim ZWI As ZWaveAPI = Nothing
		ZWI = STUFF.IFace_Get(CN, True)
		If ZWI Is Nothing Then
			Return Net.gZWave.ZWMain
		Else
			If ZWI.InitFull = False Then
				Return Net.gZWave.ZWMain
			Else
				myAPI = ZWI
				Return ZWI
			End If
		End If
		
	End Function
	
	Private myAPI As ZWaveAPI = Nothing
	
	''' <summary>
	''' Firmware transfer state for this device; the defaults are a 30-second wait, a 40-byte
	''' maximum fragment and Uninitialized statuses.
	''' </summary>
	Friend Firmware_Update_Wait_Time_Secs As Integer = 30
	
	Friend FIRMWARE_UPDATE() As Byte = Nothing
	Friend Firmware_Report() As Byte = Nothing
	
	Friend Firmware_Record_Sent As Int16 = 0
	Friend Firmware_Abort As Boolean = False
	Friend Firmware_CRC As Int16 = 0
	Friend Firmware_ID As UInt16 = 0
	Friend Firmware_MFG As UInt16 = 0
	Friend Firmware_Max_Frag_Size As UInt16 = 40
	Friend Firmware_Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
	Friend Firmware_Completion_Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized
	Friend Firmware_Byte_Count As Integer
	Friend Firmware_File As String = ""
	
	
	''' <summary>
	''' The home ID must be four bytes or construction throws, and the preallocated array is
	''' replaced by the caller's array itself. Reading ZWRoot, and then ZWData when the reference is
	''' positive, can create, register and save the data record during construction.
	''' </summary>
	Public Sub New(ByVal HomeIDRawIn() As Byte, ByVal NodeIn As Byte, ByVal deviceRef As Integer)
		MyBase.New()
		mvarHomeRaw = New Byte((4 - 1)) {}
		
		If HomeIDRawIn Is Nothing Then Throw New Exception("New instances of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
		If HomeIDRawIn.Length <> 4 Then Throw New Exception("New instances of ZWave Device must be provided the HomeID bytes for the network it belongs to.")
		mvarHomeRaw = HomeIDRawIn
		mvarNode = NodeIn
		mvarRef = deviceRef
		
		If ZWRoot Is Nothing Then
		Else
			If mvarRef > 0 Then
				If ZWData Is Nothing Then
				End If
			End If
		End If
		
	End Sub
	
End Class
End Namespace
