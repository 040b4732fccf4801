' Handles several Z-Wave command classes for the application. It turns a numeric setback value
' into a climate control schedule report, and it parses incoming manufacturer, clock and firmware
' metadata reports. It removes a node after a "device reset locally" notification. It also builds
' and sends Get/Set/Reset frames for the indicator, lock, manufacturer specific and meter classes.
' Every send goes through mvarAPI.MASTER_Send_Data, except lock set, which uses
' gZWave.Send_To_Collection; a wait flag picks whether a reply comes back. Failures come back as
' sentinels rather than exceptions: -1, Nothing, a two-byte zero array, the bytes of "ERROR", or
' False with 9/99/99/"ERROR" outputs.
#Region "Imports"
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Threading
Imports Zensys.ZWave
Imports HomeSeerAPI
Imports Zensys.ZWave.CommandClasses
Imports System.Text
Imports System.Linq
Imports System.Globalization
Imports System.Runtime.CompilerServices

#End Region

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    '*************************************************************************************
    ' Primary Handle Event in this class is ApplicationCommandHandler()
    '*************************************************************************************

    Friend Function Convert_Device_Value_to_Climate_Control_Schedule_Override_Report(ByVal Value As Double) As ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT

        ' The input packs mode and offset into one Double. 0 means off, 100 plus an offset is a
        ' temporary setback, and 200 plus an offset is a permanent one. The result is a structure,
        ' so starting from Nothing gives zeroed fields before ValidReport is set.
        Dim VSr As ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT

        VSr = Nothing
        VSr.ValidReport = False

        Try

            'SetBack range in HS from -10.0 to +10.0

            Dim Dbl As Double, DblBase As Short = 0
            Dim sMode As String = ""

            ' Each band spans its base from -12.8 to +12.7, so 87.2 to 112.7 is the temporary
            ' band. Anything outside both bands and not exactly 0 is rejected by the check that
            ' follows.
            If (Value >= 87.2) And (Value <= 112.7) Then
                VSr.ValidReport = True
                DblBase = 100
                sMode = "Temporary"
            ElseIf (Value >= 187.2) And (Value <= 212.7) Then
                VSr.ValidReport = True
                DblBase = 200
                sMode = "Permanent"
            ElseIf Value = 0 Then
                VSr.ValidReport = True
            End If

            ' Rejected values return at once with SBType Reserved and no SetbackValue, so the
            ' Select below only sees 0 or a value inside one of the two bands.
            If Not VSr.ValidReport Then
                VSr.Setback = "Setback Invalid Value"
                VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                VSr.SetbackValue = Nothing
                Return VSr
            End If

            ' The Select matches Doubles against exact constants and ranges. A value that passed
            ' the band check but matches no Case, such as 112.05, still falls to Case Else and
            ' comes back with ValidReport False.
            Select Case Value
                Case 0
                    VSr.ValidReport = True
                    VSr.Setback = "Setback Off"
                    VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.No_Setback
                    VSr.SetbackValue = Nothing

                Case 87.2 To 112.0, 187.2 To 212.0 'Valid Report
                    VSr.ValidReport = True

                    ' Example: Value 95.5 lies in the temporary band. Dbl = 95.5 - 100 = -4.5,
                    ' giving "Temporary Setback -4.5 degrees", Temp_Setback and SetbackValue -45.
                    Dbl = Value - DblBase
                    VSr.Setback = sMode & " Setback " & Dbl.ToString & " degrees"
                    ' The first Case range stops at 112.0, so Value > 112 is true only for the 200
                    ' band, and that selects the permanent type.
                    If (Value > 112) Then
                        VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                    Else
                        VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                    End If
                    VSr.SetbackValue = Dbl * 10

                ' Offsets just above +12.0 are named states rather than degrees. Example: 212.1
                ' becomes "Permanent Setback Frost Protection" with an offset near 12.1, so
                ' SetbackValue is near 121.
                Case 112.1, 212.1
                    VSr.ValidReport = True
                    Dbl = Value - DblBase
                    VSr.Setback = sMode & " Setback Frost Protection"
                    If (Value > 112) Then
                        VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                    Else
                        VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                    End If
                    VSr.SetbackValue = Dbl * 10


                Case 112.2, 212.2
                    VSr.ValidReport = True
                    Dbl = Value - DblBase
                    VSr.Setback = sMode & " Setback Energy Saving Mode"
                    If (Value > 112) Then
                        VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Perm_Setback
                    Else
                        VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Temp_Setback
                    End If
                    VSr.SetbackValue = Dbl * 10

                ' For the reserved and invalid-state codes, SBType is Reserved in both bands,
                ' though the offset is still stored scaled by ten.
                Case 112.3 To 112.6, 212.3 To 212.6
                    VSr.ValidReport = True
                    Dbl = Value - DblBase
                    VSr.Setback = sMode & " Setback (Reserved)"
                    VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                    VSr.SetbackValue = Dbl * 10

                Case 112.7, 212.7
                    VSr.ValidReport = True
                    Dbl = Value - DblBase
                    VSr.Setback = sMode & " Setback (Invalid State)"
                    VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
                    VSr.SetbackValue = Dbl * 10

                Case Else
                    VSr.ValidReport = False
                    VSr.Setback = "(Invalid Value)"
                    VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved

            End Select

            Return VSr

        Catch ex As Exception
            ' On an exception the caller gets ValidReport False and SBType Reserved, with the
            ' exception text in Setback in place of a description.
            Call LogError("Exception in Conversion of device value to Climate Control Schedule Override Report: " & ex.Message)
            VSr.ValidReport = False
            VSr.SBType = ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_Type.Reserved
            VSr.Setback = ex.Message
            Return VSr
        End Try


    End Function


    Friend Sub Handle_MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(ByVal frame As Byte())

        If frame Is Nothing Then Exit Sub
        ' Fourteen bytes guarantee that offsets 6 through 13 exist for the eight-byte copy below.
        If frame.Length < 14 Then Exit Sub

        Dim RequestingBy As Byte
        ' Byte 4 of the frame is read as the sending node; an invalid node ends handling before
        ' anything is stored.
        RequestingBy = frame(4)
        If InvalidNode(RequestingBy) Then
            'Badness happened
            Exit Sub
        End If

        ' With VB upper-bound sizing this holds frame.Length - 5 bytes, at least 9, but only the
        ' first 8 are filled.
        Dim Data(frame.Length - 6) As Byte

        Try
            If gDebugLog Then
                Call LogDebug("Z-Wave Manufacturer report for node " & RequestingBy.ToString)
            End If

            ' The eight bytes from offset 6 onward are the report payload passed to SaveManufacID.
            Array.Copy(frame, 6, Data, 0, 8)


            Dim D As clsZWaveDevice = Nothing
            ' The data is stored against the root device for the node; a report from a node with
            ' no root device is dropped.
            D = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(RequestingBy)
            If D Is Nothing Then Exit Sub

            D.API.App.SaveManufacID(D, Data)


        Catch exTA As System.Threading.ThreadAbortException
            'Do nothing, thread shutting down

        Catch EX As Exception
            Call LogError("Z-Wave manufacturer report experienced an error: " & EX.Message)
        End Try

    End Sub

    Friend Sub Handle_DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION(ByVal NR As Byte)

        ' Logs the reset, removes the node from the controller when a local root exists, and
        ' clears stored node data. Both try blocks log the same advice to remove the node through
        ' the UI.
        Dim Device As clsZWaveDevice = Nothing

        Try

            If InvalidNode(NR) Then
                'Bad
                Exit Sub
            End If

            Device = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NR)

            ' The warning uses the device name when a root device is known. Otherwise it is logged
            ' only when the network still lists the node as existing.
            If Device IsNot Nothing Then
                Call LogWarning("Device Reset Locally Notification received for device " & DeviceName(Device) & " - DEVICE IS BEING REMOVED FROM THE SYSTEM.")
            Else
                If mvarAPI.MyNetwork.ZWRoot(NR) IsNot Nothing Then
                    If mvarAPI.MyNetwork.ZWRoot(NR).Exists Then
                        Call LogWarning("Device Reset Locally Notification received for node " & NR.ToString & " - NODE IS BEING REMOVED FROM THE SYSTEM.")
                    End If
                End If
            End If

            Try
                ' Removal runs only when a local root exists for the node, but node info is
                ' cleared whenever the node number is valid. Exceptions inside this block are
                ' logged with the same advice to remove the node using the UI.
                If ValidNode(NR) Then
                    If mvarAPI.LocalRoot(NR) IsNot Nothing Then

                        ' try to remove the node:
                        Dim rfns As New RFNSObject(mvarAPI.MyNetwork, mvarAPI)
                        Thread.Sleep(3000)
                        ' RemoveFailedNode only starts the removal; completion is observed through
                        ' the rfns Status, Complete and Error_Abort properties below.
                        rfns.RemoveFailedNode(NR)

                        ' wait for it to complete
                        Dim swTimeout As New Stopwatch
                        Dim strStatus As String = ""
                        swTimeout.Start()
                        ' Polls every 20 ms and logs each status text once, when it changes. The
                        ' loop ends only when rfns is Nothing, Complete or Error_Abort, with no
                        ' time limit enforced.
                        Do
                            'wait for status to change
                            Call DoWait(20)

                            If rfns IsNot Nothing Then
                                If strStatus <> rfns.Status Then
                                    strStatus = rfns.Status
                                    Call LogInfo(strStatus)
                                End If
                            End If
                        Loop Until rfns Is Nothing OrElse rfns.Complete OrElse rfns.Error_Abort

                        ' The order matters: Error_Abort is checked before Complete, so a process
                        ' reporting both is logged as failed.
                        If rfns Is Nothing Then
                            Call LogInfo("DEVICE RESET LOCALLY: Node removal process object is nothing - node removal likely failed. (Node " & CStr(NR) & ")")
                        ElseIf rfns.Error_Abort Then
                            Call LogInfo("DEVICE RESET LOCALLY: Node removal process reported an abnormal ending - node removal failed. (Node " & CStr(NR) & ")")
                        ElseIf rfns.Complete Then
                            Call LogInfo("DEVICE RESET LOCALLY: Node removal process completed. (Node " & CStr(NR) & ")")
                        Else
                            Call LogInfo("DEVICE RESET LOCALLY: Node removal process ended with an abnormal condition - node removal likely failed. (Node " & CStr(NR) & ")")
                        End If

                        ' just make sure it is not recreated
                        mvarAPI.LocalRoot(NR) = New clsZWaveRoot_3dot0(NR, mvarAPI.MyNetwork.HomeIDRaw)
                        ' A fresh root object flagged as not existing replaces the old one, so the
                        ' node stays marked absent whatever the removal outcome.
                        mvarAPI.LocalRoot(NR).Exists = False
                    End If
                    ' Stored node data is cleared for any valid node number, even when no local
                    ' root existed and no removal was attempted.
                    If mvarAPI.MyNetwork IsNot Nothing Then
                        'clear node info
                        mvarAPI.MyNetwork.NodeRemovedCheckData(NR)
                    End If
                End If

            Catch ex As Exception
                Call LogError("Exception removing node " & NR.ToString & " from the system after DEVICE RESET LOCALLY - please remove the node using the UI.  Ex=" & ex.Message)
            End Try

        Catch ex As Exception
            Call LogError("Exception removing node " & NR.ToString & " from the system after DEVICE RESET LOCALLY - please remove the node using the UI.  Ex=" & ex.Message)
        End Try

    End Sub

    Friend Function Handle_Clock_Report(ByVal CR() As Byte, ByRef DOW As ZW_ConstantsEnums.ZW_CLOCK_Days, ByRef HR As Byte, ByRef MN As Byte, ByRef sDOW As String) As Boolean

        ' These values are what callers see on every False return, so they are set before any
        ' check can bail out.
        DOW = 9
        HR = 99
        MN = 99
        sDOW = "ERROR"

        If CR Is Nothing Then
            'Error. Bail out
            Return False
        End If

        Try

            If CR.Length < 4 Then
                Return False
            End If

            ' Only a report whose first two bytes are 129 and 6 is decoded; anything else returns
            ' False with the defaults.
            If CR(0) <> 129 Then
                Return False
            End If
            If CR(1) <> 6 Then
                Return False
            End If
            ' Bits 7-5 of byte 2 hold the day and bits 4-0 the hour. Example: byte 78 gives day
            ' (78 And 224) >> 5 = 2 and hour 78 And 31 = 14.
            Dim Day As ZW_ConstantsEnums.ZW_CLOCK_Days = CType((CR(2) And 224), Byte) >> 5
            DOW = Day
            HR = CByte(CR(2) And 31)
            MN = CR(3)

            Dim zsZD As Integer = Day

            ' .NET DayNames starts at index 0 with Sunday, so Clock_Sunday is moved to 0 and other
            ' day values index the array directly in the current culture's language.
            If zsZD = ZW_ConstantsEnums.ZW_CLOCK_Days.Clock_Sunday Then
                zsZD = 0
            End If
            ' A day value that is neither Clock_24HR nor below 7 keeps sDOW "ERROR", yet the
            ' function still returns True with DOW, HR and MN filled.
            If Day = ZW_ConstantsEnums.ZW_CLOCK_Days.Clock_24HR Then
                sDOW = "24 Hour"
            ElseIf zsZD < 7 Then
                Dim Week() As String = CultureInfo.CurrentCulture.DateTimeFormat.DayNames()

                If Week IsNot Nothing Then
                    If Week.Length > 6 Then
                        sDOW = Week(zsZD)
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Call LogWarning("Exception handling Clock Report: " & ex.Message)
            DOW = 9
            HR = 99
            MN = 99
            sDOW = "ERROR"
            Return False
        End Try


    End Function

    Friend Function Handle_FIRMWARE_MD_REPORT(ByVal bteIN() As Byte) As UInt16()

        If bteIN Is Nothing Then Return Nothing
        Dim OffSet As Integer = 0

        If bteIN.Length < 6 Then Return Nothing
        ' When the buffer starts with the 122, 2 header, the three values follow it; otherwise the
        ' buffer is read from its first byte. The second length check covers the extra two bytes.
        If bteIN(0) = 122 And bteIN(1) = 2 Then OffSet = 2 Else OffSet = 0
        If bteIN.Length < (OffSet + 6) Then Return Nothing

        ' Three big-endian 16-bit values are read from six consecutive bytes. Each is in its own
        ' Try, so one failed conversion leaves only that element at 0.
        Dim Version() As UInt16 = New UInt16(2) {}

        Try
            ' Example: bytes 1 and 12 give (1 << 8) + 12 = 268.
            Version(0) = CUShort((CInt(bteIN(OffSet)) << 8) + bteIN(OffSet + 1))
        Catch ex As Exception
            Version(0) = 0
        End Try
        Try
            Version(1) = CUShort((CInt(bteIN(OffSet + 2)) << 8) + bteIN(OffSet + 3))
        Catch ex As Exception
            Version(1) = 0
        End Try
        Try
            Version(2) = CUShort((CInt(bteIN(OffSet + 4)) << 8) + bteIN(OffSet + 5))
        Catch ex As Exception
            Version(2) = 0
        End Try

        Return Version

    End Function

    Friend Function Handle_FIRMWARE_MD_REQUEST_REPORT(ByVal bteIN() As Byte) As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS

        If bteIN Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If bteIN.Length < 3 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        ' A buffer without the 122, 4 header gives BAD_ERROR. Otherwise the status comes straight
        ' from the third byte, with no range check against the enumeration.
        If bteIN(0) = 122 And bteIN(1) = 4 Then
            'good
        Else
            Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        End If

        Dim bte As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS = ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        bte = bteIN(2)
        Return bte

    End Function

    Friend Function INDICATOR_INDICATOR_GET(ByVal nodeid As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, Optional ByVal Channel As Integer = -1) As Integer

        Dim bteSend() As Byte, bteResult() As Byte = Nothing
        Dim strMessage As String = ""
        Dim Results As Integer

        bteSend = Zensys.ZWave.FrameGenerator.Zw_IndicatorGetFrame()

        Try
            ' Waits for an answer only when eWait is Wait. The command class and the {&H3} list
            ' are passed so MASTER_Send_Data can match the incoming answer into bteResult.
            If Not mvarAPI.MASTER_Send_Data(CByte(nodeid), Channel, bteSend, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.COMMAND_CLASS_INDICATOR, {&H3}, bteResult, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                'error
                Return -1
            End If
        Catch ex As Exception
            bteResult = Nothing
        End Try

        ' A DoNotWait call returns -1 even when the send succeeded, because no answer is
        ' collected.
        If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
            Return -1
        End If

        If bteResult Is Nothing Then
            Return -1
        End If

        ' The indicator value is byte 2 of the answer, after the command class and command bytes.
        Results = bteResult(2)

        Return Results

    End Function

    Friend Function INDICATOR_INDICATOR_SET(ByVal nodeid As Integer, ByVal value As Integer) As Boolean

        Dim bteOut() As Byte
        Dim bteResult() As Byte = Nothing

        Try

            bteOut = Zensys.ZWave.FrameGenerator.Zw_IndicatorSetFrame(CByte(value))
            ' The send does not wait and passes no reply class, so True means only that
            ' MASTER_Send_Data reported success.
            If mvarAPI.MASTER_Send_Data(CByte(nodeid), -1, bteOut, False, CommandClasses.Types.Undefined, Nothing, bteResult, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Call LogDebug("Exception in Set_Indicator_Real_Local for node " & nodeid.ToString & ", value " & CStr(value) & ": = " & ex.Message)

        End Try

        Return False

    End Function

    Friend Function LOCK_LOCK_GET(ByVal NodeID As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim bteIn() As Byte = Nothing, RV() As Byte
        Dim bteOut() As Byte

        'Usage: LOCK_LOCK_GET(NodeID)

        bteOut = Zensys.ZWave.FrameGenerator.Zw_LockGetFrame()

        Try

            ' The raw answer frame is returned unparsed. Nothing means the send failed or threw;
            ' with DoNotWait the result is whatever MASTER_Send_Data left in bteIn.
            If mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, bteOut, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.COMMAND_CLASS_LOCK, {&H3}, bteIn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) = False Then
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

        RV = bteIn
        Return RV

    End Function

    Friend Function LOCK_LOCK_SET(ByVal SetValue As Integer, ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal noqueue As Boolean) As Integer

        Dim bteOut As Byte()

        'Usage: LOCK_LOCK_SET(SetValue, NodeID)
        bteOut = Zensys.ZWave.FrameGenerator.Zw_LockSetFrame(CByte(SetValue))

        ' One Set frame is built and handed to Send_To_Collection for every entry in NodeList, and
        ' its integer result is returned unchanged.
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bteOut, noqueue, False)

    End Function

    Friend Function MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET(ByVal node_id As Integer, ByVal Priority As Boolean) As Byte()

        Dim bteOut() As Byte, bteIn() As Byte = Nothing
        Dim bteRV As Byte()

        ' This two-element array with a zero first byte is returned on every failure path, so
        ' callers never receive Nothing from this method.
        Dim bteOneSecure(1) As Byte


        Try

            bteOut = Zensys.ZWave.FrameGenerator.Zw_ManufacturerSpecificGetFrame()
            bteOneSecure(0) = 0

            ' The first attempt leaves security Undefined. If it fails, the same Get is sent again
            ' with UnSecured explicitly before giving up.
            If mvarAPI.MASTER_Send_Data(CByte(node_id), -1, bteOut, True, CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC, {&H5}, bteIn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) = False Then
                'Try this too
                If mvarAPI.MASTER_Send_Data(CByte(node_id), -1, bteOut, True, CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC, {&H5}, bteIn, False, ZW_ConstantsEnums.ZWSecureTrans.UnSecured, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) = False Then
                    Return bteOneSecure
                End If
            End If

            If bteIn Is Nothing Then
                Return bteOneSecure
            End If

            bteRV = bteIn
            Return bteRV

        Catch ex As Exception
        End Try

        Return bteOneSecure

    End Function

    Friend Function MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(ByVal RequestBy As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        ' Answers a peer's manufacturer Get with a fixed eight-byte report describing this
        ' controller.
        If InvalidNode(RequestBy) Then Return False

        Dim bteWork(7) As Byte  'Was 4.  Changed to avoid spec issues.
        Dim bteIn() As Byte = Nothing

        Dim CRC As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim SEC As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' The reply copies the CRC16 and security state of the incoming frame, so it goes back
        ' with the same encapsulation the request used.
        If Not ReceiveFlags Is Nothing Then
            If ReceiveFlags.IsCRC16 Then CRC = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then SEC = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try
            'COMMAND_CLASS_MANUFACTURER_SPECIFIC [COMMAND: MANUFACTURER_SPECIFIC_REPORT]
            '[COMMAND CLASS CODE: 0x72]
            'Response for ApplicationCommandHandler
            bteWork(0) = CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC
            bteWork(1) = ApplicationCommandHandler_Command.MANUFACTURER_SPECIFIC_REPORT
            bteWork(2) = 0 '3th Manufacturer_ID1
            bteWork(3) = CByte(12) '4th Manufacturer_ID2'
            bteWork(4) = 0 '5th Product_Type_ID1
            bteWork(5) = 1 '6th Product_Type_ID2
            bteWork(6) = 0 '7th Product_ID1
            bteWork(7) = 3 '8th Product_ID2

            ' No reply is awaited. False covers both a failed send and an exception, and the
            ' exception is logged only when debug logging is on.
            If mvarAPI.MASTER_Send_Data(RequestBy, -1, bteWork, False, CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC, Nothing, bteIn, False, SEC, CRC, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            If gDebugLog Then
                Call LogDebug("Error in MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT sending to node " & RequestBy.ToString & ", Ex=" & ex.Message)
            End If
            Return False
        End Try

    End Function

    Friend Function METER_METER_GET_Frame(ByVal ScaleValue As Byte, Optional ByVal RateTypeValue As Byte = 0, Optional ByVal Scale2 As Byte = Nothing) As Byte()

        'Usage: METER_METER_GET(ScaleValue)
        'ScaleValue:Integer corresponds to SCALE in the Z-Wave spec.
        'Although supported by this function, having multiple meters in 
        'one device is not supported by the lib and a correct API would be difficult.
        'Always give 0 for scale2
        Dim bteOut() As Byte

        Try
            ' Scale2 is a Byte, so its default Nothing is 0. A fourth byte is appended only for a
            ' positive Scale2, giving a three- or four-byte frame.
            If Scale2 > 0 Then
                ReDim bteOut(3)
                bteOut(3) = Scale2
            Else
                ReDim bteOut(2)
            End If
            bteOut(0) = CommandClasses.Types.COMMAND_CLASS_METER
            bteOut(1) = Metering_Command.METER_GET
            ' Byte 2 carries the scale in bits 5-3 and the rate type in bits 7-6. Example:
            ' ScaleValue 2 and RateTypeValue 1 give (2 << 3) Or (1 << 6) = 80; scales above 7 are
            ' masked, so 9 acts as 1.
            bteOut(2) = CByte((ScaleValue And 7) << 3)
            If RateTypeValue > 0 Then
                bteOut(2) = bteOut(2) Or CByte(((RateTypeValue And &H3) << 6))
            End If
            Return bteOut

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    Friend Function METER_METER_GET(ByVal node_id As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Frame As Byte(), ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim bteOut, bteIn As Byte()

        bteIn = Nothing

        ' The bytes of "ERROR" are the failure result, so callers must compare the reply against
        ' them rather than test for Nothing.
        bteOut = System.Text.Encoding.Default.GetBytes("ERROR")

        If Frame Is Nothing Then Return bteOut

        Try

            'Usage: METER_METER_GET(ScaleValue)
            'ScaleValue:Integer corresponds to SCALE in the Z-Wave spec.
            'Although supported by this function, having multiple meters in 
            'one device is not supported by the lib and a correct API would be difficult.
            'Always give 0 for scale2

            If mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, Frame, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), CommandClasses.Types.COMMAND_CLASS_METER, {Metering_Command.METER_REPORT}, bteIn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) = False Then
                Return bteOut
            End If

            ' Without waiting there is no report to return, so even a successful send yields the
            ' "ERROR" bytes.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
                Return bteOut
            End If

            Return bteIn

        Catch ex As Exception
            Return bteOut

        End Try

    End Function

    Friend Function METER_METER_RESET(ByRef zd As clsZWaveDevice) As Boolean

        ' Sends a meter reset to the device's node and instance, and updates the device's value to
        ' reflect the outcome.
        If zd Is Nothing Then
            Call LogError("Command to reset a meter device failed - invalid object (1) passed to the procedure.")
            Return False
        End If

        Try

            If InvalidNode(zd.Node_ID) Then
                Call LogError("Command to reset a meter device (" & DeviceName(zd) & ") failed - the node number in the device is invalid.")
                Return False
            End If

            Dim bteOut() As Byte
            ReDim bteOut(1)

            bteOut(0) = CommandClasses.Types.COMMAND_CLASS_METER
            bteOut(1) = Metering_Command.METER_RESET

            Dim bteIn() As Byte = Nothing

            ' The reset is sent without waiting for any reply, so success means only that
            ' MASTER_Send_Data returned True.
            If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bteOut, False, CommandClasses.Types.Undefined, Nothing, bteIn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then
                ' A failed send marks the device value invalid before returning False.
                SetDeviceInvalidValue(zd.dvRef)
                Return False
            Else
                ' On success the device value is set to 0 with the text "Reset" and marked
                ' changed, without reading the meter back.
                Call UpdateValueMarkChange(zd, 0, "Reset")
                Return True
            End If

        Catch ex As Exception
            Call LogError("Command to reset a meter device (" & DeviceName(zd) & ") failed - exception: " & ex.Message)
        End Try

        Return False

    End Function

    Friend Function METER_METER_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim bteOut() As Byte
        Dim bteIn() As Byte
        bteIn = Nothing
        Dim bteError() As Byte

        ' As in METER_METER_GET, the bytes of "ERROR" signal a failure to the caller.
        bteError = System.Text.Encoding.Default.GetBytes("ERROR")

        Try


            'Usage: METER_METER_SUPPORTED_GET()
            '
            'Valid Scales (value parameter) (give values in comment)
            '0:False;ELECTRICITY; (kWh)
            '1:False;GAS; (cubic meters)
            '2:False;WATER; (cubic meters)
            ReDim bteOut(1)
            bteOut(0) = CommandClasses.Types.COMMAND_CLASS_METER
            bteOut(1) = 3 'METER_SUPPORTED_GET

            ' This always waits, matching the answer on command 4. The raw answer is returned
            ' unparsed, and any failed send or exception gives the "ERROR" bytes.
            If mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, bteOut, True, CommandClasses.Types.COMMAND_CLASS_METER, {4}, bteIn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then
                Return bteError
            End If

            Return bteIn

        Catch ex As Exception
            Return bteError

        End Try

    End Function

End Class
End Namespace
