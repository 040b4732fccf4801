Imports HomeSeerAPI
Imports System.Management
Imports System.Text
Imports System.Globalization
#If (DEBUG = 1) Then
Imports System.Web.Script.Serialization
#Else
Imports Newtonsoft.Json
#End If
Imports System.Data.SQLite

Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication


#Region "TIME_PARAMETERS Commands -------------------------------------------------------------------------------------------------"


	''' <summary>
	''' Requests the time parameters.
	''' </summary>
	''' <param name="NodeID">The node from whom the time parameters are requested.</param>
	''' <returns>The reply bytes, or the bytes of "ERROR" on failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_PARAMETERS_TIME_PARAMETERS_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
		If ZWave_Utils.InvalidNode(NodeID) Then
			' Failures return the five ASCII bytes of "ERROR" instead of Nothing. Callers must
			' compare the bytes to tell a failure from a report, and a Nothing reply maps to the
			' same marker.
			Return Encoding.ASCII.GetBytes("ERROR")
		End If

		' Visual Basic array bounds are upper indexes, so this is a two-byte frame: class and
		' command.
		Dim msg_array(1) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing

		Try

			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME_PARAMETERS
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeParametersCmd.TIME_PARAMETERS_GET

			' Sends the message and waits for a reply.
			Dim ExpectReply As Boolean = True
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, Endpoint, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME_PARAMETERS, New Byte() {Zensys.ZWave.CommandClasses.TimeParametersCmd.TIME_PARAMETERS_REPORT}, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
			If Not isok Then
				LogWarning("Error getting TIME PARAMETERS information for node " & NodeID.ToString & ", Send failed.")
				Return Encoding.ASCII.GetBytes("ERROR")
			End If

			If ReplyCC_msgval Is Nothing Then
				Return Encoding.ASCII.GetBytes("ERROR")
			Else
				' Reply received with the requested info, return it.
				Return ReplyCC_msgval
			End If

		Catch ex As Exception
			LogDebug("Exception getting TIME PARAMETERS information (Node " & NodeID.ToString & "): " & ex.Message)
			Return Encoding.ASCII.GetBytes("ERROR")
		End Try
	End Function
	''' <summary>
	''' Sends the time report.
	''' </summary>
	''' <param name="NodeID">The node from whom the Time Report was requested, or the node to whom the report is being sent.</param>
	''' <returns>True or false, to indicate whether or not the report was sent successfully.</returns>
	''' <remarks></remarks>
	Friend Function TIME_PARAMETERS_TIME_PARAMETERS_REPORT(ByVal NodeID As Byte) As Boolean
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If

		Dim msg_array(8) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing
		Dim utcTime As DateTime = DateTime.MinValue
		Dim year_utc As UShort
		Try
			' Gets the time
			utcTime = DateTime.Now.ToUniversalTime
			year_utc = Convert.ToUInt16(utcTime.Year)
			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME_PARAMETERS
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeParametersCmd.TIME_PARAMETERS_REPORT
			' The year goes high byte first. 2024 is 0x07E8, so year1 is 7 and year2 is 232.
			msg_array(2) = Convert.ToByte((year_utc >> 8))	' year1
			msg_array(3) = Convert.ToByte(year_utc And 255)	' year2
			msg_array(4) = Convert.ToByte(utcTime.Month)	' month
			msg_array(5) = Convert.ToByte(utcTime.Day)	' day
			msg_array(6) = Convert.ToByte(utcTime.Hour) 	' hourUTC
			msg_array(7) = Convert.ToByte(utcTime.Minute)	' minuteUTC
			msg_array(8) = Convert.ToByte(utcTime.Second)	' secondUTC

			' Sends the message.
			Dim ExpectReply As Boolean = False
			' The report methods take no endpoint and always pass −1, the default the GET methods
			' use.
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, -1, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, Nothing, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
			If Not isok Then
				LogWarning("Error Sending TIME_PARAMETERS_REPORT information to node " & NodeID.ToString & ", Send failed.")
				Return False
			End If

			Return True
		Catch ex As Exception
			LogDebug("Exception Sending TIME PARAMETERS REPORT (Node " & NodeID.ToString & "): " & ex.Message)
			Return False
		End Try
	End Function
	''' <summary>
	''' Sets the time.
	''' </summary>
	''' <param name="NodeID">The node to whom the date will be sent.</param>
	''' <param name="UTCTime">The current date and time of the controlling node.</param>
	''' <returns>True or false, to indicate success or failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_PARAMETERS_TIME_PARAMETERS_SET(ByVal NodeID As Byte, ByVal Endpoint As Integer, ByVal UTCTime As DateTime) As Boolean
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If

		Dim msg_array(8) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing

		Try

			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME_PARAMETERS
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeParametersCmd.TIME_PARAMETERS_SET
			Dim year_utc As UShort = Convert.ToUInt16(UTCTime.Year)
			' This uses the same high-byte-first year split as the reports. Every field comes from
			' UTCTime as passed, with no conversion, so the caller must supply a UTC value.
			msg_array(2) = Convert.ToByte((year_utc >> 8) And 255)	' year1
			msg_array(3) = Convert.ToByte(year_utc And 255)	' year2
			msg_array(4) = Convert.ToByte(UTCTime.Month)	' month
			msg_array(5) = Convert.ToByte(UTCTime.Day)	' day
			msg_array(6) = Convert.ToByte(UTCTime.Hour) 	' hourUTC
			msg_array(7) = Convert.ToByte(UTCTime.Minute)	' minuteUTC
			msg_array(8) = Convert.ToByte(UTCTime.Second)	' secondUTC

			' Sends the message.
			Dim ExpectReply As Boolean = False
			' The frame is sent without waiting for a reply, so True only means the send call
			' reported success.
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, Endpoint, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME_PARAMETERS, Nothing, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
			If Not isok Then
				LogWarning("Error setting TIME PARAMETERS information for node " & NodeID.ToString & ", Send failed.")
				Return False
			End If
			Return True
		Catch ex As Exception
			LogDebug("Exception setting TIME PARAMETERS information (Node " & NodeID.ToString & "): " & ex.Message)
			Return False
		End Try
	End Function


#End Region

#Region "TIME Commands ------------------------------------------------------------------------------------------------------------"


	''' <summary>
	''' Requests the time.
	''' </summary>
	''' <param name="NodeID">The node from whom the time is requested.</param>
	''' <returns>The reply bytes, or the bytes of "ERROR" on failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_TIME_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return Encoding.ASCII.GetBytes("ERROR")
		End If

		Dim msg_array(1) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing

		Try

			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeCmd.TIME_GET

			' Sends the message and waits for a reply.
			Dim ExpectReply As Boolean = True
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, Endpoint, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, New Byte() {Zensys.ZWave.CommandClasses.TimeCmd.TIME_REPORT}, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
			If Not isok Then
				LogWarning("Error getting TIME information for node " & NodeID.ToString & ", Send failed.")
				Return Encoding.ASCII.GetBytes("ERROR")
			End If

			If ReplyCC_msgval Is Nothing Then
				Return Encoding.ASCII.GetBytes("ERROR")
			Else
				' Reply received with the requested info, return it.
				Return ReplyCC_msgval
			End If

		Catch ex As Exception
			LogDebug("Exception getting TIME information (Node " & NodeID.ToString & "): " & ex.Message)
			Return Encoding.ASCII.GetBytes("ERROR")
		End Try
	End Function
	''' <summary>
	''' Sends the time.
	''' </summary>
	''' <param name="NodeID">The node from whom the Time was requested, or the node to which the Time is to be sent.</param>
	''' <returns>True or false indicating success or failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_TIME_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If

		Dim msg_array(4) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing
		Dim CRCSupport As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
		Dim SecureSupport As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

		' The reply takes its CRC16 and security encapsulation from the flags of the received
		' request. With no flags, both stay Undefined. ReceiveFlags is ByRef but is not changed
		' here.
		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then
				CRCSupport = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
			End If
			If ReceiveFlags.IsSecurity Then
				SecureSupport = ZW_ConstantsEnums.ZWSecureTrans.Secure
			End If
		End If

		Try

			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeCmd.TIME_REPORT
			' These fields are the controller's local time, not UTC, one byte each with the hour
			' from 0 to 23.
			msg_array(2) = Convert.ToByte(DateTime.Now.Hour)
			msg_array(3) = Convert.ToByte(DateTime.Now.Minute)
			msg_array(4) = Convert.ToByte(DateTime.Now.Second)

			' Sends the message.
			Dim ExpectReply As Boolean = False
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, -1, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, Nothing, ReplyCC_msgval, False, SecureSupport, CRCSupport, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

			If Not isok Then
				LogWarning("Error Sending TIME_REPORT information to node " & NodeID.ToString & ", Send failed.")
				Return False
			End If
			Return True
		Catch ex As Exception
			LogDebug("Exception Sending TIME REPORT (Node " & NodeID.ToString & "): " & ex.Message)
			Return False
		End Try
	End Function
	''' <summary>
	''' Sends the date.
	''' </summary>
	''' <param name="NodeID">The node from whom the Date was requested, or the node to which the Date is to be sent.</param>
	''' <returns>True or false indicating success or failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_DATE_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If

		Dim msg_array(5) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing
		Dim CRCSupport As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
		Dim SecureSupport As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then
				CRCSupport = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
			End If
			If ReceiveFlags.IsSecurity Then
				SecureSupport = ZW_ConstantsEnums.ZWSecureTrans.Secure
			End If
		End If
		Try
			Dim tYear As UShort

			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME

			msg_array(1) = Zensys.ZWave.CommandClasses.TimeCmd.DATE_REPORT
			tYear = Convert.ToUInt16(DateTime.Now.Year)
			' This is the local date, year high byte first; 2024 gives 7 and 232.
			msg_array(2) = Convert.ToByte(tYear >> 8)
			msg_array(3) = Convert.ToByte(tYear And 255)
			msg_array(4) = Convert.ToByte(DateTime.Now.Month)
			msg_array(5) = Convert.ToByte(DateTime.Now.Day)

			' Sends the message.
			Dim ExpectReply As Boolean = False
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, -1, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, Nothing, ReplyCC_msgval, False, SecureSupport, CRCSupport, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

			If Not isok Then
				LogWarning("Error Sending DATE_REPORT information to node " & NodeID.ToString & ", Send failed.")
				Return False
			End If
			Return True
		Catch ex As Exception
			LogDebug("Exception Sending DATE REPORT (Node " & NodeID.ToString & "): " & ex.Message)
			Return False
		End Try
	End Function
	''' <summary>
	''' Sends the offset from UTC. The report is formatted exactly like the values required by the set command.
	''' </summary>
	''' <param name="NodeID">The node from whom the Time Offset Report was requested, or the node to which the Time Offset Report is to be sent.</param>
	''' <returns>True or false indicating success or failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_TIME_OFFSET_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If
		Dim msg_array(10) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing
		Dim myTZ As TimeZone = Nothing
		Dim myTS As TimeSpan = Nothing
		Dim Savings As DaylightTime
		Dim CRCSupport As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
		Dim SecureSupport As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

		If ReceiveFlags IsNot Nothing Then
			If ReceiveFlags.IsCRC16 Then
				CRCSupport = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
			End If
			If ReceiveFlags.IsSecurity Then
				SecureSupport = ZW_ConstantsEnums.ZWSecureTrans.Secure
			End If
		End If
		Try

			myTZ = TimeZone.CurrentTimeZone
			' GetUtcOffset for the current moment includes any daylight shift in effect. The shift
			' is taken off below, as it is sent on its own in byte 4: in summer, a zone five hours
			' behind UTC with a one-hour shift reports −5:00 and 60 minutes.
			myTS = myTZ.GetUtcOffset(DateTime.Now)
			' The daylight start and end come from the current year's rules only. Only the month,
			' day and hour of each are sent.
			Savings = myTZ.GetDaylightChanges(DateTime.Now.Year)
			If myTZ.IsDaylightSavingTime(DateTime.Now) Then myTS = myTS.Subtract(Savings.Delta)

			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeCmd.TIME_OFFSET_REPORT

			' The hour byte holds the sign in bit 7 and the size of the offset in the low seven
			' bits. For UTC−5:30, Hours is −5 and Minutes is −30, so byte 2 is 5 Or 128 = 133 and
			' byte 3 is 30. The test uses TotalSeconds rather than Hours so that an offset like
			' −0:30, where Hours is 0, still sets the sign bit and gives byte 2 = 128.
			If myTS.TotalSeconds < 0 Then
				msg_array(2) = Convert.ToByte(Math.Abs(myTS.Hours)) And 127
				msg_array(2) = msg_array(2) Or 128
			Else
				msg_array(2) = Convert.ToByte(myTS.Hours)
			End If
			msg_array(3) = Convert.ToByte(Math.Abs(myTS.Minutes))

			' The daylight delta is sent in minutes with the same sign-bit layout as the hour. A
			' one-hour shift gives 60, and a shift of −30 minutes gives 30 Or 128 = 158. Only the
			' low seven bits of the size are kept.
			Dim DeltaMinutes As Integer = CInt(Savings.Delta.TotalMinutes)
			If Savings.Delta.TotalSeconds < 0 Then
				msg_array(4) = Convert.ToByte(Math.Abs(DeltaMinutes) And 127)
				msg_array(4) = msg_array(4) Or 128
			Else
				msg_array(4) = DeltaMinutes And 127
			End If
			msg_array(5) = Convert.ToByte(Savings.Start.Month)
			msg_array(6) = Convert.ToByte(Savings.Start.Day)
			msg_array(7) = Convert.ToByte(Savings.Start.Hour)

			msg_array(8) = Convert.ToByte(Savings.End.Month)
			msg_array(9) = Convert.ToByte(Savings.End.Day)
			msg_array(10) = Convert.ToByte(Savings.End.Hour)

			' Sends the message.
			Dim ExpectReply As Boolean = False
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, -1, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, Nothing, ReplyCC_msgval, False, SecureSupport, CRCSupport, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

			If Not isok Then
				LogWarning("Error Sending TIME_OFFSET_REPORT information to node " & NodeID.ToString & ", Send failed.")
				Return False
			End If
			Return True
		Catch ex As Exception
			LogDebug("Exception Sending TIME OFFSET REPORT (Node " & NodeID.ToString & "): " & ex.Message)
			Return False
		End Try
	End Function
	''' <summary>
	''' Requests the offset from UTC. The report is formatted exactly like the values required by the set command.
	''' </summary>
	''' <param name="NodeID">The node from whom the Time Offset report is requested.</param>
	''' <returns>The reply bytes, or the bytes of "ERROR" on failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_TIME_OFFSET_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return Encoding.ASCII.GetBytes("ERROR")
		End If

		Dim msg_array(1) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing

		Try

			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeCmd.TIME_OFFSET_GET

			' Sends the message and waits for a reply.
			Dim ExpectReply As Boolean = True
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, Endpoint, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, New Byte() {Zensys.ZWave.CommandClasses.TimeCmd.TIME_OFFSET_REPORT}, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
			If Not isok Then
				LogWarning("Error getting TIME OFFSET information for node " & NodeID.ToString & ", Send failed.")
				Return Encoding.ASCII.GetBytes("ERROR")
			End If

			If ReplyCC_msgval Is Nothing Then
				Return Encoding.ASCII.GetBytes("ERROR")
			Else
				' Reply received with the requested info, return it.
				Return ReplyCC_msgval
			End If

		Catch ex As Exception
			LogDebug("Exception getting TIME OFFSET information (Node " & NodeID.ToString & "): " & ex.Message)
			Return Encoding.ASCII.GetBytes("ERROR")
		End Try
	End Function
	''' <summary>
	''' Sets the time offset and daylight savings time offset.
	''' </summary>
	''' <param name="NodeID">The node to whom the Time Offset set command is being sent.</param>
	''' <returns>True or false, to indicate success or failure.</returns>
	''' <remarks></remarks>
	Friend Function TIME_TIME_OFFSET_SET(ByVal NodeID As Byte, ByVal Endpoint As Integer, ByVal HourTZO As SByte,
										 ByVal MinuteTZO As Byte, ByVal MinuteOffsetDST As SByte,
										 ByVal Month_Start_DST As Byte, ByVal Day_Start_DST As Byte, ByVal Hour_Start_DST As Byte,
										 ByVal Month_End_DST As Byte, ByVal Day_End_DST As Byte, ByVal Hour_End_DST As Byte) As Boolean
		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If
		Dim msg_array(10) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing

		Try
			' Constructs the msg_array contents
			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME
			msg_array(1) = Zensys.ZWave.CommandClasses.TimeCmd.TIME_OFFSET_SET
			If HourTZO < 0 Then
				msg_array(2) = Convert.ToByte(Math.Abs(CInt(HourTZO)) And 127)
				msg_array(2) = msg_array(2) Or 128
			Else
				msg_array(2) = HourTZO And 127
			End If
			' MinuteTZO is sent unchanged and carries no sign. Only the hour and the DST minutes
			' have a sign bit.
			msg_array(3) = MinuteTZO
			If MinuteOffsetDST < 0 Then
				msg_array(4) = Convert.ToByte(Math.Abs(CInt(MinuteOffsetDST)) And 127)
				msg_array(4) = msg_array(4) Or 128
			Else
				msg_array(4) = MinuteOffsetDST And 127
			End If
			' The DST start and end fields are copied as given, with no range checks.
			msg_array(5) = Month_Start_DST
			msg_array(6) = Day_Start_DST
			msg_array(7) = Hour_Start_DST
			msg_array(8) = Month_End_DST
			msg_array(9) = Day_End_DST
			msg_array(10) = Hour_End_DST

			' Sends the message.
			Dim ExpectReply As Boolean = False
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, Endpoint, msg_array, ExpectReply, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_TIME, Nothing, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
			If Not isok Then
				LogWarning("Error setting TIME OFFSET information for node " & NodeID.ToString & ", Send failed.")
				Return False
			End If
			Return True
		Catch ex As Exception
			LogDebug("Exception setting TIME OFFSET information (Node " & NodeID.ToString & "): " & ex.Message)
			Return False
		End Try
	End Function


