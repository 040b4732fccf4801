' Builds and sends Sound Switch (class 0x79) frames. The two Get calls wait for a report and
' return its raw bytes, or Nothing on any failure. The two Set calls send without waiting for a
' reply and return only whether the send succeeded. Set calls use the device's own command class
' instance, while the Gets take a node id and an optional instance.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class ZWApplication

    ''' <summary>
    ''' Asks for details of one tone. The tone id goes in the third byte, and the send waits for
    ''' command 0x04.
    ''' </summary>
    Friend Function SOUNDSWITCH_TONE_INFO_GET(ByVal NodeID As Integer, ByVal toneid As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim cmd(2) As Byte
        Dim ret_data() As Byte = Nothing

        cmd(0) = &H79
        cmd(1) = &H3
        cmd(2) = toneid

        Try
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, cmd, True, CommandClasses.Types.SOUND_SWITCH, New Byte() {&H4}, ret_data, False, _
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
    ''' Frame 0x79 0x08 followed by the tone number plays that tone. zd must have ZWData and a valid
    ''' node id, otherwise False is returned before any send. An exception from the send is not
    ''' caught here.
    ''' </summary>
    Friend Function SOUNDSWITCH_TONE_PLAY_SET(tone As Integer, ByRef zd As clsZWaveDevice, noqueue As Boolean, Optional UpdateOnError As Boolean = False) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim cmd(2) As Byte
        Dim pos As Byte = 0
        Dim ret_data() As Byte = Nothing

        'constructing the frame
        cmd(0) = &H79
        cmd(1) = &H8

        cmd(2) = tone

        'master node supports supersets of this command, send it to node
        If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, cmd, False, 0, Nothing, ret_data, False, _
                                    ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Frame 0x79 0x05 carries the volume and the default tone id as its last two bytes, in that
    ''' order. The same device checks as the tone play apply.
    ''' </summary>
    Friend Function SOUNDSWITCH_CONFIGURATION_SET(volume As Integer, default_tone_identifier As Integer, ByRef zd As clsZWaveDevice, noqueue As Boolean, Optional UpdateOnError As Boolean = False) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim cmd(3) As Byte
        Dim pos As Byte = 0
        Dim ret_data() As Byte = Nothing

        'constructing the frame
        cmd(0) = &H79
        cmd(1) = &H5

        cmd(2) = volume
        cmd(3) = default_tone_identifier

        'master node supports supersets of this command, send it to node
        If mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, cmd, False, 0, Nothing, ret_data, False, _
                                    ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Asks the node for its Sound Switch info with command 0x01 and waits for command 0x02. Unlike
    ''' the tone info Get, it takes no parameter.
    ''' </summary>
    Friend Function SOUNDSWITCH_INFO_GET(ByVal NodeID As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim cmd(1) As Byte
        Dim ret_data() As Byte = Nothing

        cmd(0) = &H79
        cmd(1) = &H1

        Try
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, cmd, True, CommandClasses.Types.SOUND_SWITCH, New Byte() {&H2}, ret_data, False, _
                                            ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                            ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                ret_data = Nothing
            End If
        Catch ex As Exception
            ret_data = Nothing
        End Try

        Return ret_data

    End Function

End Class
End Namespace
