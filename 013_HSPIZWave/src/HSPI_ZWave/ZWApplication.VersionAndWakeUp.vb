' Sends and answers Z-Wave Version, Wake Up and Z-Wave Plus Info frames for the controller, and
' gathers a device's association data. Each request builds a short byte frame: a command class
' byte, a command byte, then parameters. The frame goes through mvarAPI.MASTER_Send_Data, and when
' WaitForResponse is True the reply is read by position, since its first two bytes echo class and
' command. The report methods answer a node that queried this controller, copying the CRC16 and
' security flags from ReceiveFlags so the reply uses the same encapsulation as the request. Most
' failures come back as an empty object, False, -1 or Failure rather than as an exception.
Option Explicit On

Imports System.Linq
Imports Newtonsoft
Imports Newtonsoft.Json
Imports NullValueHandling = Newtonsoft.Json.NullValueHandling
Imports Formatting = Newtonsoft.Json.Formatting
Imports Nodo = Newtonsoft.Json.Linq
Imports System.Data.SQLite

Namespace HSPI_ZWave

    Partial Friend Class ZWApplication

#Region "Support Message Handling"

        ''' <summary>
        ''' Gets version information of a node. To make sure Z-wave Plus works properly, a node SHOULD add the Z-Wave
        ''' Plus Info Command Class only if node returns Library Type of 0x07, 0x08 or 0x09. Even the VERSION Command
        ''' Class is communicated securely, the node MUST consider if to add the Z-Wave Plus Info to the NIF based on
        ''' the value received from secure and insecure communication.
        ''' </summary>
        ''' <param name="NodeID"></param>
        ''' <param name="SendSecure"></param>
        ''' <returns></returns>
        ''' <remarks>Individual application version fields are only available with version 2 and up so don't try to get those unless you need them.
        ''' This is so we can continue to support Vision and Monoflex locks that return V1.</remarks>
        Friend Function VERSION_VERSION_GET(ByVal NodeID As Byte, ByVal SendSecure As Boolean) As Class_NoObfuscation.ZWaveVersionInfo
            ' Every early exit returns this object with its default fields, so callers get an
            ' empty info object rather than Nothing when the node is invalid or the exchange
            ' fails.
            Dim mvarResults As New Class_NoObfuscation.ZWaveVersionInfo
            If InvalidNode(NodeID) Then Return mvarResults

            Dim Send_Command As Byte() = Nothing
            Dim Resp() As Byte = Nothing
            Dim Rec_Command As String
            Dim SecureState As ZW_ConstantsEnums.ZWSecureTrans

            Try
                ' The request is only two bytes. The matching report is picked out by Resp_CC
                ' together with the CmdVersion_Version_Report byte in MoreMatch.
                ReDim Send_Command(1)
                Send_Command(0) = &H86
                Send_Command(1) = CmdVersion_Version_Get

                ' Undefined is passed when SendSecure is False. Secure is requested only when the
                ' caller asks for it.
                SecureState = ZW_ConstantsEnums.ZWSecureTrans.Undefined
                If SendSecure Then SecureState = ZW_ConstantsEnums.ZWSecureTrans.Secure

                If Not mvarAPI.MASTER_Send_Data(NodeID:=NodeID, Endpoint_Instance:=-1, Frame:=Send_Command, WaitForResponse:=True,
                                          Resp_CC:=CmdClassVersion_Version, MoreMatch:=New Byte() {CmdVersion_Version_Report},
                                          RespFrame:=Resp, META:=False, Secure:=SecureState) Then
                    Dim Msg As String = "Error getting version information for node " & NodeID.ToString & ", Send failed."
                    Util.LogWarning(Msg)
                    Return mvarResults
                End If

                ' A send can succeed yet leave Resp empty, so the reply is checked before any byte
                ' is indexed.
                If Resp Is Nothing Then Return mvarResults

                ' A reply made of the five bytes "ERROR", decoded with Encoding.Default, counts as
                ' a failure. Because And does not short-circuit, GetString runs for every length,
                ' but only the five-byte case can match.
                If Resp.Length = 5 And System.Text.Encoding.Default.GetString(Resp) = "ERROR" Then Return mvarResults

                ' Report layout by index: 0 class, 1 command, 2 library type, 3 and 4 protocol
                ' version and sub-version, 5 and 6 application version and sub-version. A short
                ' reply throws inside this Try and is ignored, which leaves the node's earlier
                ' values in place.
                Try
                    If Not mvarAPI.MyNetwork.ZWRoot(NodeID) Is Nothing Then
                        mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._LibType = CType(Resp(2), Zensys.ZWave.Enums.Libraries)
                        mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._ZWave = Resp(3)
                        ' The sub-version is added as hundredths. For example, Resp(3)=6 and
                        ' Resp(4)=51 give 6 + 51/100 = 6.51.
                        mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._ZWave += (Convert.ToSingle(Resp(4)) / 100)
                        ' The string form keeps both bytes as plain decimals, so Resp(5)=1 and
                        ' Resp(6)=2 give "1.2".
                        mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._AppString = Resp(5).ToString & "." & Resp(6).ToString
                        mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._App = Util.BytesToSingle(Resp(5), Resp(6))
                    End If
                Catch ex As Exception
                End Try

                ' Fields from version 2 on are read only when the node's Version class version is
                ' above 1, per the remarks. Index 7 is the hardware version, index 8 is the count
                ' of extra firmware targets, and each target then takes two bytes starting at
                ' index 9.
                Try
                    If mvarAPI.MyNetwork.CCVersion(NodeID, CmdClassVersion_Version) > 1 Then
                        If Resp.Length > 7 Then
                            mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Hardware = Resp(7)
                        End If
                        If Resp.Length > 8 Then
                            If Resp(8) > 0 Then
                                ' The loop runs to the reported count, but only targets 1 to 3 are
                                ' stored, each only if the reply is long enough. For example,
                                ' Resp(8)=2 with length 13 fills _Firm_Sub_0 from bytes 9-10 and
                                ' _Firm_Sub_1 from bytes 11-12.
                                For i As Integer = 1 To Resp(8)
                                    If i < 4 Then
                                        Select Case i
                                            Case 1
                                                If Resp.Length > 10 Then
                                                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Firm_Sub_0 = Util.BytesToSingle(Resp(9), Resp(10))
                                                End If
                                            Case 2
                                                If Resp.Length > 12 Then
                                                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Firm_Sub_1 = Util.BytesToSingle(Resp(11), Resp(12))
                                                End If
                                            Case 3
                                                If Resp.Length > 14 Then
                                                    mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info._Firm_Sub_2 = Util.BytesToSingle(Resp(13), Resp(14))
                                                End If
                                        End Select
                                    End If
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' If ZWRoot(NodeID) is Nothing, this throws and the outer Catch leaves mvarResults
                ' at its defaults.
                mvarResults.CopyFrom(mvarAPI.MyNetwork.ZWRoot(NodeID).Node_Version_Info)

                ' The log shows bytes 3 to 6 in hex, so 6, 51, 1, 2 log as "6-33-1-2".
                Rec_Command = "Node " & NodeID.ToString & " version bytes: " & Hex(Resp(3)) & "-" & Hex(Resp(4)) & "-" & Hex(Resp(5)) & "-" & Hex(Resp(6))
                Util.LogDebug(Rec_Command)

            Catch ex As Exception
                Dim ErrMsg As String = "Exception getting version information (by Node for " & NodeID.ToString & "): " & ex.Message
                Util.LogDebug(ErrMsg)
            End Try

            Return mvarResults
        End Function

        ''' <summary>
        ''' Replies to a node's Version Get with this controller's own versions. The branch depends
        ''' on the Version class version the node supports: below 2 a seven-byte report is sent,
        ''' otherwise a nine-byte report. 134 is the decimal form of &amp;H86, the class byte
        ''' VERSION_VERSION_GET sends.
        ''' </summary>
        Friend Function VERSION_VERSION_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
            If InvalidNode(NodeID) Then Return False

            Dim Resp() As Byte = Nothing
            Dim SendCRC16 = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
            Dim SecureState = ZW_ConstantsEnums.ZWSecureTrans.Undefined

            ' With no ReceiveFlags, both CRC16 and security stay Undefined.
            If Not ReceiveFlags Is Nothing Then
                If ReceiveFlags.IsCRC16 Then SendCRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then SecureState = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If

            Try
                ' A node that supports only version 1 gets the frame without the hardware and
                ' firmware-target bytes.
                If (mvarAPI.MyNetwork.CCVersion(NodeID, CmdClassVersion_Version) < 2) Then
                    Dim Send_Command(6) As Byte
                    Send_Command(0) = 134
                    Send_Command(1) = 18
                    Send_Command(2) = CByte(mvarAPI.m_LibType)
                    ' Fix truncates, so a CTRL_ZDKVersion of 6.51 puts 6 here.
                    Send_Command(3) = CByte(Fix(mvarAPI.CTRL_ZDKVersion))

                    Dim sv As Int16
                    Try
                        ' The fractional part is scaled to hundredths. 6.51 - 6 = 0.51, and 0.51 ×
                        ' 100 becomes 51, with CShort rounding away float error such as 50.9999.
                        ' Any conversion failure sends 0.
                        sv = CShort(CSng(mvarAPI.CTRL_ZDKVersion - Fix(mvarAPI.CTRL_ZDKVersion)) * 100)
                    Catch ex As Exception
                        sv = 0
                    End Try
                    Send_Command(4) = CByte(sv)

                    Try
                        ' The running assembly's version supplies the application bytes, with 255
                        ' sent if reading it fails. A part above 255 still makes CByte throw
                        ' below, and the outer Catch then returns False.
                        sv = CShort(My.Application.Info.Version.Major)
                    Catch ex As Exception
                        sv = 255
                    End Try
                    Send_Command(5) = CByte(sv) ' application major version
                    Try
                        sv = CShort(My.Application.Info.Version.Minor)
                    Catch ex As Exception
                        sv = 255
                    End Try
                    Send_Command(6) = CByte(sv) ' application minor version

                    If Not mvarAPI.MASTER_Send_Data(NodeID:=NodeID, Endpoint_Instance:=-1, Frame:=Send_Command, WaitForResponse:=False,
                                                           Resp_CC:=CmdClassVersion_Version, MoreMatch:=Nothing,
                                                           RespFrame:=Resp, META:=False, Secure:=SecureState, CRC16:=SendCRC16) Then

                        Dim Msg As String = "Error Sending VERSION_REPORT information to node " & NodeID.ToString & ", Send failed."
                        Util.LogWarning(Msg)
                        Return False
                    End If

                    ' No reply is awaited, so True only means MASTER_Send_Data accepted the frame.
                    Return True
                Else
                    ' This frame matches the version-1 bytes above, plus two trailing bytes.
                    Dim Send_Command(8) As Byte
                    Send_Command(0) = 134
                    Send_Command(1) = 18
                    Send_Command(2) = CByte(mvarAPI.m_LibType)
                    Send_Command(3) = CByte(Fix(mvarAPI.CTRL_ZDKVersion))

                    Dim sv As Int16
                    Try
                        sv = CShort(CSng(mvarAPI.CTRL_ZDKVersion - Fix(mvarAPI.CTRL_ZDKVersion)) * 100)
                    Catch ex As Exception
                        sv = 0
                    End Try
                    Send_Command(4) = CByte(sv)

                    Try
                        sv = CShort(My.Application.Info.Version.Major)
                    Catch ex As Exception
                        sv = 255
                    End Try
                    Send_Command(5) = CByte(sv) ' application major version
                    Try
                        sv = CShort(My.Application.Info.Version.Minor)
                    Catch ex As Exception
                        sv = 255
                    End Try
                    Send_Command(6) = CByte(sv) ' application minor version

                    ' The controller reports hardware version 0 and zero extra firmware targets,
                    ' so the node should expect no more target bytes after index 8.
                    Send_Command(7) = 0 ' hardware version
                    Send_Command(8) = 0 ' number of firmware targets

                    If Not mvarAPI.MASTER_Send_Data(NodeID:=NodeID, Endpoint_Instance:=-1, Frame:=Send_Command, WaitForResponse:=False,
                                                      Resp_CC:=CmdClassVersion_Version, MoreMatch:=Nothing,
                                                      RespFrame:=Resp, META:=False, Secure:=SecureState, CRC16:=SendCRC16) Then

                        Dim Msg As String = "Error Sending VERSION_REPORT(V2) information to node " & NodeID.ToString & ", Send failed."
                        Util.LogWarning(Msg)
                        Return False
                    End If

                    Return True
                End If
            Catch ex As Exception
                Dim ErrMsg As String = "Exception Sending VERSION REPORT (Node " & NodeID.ToString & "): " & ex.Message
                Util.LogDebug(ErrMsg)
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Answers a node's query about one command class. The frame is 134, 20, the class
        ''' identifier, then the version that CCUse gives for that class. Encapsulation mirrors
        ''' ReceiveFlags, as in VERSION_VERSION_REPORT.
        ''' </summary>
        Friend Function VERSION_VERSION_COMMAND_CLASS_REPORT(ByVal NodeID As Byte, CC As Zensys.ZWave.CommandClasses.Types, ByRef ReceiveFlags As ReceiveFlags) As Boolean
            If InvalidNode(NodeID) Then Return False

            Dim Send_Command(3) As Byte
            Dim Resp() As Byte = Nothing
            Dim SendCRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
            Dim SecureState As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

            If Not ReceiveFlags Is Nothing Then
                If ReceiveFlags.IsCRC16 Then SendCRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then SecureState = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If

            Try
                Send_Command(0) = 134
                Send_Command(1) = 20
                Send_Command(2) = CByte(CC)
                Send_Command(3) = CCUse(CC)

                If Not mvarAPI.MASTER_Send_Data(NodeID:=NodeID, Endpoint_Instance:=-1, Frame:=Send_Command, WaitForResponse:=False,
                                                  Resp_CC:=CmdClassVersion_Version, MoreMatch:=Nothing,
                                                  RespFrame:=Resp, META:=False, Secure:=SecureState, CRC16:=SendCRC16) Then

                    Dim Msg As String = "Error Sending VERSION_COMMAND_CLASS_REPORT information to node " & NodeID.ToString & ", Send failed."
                    Util.LogWarning(Msg)

                    Return False
                End If

                ' As with the other reports, True only means the send call succeeded. No
                ' acknowledgement frame is awaited.
                Return True

            Catch ex As Exception
                Dim ErrMsg As String = "Exception Sending VERSION COMMAND CLASS REPORT (Node " & NodeID.ToString & "): " & ex.Message
                Util.LogDebug(ErrMsg)
            End Try

            Return False
        End Function

