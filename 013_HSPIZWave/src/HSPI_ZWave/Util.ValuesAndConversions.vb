' Shared helpers for the Z-Wave plug-in. They push values into HomeSeer devices while clearing the
' invalid-value flag, turn wake-up queue types and meter scale codes into names or other codes,
' and convert between bytes, characters and hex text. They also make binary serialization round
' trips with a type check and find similar devices, interface models and serial ports. The device
' helpers go through the global hs host object and the DM device manager, so those must be set up
' first. Most failures are caught and turned into a neutral result such as 0, False, Nothing or an
' empty list, often with a log line, so callers check results rather than catch exceptions.
Option Explicit On
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Module Util

	''' <summary>
	''' Writes Value to the HomeSeer device behind dvIN, first clearing any invalid-value flag so
	''' the device reads as valid again. The value is written in both branches; the comparison with
	''' devValue only decides whether LogString is logged, and that also needs a non-blank LogString
	''' and OKToLog. A Nothing device or HSDV makes the call do nothing.
	''' </summary>
	Friend Sub UpdateValueMarkChange(ByRef dvIN As clsZWaveDevice, Value As Double, Optional LogString As String = "", Optional ColorDev As String = "", Optional ColorSet As String = "", Optional ForceChange As Boolean = False)
		If dvIN Is Nothing Then Exit Sub
		If dvIN.HSDV Is Nothing Then Exit Sub
		If LogString Is Nothing Then LogString = ""
		Try
			' Clearing the flag has its own Try so a failure there does not stop the value write
			' below.
			If (DeviceInvalidValue(dvIN.dvRef)) Then
				If gDeviceDebug Then LogError("Device " + dvIN.dvRef.ToString + " is being set to an invalid value: " + Value.ToString)
				hs.DeviceInvalidValue(dvIN.dvRef) = False
			End If
		Catch ex As Exception
		End Try

		Try
			If gDeviceDebug Then LogInfo("Setting device " & dvIN.Name & " to value " & Value.ToString & " Network: " & dvIN.HomeID & " Node: " & dvIN.Node_ID.ToString & " Device Ref: " & dvIN.dvRef.ToString)
			' Example: devValue 0 and Value 255 logs the change, while devValue 255 and Value 255
			' logs only when ForceChange is True.
			If dvIN.devValue <> Value Or ForceChange Then
				If Not String.IsNullOrEmpty(LogString.Trim) Then
					If OKToLog(dvIN) Then LogDevice(dvIN, LogString, ColorDev, ColorSet)
				End If
				hs.SetDeviceValueByRef(dvIN.dvRef, Value, True)
			Else
				hs.SetDeviceValueByRef(dvIN.dvRef, Value, True)
			End If
		Catch ex As Exception
			LogError("Error setting the value for device with reference ID " & dvIN.dvRef.ToString & " to a value(" & Value.ToString & "): " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Reads the host's invalid-value flag for dvRef and reports False when the host call throws,
	''' so an unreachable host or bad reference reads as a valid value.
	''' </summary>
	Friend Function DeviceInvalidValue(dvRef As Integer) As Boolean
		Dim b As Boolean = False
		Try
			b = hs.DeviceInvalidValue(dvRef)
		Catch ex As Exception
			b = False
		End Try
		Return b
	End Function

	''' <summary>
	''' Marks dvRef as holding an invalid value; UpdateValueMarkChange clears the flag again on the
	''' next write. Errors are ignored.
	''' </summary>
	Friend Sub SetDeviceInvalidValue(dvRef As Integer)
		Try
			hs.DeviceInvalidValue(dvRef) = True
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' Maps a wake-up queue item type to the text shown to the user; types not listed here return
	''' (Unknown).
	''' </summary>
	Friend Function Wakeup_Command_Name(WT As ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types) As String
		Select Case WT
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
				Return "Poll Device"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE
				Return "Add Return Route"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
				Return "Set Association"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
				Return "Set Association to HomeSeer"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
				Return "Configuration Set"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
				Return "Send Other Data"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP
				Return "Set Temperature"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
				Return "Set Wakeup Interval"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
				Return "Perform Full Node Sync"
			Case Else
				Return "(Unknown)"
		End Select
	End Function

	''' <summary>
	''' Same mapping as the overload above, reading the type from a queue item, so a new type needs
	''' the same case in both lists. CI is read without a Nothing check.
	''' </summary>
	Friend Function Wakeup_Command_Name(ByRef CI As clsWakeUp_Queue_Item) As String

		Select Case CI.item_type
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
				Return "Poll Device"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE
				Return "Add Return Route"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET
				Return "Set Association"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.ASSOCIATION_SET_HOMESEER
				Return "Set Association to HomeSeer"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
				Return "Configuration Set"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
				Return "Send Other Data"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.SET_BATTERY_THERMOSTAT_TEMP
				Return "Set Temperature"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
				Return "Set Wakeup Interval"
			Case ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
				Return "Perform Full Node Sync"
			Case Else
				Return "(Unknown)"
		End Select
	End Function

	''' <summary>
	''' Builds one character per byte with Chr for the first count bytes, so count may not exceed
	''' the array length; a count of 0 or less gives an empty string.
	''' </summary>
	Friend Function ByteArrayToString(ByteArray() As Byte, ByVal count As Integer) As String
		Dim Result As New System.Text.StringBuilder
		Dim x As Integer
		For x = 0 To count - 1
			Result.Append(Chr(ByteArray(x)))
		Next x
		Return Result.ToString
	End Function


	''' <summary>
	''' Converts every byte with Chr and, unlike ByteArrayToStringUpToNull, keeps zero bytes as
	''' characters.
	''' </summary>
	Friend Function ByteArrayToString(byte_arr() As Byte) As String
		Dim ret As String = ""
		Dim i As Integer
		For i = 0 To byte_arr.Length - 1
			ret = ret & Chr(byte_arr(i))
		Next
		Return ret
	End Function


	''' <summary>
	''' Parses base-16 text, e.g. "1A" gives 26. Any parse failure returns 0, so a result of 0 does
	''' not tell a bad string from "0".
	''' </summary>
	Friend Function HexToDec(ByRef sHex As String) As Integer
		Try
			Return Convert.ToInt32(sHex, 16)
		Catch
			Return 0
		End Try
	End Function

	''' <summary>
	''' Same as HexToDec but into a byte: "FF" gives 255, while "100" is too large for a byte and
	''' comes back as 0 through the catch.
	''' </summary>
	Friend Function HexToByte(ByRef sHex As String) As Byte
		Try
			If sHex Is Nothing Then Return 0
			Return Convert.ToByte(sHex, 16)
		Catch
			Return 0
		End Try
	End Function

	''' <summary>
	''' Returns the host's controls for dvRef with Nothing entries dropped. A reference below 1 or
	''' no controls gives an empty list rather than Nothing, so callers can loop over the result
	''' without a check.
	''' </summary>
	Friend Function CAPIGetAllControls(dvRef As Integer, SingleRangeEntry As Boolean) As List(Of HomeSeerAPI.CAPI.CAPIControl)
		Dim ret As New List(Of HomeSeerAPI.CAPI.CAPIControl)
		If dvRef < 1 Then Return ret
		Dim AllC() As HomeSeerAPI.CAPI.CAPIControl = hs.CAPIGetControlEx(dvRef, SingleRangeEntry)
		If AllC Is Nothing Then Return ret
		If AllC.Length < 1 Then Return ret
		Dim retT As New List(Of HomeSeerAPI.CAPI.CAPIControl)
		For Each cc As HomeSeerAPI.CAPI.CAPIControl In AllC
			If cc Is Nothing Then Continue For
			retT.Add(cc)
		Next
		Return retT
	End Function

	''' <summary>
	''' Looks up one control by label through the host, or returns Nothing when the host object is
	''' not set; the matching flags are passed straight through.
	''' </summary>
	Friend Function CAPIGetControl(dvRef As Integer, SingleRangeEntry As Boolean, Label As String, ExactCase As Boolean, Contains As Boolean) As HomeSeerAPI.CAPI.CAPIControl
		If hs Is Nothing Then Return Nothing
		Return hs.CAPIGetSingleControl(dvRef, SingleRangeEntry, Label, ExactCase, Contains)
	End Function

	''' <summary>
	''' Serializes ObjIn with the .NET binary formatter and sets bteOut to an array holding the
	''' whole stream. Returns False for Nothing or when the object graph cannot be serialized, and
	''' logs that failure.
	''' </summary>
	Public Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut As Byte()) As Boolean
		If ObjIn Is Nothing Then Return False
		Dim memStream As New System.IO.MemoryStream
		Dim binFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
		Try
			binFormatter.Serialize(memStream, ObjIn)
			ReDim bteOut(CInt(memStream.Length - 1))
			bteOut = memStream.ToArray
			Return True
		Catch ex As Exception
			LogError("Z-Wave Error: Serializing object " & ObjIn.ToString & " EX:" & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Same serialization as the byte overload, then writes two upper-case hex digits per byte,
	''' e.g. bytes 0 and 171 become "00AB".
	''' </summary>
	Friend Function SerializeObject(ByRef ObjIn As Object, ByRef HexOut As String) As Boolean
		If ObjIn Is Nothing Then Return False
		Dim memStream As New System.IO.MemoryStream
		Dim binFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
		Try
			binFormatter.Serialize(memStream, ObjIn)
			Dim outBytes(CInt(memStream.Length - 1)) As Byte
			outBytes = memStream.ToArray
			HexOut = ""
			For x As Integer = 0 To outBytes.Length - 1
				HexOut = HexOut & outBytes(x).ToString("x2").ToUpper
			Next
			Return True
		Catch ex As Exception
			LogError("Z-Wave Error: Serializing (Hex) object " & ObjIn.ToString & " :" & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Reads an object from binary-formatter bytes into ObjOut, which must already hold an instance
	''' of the expected type because that type is recorded and any other result is rejected. ObjOut
	''' is set to Nothing before reading, so every False return after that point leaves the caller's
	''' variable cleared. Source only labels log messages and falls back to (Unknown).
	''' </summary>
	Friend Function DeSerializeObject(ByRef bteIn As Byte(), ByRef ObjOut As Object, Optional Source As String = "", Optional Quiet As Boolean = False) As Boolean
		If Source Is Nothing Then Source = "(Unknown)"
		If String.IsNullOrEmpty(Source.Trim) Then Source = "(Unknown)"
		If bteIn Is Nothing Then Return False
		If bteIn.Length < 1 Then Return False
		If ObjOut Is Nothing Then Return False

		Dim memStream As System.IO.MemoryStream
		Dim binFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
		Dim dsObj As Object
		Dim dsType As System.Type = Nothing
		Dim oldType As Type = Nothing

		Try
			oldType = ObjOut.GetType
			ObjOut = Nothing

			memStream = New System.IO.MemoryStream(bteIn)
			dsObj = binFormatter.Deserialize(memStream)
			If dsObj Is Nothing Then Return False
			dsType = dsObj.GetType
			' The type match is exact, so a derived type also fails; e.g. expecting List(Of
			' Integer) but reading List(Of Byte) returns False.
			If Not dsType.Equals(oldType) Then Return False

			ObjOut = dsObj

			If ObjOut Is Nothing Then Return False

			Return True
		Catch icex As InvalidCastException
			Return False
		Catch ex As Exception
			' Quiet sends the message to the debug log instead of the error log and skips the
			' data-loss warning.
			If Quiet Then
				LogDebug("DeSerializing object from Bytes to " & IIf(oldType Is Nothing, "(Unknown)", oldType.ToString) & " from " & Source & ": " & ex.Message)
			Else
				LogError("DeSerializing object from Bytes to " & IIf(oldType Is Nothing, "(Unknown)", oldType.ToString) & " from " & Source & ": " & ex.Message)
				LogError("DeSerialization errors can cause a loss of data - make a backup of the \Data\Z-Wave directory and contact support if Z-Wave devices appear to be missing information.")
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Turns every separator into the current platform's form, e.g. "Data\Z-Wave" becomes
	''' "Data/Z-Wave" when IsLinux is set.
	''' </summary>
	Friend Function FixPath(fpath As String) As String
		If IsLinux Then Return fpath.Replace("\", "/")
		Return fpath.Replace("/", "\")
	End Function

	''' <summary>
	''' IIf calls inside this module resolve to this function, which returns one of two already
	''' evaluated arguments.
	''' </summary>
	Public Function IIf(ByRef condition As Boolean, ByRef TrueResult As Object, ByRef FalseResult As Object) As Object
		Try
			If condition Then Return TrueResult
			Return FalseResult
		Catch e As Exception
			Return FalseResult
		End Try
	End Function

	''' <summary>
	''' Finds root devices with zd's manufacturer ID and product type, and optionally its product ID
	''' and a location and second location, for applying one setting to many devices. Early refusals
	''' store a reason in gMultiConfigResult and return Nothing. No matches also return Nothing
	''' rather than an empty array.
	''' </summary>
	Friend Function Find_ZWave_Devices_Like_This(ByRef zd As clsZWaveDevice, Match_ID As Boolean, Loc As String, Loc2 As String) As clsZWaveDevice()

		If zd Is Nothing Then Return Nothing
		Dim ZWN As clsZWNetwork_V3dot0 = Nothing
		Try
			ZWN = DM.Network_Get(zd.HomeIDRaw)
		Catch
			ZWN = Nothing
		End Try
		If ZWN Is Nothing Then Return Nothing

		If zd.PARENT Then
			'ok
		Else
			gMultiConfigResult = "The device configured is not a Z-Wave device."
			Return Nothing
		End If
		' Nothing to match on only when both IDs are below 1; one valid ID is enough to continue.
		If zd.ZWRoot.Manufacturer_ID < 1 And zd.ZWRoot.Manufacturer_Prod_Type < 1 Then
			gMultiConfigResult = "The device configured does not have a manufacturer ID or product type for use in finding other devices like it."
			Return Nothing
		End If

		If Loc Is Nothing Then Loc = ""
		If Loc2 Is Nothing Then Loc2 = ""

		Dim AllResults As New List(Of clsZWaveDevice)
		Try
			Dim AllD() As clsZWaveDevice = Nothing
			AllD = DM.Device_Get_All
			If AllD IsNot Nothing Then
				If AllD.Count > 0 Then
					Dim nd As clsZWaveDevice
					Dim AddThisOne As Boolean
					For Each nd In AllD
						If nd Is Nothing Then Continue For
						' Only root devices are compared, and nodes that fail InvalidNode or are
						' scene controller buttons are skipped.
						If nd.CHILD Then Continue For
						If InvalidNode(nd.Node_ID) Then Continue For
						If clsZwave.IsSceneControllerButton(nd) Then Continue For 'eliminates duplicate triggers from association groups on SCB devices
						If nd.ZWRoot.Manufacturer_ID = zd.ZWRoot.Manufacturer_ID And nd.ZWRoot.Manufacturer_Prod_Type = zd.ZWRoot.Manufacturer_Prod_Type Then
							'Mfg IDs and Prod Types match so we need to look at other criteria we were asked to match
							AddThisOne = False
							If Match_ID Then
								If nd.ZWRoot.Manufacturer_Prod_ID = zd.ZWRoot.Manufacturer_Prod_ID Then AddThisOne = True
							Else
								AddThisOne = True
							End If
							If AddThisOne Then
								' A blank filter or the exact word All accepts any location.
								' Otherwise the match ignores case and surrounding spaces, e.g. "
								' Kitchen" matches "kitchen". A device without an HSDV never
								' passes a location filter.
								If Not Loc.Trim = "" And Not Loc = "All" Then
									If ((nd.HSDV IsNot Nothing)) Then
										' A Nothing location is stored back on the device as an
										' empty string so the Trim below cannot fail.
										If (nd.HSDV.Location(hs) Is Nothing) Then nd.HSDV.Location(hs) = ""
										If Loc.Trim.ToLower = nd.HSDV.Location(hs).Trim.ToLower Then
											'ok so far, good!
										Else
											AddThisOne = False
										End If
									Else
										AddThisOne = False
									End If
								End If
								' Second location filter with the same rules as the first; a
								' device must pass both to be added.
								If Not Loc2.Trim = "" And Not Loc2 = "All" Then
									If (nd.HSDV IsNot Nothing) Then
										If (nd.HSDV.Location2(hs) Is Nothing) Then nd.HSDV.Location2(hs) = ""
										If Loc2.Trim.ToLower = nd.HSDV.Location2(hs).Trim.ToLower Then
											'ok so far, good!
										Else
											AddThisOne = False
										End If
									Else
										AddThisOne = False
									End If
								End If
								If AddThisOne Then AllResults.Add(nd)
							End If
						End If
					Next
				End If
			End If
		Catch ex As Exception
			LogError("Exception finding devices for ZWave Multi-Config: " & ex.Message)
		End Try

		If AllResults.Count < 1 Then Return Nothing
		Return AllResults.ToArray

	End Function

	Friend Sub ZWave_MultiConfig_Type_Config(ByRef zd As clsZWaveDevice, ConfigParm As Integer, ConfigValue As Integer, Optional QueueFailure As Boolean = False)

	End Sub

	Friend Sub ZWave_MultiConfig_Type_ClimateControl(ByRef zd As clsZWaveDevice, ConfigValue As String)

	End Sub

	''' <summary>
	''' Links a parent and child device in HomeSeer both ways: the parent becomes a root and gains
	''' the child, and the child's associations are cleared and replaced by the parent alone. Each
	''' step has its own Try, so a failure is logged and the later steps still run.
	''' </summary>
	Friend Sub Associate_Devices(ByRef Parent As clsZWaveDevice, ByRef Child As clsZWaveDevice)

        If Parent Is Nothing Then Exit Sub
        If Child Is Nothing Then Exit Sub

        If Parent.HSDV Is Nothing Then Exit Sub
        If Child.HSDV Is Nothing Then Exit Sub

        Try
            ' Relationship is written only when it differs from Parent_Root.
            If Not (Parent.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root) Then Parent.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Parent_Root
        Catch ex As Exception
            LogError("Exception setting the relationship to Parent/Root for " & DeviceName(Parent) & ": " & ex.Message)
        End Try
        Try
            Parent.HSDV.AssociatedDevice_Add(hs, Child.dvRef)
        Catch ex As Exception
            LogError("Exception associating Child " & Child.dvRef.ToString & " with a parent of " & Parent.dvRef.ToString & " : " & ex.Message)
        End Try
        Try
            ' Clearing before adding leaves the child pointing at this parent only, even when it
            ' was linked elsewhere before.
            Child.HSDV.AssociatedDevice_ClearAll(hs)
        Catch ex As Exception
            LogError("Exception clearing all associations for Child " & Child.dvRef.ToString & " : " & ex.Message)
        End Try
        Try
            Child.HSDV.AssociatedDevice_Add(hs, Parent.dvRef)
        Catch ex As Exception
            LogError("Exception associating Parent " & Parent.dvRef.ToString & " with a child of " & Child.dvRef.ToString & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the interface model list with None first, INTERNAL only on Linux, then three fixed
    ''' models, then every other enum value in its declared order. The test in the loop stops the
    ''' leading five from being added twice and keeps INTERNAL out on other platforms.
    ''' </summary>
    Friend Function GetIFModelList() As ZW_ConstantsEnums.ZwaveInterfaceModel()
        Dim rList As New List(Of ZW_ConstantsEnums.ZwaveInterfaceModel)
        Dim CI As clsZW_IFace = Nothing
        Dim z As ZW_ConstantsEnums.ZwaveInterfaceModel
        Try
            rList.Add(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
            If IsLinux Then rList.Add(ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL)
            rList.Add(ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET)
            rList.Add(ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB)
            rList.Add(ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB)
            For Each z In [Enum].GetValues(GetType(ZW_ConstantsEnums.ZwaveInterfaceModel))
                If (z = ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE) Or (z = ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL) Or (z = ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET) Or (z = ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB) Or (z = ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB) Then
                    'already added at top
                Else
                    Try
                        rList.Add(z)
                    Catch ex As Exception
                    End Try
                End If
            Next
        Catch ex As Exception

        End Try

        Return rList.ToArray
    End Function

    ''' <summary>
    ''' Turns a meter scale given as a support bitmask bit into the scale number used in reports,
    ''' e.g. electric bit &amp;H8 with ccver 2 gives 3. With ccver 1 the value is already a scale
    ''' number and only 0 is known (0 to 2 for water). Any other bit, value or meter type gives
    ''' &amp;HF.
    ''' </summary>
    Friend Function Convert_Meter_Support_to_Report(MT As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, MS As Byte, ccver As Byte) As Byte

        Select Case MT
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                If ccver = 1 Then
                    Select Case MS
                        Case &H0 : Return &H0
                        Case Else : Return &HF 'reserved
                    End Select
                Else
                    Select Case MS
                        Case &H1 : Return &H0
                        Case &H2 : Return &H1
                        Case &H4 : Return &H2
                        Case &H8 : Return &H3
                        Case &H10 : Return &H4
                        Case &H20 : Return &H5
                        Case &H40 : Return &H6
                        Case Else : Return &HF 'reserved
                    End Select
                End If
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                If ccver = 1 Then
                    Select Case MS
                        Case &H0 : Return &H0
                        Case Else : Return &HF 'reserved
                    End Select
                Else
                    Select Case MS
                        Case &H1 : Return &H0
                        Case &H2 : Return &H1
                        Case &H4 : Return &H2
                        Case &H8 : Return &H3
                        Case Else : Return &HF 'reserved
                    End Select
                End If
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                If ccver = 1 Then
                    Select Case MS
                        Case &H0 : Return &H0
                        Case &H1 : Return &H1
                        Case &H2 : Return &H2
                        Case Else : Return &HF 'reserved
                    End Select
                Else
                    Select Case MS
                        Case &H1 : Return &H0
                        Case &H2 : Return &H1
                        Case &H4 : Return &H2
                        Case &H8 : Return &H3
                        Case Else : Return &HF 'reserved
                    End Select
                End If
        End Select

        Return &HF
    End Function

    ''' <summary>
    ''' Inverse of the ccver 2 mapping above: scale number n becomes bit 1 &lt;&lt; n, e.g. water
    ''' scale 3 gives &amp;H8. Numbers past each meter's range and unknown meter types give 0,
    ''' meaning no bit set.
    ''' </summary>
    Friend Function Convert_Meter_Report_to_Support(MT As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, MR As Byte) As Byte
        Select Case MT
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                Select Case MR
                    Case &H0 : Return &H1
                    Case &H1 : Return &H2
                    Case &H2 : Return &H4
                    Case &H3 : Return &H8
                    Case &H4 : Return &H10
                    Case &H5 : Return &H20
                    Case &H6 : Return &H40
                    Case Else : Return &H0
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                Select Case MR
                    Case &H0 : Return &H1
                    Case &H1 : Return &H2
                    Case &H2 : Return &H4
                    Case &H3 : Return &H8
                    Case Else : Return &H0
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                Select Case MR
                    Case &H0 : Return &H1
                    Case &H1 : Return &H2
                    Case &H2 : Return &H4
                    Case &H3 : Return &H8
                    Case Else : Return &H0
                End Select
        End Select
        Return &H0
    End Function

    ''' <summary>
    ''' Stops at the first zero byte, as for a null-terminated field, e.g. bytes 65, 66, 0, 67 give
    ''' "AB"; with no zero byte the whole array is converted.
    ''' </summary>
    Friend Function ByteArrayToStringUpToNull(byte_arr() As Byte) As String
        Dim ret As String = ""
        Dim i As Integer
        For i = 0 To byte_arr.Length - 1
            If byte_arr(i) = &H0 Then Exit For
            ret = ret & Chr(byte_arr(i))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Reports the version of the assembly that holds this code.
    ''' </summary>
    Public Function PluginVersion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

	''' <summary>
	''' Hex adds no leading zero, so each byte is padded to two digits: 10 becomes "0A", with
	''' letters in upper case.
	''' </summary>
	Public Function EncodeHex(ByRef bte As Byte()) As String
		Dim s As New System.Text.StringBuilder
		Dim cv As String
		For x As Integer = 0 To bte.Length - 1
			cv = Hex(bte(x))
			s.Append(cv.PadLeft(2, "0"c))
		Next
		Return s.ToString
	End Function

	''' <summary>
	''' Reads two hex digits at a time from one-based positions 1, 3, 5 and on, e.g. "0AFF" gives
	''' two bytes, 10 and 255. The text length is expected to be even.
	''' </summary>
	Public Function DecodeHex(ByRef txt As String) As Byte()
		Dim b(CInt((Len(txt) - 2) / 2)) As Byte
		For y As Integer = 1 To Len(txt) - 1 Step 2
			b(CInt((y - 1) / 2)) = Convert.ToByte(Mid(txt, y, 2), 16)
		Next
		Return b
	End Function

	''' <summary>
	''' Returns the system's serial port names and, on Linux, adds any of /dev/ttyACM0 to
	''' /dev/ttyACM9 that exist but were not listed, growing the array by one each time. If
	''' GetPortNames throws, the initial one-element array holding Nothing is returned.
	''' </summary>
	Public Function GetPortNamesWrapper() As String()
		Dim rt(0) As String
		Try
			rt = IO.Ports.SerialPort.GetPortNames
			If IsLinux Then
				Dim x As Integer = 0
				Dim ps As String
				Do
					ps = "/dev/ttyACM" & x.ToString
					If (IO.File.Exists(ps)) And (Not (rt.Contains(ps))) Then
						ReDim Preserve rt(rt.Length)
						rt(rt.Length - 1) = ps
					End If
					x += 1
				Loop Until x > 9
			End If
		Catch ex As Exception

		End Try
		Return rt
	End Function

End Module
End Namespace
