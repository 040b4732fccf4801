' Talks to Irrigation nodes: one call fetches the info report as raw bytes, and the other starts a
' valve run. The valve run keeps the last valve id per node in LastValveSet, so a later call with
' valve id 0 can address that valve again.
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class ZWApplication

    Friend Function IRRIGATION_INFO_GET(ByVal NodeID As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim cmd(1) As Byte
        Dim ret_data() As Byte = Nothing

        cmd(0) = 107
        cmd(1) = 1

        Try
            ' Class 107 command 1 is the info Get. The send waits for command 0x02, and any
            ' failure returns Nothing.
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, cmd, True, CommandClasses.Types.IRRIGATION, New Byte() {&H2}, ret_data, False, _
                                            ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                            ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                ret_data = Nothing
            End If
        Catch ex As Exception
            ret_data = Nothing
        End Try

        Return ret_data

    End Function

    ''' <summary>
    ''' valve_data packs the valve id in its low byte and a run time in minutes above it. The result
    ''' is the send's success; the send is not in a Try, so its exceptions reach the caller.
    ''' </summary>
    Friend Function IRRIGATION_VALVE_RUN(valve_data As Integer, ByRef zd As clsZWaveDevice, noqueue As Boolean, Optional UpdateOnError As Boolean = False) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim cmd() As Byte
        Dim pos As Byte = 0

        'constructing the frame
        Dim valve_id As Integer = valve_data And 255
        ' Minutes become seconds. For example, valve_data 0x0A03 gives valve 3 and 10 minutes, or
        ' 600 seconds, sent as 0x02 and 0x58. Only the low 16 bits of the seconds fit the two
        ' bytes.
        Dim valve_duration As Integer = (valve_data >> 8) * 60
        Dim valve_duration_hi_byte As Byte
        Dim valve_duration_lo_byte As Byte

        If valve_id > 0 Then
            ' valve_id greater than zero indicates a valve state change
            valve_duration_hi_byte = (valve_duration And 65280) >> 8
            valve_duration_lo_byte = valve_duration And 255
            LastValveSet(zd.Node_ID) = valve_id
        Else
            ' valve_id of zero indicates a duration change for the active valve
            valve_duration_hi_byte = 0
            valve_duration_lo_byte = 0
            ' With valve id 0 the frame names the node's last valve with a zero duration, and the
            ' minutes in valve_data are ignored.
            valve_id = LastValveSet(zd.Node_ID)
        End If

        cmd = FrameGenerator.Zw_IrrigationValveRunFrame(pos, valve_id, valve_duration_hi_byte, valve_duration_lo_byte)

        Dim ret_data() As Byte = Nothing

        'master node supports supersets of this command, send it to node
        If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, cmd, False, 0, Nothing, ret_data, False, _
                                    ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
End Namespace