#End Region

#Region "USER_CODE Commands -------------------------------------------------------------------------------------------------------"

	''' <summary>
	''' Returns the User Code associated with a specified user location
	''' </summary>
	''' <param name="zd">The device for which User Code is to be reported</param>
	''' <param name="Location">The user location for which User Code is to be reported</param>
	''' <returns>If success, returns User Code data including the Command Class and Command Number bytes. If failed, returns nothing.</returns>
	''' <remarks></remarks>
	Friend Function USER_CODE_USER_CODE_GET(ByRef zd As clsZWaveDevice, ByVal Location As Byte) As Byte()
		Dim Msgval() As Byte
		Dim ReplyCC_msgval() As Byte

		' A missing device or an invalid node gives Nothing, the same result as every failure
		' below.
		If zd Is Nothing Then
			Return Nothing
		ElseIf ZWave_Utils.InvalidNode(zd.Node_ID) Then
			Return Nothing
		End If

		If Location = 0 Then
			LogDebug("ERROR: Get_User_Code requested location 0, which is invalid.")
			Return Nothing
		End If

		Msgval = Zensys.ZWave.FrameGenerator.Zw_UserCodeGetFrame(Location)
		' Send payload to MASTER_Send_Data and get the response.
		ReplyCC_msgval = Nothing

		' This asks for a User Code report carrying this location, on the device's command class
		' instance. A failed send and an exception both give Nothing.
		Try
			' If not ok, returns Nothing
			If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, Msgval, True, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE, New Byte() {Zensys.ZWave.CommandClasses.UserCodeCmd.USER_CODE_REPORT, Convert.ToByte(Location)}, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				Return Nothing
			End If
		Catch ex As Exception
			Return Nothing
		End Try

		If ReplyCC_msgval Is Nothing Then
			Return Nothing
		End If

		' Checks whether the reply message is just text, indicating either no response for that user location, or a failure.
		If ReplyCC_msgval.Length = 5 Then
			Try
				If System.Text.Encoding.Default.GetString(ReplyCC_msgval) = "ERROR" Then
					Return Nothing
				End If
			Catch
			End Try
		End If

		' Checks whether the reply is for the correct message type and user location.
		If ReplyCC_msgval.Length > 2 Then
			' A report for another location or command is discarded. A result that is not Nothing
			' therefore always starts with the class, the report command and the requested
			' location.
			If ReplyCC_msgval(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE And ReplyCC_msgval(1) = Zensys.ZWave.CommandClasses.UserCodeCmd.USER_CODE_REPORT And ReplyCC_msgval(2) = Location Then
				Return ReplyCC_msgval
			Else
				Return Nothing
			End If
		Else
			Return Nothing
		End If

	End Function
	''' <summary>
	''' Sets the information stored at a user location. This can take a long time to return, because the devices may have to rewire their memory to accommodate the change.
	''' </summary>
	''' <param name="NodeID">The node to whom the User Code set command is to be sent to.</param>
	''' <param name="Location">The user location location to whom the set command is to be sent.</param>
	''' <param name="SetStatus">Indicates whether the location should be cleared, set without activity, or set then activated.</param>
	''' <param name="UserCode">Array containing the info to be stored at that user location. MUST be passed as array of ASCII characters, maybe sent from Homeseer as a string.</param>
	''' <returns>True if successful, false otherwise.</returns>
	''' <remarks></remarks>
	Friend Function USER_CODE_USER_CODE_SET(ByVal NodeID As Integer, ByVal Location As Byte, ByVal SetStatus As ZW_ConstantsEnums.USER_CODE_SET_USER_ID_STATUS, ByVal UserCode() As Byte, Optional ByVal Channel As Integer = -1, Optional ByVal user_name As String = "", Optional ByVal homeid As String = "") As Boolean
		Dim Msgval() As Byte
		Dim ReplyCC_msgval() As Byte

		If ZWave_Utils.InvalidNode(NodeID) Then
			Return False
		End If

		' A user code is required unless the location is being cleared.
		If UserCode Is Nothing Then
			' Only Available_not_set may go on without a code.
			If SetStatus <> USER_CODE_SET_USER_ID_STATUS.Available_not_set Then
				LogError("A user code was attempted to be set on node " & NodeID.ToString & ", but there was no user code provided.")
				LogDebug("ERROR: A user code was attempted to be set on node " & NodeID.ToString & ", but there was no user code provided.")
				Return False
			End If
		Else
			' If there is a user code, check that it is within the lengths allowed by the standard.
			If UserCode.Length < 4 Or UserCode.Length > 10 Then
				' Codes of 4 to 10 bytes pass. Clearing skips the length rule, so a 3-byte code
				' returns False with Occupied but goes on with Available_not_set.
				If SetStatus <> USER_CODE_SET_USER_ID_STATUS.Available_not_set Then
					LogError("A user code was attempted to be set on node " & NodeID.ToString & ", but the user code provided is less than the minimum or more than the maximum length.")
					LogDebug("ERROR: A user code was attempted to be set on node " & NodeID.ToString & ", but the user code provided is less than the minimum or more than the maximum length.")
					Return False
				End If
			End If
		End If

		' When clearing, UserCode may still be Nothing when it reaches the frame generator.
		Msgval = Zensys.ZWave.FrameGenerator.Zw_UserCodeSetFrame(Location, SetStatus, UserCode)
		ReplyCC_msgval = Nothing
		Select Case SetStatus
			Case USER_CODE_SET_USER_ID_STATUS.Occupied
				Try
					' The frame is sent without waiting for a reply, so True only means the send
					' call succeeded, not that the lock stored the code.
					If Not mvarAPI.MASTER_Send_Data(NodeID, Channel, Msgval, False, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NO_OPERATION, Nothing, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
						Return False
					End If
					' This blocks the calling thread for five seconds after a successful send. The
					' lock settings change only after the send succeeds and this wait ends. A
					' failed send or an exception returns False and leaves the settings unchanged.
					System.Threading.Thread.Sleep(5000)
				Catch ex As Exception
					Return False
				End Try

				'Add the pin code to the lock settings
				Client.plugin.SettingsPage.LockAddPinCode(homeid, NodeID, Location, UserCode, user_name)


			Case USER_CODE_SET_USER_ID_STATUS.Available_not_set
				Try
					If Not mvarAPI.MASTER_Send_Data(NodeID, Channel, Msgval, False, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NO_OPERATION, Nothing, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
						Return False
					End If
					System.Threading.Thread.Sleep(5000)
				Catch ex As Exception
					Return False
				End Try

				'Remove the pin code from the lock settings
				Client.plugin.SettingsPage.LockRemovePinUser(homeid, NodeID, Location)

		End Select
		' Any status other than Occupied or Available_not_set builds the frame but sends nothing,
		' and still returns True.
		Return True
	End Function
	''' <summary>
	''' Returns the number of users that can be stored.
	''' </summary>
	''' <param name="NodeID">The node from whom the User Code Count was requested.</param>
	''' <returns>The number of user codes that can be stored. If error, returns -1.</returns>
	''' <remarks></remarks>
	Friend Function USER_CODE_USERS_NUMBER_GET(ByVal NodeID As Byte, Optional ByVal Channel As Integer = -1) As Integer
		Dim Msgval() As Byte
		Dim ReplyCC_msgval() As Byte
		If ZWave_Utils.InvalidNode(NodeID) Then
			LogDebug("Get_User_Code_Count was passed an invalid Node ID " & NodeID.ToString)
			Return -1
		End If

		ReplyCC_msgval = Nothing
		Msgval = Zensys.ZWave.FrameGenerator.Zw_UsersNumberGetFrame

		Try
			' A failed send and an exception are both folded into Nothing, so every failure ends
			' at the same −1 below.
			If Not mvarAPI.MASTER_Send_Data(NodeID, Channel, Msgval, True, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE, New Byte() {Zensys.ZWave.CommandClasses.UserCodeCmd.USERS_NUMBER_REPORT}, ReplyCC_msgval, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
				ReplyCC_msgval = Nothing
			End If
		Catch ex As Exception
			ReplyCC_msgval = Nothing
		End Try

		If ReplyCC_msgval Is Nothing Then
			Return -1
		End If

		If ReplyCC_msgval.Length = 5 Then
			If System.Text.Encoding.Default.GetString(ReplyCC_msgval) = "ERROR" Then Return -1
		End If

		If ReplyCC_msgval.Length > 2 Then
			If ReplyCC_msgval(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE And ReplyCC_msgval(1) = Zensys.ZWave.CommandClasses.UserCodeCmd.USERS_NUMBER_REPORT Then
				' The count is the single byte after the command, so results run from 0 to 255,
				' with −1 for every failure. A reply with the right header but fewer than three
				' bytes also gives −1.
				Return ReplyCC_msgval(2)
			End If
		End If
		Return -1
	End Function

#End Region

#Region "VERSION Commands ---------------------------------------------------------------------------------------------------------"

	''' <summary>
	''' Returns the highest supported version for the specified interface.
	''' </summary>
	''' <param name="NodeID">The node from whom the Version Report was requested</param>
	''' <returns>A number identifying the highest supported version. <BR />
	''' If error, returns 0xFF; for an invalid node, returns 0x00.</returns>
	''' <remarks></remarks>
	Friend Function VERSION_VERSION_COMMAND_CLASS_GET(ByVal NodeID As Byte, ByVal CC2Get As Zensys.ZWave.CommandClasses.Types, ByVal SendSecure As Boolean) As Byte
		If ZWave_Utils.InvalidNode(NodeID) Then
			' Nothing converts to 0 for a Byte result, so an invalid node gives 0 while every
			' other failure gives 255.
			Return Nothing
		End If

		Dim msg_array(2) As Byte
		Dim ReplyCC_msgval() As Byte = Nothing

		Try

			' Returns the stored version if it is already known.
			Try
				' A cached value above 0 is returned without any radio traffic. If the lookup
				' throws, the error is ignored and the node is queried instead. A reported version
				' of 0 is stored but never counts as known, so it is asked for again on every
				' call.
				Dim CCVer As Byte = mvarAPI.MyNetwork.CCVersion(NodeID, CC2Get)
				If CCVer > 0 Then
					Return CCVer
				End If
			Catch ex As Exception
			End Try

			' Constructs the msg_array contents

			msg_array(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION
			msg_array(1) = Zensys.ZWave.CommandClasses.VersionCmd.VERSION_COMMAND_CLASS_GET
			' Byte 2 names the class whose version is asked. The same value is expected back at
			' byte 2 of the report.
			msg_array(2) = Convert.ToByte(CC2Get)

			' Sets the EncapsulationFlags, allowing this message to be sent secured if it should be.
			Dim SecureSupport As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
			' SendSecure only chooses the security encapsulation; CRC16 stays Undefined.
			If SendSecure Then
				SecureSupport = ZW_ConstantsEnums.ZWSecureTrans.Secure
			End If

			' Sends the message and waits for a reply.
			Dim isok As Boolean = mvarAPI.MASTER_Send_Data(NodeID, -1, msg_array, True, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION, New Byte() {Zensys.ZWave.CommandClasses.VersionCmd.VERSION_COMMAND_CLASS_REPORT, CC2Get}, ReplyCC_msgval, False, SecureSupport, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

			If Not isok Then
				Return 255
			End If

			If ReplyCC_msgval Is Nothing Then
				Return 255
			End If

			' Checks to make sure the expected reply has been received
			If ReplyCC_msgval.Length < 4 Then
				' Reply received but it does not contain enough bytes. Error reading.
				Return 255
			End If

			' Five bytes spelling "ERROR" mark a failed exchange. Replies shorter than four bytes
			' were already rejected above, so byte 3 can be read below.
			If ReplyCC_msgval.Length = 5 Then
				If System.Text.Encoding.Default.GetString(ReplyCC_msgval) = "ERROR" Then
					' No reply was received back from the NodeID. Error reading.
					Return 255
				End If
			End If

			' Bytes 0 to 2 must echo the Version class, the report command and the class asked
			' about. Any other reply gives 255 and is not cached.
			If ReplyCC_msgval(0) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION Then
				If ReplyCC_msgval(1) = Zensys.ZWave.CommandClasses.VersionCmd.VERSION_COMMAND_CLASS_REPORT Then
					If ReplyCC_msgval(2) = Convert.ToByte(CC2Get) Then
						' Reply received back from the NodeID. Return version number.
						Try
							' A matching report is cached in the network object and the whole
							' network is saved. A failure in either step is ignored, and the
							' reported version is still returned.
							mvarAPI.MyNetwork.CCVersion(NodeID, CC2Get) = ReplyCC_msgval(3)
							DoDBConfigItem(DBDoWhat.SaveZWNetwork, mvarAPI.MyNetwork, 0)
						Catch ex As Exception
						End Try
						Return ReplyCC_msgval(3)
					End If
				End If
			End If

			' If it gets here, no version was reported by the NodeID we got a reply back from.
			Return 255
		Catch ex As Exception
			Return 255
		End Try

	End Function

#End Region


End Class
End Namespace
