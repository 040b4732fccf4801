' Implements the controller's side of the Z-Wave Association Group Information and Association
' command classes. It answers nodes that query the controller's own groups with fixed, mostly
' empty reports and group names. It also queries nodes for their group command lists, group counts
' and group profiles, storing the results in per-endpoint AGI tables, and sends association
' removals. Every frame goes through mvarAPI.MASTER_Send_Data: replies to incoming requests copy
' the CRC16 and security flags of the received frame, while outgoing queries and removals use
' neither. Data is tied either to a clsZWaveDevice, whose association store is updated and saved
' through DoDBConfigItem, or to a clsDevicesInfo, whose store is updated in memory only; failures
' come back as False, Nothing or 0 rather than being thrown.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports System.Collections.Generic
Imports System.Text
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Threading.Thread

Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Command_Classes = Zensys.ZWave.CommandClasses.Types

Imports HSPI_ZWave.Class_NoObfuscation '- Friend access class
Imports HSPI_ZWave.ZW_ConstantsEnums '- Z-Wave Protocol values Constants & Enums
Imports System.Web

Namespace HSPI_ZWave
Partial Friend Class ZWApplication


#Region "Message Processing ASSOCIATION_GRP_INFO"
	'Handles when the node is requestion Association group info.  We need to respond with None but if we have some, we can return a NAME for the group.
	'V3
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_REPORT(ByVal DestID As Byte, ByVal bteIN() As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		' Returns True only when every report built here was sent. The frame must be a group info
		' request with flags in byte 2 and a group ID in byte 3, so shorter or mismatched frames
		' are refused before anything is sent.
		If ZWave_Utils.InvalidNode(DestID) Then Return False
		'3 through 63 bytes in
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 4 Then Return False
		If bteIN(0) <> Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO Then Return False
		If bteIN(1) <> ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_GET Then Return False

		Dim ptr As Integer = 3
		Dim bMoreFollows As Boolean
		Dim bDynamicInfo As Boolean
		Dim GroupCount As Byte
		Dim bteOUT() As Byte = Nothing
		Dim bteDUMMY() As Byte = Nothing
		Dim bteGroupID As Byte
		' The reply mirrors how the request arrived: a CRC16 frame sets TxSecrityOptions to CRC16
		' and a secure frame sets TxCRCType to Secure. They are passed to MASTER_Send_Data in type
		' order, security value first, and stay Undefined when ReceiveFlags is Nothing.
		Dim TxSecrityOptions As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
		Dim TxCRCType As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
		If Not ReceiveFlags Is Nothing Then
			If ReceiveFlags.IsCRC16() Then TxSecrityOptions = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
			If ReceiveFlags.IsSecurity() Then TxCRCType = ZW_ConstantsEnums.ZWSecureTrans.Secure
		End If
		Try
			bteGroupID = bteIN(3)

			' Bit 0x40 of the flags byte selects between a single report for the requested group
			' and a full listing of groups 1 to 32.
			bDynamicInfo = ((bteIN(2) And &H40) = &H40)
			bMoreFollows = ((bteIN(2) And &H80) = &H80)

			If bDynamicInfo = False Then
				' Ten bytes: the three-byte header with a group count of 1, followed by one 7-byte
				' entry that carries the group ID in its first and fourth bytes and zeros
				' elsewhere.
				ReDim bteOUT(9)
				bteOUT(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO
				bteOUT(1) = ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT
				bteOUT(2) = &H1		'Group count
				bteOUT(3) = bteGroupID
				bteOUT(4) = 0
				bteOUT(5) = 0
				bteOUT(6) = bteGroupID
				bteOUT(7) = 0
				bteOUT(8) = 0
				bteOUT(9) = 0
				If Not mvarAPI.MASTER_Send_Data(DestID, -1, bteOUT, False, Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, bteDUMMY, False, TxCRCType, TxSecrityOptions, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
					Return False
				End If
				Return True

			Else
				'We will be returning 8 reports of 4 groups each to say there is no info
				Dim bMoreFollowsLoop As Boolean = True
				' Eight reports of four entries cover groups 1 to 32; each frame is 3 header bytes
				' plus 4 × 7 = 28 entry bytes, hence the 31-byte array.
				For GroupCount = 0 To 7
					bteOUT = New Byte(30) {}
					bteOUT(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO
					bteOUT(1) = ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT
					bteOUT(2) = &H4		'NO dynamic group data, 4 groups in this report.
					' The flags byte becomes 0x84: a count of 4 in the low bits with bit 0x80 set.
					bteOUT(2) = bteOUT(2) Or &H80	'More to follow
					Dim iLoop As Byte
					For iLoop = 0 To 3		'4 times
						' Example: the third report (GroupCount 2) with iLoop 3 gives group 2 × 4
						' + 3 + 1 = 12, written at offsets 24 and 27.
						bteGroupID = GroupCount * 4 + iLoop + 1		'Go thru all groups
						bteOUT(3 + iLoop * 7) = bteGroupID
						bteOUT(4 + iLoop * 7) = 0
						bteOUT(5 + iLoop * 7) = 0
						bteOUT(6 + iLoop * 7) = bteGroupID
						bteOUT(7 + iLoop * 7) = 0
						bteOUT(8 + iLoop * 7) = 0
						bteOUT(9 + iLoop * 7) = 0
					Next

					If Not mvarAPI.MASTER_Send_Data(DestID, -1, bteOUT, False, Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, bteDUMMY, False, TxCRCType, TxSecrityOptions, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
						' A failed send only marks the overall result as False; the remaining
						' reports are still attempted.
						bMoreFollowsLoop = False
					Else
						' DoWait(200) separates consecutive reports, and no wait follows the
						' eighth.
						If GroupCount < 7 Then DoWait(200)
					End If

				Next
				' True only if all eight sends succeeded.
				Return bMoreFollowsLoop
			End If

		Catch ex As Exception
			LogError("Exception processing ASSOCIATION_GROUP_INFO_REPORT for node " & DestID.ToString & ", Ex=" & ex.Message)
			Return False
		End Try
	End Function

	'Allows us to request the association command list for a given AGI group; which we can later use for 'custom' associations in the future
	'V3
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET(ByRef obj As Object, ByVal GroupID As Byte, ByVal EP As Byte) As Boolean
		' Accepts either a clsZWaveDevice or a clsDevicesInfo, asks the node for the commands in
		' one group on endpoint EP, and adds them to the AGI table for that endpoint and group. It
		' returns True also when the node reports an empty list.
		If obj Is Nothing Then Return False
		'3 through 63 bytes in
		Dim Node_ID As Byte
		Dim zd As clsZWaveDevice = Nothing
		Dim zdParent As clsZWaveDevice = Nothing
		Dim DevicesInfo As clsDevicesInfo = Nothing

		Dim bteReturn() As Byte

		Try
			' For a device object, the node ID comes from the root device (the object itself if
			' PARENT, else GetParent()). zdParent keeps the object as passed, and the table is
			' later read from and saved through it. A missing parent throws and lands in the Catch
			' below.
			If TypeOf obj Is HSPI_ZWave.clsZWaveDevice Then
				zdParent = CType(obj, clsZWaveDevice)
				If zdParent Is Nothing Then Return False
				If zdParent.PARENT Then
					zd = zdParent
				Else
					zd = zdParent.GetParent()
				End If
				Node_ID = zd.Node_ID
				If zd.ZWData Is Nothing Then Return False
			ElseIf TypeOf obj Is HSPI_ZWave.clsDevicesInfo Then
				DevicesInfo = CType(obj, clsDevicesInfo)
				If DevicesInfo Is Nothing Then Return False
				Node_ID = DevicesInfo.Node_ID
			Else
				Return False
			End If
		Catch
			Return False
		End Try

		If InvalidNode(Node_ID) Then Return False

		bteReturn = Nothing
		Try
			'Get the Command List for an AGI Group via the Rersionized call and save

			bteReturn = ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET_Real(Node_ID, GroupID, EP)

			' Nothing here covers a failed send, a short reply or a report for another group.
			If bteReturn Is Nothing Then Return False

			' Byte 3 of the report is the length in bytes of the command list, which starts at
			' byte 4.
			Dim GroupCommands As Byte = bteReturn(3)
			Dim ptr As Integer = 4

			If GroupCommands < 1 Then Return True

			' Example: a list length of 4 needs at least 7 bytes here; an entry that still runs
			' past the end of the frame throws in the parse loop and is caught there.
			If bteReturn.Length < (GroupCommands + 3) Then Return False

			'We can have no more than 63 total specified Commands
			Dim AGITable As clsAssInformationV3.clsAGITable = Nothing
			If Not zdParent Is Nothing Then
				' New entries are added to whatever table is already stored for this endpoint and
				' group; a fresh table is made only when none exists.
				AGITable = zdParent.ZWRoot.Associations.AGIEndPoint(EP, GroupID)
				If AGITable Is Nothing Then AGITable = New clsAssInformationV3.clsAGITable(GroupID)
			ElseIf Not DevicesInfo Is Nothing Then
				AGITable = DevicesInfo.Associations.AGIEndPoint(EP, GroupID)
				If AGITable Is Nothing Then AGITable = New clsAssInformationV3.clsAGITable(GroupID)
			End If

			If AGITable Is Nothing Then Return False

			Try

				Dim AGICCC As AssInfoCCCs
				Dim thisB As Byte
				' The loop ends once ptr reaches the list length plus 3. For example, a 4-byte
				' list of two basic entries moves ptr 4, 6, 8 and stops because 8 ≥ 7. The loop
				' always parses at least one entry, which is why an empty list returned earlier.
				Do
					Dim bPartResult As Boolean
					AGICCC = Nothing
					thisB = bteReturn(ptr)
					' Each entry is classified by its first byte: 0x20 to 0xEE is a two-byte entry
					' (class, command), and 0xF1 to 0xFF is a three-byte extended entry. Any other
					' value aborts the whole parse, and nothing is stored.
					bPartResult = (thisB >= &H20) AndAlso (thisB <= &HEE)
					If bPartResult Then
						'Basic CCC
						AGICCC.CC = bteReturn(ptr)
						AGICCC.Command = bteReturn(ptr + 1)
						AGITable.AddCCC(AGICCC)
						ptr += 2
					Else
						bPartResult = (thisB >= &HF1) AndAlso (thisB <= &HFF)
						If bPartResult Then
							'Extended CCC
							AGICCC.CCExtended = bteReturn(ptr)
							AGICCC.CC = bteReturn(ptr + 1)
							AGICCC.Command = bteReturn(ptr + 2)
							AGITable.AddCCC(AGICCC)
							ptr += 3
						Else
							'NO MATCH!
							LogDebug("Error processing node info commands for node " & Node_ID.ToString & ", Group " & GroupID.ToString & ", data=" & ZWaveAPI.Debug_Frame(bteReturn) & " with PTR at " & ptr.ToString & " a valid CC was not found.")
							Return False
						End If
					End If
				Loop Until ptr >= (GroupCommands + 3)

			Catch ex As Exception
				LogDebug("Exception processing node info commands for node " & Node_ID.ToString & ", Group " & GroupID.ToString & ", data=" & ZWaveAPI.Debug_Frame(bteReturn) & " :=" & ex.Message)
				Return False
			End Try

			'save returned AGI commands
			If Not zdParent Is Nothing Then
				' Only the device path is written to the database; a clsDevicesInfo keeps the
				' table in memory.
				zdParent.ZWRoot.Associations.AGIEndPoint(EP, GroupID) = AGITable
				DoDBConfigItem(DBDoWhat.SaveZWDevice, zdParent, zdParent.dvRef)
			ElseIf Not DevicesInfo Is Nothing Then
				DevicesInfo.Associations.AGIEndPoint(EP, GroupID) = AGITable
			End If

			Return True
		Catch ex As Exception
			LogError("Exception in ASSOCIATION GROUP INFO COMMAND LIST GET for Node " & Node_ID.ToString & ", Group=" & GroupID.ToString & ", Ex=" & ex.Message)
			Return False
		End Try
	End Function

	'This is the raw SEND/RECEIVE for the above ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET standard
	Public Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_GET_Real(ByVal Node_ID As Byte, ByVal GroupID As Byte, ByVal EP As Byte) As Byte()
		' Sends the command list request to Node_ID and waits for the matching report. It returns
		' the raw frame, or Nothing on a failed send, a short reply or a mismatch.
		If InvalidNode(Node_ID) Then Return Nothing

		Try
			Dim bteOut(3) As Byte
			Dim bteReturn() As Byte = Nothing

			bteOut(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO
			bteOut(1) = ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_COMMAND_LIST_GET
			bteOut(2) = &H80
			bteOut(3) = GroupID

			' EP 0 maps to -1, the destination value used throughout this file for the node itself
			' rather than an endpoint.
			Dim dest_ep As Integer = IIf(EP < 1, -1, EP)

			' The True argument and the expected report command make the call wait for the reply,
			' which arrives in bteReturn; no security or CRC16 is requested.
			If Not mvarAPI.MASTER_Send_Data(Node_ID, dest_ep, bteOut, True, Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO, New Byte() {ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_COMMAND_LIST_REPORT}, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				Return Nothing
			End If
			If bteReturn Is Nothing Then Return Nothing
			If bteReturn.Length < 5 Then Return Nothing
			If bteReturn(0) <> Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO Then Return Nothing
			If bteReturn(1) <> ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_COMMAND_LIST_REPORT Then Return Nothing
			' Byte 2 must echo the requested group, so a report for some other group is rejected.
			If bteReturn(2) <> GroupID Then Return Nothing

			Return bteReturn
		Catch ex As Exception
			If gDebugLog Then LogDebug("Error processing association group info command list for node " & Node_ID.ToString & " group " & GroupID.ToString & ": " & ex.Message)
			Return Nothing
		End Try

	End Function

	'Call to send a report of the Assoc Group Commands for the specific group
	'V3
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_REPORT(ByVal DestID As Byte, ByVal GroupID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		' Answers a command list request for GroupID with a four-byte report whose list length is
		' zero, sent with the same transport as the request.
		If InvalidNode(DestID) Then Return False
		Dim bteOUT(3) As Byte
		Dim bteDUMMY() As Byte = Nothing
		Dim TxSecrityOptions As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
		Dim TxCRCType As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
		If Not ReceiveFlags Is Nothing Then
			If ReceiveFlags.IsCRC16() Then TxSecrityOptions = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
			If ReceiveFlags.IsSecurity() Then TxCRCType = ZW_ConstantsEnums.ZWSecureTrans.Secure
		End If
		Try

			bteOUT(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO
			bteOUT(1) = ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_COMMAND_LIST_REPORT
			bteOUT(2) = GroupID

			'This COULD be a command that we support for the specific GROUP, but just report NONE for now
			bteOUT(3) = &H0
			If Not mvarAPI.MASTER_Send_Data(DestID, -1, bteOUT, False, Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, bteDUMMY, False, TxCRCType, TxSecrityOptions, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				Return False
			End If

			Return True
		Catch ex As Exception
			If gDebugLog Then LogDebug("Error in ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_REPORT sending to node " & DestID.ToString & ", Ex=" & ex.Message)
			Return False
		End Try
	End Function

	'Handles incoming report of ASSOCIATION GROUP INFO for a node.
	'V3
	Friend Function Handle_ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_REPORT(ByRef obj As Object, ByVal EP As Byte, ByVal bteIN() As Byte) As Boolean
		' At least 10 bytes are needed: the three-byte header plus one 7-byte group entry.
		If obj Is Nothing Then Return False
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 10 Then Return False
		If bteIN(0) <> Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO Then Return False
		If bteIN(1) <> ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT Then Return False

		'3 through 63 bytes in
		Dim Node_ID As Byte
		Dim zd As clsZWaveDevice = Nothing
		Dim zdParent As clsZWaveDevice = Nothing
		Dim DevicesInfo As clsDevicesInfo = Nothing

		Try
			If TypeOf obj Is HSPI_ZWave.clsZWaveDevice Then
				zdParent = CType(obj, clsZWaveDevice)
				If zdParent Is Nothing Then Return False
				If zdParent.PARENT Then
					zd = zdParent
				Else
					zd = zdParent.GetParent()
				End If
				Node_ID = zd.Node_ID
				If zd.ZWData Is Nothing Then Return False
			ElseIf TypeOf obj Is HSPI_ZWave.clsDevicesInfo Then
				DevicesInfo = CType(obj, clsDevicesInfo)
				If DevicesInfo Is Nothing Then Return False
				Node_ID = DevicesInfo.Node_ID
			Else
				Return False
			End If
		Catch
			Return False
		End Try

		If InvalidNode(Node_ID) Then Return False

		Dim GroupCount As Byte = 0
		Dim ptr As Integer = 3

		Try

			' The low six bits of byte 2 give the number of entries; bits 0x40 and 0x80 are
			' decoded here as more-follows and dynamic.
			GroupCount = bteIN(2) And &H3F
			If GroupCount = 0 Then
				If gDebugLog Then LogDebug("Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT: Group Count is Zero")
				Return False
			End If
			Dim bMoreFollows As Boolean = ((bteIN(2) And &H40) = &H40)
			Dim bDynamicInfo As Boolean = ((bteIN(2) And &H80) = &H80)

			' Example: 4 entries need 28 bytes after the header, so a 31-byte frame passes and a
			' 30-byte one is refused.
			If (GroupCount * 7) > (bteIN.Length - 3) Then
				If gDebugLog Then LogDebug("Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT: Group Count is " & GroupCount.ToString & ", bteIN Length(-3)=" & (bteIN.Length - 3).ToString)
				Return False
			End If

			' From here on, GroupCount is reused as a running entry number for the log messages.
			GroupCount = 0

			' The loop visits every 7-byte slot from byte 3 to the end of the frame, not only the
			' declared count. A slot that reads past the end throws inside the inner Try, which
			' logs it and moves to the next slot.
			For ptr = 3 To bteIN.Length Step 7
				GroupCount += 1

				Try
					Dim bteGROUP As Byte = bteIN(ptr)

					' Group ID 0 is not a valid group, so the entry is logged and skipped.
					If bteGROUP = 0 Then
						If gDebugLog Then LogDebug("Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT: Invalid GroupID on Group Info #" & GroupCount.ToString)

						Continue For
					End If
					' The profile is taken from the third and fourth bytes of each 7-byte entry.
					Dim MSB As Byte = bteIN(ptr + 2)
					Dim LSB As Byte = bteIN(ptr + 3)

					' For a device, each entry updates the table for EP and the group, keeping any
					' command list already stored there, and saves the device to the database once
					' per entry. A clsDevicesInfo is updated in memory only.
					If Not zdParent Is Nothing Then
						Dim bAssTable = zdParent.ZWRoot.Associations.AGIEndPoint(EP, bteGROUP)
						If bAssTable Is Nothing Then bAssTable = New clsAssInformationV3.clsAGITable(bteGROUP)
						bAssTable.GIProfile_LSB = LSB
						bAssTable.GIProfile_MSB = MSB
						zdParent.ZWRoot.Associations.AGIEndPoint(EP, bteGROUP) = bAssTable
						DoDBConfigItem(DBDoWhat.SaveZWDevice, zdParent, zdParent.dvRef)
					Else
						Dim bAssTable = DevicesInfo.ZWRoot.Associations.AGIEndPoint(EP, bteGROUP)
						If bAssTable Is Nothing Then bAssTable = New clsAssInformationV3.clsAGITable(bteGROUP)
						bAssTable.GIProfile_LSB = LSB
						bAssTable.GIProfile_MSB = MSB
						DevicesInfo.Associations.AGIEndPoint(EP, bteGROUP) = bAssTable
					End If

				Catch ex As Exception
					If gDebugLog Then LogDebug("Exception Handling ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_INFO_REPORT for GC=" & GroupCount.ToString & " : " & ex.Message)
				End Try

			Next

			Return True
		Catch ex As Exception
			LogError("Exception Handling ASSOCIATION_GROUP_INFO_REPORT for node " & Node_ID.ToString & ", Ex=" & ex.Message)
			Return False
		End Try

	End Function

	'Call to send a report for ASSOCIATION GRP INFO GROUP NAME
	'V3
	Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_REPORT(ByVal GroupID As Byte, ByVal DestID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		' Group 0 is refused. The name is chosen from GroupID alone, not from any stored
		' association data.
		If GroupID < 1 Then Return False
		If InvalidNode(DestID) Then Return False

		Dim sEndPointName As String = ""
		Dim bteEndPointName() As Byte
		Dim bteDUMMY() As Byte = Nothing
		Dim TxSecrityOptions As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
		Dim TxCRCType As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
		If Not ReceiveFlags Is Nothing Then
			If ReceiveFlags.IsCRC16() Then TxSecrityOptions = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
			If ReceiveFlags.IsSecurity() Then TxCRCType = ZW_ConstantsEnums.ZWSecureTrans.Secure
		End If
		Try
			'Constructing a return response

			Select Case GroupID
				' Example: group 1 is "Lifeline", group 5 is "General:Group 05" and group 40 is
				' "Unknown 40"; the two-digit format pads single digits.
				Case 1
					sEndPointName = "Lifeline"
				Case 2 To 32
					sEndPointName = "General:Group " & GroupID.ToString("00")
				Case Else
					sEndPointName = "Unknown " & GroupID.ToString("00")
			End Select


			bteEndPointName = System.Text.Encoding.UTF8.GetBytes(sEndPointName)

			' The upper bound of length + 3 gives 4 header bytes plus the name. For "General:Group
			' 05" that is 16 name bytes in a 20-byte frame, with byte 3 holding 16.
			Dim bteReportResponseGroupName(bteEndPointName.Length + 3) As Byte

			bteReportResponseGroupName(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO
			bteReportResponseGroupName(1) = ZW_ASSOCIATION_GRP_INFO.ASSOCIATION_GROUP_NAME_REPORT
			bteReportResponseGroupName(2) = GroupID
			bteReportResponseGroupName(3) = Convert.ToByte(bteEndPointName.Length)
			Array.Copy(bteEndPointName, 0, bteReportResponseGroupName, 4, bteEndPointName.Length)

			'Send the report for the group name string.
			If Not mvarAPI.MASTER_Send_Data(DestID, -1, bteReportResponseGroupName, False, Command_Classes.COMMAND_CLASS_ASSOCIATION_GRP_INFO, Nothing, bteDUMMY, False, TxCRCType, TxSecrityOptions, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				Return False
			End If

			Return True

		Catch ex As Exception
			LogError("Exception returning group information group name report to node " & DestID.ToString & " for group " & GroupID.ToString & ", Ex=" & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Accepts any frame and always returns False.
	''' </summary>
	Friend Shared Function Handle_ASSOCIATION_GRP_INFO_SOMETHING(ByVal bteIN() As Byte) As Boolean
		Return False
	End Function
#End Region

#Region "Message Processing ASSOCIATION"
	''' <summary>
	''' Answers a specific-group request with a three-byte report naming group 0, using the
	''' request's CRC16 and security settings. A failed send is logged as a warning and returns
	''' False.
	''' </summary>
	Friend Function ASSOCIATION_ASSOCIATION_SPECIFIC_GROUP_REPORT(ByVal ToNode As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

		Try
			'Max Size is 63 bytes

			Dim TxSecrityOptions As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
			Dim TxCRCType As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
			If Not ReceiveFlags Is Nothing Then
				If ReceiveFlags.IsCRC16() Then TxSecrityOptions = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
				If ReceiveFlags.IsSecurity() Then TxCRCType = ZW_ConstantsEnums.ZWSecureTrans.Secure
			End If

			If InvalidNode(ToNode) Then Return False

			Dim bteReportResponseGroup(2) As Byte
			Dim bteDUMMY() As Byte = Nothing

			bteReportResponseGroup(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION
			bteReportResponseGroup(1) = ZW_ASSOCIATION.ASSOCIATION_SPECIFIC_GROUP_REPORT
			bteReportResponseGroup(2) = &H0	  'Provider does not currently support, sending ZERO

			'Send the report for the specific group
			If Not mvarAPI.MASTER_Send_Data(ToNode, -1, bteReportResponseGroup, False, Command_Classes.COMMAND_CLASS_ASSOCIATION, Nothing, bteDUMMY, False, TxCRCType, TxSecrityOptions, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				LogWarning(mvarAPI.gFriendlyName & ": Received ASSOCIATION SPECIFIC GROUP GET, but the response failed to be sent to " & ToNode.ToString)
				Return False
			End If

			Return True

		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Asks Node_ID how many association groups it has and returns the count from byte 2 of the
	''' report. It uses the multi-channel association class when MCA is set and the plain class
	''' otherwise. Every failure returns 0, so a result of 0 does not distinguish a failure from a
	''' node with no groups.
	''' </summary>
	Private Function ASSOCIATION_ASSOCIATION_GROUPINGS_GET(ByVal Node_ID As Byte, ByVal MCA As Boolean, ByVal [Priority] As Boolean) As Byte
		Dim bteOut(1) As Byte
		Dim bteReturn() As Byte = Nothing
		Dim ErrString As String = ""
		Dim Err As Boolean = False

		If InvalidNode(Node_ID) Then Return 0

		'--------------------------------------------------------------
		'Get the NUMBER OF GROUPS from this node using Association Command Class
		'bteReturn(2) contains the NUMBER OF GROUPS

		'MCA = Multi Chanel Association

		Try

			Dim bteOutCmd As Byte = IIf(MCA, Command_Classes.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION, Command_Classes.COMMAND_CLASS_ASSOCIATION)
			Dim bteOutGET As Byte = IIf(MCA, ZW_MULTI_CHANNEL_ASSOCIATION.MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET, ZW_ASSOCIATION.ASSOCIATION_GROUPINGS_GET)
			Dim bteOutExpect As Byte = IIf(MCA, ZW_MULTI_CHANNEL_ASSOCIATION.MULTI_CHANNEL_ASSOCIATION_GROUPINGS_REPORT, ZW_ASSOCIATION.ASSOCIATION_GROUPINGS_REPORT)

			'Max Size 3 Bytes
			bteOut(0) = bteOutCmd
			bteOut(1) = bteOutGET

			Try
				' Priority is passed straight through to the send, and the call waits for the
				' matching groupings report.
				If Not mvarAPI.MASTER_Send_Data(Node_ID, -1, bteOut, True, bteOutCmd, New Byte() {bteOutExpect}, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, [Priority], False) Then
					Err = True
				End If
				If bteReturn Is Nothing Then
					Err = True
				Else
					' A five-byte reply that reads as the text ERROR is treated as a failure, the
					' same as no reply.
					If bteReturn.Length = 5 And System.Text.Encoding.Default.GetString(bteReturn) = "ERROR" Then
						Err = True
					End If
				End If
			Catch
				Err = True
			End Try

			If Err = True Then
				Return 0
			End If

			' A reply of two bytes or fewer has no count and falls through to 0.
			If bteReturn.Length > 2 Then
				Return bteReturn(2)
			End If

		Catch
			Return 0
		End Try

		Return 0

	End Function

	''' <summary>
	''' Sends an association remove to the root node of zdFrom and reports the outcome in Result,
	''' which stays "(Unknown)" only if the thread is aborted. Group 0 stands for all groups and
	''' needs association version 2 on the node.
	''' </summary>
	Friend Function ASSOCIATION_ASSOCIATION_REMOVE(ByRef zdFrom As clsZWaveDevice, ByVal group As Byte, ByVal RemoveNodes() As Byte, ByRef Result As String) As Boolean
		Result = "(Unknown)"
		If zdFrom Is Nothing Then
			Result = "Error, device to remove associations from is NOTHING"
			Return False
		End If
		If zdFrom.ZWData Is Nothing Then
			Result = "Error, device to remove associations from has DATA that is NOTHING"
			Return False
		End If
		Dim zdParent As clsZWaveDevice = Nothing
		If zdFrom.PARENT Then
			zdParent = zdFrom
		Else
			zdParent = zdFrom.GetParent()
		End If
		If zdParent Is Nothing Then
			Result = "Error, could not find the parent device for the device to remove associations from."
			Return False
		End If

		Dim bteOut() As Byte

		Dim ErrString As String = ""
		Dim bteReturn() As Byte = Nothing

		Dim NodesOK As New List(Of Byte)
		Dim NodeList As String = ""

		Try

			' The root node must list either the multi-channel or the plain association class, or
			' nothing is sent.
			If zdParent.ZWRoot.CheckClass(Command_Classes.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) _
				Or zdParent.ZWRoot.CheckClass(Command_Classes.COMMAND_CLASS_ASSOCIATION) Then
				'Supported - no messages
			Else
				Result = Util.DeviceName(zdFrom) & " does not support associations, so node cannot be removed."
				LogWarning(Result)
				Return False
			End If

			' Zero entries in RemoveNodes are dropped. Example: {0, 5, 7} leaves NodesOK = {5, 7}
			' and NodeList "5, 7".
			If (Not RemoveNodes Is Nothing) AndAlso (RemoveNodes.Length > 0) Then
				For Each NodeRem As Byte In RemoveNodes
					If NodeRem > 0 Then
						If NodesOK.Count = 0 Then
							NodeList = NodeRem.ToString
						Else
							NodeList = NodeList & ", " & NodeRem.ToString
						End If
						NodesOK.Add(NodeRem)
					End If
				Next
			End If

			' With no nodes, the frame is just class, command and group. In both branches, group 0
			' requires association version 2 or later on zdFrom's node; otherwise nothing is sent.
			If NodesOK.Count = 0 Then
				If group = 0 Then
					If mvarAPI.MyNetwork().CCVersion(zdFrom.Node_ID, Command_Classes.COMMAND_CLASS_ASSOCIATION) < 2 Then
						Result = Util.DeviceName(zdFrom) & " does not appear to support Version 2 of association and cannot have all nodes in all groups cleared in one command."
						LogWarning(Result)
						Return False
					End If
				End If
				'ASSOCIATION_REMOVE
				'1 byte - Group ID Number
				'0 or More bytes - array of node numbers to be removed from this group.
				ReDim bteOut(2)
				bteOut(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION
				bteOut(1) = ZW_ASSOCIATION.ASSOCIATION_REMOVE
				bteOut(2) = group
				'REMOVE ALL associations from ALL groups
			Else
				If group = 0 Then
					If mvarAPI.MyNetwork().CCVersion(zdFrom.Node_ID, Command_Classes.COMMAND_CLASS_ASSOCIATION) < 2 Then
						Result = Util.DeviceName(zdFrom) & " does not appear to support Version 2 of association and cannot have specific nodes in all groups cleared in one command."
						LogWarning(Result)
						Return False
					End If
				End If
				' Example: two nodes give an upper bound of 4, so the frame is class, command,
				' group, 5, 7.
				ReDim bteOut((NodesOK.Count + 2))
				bteOut(0) = Command_Classes.COMMAND_CLASS_ASSOCIATION
				bteOut(1) = ZW_ASSOCIATION.ASSOCIATION_REMOVE
				bteOut(2) = group
				For NIC As Integer = 3 To (NodesOK.Count + 2)
					bteOut(NIC) = NodesOK(NIC - 3)
				Next
				'REMOVE specific node from ALL groups
			End If

			' The False argument means no reply is awaited, so bteReturn is not examined
			' afterwards; True below reflects only a successful send.
			If Not mvarAPI.MASTER_Send_Data(zdParent.Node_ID, -1, bteOut, False, CType(0, Command_Classes), Nothing, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				Result = "Removing Association failed"
				Return False
			End If
			If NodesOK.Count = 0 Then
				'All nodes should be removed from all groups
				If group > 0 Then
					Result = "All associations have been removed from " & Util.DeviceName(zdFrom) & " group " & group.ToString
				Else
					Result = "All associations have been removed from " & Util.DeviceName(zdFrom)
				End If
			Else
				'Some specific node removed from all groups
				If group > 0 Then
					Result = "Association to node(s) " & NodeList & " on group " & group.ToString & " were removed from " & Util.DeviceName(zdFrom)
				Else
					Result = "Association to node(s) " & NodeList & " were removed from " & Util.DeviceName(zdFrom)
				End If
			End If
			Return True

		Catch ex As ThreadAbortException
			Return False
		Catch ex As Exception
			Result = "Removing Association failed" & ex.Message
			Return False
		End Try
	End Function
#End Region

End Class
End Namespace