#End Region

#Region "Wakeup Class"

        ''' <summary>
        ''' Asks a node for its wake-up interval limits and fills WS from the reply. The reply must
        ''' be at least 14 bytes: four 3-byte values at indexes 2-4, 5-7, 8-10 and 11-13, each
        ''' turned into a number by Util.Convert_WakeUp_Bytes. Channel goes straight through as
        ''' Endpoint_Instance, where -1 is the default used for the root device.
        ''' </summary>
        Friend Function WAKE_UP_WAKE_UP_INTERVAL_CAPABILITIES_GET(ByVal Node_ID As Byte, ByRef WS As ZW_ConstantsEnums.strWakeUp_Supported, Optional Channel As Integer = -1) As Boolean
            If InvalidNode(Node_ID) Then Return False

            Dim Send_Command(1) As Byte
            Dim Resp() As Byte = Nothing

            Try
                Send_Command(0) = &H84
                Send_Command(1) = &H9

                Dim Rec_Command As String

                Try
                    If Not mvarAPI.MASTER_Send_Data(NodeID:=Node_ID, Endpoint_Instance:=Channel, Frame:=Send_Command,
                                                 WaitForResponse:=True, Resp_CC:=CmdClassWakeUp,
                                                 MoreMatch:=New Byte() {CmdWakeUp_Capabilities_Report},
                                                 RespFrame:=Resp, META:=False) Then Return False

                    ' Unlike the Version handler, the "ERROR" test here compares the whole decoded
                    ' reply, whatever its length.
                    If Resp Is Nothing Then Return False
                    Rec_Command = System.Text.Encoding.Default.GetString(Resp)
                    If Rec_Command = "ERROR" Then Return False
                Catch ex As Exception
                    Return False
                End Try

                ' The length is checked before any field is read, so a short reply returns False
                ' and never reaches the index operations.
                If Resp.Length < 14 Then Return False

                If Not (Resp(0) = CmdClassWakeUp) Then Return False
                If Not (Resp(1) = CmdWakeUp_Capabilities_Report) Then Return False

                ' WS is cleared only after every check has passed, so on the early False returns
                ' the caller's WS keeps its previous contents.
                WS = Nothing
                Dim bs(2) As Byte
                bs(0) = Resp(2)
                bs(1) = Resp(3)
                bs(2) = Resp(4)
                WS.Minimum_Time = Util.Convert_WakeUp_Bytes(bs)
                bs(0) = Resp(5)
                bs(1) = Resp(6)
                bs(2) = Resp(7)
                WS.Maximum_Time = Util.Convert_WakeUp_Bytes(bs)
                bs(0) = Resp(8)
                bs(1) = Resp(9)
                bs(2) = Resp(10)
                WS.Default_Time = Util.Convert_WakeUp_Bytes(bs)
                bs(0) = Resp(11)
                bs(1) = Resp(12)
                bs(2) = Resp(13)
                WS.Interval_Time = Util.Convert_WakeUp_Bytes(bs)

                Return True
            Catch ex As Exception
                Dim Tmp As String = "Getting Wake-Up Capabilities: " & ex.Message
                Util.LogError(Tmp)
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Reads a node's current wake-up interval in seconds, or returns -1 on any failure,
        ''' including a failed send, an empty or "ERROR" reply, or a reply too short to index. There
        ''' is no InvalidNode check here. A nodeid above 255 makes CType throw inside the Try, which
        ''' also gives -1.
        ''' </summary>
        Friend Function WAKE_UP_WAKE_UP_INTERVAL_GET(ByVal nodeid As Integer, Optional Channel As Integer = -1) As Integer
            Dim Send_Command As Byte()
            Dim Resp() As Byte = Nothing

            Send_Command = Zensys.ZWave.FrameGenerator.Zw_WakeUpIntervalGetFrame()

            Dim Rec_Command As String

            Try
                If Not mvarAPI.MASTER_Send_Data(NodeID:=CType(nodeid, Byte), Endpoint_Instance:=Channel, Frame:=Send_Command,
                                                 WaitForResponse:=True, Resp_CC:=CmdClassWakeUp,
                                                 MoreMatch:=New Byte() {CmdWakeUp_Interval_Report},
                                                 RespFrame:=Resp, META:=False) Then Return -1

                If Resp Is Nothing Then Return -1
                Rec_Command = System.Text.Encoding.Default.GetString(Resp)
                If Rec_Command = "ERROR" Then Return -1

            Catch ex As Exception
                Return -1
            End Try

            ' Bytes 2 to 4 form a 24-bit big-endian value. For example, 0x00, 0x0E, 0x10 give (0
            ' << 16) + (14 << 8) + 16 = 3600 seconds.
            Dim Results As Integer
            Try
                Results = Resp(2)
                Results <<= 16
                Dim i As Integer = Resp(3)
                i <<= 8
                Results += i + Resp(4)
            Catch ex As Exception
                Return -1
            End Try

            Return Results
        End Function

        ''' <summary>
        ''' Sets a node's wake-up interval. It validates the device and value, may replace the value
        ''' with the node's default, logs a readable duration, then sends a six-byte frame:
        ''' &amp;H84, &amp;H4, the seconds as three big-endian bytes, and zd.API.CTRL_Node. Bad_Data
        ''' means nothing was sent.
        ''' </summary>
        Friend Function WAKE_UP_WAKE_UP_INTERVAL_SET(ByVal zd As clsZWaveDevice, ByVal seconds As Integer, Optional Channel As Integer = -1) As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
            Dim Send_Command(5) As Byte
            Dim Resp() As Byte = Nothing

            If zd Is Nothing Then Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
            If InvalidNode(zd.Node_ID) Then Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
            If seconds < 1 Then Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data

            ' Range clamping applies only when capability data is valid and its Version is above
            ' 1. For example, with minimum 300, maximum 86400 and default 3600, a request of 60 is
            ' replaced by 3600 rather than by the nearest limit.
            If zd.ZWRoot.WakeUp_Support.ValidData AndAlso zd.ZWRoot.WakeUp_Support.Version > 1 Then
                If seconds < zd.ZWRoot.WakeUp_Support.Minimum_Time Or seconds > zd.ZWRoot.WakeUp_Support.Maximum_Time Then
                    seconds = zd.ZWRoot.WakeUp_Support.Default_Time
                End If
            End If

            ' Text for the log only. Up to 60 gives "N seconds.". Under an hour, 120 gives "2
            ' minutes." and 150 gives "2 minutes and 30 seconds.". From one hour up to 23 total
            ' hours, hours and minutes are shown and leftover seconds are dropped. Above 23 hours,
            ' 90000 gives "1 days, 1 hours, and 0 minutes.".
            Dim tmpStr As String = ""
            Dim WakeSpan As New TimeSpan(0, 0, seconds)
            If seconds > 60 Then
                If WakeSpan.TotalHours >= 1 Then
                    If WakeSpan.TotalHours > 23 Then
                        tmpStr = WakeSpan.Days.ToString & " days, " & WakeSpan.Hours.ToString & " hours, and " & WakeSpan.Minutes.ToString & " minutes."
                    Else
                        tmpStr = WakeSpan.Hours.ToString & " hours and " & WakeSpan.Minutes.ToString & " minutes."
                    End If
                Else
                    If WakeSpan.Seconds = 0 Then
                        tmpStr = WakeSpan.TotalMinutes.ToString & " minutes."
                    Else
                        tmpStr = WakeSpan.Minutes.ToString & " minutes and " & WakeSpan.Seconds.ToString & " seconds."
                    End If
                End If
            Else
                tmpStr = seconds.ToString & " seconds."
            End If

            Util.LogInfo("Setting wake-up interval for device " & Util.DeviceName(zd) & " to " & tmpStr)

            Send_Command(0) = &H84
            Send_Command(1) = &H4

            ' Hex returns upper-case digits with no leading zeros, so the string is padded to six
            ' digits and split into three byte pairs. For example, 3600 gives "E10", then
            ' "000E10", then bytes 0x00, 0x0E, 0x10.
            Dim s3 = Hex(seconds)
            If Len(s3) < 6 Then
                s3 = s3.PadLeft(6, "0"c)
            End If

            Send_Command(2) = CByte(Util.HexToDec(s3.Substring(0, 2)))
            Send_Command(3) = CByte(Util.HexToDec(s3.Substring(2, 2)))
            Send_Command(4) = CByte(Util.HexToDec(s3.Substring(4, 2)))
            Send_Command(5) = zd.API.CTRL_Node

            Try
                ' No reply is requested (Resp_CC 0, no wait), so Success only means the send call
                ' returned True, not that the node applied the interval.
                If Not mvarAPI.MASTER_Send_Data(NodeID:=zd.Node_ID, Endpoint_Instance:=Channel, Frame:=Send_Command, WaitForResponse:=False,
                                                 Resp_CC:=0, MoreMatch:=Nothing,
                                                 RespFrame:=Resp, META:=False) Then
                    Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
                End If
            Catch ex As Exception
                Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
            End Try

            Return ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Success
        End Function

