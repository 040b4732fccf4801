' Sends an Entry Control Event Supported Get (class 111, command 4) to a node or endpoint and
' returns the raw reply, or Nothing when the send fails or throws.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class ZWApplication

    Friend Function ENTRYCONTROL_EVENT_SUPPORTED_GET(ByVal NodeID As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim cmd(1) As Byte
        Dim ret_data() As Byte = Nothing

        cmd(0) = 111
        cmd(1) = 4

        Try
            ' The call waits for a reply of this class with command 0x05, and the returned bytes
            ' are passed back unchecked.
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, cmd, True, CommandClasses.Types.ENTRY_CONTROL, New Byte() {&H5}, ret_data, False, _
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
