' Builds a Time Offset Set frame from the PC's time zone and sends it to one node endpoint without
' waiting for a reply. Send failures log a warning and exceptions log at debug level; both return
' False.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports System.Globalization
Imports System.Math

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Sends a Time Offset Set to the node right away. It uses the PC's standard UTC offset and the
    ''' daylight-saving rules for the current year.
    ''' </summary>
    Friend Function TIME_OFFSET_TIME_OFFSET_SET_by_PC_Real(ByVal NodeID As Byte, ByVal Endpoint As Integer) As Boolean

        If InvalidNode(NodeID) Then Return False

        Dim cmd(10) As Byte
        Dim ret_data() As Byte = Nothing

        Try

            'send command
            Dim tz As TimeZone = TimeZone.CurrentTimeZone
            Dim tsUTC As TimeSpan
            tsUTC = tz.GetUtcOffset(DateTime.Now)
            ' GetUtcOffset includes daylight saving when it is active, so the delta is taken off
            ' again to send the standard offset. For UTC-5 in summer, -4h minus 1h gives -5h.
            If tz.IsDaylightSavingTime(DateTime.Now) Then tsUTC = tsUTC.Subtract(tz.GetDaylightChanges(DateTime.Now.Year).Delta)

            Dim tz_dst As DaylightTime
            tz_dst = tz.GetDaylightChanges(DateTime.Now.Year)

            cmd(0) = &H8A
            cmd(1) = &H5
            ' Hour and minute bytes use bit 7 as a sign and the low seven bits as magnitude.
            ' TimeSpan gives both parts as negative for a negative offset, so -5h becomes 0x85 and
            ' -3:30 sends 0x83 and 0x9E.
            If (tsUTC.Hours < 0) Then
                cmd(2) = Convert.ToByte((tsUTC.Hours * -1) And &H7F)
                cmd(2) = cmd(2) Or &H80
            Else
                cmd(2) = Convert.ToByte(tsUTC.Hours And &H7F)
            End If
            If (tsUTC.Minutes < 0) Then
                cmd(3) = Convert.ToByte((tsUTC.Minutes * -1) And &H7F)
                cmd(3) = cmd(3) Or &H80
            Else
                cmd(3) = Convert.ToByte(tsUTC.Minutes)
            End If
            ' The daylight delta is sent in minutes with the same sign bit, so 60 minutes becomes
            ' 0x3C.
            If (tz_dst.Delta.TotalMinutes < 0) Then
                cmd(4) = Convert.ToByte((tz_dst.Delta.TotalMinutes * -1) And &H7F)
                cmd(4) = cmd(4) Or &H80
            Else
                cmd(4) = Convert.ToByte(tz_dst.Delta.TotalMinutes And &H7F)
            End If
            ' The start and end of daylight saving for the current year follow, each as month, day
            ' and hour.
            cmd(5) = Convert.ToByte(tz_dst.Start.Month)
            cmd(6) = Convert.ToByte(tz_dst.Start.Day)
            cmd(7) = Convert.ToByte(tz_dst.Start.Hour)
            cmd(8) = Convert.ToByte(tz_dst.End.Month)
            cmd(9) = Convert.ToByte(tz_dst.End.Day)
            cmd(10) = Convert.ToByte(tz_dst.End.Hour)

            If Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, cmd, False, _
                                                CommandClasses.Types.TIME_OFFSET, Nothing, ret_data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, _
                                                ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then

                LogWarning("Error setting TIME OFFSET information for node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return False
            End If

            Return True

        Catch e As Exception
            LogDebug("Exception setting TIME OFFSET information (Node " & NodeID.ToString & "): " & e.Message, Nothing, "")
            Return False
        End Try

    End Function

End Class
End Namespace
