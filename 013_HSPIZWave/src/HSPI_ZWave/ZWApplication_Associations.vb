Imports System.Threading
Imports Scheduler
Imports System.Collections.Generic
Imports System.Linq
Imports System.Collections.Concurrent

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

	''' <summary>
	''' Reads every association group of a node into Assoc. Got_Assoc_Group_Limits is set True on
	''' every path that returns True; a Nothing Assoc returns False without touching it.
	''' </summary>
	Private Function XDS_Get_All_Associations_Real(ByRef Assoc As Class_NoObfuscation.clsAssInformationV3, ByRef Got_Assoc_Group_Limits As Boolean, ByVal Node_ID As Byte, ByVal MCA As Boolean, Optional ByVal Priority As Boolean = False, Optional ByVal zdp As clsZWaveDevice = Nothing, Optional ByVal Fibaro As Boolean = False) As Boolean

		Dim Got_E5_Error As Boolean
		Dim CurrentGroup As Byte
		Dim AssResults As ZW_ConstantsEnums.Get_Associations_Return
		Dim Is_Supported_Assoc_Group As Boolean
		Dim X As Integer
		Dim Detail As Class_NoObfuscation.clsAssInformation.clsAssDetail
		Dim entry As Class_NoObfuscation.AssNodeEnd

		Dim ControllerFunction As ControllerFunction = Nothing ' TEMP SOLUTION FOR DEBUG LOGGING 

		Util.LogDebug("Get_All_Associations, START, node=" & Node_ID.ToString, ControllerFunction, "")

		If Assoc Is Nothing Then Return False

		' If we haven't read and stored the 'Num_Ass_Groups_Reported' for this device, then
		'	read and store it using ASSOCIATION_ASSOCIATION_GROUPINGS_GET
		'	This call will also populate the 'Highest_Ass_Group' for the device...

		If Assoc.Num_Ass_Groups_Reported < 1 Then
			' A Minimote is given one group without being queried. A count that is already stored
			' is reused.
			If zdp IsNot Nothing AndAlso clsZwave.IsAeonMinimote(zdp) Then
				Assoc.Num_Ass_Groups_Reported = 1
			Else
				Assoc.Num_Ass_Groups_Reported = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(Node_ID, MCA, Priority)
			End If
			' A node reporting no groups fails here, before Assoc is cleared.
			If Assoc.Num_Ass_Groups_Reported < 1 Then
				Got_Assoc_Group_Limits = False
				Util.LogDebug("Get_All_Associations, EXIT-1 node=" & Node_ID.ToString, ControllerFunction, "")
				Return False ' not success
			End If
			'28 Jan 2012
			If Fibaro AndAlso MCA Then
				' special case
				Dim ALLnum_Ass_Groups_Reported As Byte = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(Node_ID, False, Priority)
				' Keeps the larger of the multi-channel and plain counts.
				If ALLnum_Ass_Groups_Reported > 0 AndAlso ALLnum_Ass_Groups_Reported > Assoc.Num_Ass_Groups_Reported Then
					Assoc.Num_Ass_Groups_Reported = ALLnum_Ass_Groups_Reported
				End If
			End If
			If zdp IsNot Nothing AndAlso zdp.ZWData IsNot Nothing Then
				zdp.ZWRoot.Associations.Num_Ass_Groups_Reported = Assoc.Num_Ass_Groups_Reported
			End If

		End If
		' Cleared only after the count is settled, so every group is rebuilt from the replies
		' below.
		Assoc.ClearAll()

		' 3 Aug 2011, Handle Aon Minimote, which seems to misbehave when interrogating for group info
		If zdp IsNot Nothing AndAlso clsZwave.IsAeonMinimote(zdp) Then
			Assoc.ClearGroup(1)
			Assoc.AddGroup(1)
			' A Minimote gets a fixed group 1 with room for 4 nodes and is not interrogated.
			Assoc.Max_For_Group(1) = 4
			Got_Assoc_Group_Limits = True
			Return True
		End If

		CurrentGroup = 1  ' Always assume node will have a group 1 for the lifeline
		Got_E5_Error = False ' Flag to indicate when the E5 error has been caught...
		Is_Supported_Assoc_Group = False ' Flag to indicate when the 1st response has been seen. If 1st-response not received, then associations probably not supported.
		X = 0 ' Counter to terminate the loop as soon as all the Association Groups have been interrogated

		Detail = Nothing
		entry = Nothing
		Try
			Do
				' Loop round for each Association Group value...

				Util.LogDebug("Get_All_Associations for node " & Node_ID.ToString & ", Group " & CurrentGroup.ToString, ControllerFunction, "")
				' from group 3 on, try NOT using MCA...
				If Fibaro AndAlso CurrentGroup = 3 Then
					' MCA is ByVal, so only the local copy changes; group 3 and every later group
					' are read without MCA.
					If MCA Then MCA = False
				End If
				If zdp IsNot Nothing AndAlso zdp.ZWData IsNot Nothing Then
					AssResults = ASSOCIATION_ASSOCIATIONS_GET(zdp, CurrentGroup, MCA)
				Else
					AssResults = ASSOCIATION_ASSOCIATIONS_GET_Node(Node_ID, CurrentGroup, MCA)
				End If
				If AssResults.Success Then ' 9 May 2012, being more lenient for Get_All_Associations

					X += 1 ' We've got a response, so lets assume associations are supported.
					Is_Supported_Assoc_Group = True ' We've got 1 valid response, so assume associations are implemented, hence we don't get 0x83 error and thus never set the value...

					Assoc.AddGroup(CurrentGroup) ' If I don't do this, then a blank group of (0,0) will throw an exception in the next Line...
					Assoc.ClearGroup(CurrentGroup)
					Assoc.Max_For_Group(CurrentGroup) = AssResults.MaxNodes ' Set the Max_For_Group property first because setting it after adding nodes will clear the nodes...

					' And store the new nodes that were secured
					If AssResults.NodeList IsNot Nothing AndAlso AssResults.NodeList.Count > 0 Then
						For Each entry In AssResults.NodeList
							Assoc(CurrentGroup).AddAssNode(entry)
						Next
					Else
						' 27 Jan 2012 Fibaro Bug, if Assoc is empty, add the Group anyway.
						Assoc.AddGroup(CurrentGroup)
					End If

				Else
					' We have received a 0x83 error, so the group is probably not supported...
					'   but I've added "AssResults.Success, because if an Association Group has a large max-limit, then the node is probably counting the AGI, and getting the list will take ages...
					If Got_E5_Error Then
						' Already seen the 0x83 error once before
						Exit Do
					ElseIf Assoc.Highest_Ass_Group > 250 Then ' 26 Aug, changed from 251, cos we never get any further than 250
						' Jumping to 254 makes the increment below try group 255 next; with the
						' flag already set, a failure there ends the loop.
						CurrentGroup = 254
						Got_E5_Error = True
					Else
						' One failed group is tolerated, so a gap in the group numbers does not
						' stop the scan; the next failure ends it. X counts only answered groups,
						' so the loop otherwise runs until as many groups have answered as the
						' device reported.
						Got_E5_Error = True
					End If
				End If

				' CurrentGroup is a Byte, so incrementing past 255 would overflow; group 255 is
				' therefore always the last one asked for.
				If CurrentGroup = 255 Then Exit Do

				CurrentGroup += 1
			Loop Until X >= Assoc.Num_Ass_Groups_Reported ' Loop until we've seen all Association Groups
		Catch ex As Exception
			' After at least one good response, an exception counts as success: the groups read so
			' far are kept and the limits flag is set True.
			If Is_Supported_Assoc_Group = False Then ' Means, we didn't receive 1 good response, so the node probably doesn't support associations, so flag failure.
				Return False
			End If
		End Try

		' Flag that we've flag that we've got all the association Groups, so we know the group limits for the node.
		Got_Assoc_Group_Limits = True

		' Flag that we got all the information...
		Util.LogDebug("Get_All_Associations, Finish node=" & Node_ID.ToString, ControllerFunction, "")
		Return True ' Success
	End Function

	''' <summary>
	''' For manufacturer 271 with multi-channel association, the larger of the multi-channel and
	''' plain counts is returned. This overload neither stores nor saves the count.
	''' </summary>
	Friend Function XDS_Get_Assoc_Groups_Count(ByRef CD As clsDevicesInfo, ByVal Priority As Boolean) As Byte
		If CD Is Nothing Then Return 0
		If CD.ZWRoot Is Nothing Then Return 0
		If clsZwave.IsAeonMinimote(CD) Then Return 1
		Dim MC As Boolean = CD.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION)
		Dim NumGroups As Byte = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(CD.Node_ID, MC, Priority)
		' NumGroups is a Byte, so this only catches 0.
		If NumGroups <= 0 Then Return NumGroups
		If CD.Manufacturer_ID = 271 Then ' Fibar
			If MC Then
				Dim n As Byte = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(CD.Node_ID, False, Priority)
				If n > NumGroups Then Return n
				Return NumGroups
			Else
				Return NumGroups
			End If
		End If
		Return NumGroups
	End Function
	Friend Function XDS_Get_Assoc_Groups_Count(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean) As Byte
		If zd Is Nothing Then Return 0
		If zd.ZWData Is Nothing Then Return 0

		Dim zdp As clsZWaveDevice = Nothing
		If zd.PARENT Then
			'exit from view recreates zd is used -> wrong reference to parent zd, that is recreated at the end of thread
			zdp = zd ' use this one since it will be the real origin for the data
		Else
			zdp = zd.GetParent
		End If

		If zdp Is Nothing Then Return 0
		If zdp.ZWData Is Nothing Then Return 0
		If clsZwave.IsAeonMinimote(zdp) Then Return 1

		Dim NumGroups As Byte
		Dim altNumGroups As Byte
		Dim MC As Boolean = zdp.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION)
		NumGroups = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(zdp.Node_ID, MC, Priority)
		' A count was known before but the node now answers 0. Return 0 without overwriting or
		' saving the stored count, so a busy or sleeping node keeps its last known value.
		If zdp.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 And NumGroups = 0 Then
			'assume last known group count?
			'there is a problem when querying the node for group count or the node actually gone
			'=> maybe node just busy/sleeping and will respond at a later time or not respond at all

			Exit Function
		End If

		If zdp.ZWRoot.Manufacturer_ID = 271 And MC = True Then ' Fibar
			altNumGroups = ASSOCIATION_ASSOCIATION_GROUPINGS_GET(zdp.Node_ID, False, Priority)
			If altNumGroups > NumGroups Then NumGroups = altNumGroups
		End If

		' Reached with a fresh count, including 0 when none was stored before. The count is saved
		' with the device record.
		zdp.ZWRoot.Associations.Num_Ass_Groups_Reported = NumGroups
		Call Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zdp, zdp.dvRef)

		Return NumGroups
	End Function

	Friend Shared Function Handle_TIME_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef RTCFail As Boolean, ByRef LocalTime As DateTime) As Boolean
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 5 Then Return False
		If bteIN(0) <> &H8AUS Then Return False ' TIME Classs
		If bteIN(1) <> &H2US Then Return False ' TIME_REPORT

		' RTCFail is set before the time is parsed, so it is updated even when False is returned.
		If (bteIN(2) And &H80US) > 0 Then RTCFail = True Else RTCFail = False ' Set clock-chip failure flag.

		Try
			' The result carries today's date. An hour above 23, or a minute or second above 59,
			' throws and returns False.
			Dim hour As Integer = (bteIN(2) And &H1FUS)
			Dim minute As Integer = bteIN(3)
			Dim second As Integer = bteIN(4)
			LocalTime = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, hour, minute, second)
		Catch ex As Exception
			Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
			Util.LogWarning("Exception handling TIME REPORT from Node " & FromNode.ToString & ": " & ex.Message, cf, "")
			Return False
		End Try

		Return True
	End Function

	Friend Shared Function Handle_DATE_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef LocalDate As DateTime) As Boolean
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 6 Then Return False
		If bteIN(0) <> &H8AUS Then Return False ' TIME Class
		If bteIN(1) <> &H4US Then Return False ' DATE_REPORT

		Try
			' The year is big-endian: 0x07 0xE6 gives 7 * 256 + 230 = 2022. A year, month or day
			' out of range makes the Date constructor throw, so False is returned.
			Dim Year As UInt16 = bteIN(2) * 256
			Year = Year Or bteIN(3)
			LocalDate = New Date(Year, bteIN(4), bteIN(5))
		Catch ex As Exception
			Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
			Util.LogWarning("Exception handling DATE REPORT from Node " & FromNode.ToString & ": " & ex.Message, cf, "")
			Return False
		End Try

		Return True
	End Function

	Friend Shared Function Handle_TIME_OFFSET_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef DeviceOffset As TimeSpan, ByRef OffsetsMatch As Boolean, _
		  ByRef DST_Start As DateTime, ByRef DST_End As DateTime, ByRef DST_Start_End_Match As Boolean, ByRef DST_Minutes_Offset As Integer) As Boolean
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 11 Then Return False
		If bteIN(0) <> &H8AUS Then Return False ' TIME Class
		If bteIN(1) <> &H7US Then Return False ' TIME_OFFSET_REPORT

		Try
			Dim tz As TimeZone = TimeZone.CurrentTimeZone
			Dim testDate As DateTime = DateTime.Now
			Dim tmpTimeSpan As TimeSpan = tz.GetUtcOffset(testDate)

			Dim offsetSign As Integer
			Dim offsetHour As Integer
			Dim offsetMinute As Integer

			Dim DST_OffsetHours As Integer
			Dim DST_Start_Month As Integer
			Dim DST_Start_Day As Integer
			Dim DST_Start_Hour As Integer
			Dim DST_End_Month As Integer
			Dim DST_End_Day As Integer
			Dim DST_End_Hour As Integer

			Dim t As System.Globalization.DaylightTime = tz.GetDaylightChanges(Date.Now.Year)

			' Decode Device's Local Time Offset, in Sign / Hours / Minutes format...

			If (bteIN(2) And &H80US) > 0 Then
				offsetSign = bteIN(2) And &H7F
				offsetSign = offsetSign * -1 ' make it a negative number.
			Else
				offsetSign = bteIN(2) And &H7F
			End If
			offsetHour = bteIN(3)
			If (bteIN(2) And &H80US) > 0 Then offsetHour = offsetHour * -1 ' minutes share the sign of the hours.
			' Same sign rule for the DST minutes: 0x3C gives 60, 0xBC gives -60.
			If (bteIN(4) And &H80US) > 0 Then
				DST_Minutes_Offset = bteIN(4) And &H7FUS
				DST_Minutes_Offset = DST_Minutes_Offset * -1 ' make it a negative number.
			Else
				DST_Minutes_Offset = bteIN(4) And &H7FUS
			End If
			DST_Start_Month = bteIN(5)
			DST_Start_Day = bteIN(6)
			DST_Start_Hour = bteIN(7)
			DST_End_Month = bteIN(8)
			DST_End_Day = bteIN(9)
			DST_End_Hour = bteIN(10)

			DeviceOffset = New TimeSpan(offsetSign, offsetHour, offsetMinute)

			' Compare Device's Offset With the system's Offset...
			If DeviceOffset.TotalMinutes = tmpTimeSpan.TotalMinutes Then
				OffsetsMatch = True
			Else
				OffsetsMatch = False
			End If

			' Only month, day and hour are compared with the system's daylight-saving change dates
			' for the current year.
			If t.Start.Month = DST_Start_Month AndAlso t.Start.Day = DST_Start_Day AndAlso t.Start.Hour = DST_Start_Hour AndAlso t.End.Month = DST_End_Month AndAlso t.End.Day = DST_End_Day AndAlso t.End.Hour = DST_End_Hour Then
				DST_Start_End_Match = True
			Else
				DST_Start_End_Match = False
			End If

			' The DST dates are built in the current year. A month or day of 0 throws, and False
			' is returned after the earlier outputs were already written.
			DST_Start = New DateTime(Date.Now.Year, DST_Start_Month, DST_Start_Day, DST_Start_Hour, 0, 0)
			DST_End = New DateTime(Date.Now.Year, DST_End_Month, DST_End_Day, DST_End_Hour, 0, 0)

		Catch ex As Exception
			Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
			Util.LogWarning("Exception handling TIME OFFSET REPORT from Node " & FromNode.ToString & ": " & ex.Message, cf, "")
			Return False
		End Try
		Return True
	End Function

	Friend Shared Function Handle_TIME_PARAMETERS_Report(ByVal bteIN() As Byte, ByVal FromNode As Byte, ByRef UTCTime As DateTime) As Boolean
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 9 Then Return False
		If bteIN(0) <> &H8BUS Then Return False ' TIME_PARAMETERS Class
		If bteIN(1) <> &H3US Then Return False ' TIME_PARAMETERS_REPORT

		Try
			' The UTC year is big-endian in bytes 2-3, followed by month, day, hour, minute and
			' second in bytes 4-8.
			Dim Year As UInt16 = bteIN(2) * 256
			Year = Year Or bteIN(3)
			UTCTime = New Date(Year, bteIN(4), bteIN(5), bteIN(6), bteIN(7), bteIN(8))
		Catch ex As Exception
			Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
			Util.LogWarning("Exception handling TIME PARAMETERS REPORT from Node " & FromNode.ToString & ": " & ex.Message, cf, "")
			Return False
		End Try

		Return True
	End Function

	Friend Shared Function Handle_SensorAlarm_Report(ByVal bteIN() As Byte, ByRef SensorType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES, ByRef SensorState As Byte, ByRef Seconds As Integer) As Boolean
		' In response to SENSOR_ALARM_GET MESSAGE
		' Ver 1 & 2 SensorALARM_REPORT messages do have a Seconds component, V1 just don't support it.
		If bteIN Is Nothing Then Return False
		If bteIN.Length < 5 Then Return False
		If bteIN(0) <> &H9CUS Then Return False ' SENSOR_ALARM Class
		If bteIN(1) <> &H2US Then Return False ' SENSOR_ALARM_REPORT

		' Byte 2 is not read.
		SensorType = bteIN(3) ' Returns Sensor Type
		SensorState = bteIN(4) ' Returns State.
		Try
			' Only 5 bytes are required, so a report without bytes 5-6 throws here and Seconds
			' becomes 0. The value is big-endian: 0x01 0x2C gives 300.
			Seconds = bteIN(5) * 256
			Seconds += bteIN(6)
		Catch ex As Exception
			Seconds = 0
		End Try

		Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
		Util.LogDebug("SensorAlarm Report: Type=" & SensorType.ToString & ", State=" & Hex(SensorState) & ", Seconds=" & Seconds.ToString, cf, "")

		Return True
	End Function

	Friend Shared Function Handle_Door_Lock_Logging_Record_Report(ByVal DataIn() As Byte, ByRef NoRecord As Boolean, ByRef RecordNumber As Byte, ByRef TimeStamp As DateTime, ByRef EventType As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT, ByRef UserID As Byte, ByRef UserCodeLength As Byte, ByRef UserCode() As Byte) As Boolean
		' All outputs are reset first, so every early False return leaves NoRecord True, TimeStamp
		' at Date.MinValue and UserCode Nothing.
		NoRecord = True
		RecordNumber = 0
		TimeStamp = Date.MinValue
		EventType = CType(0, ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT)
		UserID = 0
		UserCodeLength = 0
		UserCode = Nothing

		If DataIn Is Nothing Then Return False
		If DataIn.Length < 12 Then Return False
		If DataIn(0) <> &H4CUS Then Return False ' DOOR_LOCK_LOGGING Class
		If DataIn(1) <> &H4US Then Return False ' DOOR_LOCK_LOGGING_RECORD_REPORT

		Try
			' DATE = year, month, day, hour, minute, second
			' TIME = hour, minute, second
			Dim Year, Month, Day, Hour, Minute, Second As Integer
			Dim Year_Is_Zero As Boolean = False
			Dim BitField As Int16 = 0
			Dim MinYear As Integer
			Dim MaxYear As Integer

			RecordNumber = DataIn(2)
			' The year is big-endian in bytes 3-4; 0x07 0xE8 gives 2024.
			BitField = DataIn(3)
			BitField = BitField << 8 ' convert to MSB
			BitField = BitField Or (&HFFUS And DataIn(4)) ' AND with 255 to convert to unsigned. Needed cos VB uses 1st bit as sign-bit
			Year = Convert.ToInt32(BitField)
			Month = DataIn(5)
			Day = DataIn(6)
			Hour = DataIn(7) And CByte(&H1FUS) ' AND with 00011111. 3 MSB bits = record status
			Minute = DataIn(8)
			Second = DataIn(9)

			MinYear = Date.Now.Year - 1
			MaxYear = Date.Now.Year + 1

			' Timestamps are accepted only within one year of the current year. All-zero date
			' fields, a year outside that window or an invalid date leave TimeStamp at
			' Date.MinValue.
			If BitField + Month + Day + Hour + Minute + Second = 0 Then
				'no date-time
			ElseIf Year >= MinYear And Year <= MaxYear Then
				Try
					TimeStamp = New Date(Year, Month, Day, Hour, Minute, Second)
				Catch ex As Exception
					Year_Is_Zero = True
					TimeStamp = Date.MinValue
				End Try
			Else
				' Ignore that for now, cos this will be caused by some new alpha-codes
			End If

			' The top three bits of byte 7 are the record status; status 0 means the slot holds no
			' record.
			BitField = CShort(DataIn(7) >> 5)
			BitField = CShort(BitField And 7US)
			If BitField = 0 Then
				NoRecord = True
			Else
				NoRecord = False
			End If
			EventType = DataIn(10)
			UserID = DataIn(11)
			If DataIn.Length > 12 Then ' there is a user-code
				UserCodeLength = DataIn(12)
				If UserCodeLength > 0 Then
					ReDim UserCode(UserCodeLength - 1)
					Try
						' If the length byte claims more bytes than the frame holds, the copy
						' throws and only the user code is dropped. The other fields are still
						' returned with True.
						Array.Copy(DataIn, 13, UserCode, 0, UserCodeLength)
					Catch ex As Exception
						UserCodeLength = 0
						UserCode = Nothing
					End Try
				End If
			End If

		Catch ex As Exception
			Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
			Util.LogWarning("Exception handling Door Lock Logging Record: " & ex.Message, cf, "")
			Return False
		End Try

		Return True
	End Function

	Friend Shared Function Handle_Meter_Pulse(ByVal dataIN() As Byte, ByRef V As Double) As Boolean

		Try
			If dataIN Is Nothing Then Return False
			If dataIN.Length < 6 Then Return False

			If System.Text.Encoding.ASCII.GetString(dataIN) = "ERROR" Then
				Return False
			End If

			' Only class 0x35 with command 0x05 is accepted. The 4-byte value is bytes 2-5.
			If dataIN(0) = &H35US AndAlso dataIN(1) = &H5US Then
			Else
				Return False
			End If

			' dataIn(2-5) = Value
			Dim VALUE_Bytes(3) As Byte
			Array.Copy(dataIN, 2, VALUE_Bytes, 0, 4)

			' Get a value.
			If ZWave_Utils.ZWave_Bytes_to_Value(VALUE_Bytes, 4, V) = False Then Return False

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Friend Shared Function Handle_Meter_Report(ByVal Version As Byte, ByVal DataIn() As Byte, ByRef Value As Double, ByRef Prev_Value As Double, ByRef Delta As Integer, ByRef ScaleText As String, ByRef ScaleReportType As Byte, ByRef MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByRef RateType As ZW_ConstantsEnums.ZW_METER_RATES, ByRef dvChild As clsZWaveDevice) As Boolean
		Dim errOVF As Boolean = False

		If DataIn Is Nothing Then Return False
		If DataIn.Length < 5 Then Return False
		If DataIn(0) <> &H32US Then Return False ' METER Classs
		If DataIn(1) <> &H2US Then Return False ' METER_REPORT

		Value = 0
		MeterType = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Unknown
		ScaleText = ""
		' 15 is the scale used for anything not matched below, so it stays the result for an
		' unrecognised type.
		ScaleReportType = 15
		RateType = ZW_ConstantsEnums.ZW_METER_RATES.UNKNOWN

		Try
			' Get MeterType and Size values
			MeterType = Convert.ToInt32(DataIn(2) And &H1F) ' Mask meter type bits
			' Byte 2 holds the meter type in bits 0-4 and the rate type in bits 5-6; 0x21 gives
			' type 1 and rate 1.
			RateType = CType(Convert.ToInt32((DataIn(2) And &H60) >> 5), ZW_ConstantsEnums.ZW_METER_RATES) ' Mask rate type bits, in MSB format

			Dim MRPS As New ZWSensor_PrecisionScaleSize
			If Version >= 2 Then
				MRPS.Decode3(DataIn(2), DataIn(3))
			Else
				MRPS.Decode = DataIn(3)
			End If

			If gDeviceDebug Then
				Dim ControllerFunction As ControllerFunction = Nothing ' TEMP SOLUTION FOR DEBUG LOGGING 
				Util.LogInfo("Meter type:" & MeterType.ToString & " Scale:" & MRPS.Scale.ToString, ControllerFunction, "")
			End If

			Select Case MeterType
				Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter ' electric_meter
					' All known CC50 V2 meters that report electric data do so in Watts
					If Version > 1 Then
						' Several meters will misreport their scale values: BUZZ reports KWhrHd as a scale=3, and CORE reports KVAR as a scale=3
						' no good way to differentiate so we just report the values we get.
						' We change their scale to be correct by including a ScaleReportType (used when setting initial scale)
						Select Case MRPS.Scale
							Case 0
								ScaleReportType = 0		'Accumulated energy consumption
							Case 1
								ScaleReportType = 1		'Energy consumption rate (Watts)
							Case 2
								ScaleReportType = 2		'Accumulated energy consumption
							Case 3
								ScaleReportType = 3		'Energy consumption rate (Volt ampere reactive)
							Case 4
								ScaleReportType = 4		'Energy consumption rate (Volt ampere)
							Case 5
								ScaleReportType = 5		'Accumulated energy consumption rate (Watt hour) - used by ZW-3102, BUZZ
							Case 6
								ScaleReportType = 6		'Energy consumption rate (Power factor) - not a standard CC 0x32 unit type
							Case Else
								ScaleReportType = 15
						End Select
					Else	' v1 electricity - All version 1 meters should be reading watthours
						ScaleReportType = 0
					End If

				Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter	' Gas_meter
					If Version > 1 Then
						Select Case MRPS.Scale
							Case 0
								ScaleReportType = 0		'Accumulated gas consumption (volume)
							Case 1
								ScaleReportType = 1		'Gas consumption rate (cubic meters/h)
							Case 2
								ScaleReportType = 2		'Accumulated gas consumption (volume)
							Case 3
								ScaleReportType = 3		'Gas consumption rate (cubic feet/h)
							Case Else
								ScaleReportType = 15
						End Select
					Else
						ScaleReportType = 0
					End If

				Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter	' Water_meter
					Select Case MRPS.Scale
						Case 0
							ScaleReportType = 0		'V2+, Accumulated water consumption (volume)
						Case 1
							ScaleReportType = 1		'V2+, Water consumption rate (cubic meters/h)
						Case 2
							ScaleReportType = 2		'CC 0x32 V2+ Accumulated water consumption (volume)
						Case 3
							ScaleReportType = 3		'V2+, Water consumption rate (cubic feet/h)
						Case Else
							ScaleReportType = 15
					End Select

				Case Else
					' An unknown meter type is reported as type 0 with scale 15.
					MeterType = METER_REPORT_METER_TYPE.Unknown
					ScaleReportType = 15
			End Select

			ScaleText = ZWave_Utils.Get_Meter_Report_Scale_String(MeterType, ScaleReportType)

			' Get the value
			Dim VALUE_Bytes() As Byte
			ReDim VALUE_Bytes(MRPS.Size)

			' Extract the value as an array of bytes
			Try
				' The value starts at byte 4 and is MRPS.Size bytes long. With Size 4, the value
				' is bytes 4-7, the delta is bytes 8-9 and the previous value is bytes 10-13.
				Array.Copy(DataIn, 4, VALUE_Bytes, 0, MRPS.Size)

				' Get a value.
				If ZWave_Utils.ZWave_Bytes_to_Value(VALUE_Bytes, MRPS.Size, Value) = False Then Return False
			Catch ex As Exception
				Util.LogDebug("Exception converting VALUE for METER_REPORT: " & ex.Message, Nothing, "")
				Return False
			End Try

			' parse delta time and previous value (v2+)
			If Version >= 2 Then
				Try
					'parse delta time
					Delta = DataIn(4 + MRPS.Size)	' parse the first byte
					' The delta is big-endian: 0x00 0x3C gives 60.
					Delta = Delta << 8				' shift left 8 bits
					Delta = Delta Or DataIn(5 + MRPS.Size)	' parse the second byte (using a boolean OR)
					If Delta = 65535 Then
						Delta = -1					'overflow
					End If
				Catch ex As Exception
					errOVF = True
					Delta = 0
				End Try

				Try
					Array.Copy(DataIn, 6 + MRPS.Size, VALUE_Bytes, 0, MRPS.Size)

					' Get a value.
					If ZWave_Utils.ZWave_Bytes_to_Value(VALUE_Bytes, MRPS.Size, Prev_Value) = False Then Return False
				Catch ex As Exception
					errOVF = True
					Prev_Value = 0
				End Try
			End If

			' allow for setting of precision for this scale.
			If MRPS.Precision > 0 Then
				If Value <> 0.0 Then
					Value = Value / (10 ^ MRPS.Precision)
				End If
				If Prev_Value <> 0.0 Then
					Prev_Value = Prev_Value / (10 ^ MRPS.Precision)
				End If
			End If

			' errOVF means the report was too short for the V2 delta or the previous value. The
			' child device's stored value and time then stand in: the first such report only seeds
			' them, and later ones supply Prev_Value and Delta from them.
			If errOVF And dvChild IsNot Nothing Then
				If dvChild.EnergyPrevValue = 0.0 Then
					dvChild.EnergyPrevValue = Value
					dvChild.EnergyLastReportTime = Date.Now()
				Else
					Prev_Value = dvChild.EnergyPrevValue
					dvChild.EnergyPrevValue = Value
					Delta = CInt((DateTime.Now - dvChild.EnergyLastReportTime).TotalSeconds)
					dvChild.EnergyLastReportTime = Date.Now()
					If Delta < 0 Then 'can't be
						Delta = 0
						Prev_Value = 0
					End If
				End If
			End If
			' With no delta and no previous value, the previous value is set to the current one,
			' so their difference is zero.
			If Delta = 0 And Prev_Value = 0.0 Then
				'use this reported value as the last one the best we can do
				Prev_Value = Value
			End If

			' An imported reading is never kept negative. The value and the previous value are
			' zeroed, and so is the child's stored value when it was used.
			If RateType = ZW_ConstantsEnums.ZW_METER_RATES.IMPORT_CONSUMED And Value < 0 Then
				'minus value can be from 2^14 overflow only -> set to 0 (seen in Nexa dimmed lamp LPD-BV+)
				Value = 0
				Prev_Value = 0
				If errOVF And dvChild IsNot Nothing Then
					dvChild.EnergyPrevValue = 0
				End If
			End If

		Catch ex As Exception
			Dim ControllerFunction As ControllerFunction = Nothing ' TEMP SOLUTION FOR DEBUG LOGGING 
			Util.LogError("Exception in Z-Wave Meter Report: " & ex.Message, ControllerFunction, "")
			Return False
		End Try

		Return True ' Normal exit

	End Function

	Friend Shared Function Handle_Notification_Supported_Report(ByVal bteIN() As Byte,
														ByRef ImplementsV1 As Boolean, Optional FortrezZSpecial As Boolean = False) As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
		Dim oList As New List(Of ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
		If bteIN Is Nothing Then Return Nothing
		If bteIN.Length < 3 Then Return Nothing
		If bteIN(0) <> &H71US Then Return Nothing ' Notification Cls
		If bteIN(1) <> &H8US Then Return Nothing ' Supported Report
		If (bteIN(2) And &H80US) = 0 Then ' V1 Alarm Default Support
			ImplementsV1 = False
		Else
			ImplementsV1 = True
		End If
		' ImplementsV1 is set before this check, so it is written even when Nothing is returned.
		If (bteIN(2) And &H1FUS) = 0 Then Return Nothing ' number of bit masks = 0, that's not valid

		Dim numBitMasks As Integer = (bteIN(2) And &H1FUS) ' only 5 LSBs are used for bit-mask count
		Try
			Dim oDebug As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
			Dim tmp As Integer
			' When the first mask byte is exactly 8, only type 8 is returned and the other mask
			' bytes are not read.
			If FortrezZSpecial = True And bteIN(3) = 8 Then
				tmp = 8	' If bitmask = 1, then the only specific notification is DOOR
				oDebug = CType(0, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
				Try
					oDebug = CType(CByte([Enum].Parse(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), CStr(tmp))), ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
				Catch ex As Exception
					oDebug = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
				End Try
				If oDebug <> ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First Then oList.Add(oDebug)
			Else
				' Bit b of mask byte Msk stands for type (Msk - 3) * 8 + b, and type 0 is skipped.
				' For example, 0x12 in byte 3 gives types 1 and 4.
				For Msk As Integer = 3 To 2 + numBitMasks
					For bit As Integer = 0 To 7
						If (Math.Pow(2, bit) And bteIN(Msk)) <> 0 Then
							'a 'on' bit
							tmp = ((Msk - 3) * 8) + bit
							If tmp = 0 Then Continue For
							oDebug = CType(0, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
							Try
								oDebug = CType(CByte([Enum].Parse(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), CStr(tmp))), ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
							Catch ex As Exception
								oDebug = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved
							End Try
							' Enum.Parse accepts any numeric string, so IsDefined is what drops
							' types the enum does not name.
							If oDebug <> 0 AndAlso [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), oDebug) Then
								oList.Add(oDebug)
							End If
						End If
					Next
				Next
			End If
			' An empty result comes back as Nothing, not as an empty array. If the mask count
			' exceeds the bytes present, indexing throws and Nothing is returned even for types
			' already found.
			If oList.Count > 0 Then Return oList.ToArray
		Catch ex As Exception
			Dim cf As ControllerFunction = Nothing ' for debug logging function call depth
			Util.LogDebug("Exception in Notification_Supported_Report: " & ex.Message, cf, "")
			Return Nothing
		End Try

		Return Nothing
	End Function

End Class
End Namespace