#End Region

#Region "zwavePlus aka Zwave plus info, command class 0x5E"

        ''' <summary>
        ''' Asks a node for its Z-Wave Plus information, command class 0x5E. The reply must echo
        ''' class and command and hold at least nine bytes: Z-Wave Plus version, role type, node
        ''' type, then installer icon and user icon as MSB/LSB pairs. Every failure returns ZP as it
        ''' stood. Populated_Valid is set only after all seven fields are copied.
        ''' </summary>
        Friend Function ZWAVEPLUS_INFO_GET(ByVal nodeid As Integer, Optional Channel As Integer = -1) As Class_NoObfuscation.ZWavePlusInfo
            Dim Send_Command(1) As Byte
            Dim Resp() As Byte = Nothing

            Dim ZP As Class_NoObfuscation.ZWavePlusInfo = Nothing
            Send_Command(0) = &H5E
            Send_Command(1) = &H1

            Dim Rec_Command As String

            Try
                If Not mvarAPI.MASTER_Send_Data(NodeID:=CType(nodeid, Byte), Endpoint_Instance:=Channel, Frame:=Send_Command,
                                                  WaitForResponse:=True, Resp_CC:=CmdClassZWavePlus,
                                                  MoreMatch:=New Byte() {CmdZWavePlus_Info_Report},
                                                 RespFrame:=Resp, META:=False) Then Return ZP

                If Resp Is Nothing Then Return ZP
                Rec_Command = System.Text.Encoding.Default.GetString(Resp)
                If Rec_Command = "ERROR" Then Return ZP

                ' Class and command are checked before the length. On a reply shorter than two
                ' bytes, the index throws and the silent Catch returns ZP.
                If Not (Resp(0) = CmdClassZWavePlus) Then Return ZP
                If Not (Resp(1) = CmdZWavePlus_Info_Report) Then Return ZP

                If Resp.Length < 9 Then Return ZP

                ZP.ZWP_Version = Resp(2)
                ZP.ZWP_Role_Type = Resp(3)
                ZP.ZWP_Node_Type = Resp(4)
                ZP.ZWP_Installer_Icon_MSB = Resp(5)
                ZP.ZWP_Installer_Icon_LSB = Resp(6)
                ZP.ZWP_User_Icon_MSB = Resp(7)
                ZP.ZWP_User_Icon_LSB = Resp(8)
                ZP.Populated_Valid = True

                Return ZP
            Catch ex As Exception
            End Try

            Return ZP
        End Function

        ''' <summary>
        ''' Replies to a node's Z-Wave Plus Info Get with fixed values for this controller.
        ''' Encapsulation mirrors the incoming ReceiveFlags. A failed send returns False without a
        ''' warning log, and only an exception is logged.
        ''' </summary>
        Friend Function ZWAVEPLUS_INFO_REPORT(ByVal SendTo As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
            ' So now we need to send a report back to that, yup, I know how to report my information
            Dim Send_Command(8) As Byte
            Dim Resp() As Byte = Nothing
            If InvalidNode(SendTo) Then Return False

            Dim SendCRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
            Dim SecureState As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
            If Not ReceiveFlags Is Nothing Then
                If ReceiveFlags.IsCRC16 Then SendCRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then SecureState = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If

            Util.LogDebug("Sending Z-Wave Plus Info Report to node " & SendTo.ToString)

            Send_Command(0) = &H5E ' 94
            Send_Command(1) = CmdZWavePlus_Info_Report
            Send_Command(2) = &H1  ' zwave plus "version". Latest version is 1
            Send_Command(3) = 0  ' (role type) 00 ZWAVEPLUS_INFO_REPORT_ROLE_TYPE_CONTROLLER_CENTRAL_STATIC
            Send_Command(4) = 0  ' (node type) 00 ZWAVEPLUS_INFO_REPORT_NODE_TYPE_ZWAVEPLUS_NODE 
            Send_Command(5) = 1  ' installer icon MSB
            Send_Command(6) = &H0  ' installer icon LSB
            Send_Command(7) = 1  ' user icon MSB
            Send_Command(8) = 0  ' user icon LSB

            Try
                If Not mvarAPI.MASTER_Send_Data(NodeID:=SendTo, Endpoint_Instance:=-1, Frame:=Send_Command, WaitForResponse:=False,
                                                 Resp_CC:=0, MoreMatch:=Nothing, RespFrame:=Resp, META:=False, Secure:=SecureState, CRC16:=SendCRC16) Then

                    Return False
                End If

                Return True
            Catch ex As Exception
                Util.LogDebug("Exception sending Z-Wave Plus Report to node " & SendTo.ToString & ":=" & ex.Message)
            End Try

            Return False
        End Function


        ''' <summary>
        ''' Function to get all of the associations of a device. This uses the ZWaveDevice object to store everything.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Function XDS_Get_All_Associations(ByRef CD As clsDevicesInfo, Optional ByVal Priority As Boolean = False) As Boolean
            ' C2 records whether the device lists the multi-channel association class, and
            ' UseMutliChannel is True only when Manufacturer_ID equals &H10F. Nothing is passed as
            ' the parent because this overload works from the clsDevicesInfo record alone.
            Dim C2 As Boolean = CD.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)

            ' Loads the basics of this device, and if it is a sub device the information of the main device
            Dim UseMutliChannel As Boolean = If(CD.Manufacturer_ID = &H10F, True, False)
            Return XDS_Get_All_Associations_Real(CD.Associations, CD.Got_Assoc_Group_Limits, CD.Node_ID, C2, Priority, Nothing, UseMutliChannel)
        End Function

        ''' <summary>
        ''' Function to get all of the associations of a device. This uses the ZWaveDevice object to store everything.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Function XDS_Get_All_Associations(ByRef zd As clsZWaveDevice, Optional ByVal Priority As Boolean = False) As Boolean
            ' Association data lives on the root device. A child is resolved through GetParent,
            ' and the parent's ZWRoot then supplies the association store, the limits flag, the
            ' class check and the manufacturer test.
            Dim Parent As clsZWaveDevice = Nothing
            ' Loads the basics of this device, and if it is a sub device the information of the main device
            If zd.PARENT Then
                Parent = zd
            Else
                Parent = zd.GetParent
            End If
            ' With no parent or no ZWData there is nothing to store results in, so the method
            ' returns False before any traffic is sent.
            If Parent Is Nothing Then Return False
            If Parent.ZWData Is Nothing Then Return False
            Dim UseMutliChannel As Boolean = If(Parent.ZWRoot.Manufacturer_ID = &H10F, True, False)

            Return XDS_Get_All_Associations_Real(Parent.ZWRoot.Associations, Parent.ZWRoot.Got_Assoc_Group_Limits, Parent.Node_ID, Parent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION), Priority, Parent, UseMutliChannel)
        End Function


        ''' <summary>
        ''' Function to get all of the associations of a device.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Function XDS_Get_All_Associations(ByVal CDIndex As Integer, Optional ByVal Priority As Boolean = False) As Boolean
            ' Loads the basics of this device, and if it is a sub device the information of the main device
            Dim cd As clsDevicesInfo = Nothing
            ' An index that is out of range or unknown makes the lookup throw. That is mapped to
            ' Nothing and then to False.
            Try
                cd = mvarAPI.gZWave.colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                cd = Nothing
            End Try
            If cd Is Nothing Then Return False
            If InvalidNode(cd.Node_ID) Then Return False

            Util.LogInfo("Getting association information for node " & cd.Node_ID.ToString)

            ' Do a quick check that if this is a Danfoss RETBZ that we don't go asking for the groups 
            ' because this device really ONLY supports 1 group. Asking will just get us in trouble
            If clsZwave.IsDanfossRETBZ(cd) Then
                ' Set the groups number to 1 and the max to 1, this is what the device supports
                cd.Associations.Num_Ass_Groups_Reported = 1
                ' For devices matched by this check, one group is recorded and the limits are
                ' flagged as read, so True is returned without any query being sent.
                cd.Associations.AddGroup(1)

                cd.Got_Assoc_Group_Limits = True

                Return True
            End If


            Try
                ' cd is typed clsDevicesInfo, so this call goes to the clsDevicesInfo overload
                ' rather than back into this Integer overload.
                Dim Results As Boolean = XDS_Get_All_Associations(cd, Priority)

                If Results Then
                    Try
                        ' The record is written back to the collection at the same index. A
                        ' failure there is ignored, and the result still stands.
                        mvarAPI.gZWave.colDevicesCreate.Item(CDIndex) = cd
                    Catch ex As Exception
                    End Try

                    ' Each group reported by the device is logged with its capacity from
                    ' Max_For_Group and its current count from AssGroup_GetAssociationCount.
                    For Each G As Byte In cd.Associations.AssGroupList
                        Util.LogInfo("Node " & cd.Node_ID.ToString & " Association Group " & G.ToString & " can have " & cd.Associations.Max_For_Group(G).ToString & " associations, and currently has " & cd.Associations.AssGroup_GetAssociationCount(G).ToString)
                    Next
                End If

                ' An exception while gathering or logging falls through to the final False.
                Return Results
            Catch ex As Exception
            End Try

            Return False
        End Function

#End Region

    End Class
End Namespace
