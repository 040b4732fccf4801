' Builds Z-Wave command frames for several command classes, sends them, and in a few cases parses
' the reply: meter reset, manufacturer data, scene actuator and controller configuration, screen
' metadata, security, alarm sensors, binary sensors and multilevel sensors. Most methods build a
' byte frame by hand or through FrameGenerator and pass it to MASTER_Send_Data. They also pass a
' wait flag and the report command byte(s) they expect, and any reply comes back through the ByRef
' Data buffer. Failure is signalled differently from method to method (Nothing, False, -1, the
' string "ERROR", or the bytes of "ERROR"), so callers must check each method according to its own
' convention. Shared state is the mvarAPI controller API, DM for per-network node lookup, and
' gGlobalTempScaleF for the preferred scale.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application

Namespace HSPI_ZWave
Partial Friend Class ZWApplication
    Inherits System.Object

#Region "METER Command Class"

    ''' <summary>
    ''' Sends one two-byte reset frame to every node in NodeList through Send_To_Collection and
    ''' returns that call's integer result. A Nothing list returns -1 and an empty list returns 0
    ''' without sending anything. NodeList is taken ByRef but is never reassigned here.
    ''' </summary>
    Friend Function METER_METER_RESET(ByRef NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), ByVal NoQueue As Boolean) As Integer

        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return 0

        Try
            Dim cmd(1) As Byte
            cmd(0) = 50
            cmd(1) = 5

            'send it
            Return mvarAPI.gZWave.Send_To_Collection(NodeList, cmd, NoQueue, False)

        Catch ex As Exception
            ' An exception also returns -1, so a caller cannot tell it apart from a Nothing list.
            LogError("Command to reset meter device(s) failed - exception: " & ex.Message, Nothing, "")
            Return -1
        End Try
    End Function

#End Region

#Region "MANUFACTURER_SPECIFIC Command Class"

    ''' <summary>
    ''' Decodes three big-endian 16-bit values from a manufacturer-specific report: bytes 2-3, 4-5
    ''' and 6-7, high byte first. For example, mf(2)=&amp;H01 and mf(3)=&amp;H0F give 1*256+15=271.
    ''' There is no length check, so an mf shorter than 8 bytes throws to the caller. A Nothing zd
    ''' returns without doing anything.
    ''' </summary>
    Friend Sub SaveManufacID(ByRef zd As clsZWaveDevice, ByRef mf() As Byte)
        If zd Is Nothing Then Exit Sub
        zd.ZWRoot.Manufacturer_ID = mf(3) + mf(2) * 256
        zd.ZWRoot.Manufacturer_Prod_Type = mf(5) + mf(4) * 256
        zd.ZWRoot.Manufacturer_Prod_ID = mf(7) + mf(6) * 256
        ' A lookup result of Nothing or an empty string is replaced with "UNKNOWN" so the log line
        ' always shows a name.
        Dim sMfg As String = clsZwave.MfgIDToString(zd.ZWRoot.Manufacturer_ID)
        If sMfg Is Nothing Then sMfg = ""
        If sMfg = "" Then sMfg = "UNKNOWN"
        LogInfo("Z-Wave manufacturer information for node " & zd.Node_ID.ToString & ", ID: " & zd.ZWRoot.Manufacturer_ID.ToString & "=" & vblib.Hex(zd.ZWRoot.Manufacturer_ID) & "H (" & sMfg & "), Type: " & zd.ZWRoot.Manufacturer_Prod_Type.ToString & "=" & vblib.Hex(zd.ZWRoot.Manufacturer_Prod_Type) & "H, ID: " & zd.ZWRoot.Manufacturer_Prod_ID.ToString & "=" & vblib.Hex(zd.ZWRoot.Manufacturer_Prod_ID) & "H", Nothing, "")
    End Sub

#End Region

#Region "SCENE_ACTUATOR_CONF Command Class"
    'ZW093 Non-Z-Wave Plus
    'SCENE_ACTUATOR_CONF SET(1) Requirements
    'SCENE_ACTUATOR_CONF GET(2) Requirements
    'SCENE_ACTUATOR_CONF REPORT(3) Requirements
    Friend Function SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_GET(ByVal Node_ID As Byte, ByVal HomeID As String, ByVal scene_id As Integer) As Byte()
        ' Asks the node for its stored configuration of scene_id and waits (fourth argument True)
        ' for a reply whose command byte is 3. The raw reply comes back through Data. Unlike most
        ' methods here, the interface is looked up per HomeID through DM rather than through
        ' mvarAPI. An invalid node or a missing interface returns Nothing.
        Dim msg_bytes() As Byte
        Dim Data() As Byte = Nothing
        Dim szeData As String = ""
        If ZWave_Utils.InvalidNode(Node_ID) Then Return Nothing
        Dim zapi As ZWaveAPI = Nothing
        ' This runs before the Try, so a scene_id outside 0..255 makes Convert.ToByte throw
        ' OverflowException to the caller instead of returning Nothing.
        msg_bytes = FrameGenerator.Zw_SceneActuatorConfGetFrame(Convert.ToByte(scene_id))
        Try
            zapi = DM.GetNodeIF(Node_ID, HomeID)
            If zapi Is Nothing Then
                Return Nothing
            Else
                zapi.MASTER_Send_Data(Node_ID, -1, msg_bytes, True, Zensys.ZWave.CommandClasses.Types.SceneActuatorConf, New Byte() {3}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            End If
        Catch ex As Exception
            ' An exception returns Nothing. The If/Else below is then the same as returning Data
            ' directly.
            Data = Nothing
        End Try
        If Data Is Nothing Then
            Return Nothing
        Else
            Return Data
        End If
    End Function

    'ZW093 added Exception handling
    Friend Function SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET(ByVal dv As clsZWaveDevice, ByVal scene_id As Integer, ByVal duration As Integer, ByVal level As Integer) As String
        ' Assigning the Integer arguments into Byte slots happens before the Try. So scene_id,
        ' duration or level outside 0..255 raises OverflowException to the caller rather than
        ' returning "ERROR".
        Dim cmd(6) As Byte
        Dim Data() As Byte = Nothing
        Dim szData As String = ""

        cmd(0) = 44
        cmd(1) = 1 'set
        cmd(2) = scene_id
        cmd(3) = duration 'dimming duration

        ' Byte 4 is &H80 in every case except level 255 on a device that is not a
        ' GenericBinarySwitch, where it is 0. For example, a dimmer with level 255 sends 0 then
        ' 255, while the same dimmer with level 50 sends &H80 then 50.
        If (level = 255) Then
            If dv.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GenericBinarySwitch Then
                cmd(4) = &H80
            Else
                cmd(4) = 0
            End If
        Else
            cmd(4) = &H80
        End If
        'cmd(5) is dimming level
        cmd(5) = level
        Try
            ' Sent without waiting and with no expected report type. Whatever Data holds
            ' afterwards is decoded with the system default code page and returned. A refused send
            ' or an exception returns "ERROR".
            If dv.API.MASTER_Send_Data(dv.Node_ID, -1, cmd, False, Zensys.ZWave.CommandClasses.Types.INVALID, Nothing, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return "ERROR"
            If Data Is Nothing Then
                szData = ""
            Else
                szData = System.Text.Encoding.Default.GetString(Data)
            End If
        Catch ex As Exception
            Return "ERROR"
        End Try
        Return szData
    End Function

#End Region

#Region "SCENE_CONTROLLER_CONF Command Class"

    'ZW094 added exception handling
    Friend Function SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(ByVal zd As clsZWaveDevice, ByVal group As Byte) As Byte()

        ' Requests the scene configuration for one group and waits for a reply whose command byte
        ' is 3. The return value of MASTER_Send_Data is ignored, so the outcome is judged only by
        ' Data: the raw reply, or Nothing.
        If zd Is Nothing Then Return Nothing
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return Nothing

        ' The three-byte frame is the class byte, the get command 2, and the group number.
        Dim cmd(2) As Byte
        Dim Data() As Byte = Nothing
        Dim szData As String = ""

        cmd(0) = 45
        cmd(1) = 2 'get
        cmd(2) = group

        Try
            zd.API.MASTER_Send_Data(zd.Node_ID, -1, cmd, True, Zensys.ZWave.CommandClasses.Types.SceneControllerConf, New Byte() {3}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
        Catch ex As Exception
            Data = Nothing
        End Try
        Return Data
    End Function

    Friend Function SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(ByVal nodeid As Integer, ByVal scene_id As Integer, ByVal duration As Integer, ByVal button_number As Integer) As String
        ' Sends a five-byte set frame holding the button number, scene and duration through
        ' mvarAPI, without waiting and without checking the node number first. It returns "" when
        ' the send is accepted, and "ERROR" when it is refused or throws. The Integer arguments
        ' are narrowed to Byte outside the Try, so out-of-range values throw to the caller.
        Dim cmd(4) As Byte
        Dim Data() As Byte = Nothing
        Dim szData As String = "ERROR"
        'ZW094
        'SCENE_CONTROLLER_CONF_SET(1) Requirements
        cmd(0) = 45
        cmd(1) = 1
        cmd(2) = button_number
        cmd(3) = scene_id
        cmd(4) = duration
        LogDebug("SET SCENE CONFIG IN CONTROLLER AT NODE " & nodeid.ToString & " FOR SCENE " & scene_id.ToString & " ON BUTTON " & button_number.ToString, Nothing, "")

        Try
            If mvarAPI.MASTER_Send_Data(nodeid, -1, cmd, False, Zensys.ZWave.CommandClasses.Types.INVALID, Nothing, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return "ERROR"
        Catch ex As Exception
            ' szData still holds its initial "ERROR" at this point.
            Return szData
        End Try
        Return ""

    End Function

#End Region

#Region "SCREEN_MD Command Class"

    ''' <summary>
    ''' Builds the get frame through FrameGenerator and waits only when eWait is Wait, expecting a
    ''' reply whose command byte is 6. Instance -1 is the default used by the other single-node
    ''' calls here. It returns the raw Data, or Nothing after an exception; the send result itself
    ''' is not checked.
    ''' </summary>
    Friend Function SCREEN_MD_SCREEN_MD_GET(ByVal NodeID As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, Optional Instance As Integer = -1) As Byte()
        Dim msg_bytes() As Byte
        Dim Data() As Byte = Nothing
        Try
            msg_bytes = FrameGenerator.Zw_ScreenMdGetFrame(1, 0)
            mvarAPI.MASTER_Send_Data(NodeID, Instance, msg_bytes, IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Zensys.ZWave.CommandClasses.Types.ScreenMd, New Byte() {6}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
        Catch ex As Exception
            Data = Nothing
        End Try
        Return Data
    End Function

#End Region

#Region "SECURITY Command Class"

    'ZW096 Non-Z-Wave Plus
    'implemented
    'SECURITY_COMMANDS_SUPPORTED_GET MANDATORY REQUIREMENTS
    'Upon sending a SECURITY_COMMANDS_SUPPORTED_GET command to the unpaired Z-Wave Controller
    'The Node MUST send the SECURITY_COMMANDS_SUPPORTED_REPORT command.
    Friend Function SECURITY_SECURITY_COMMANDS_SUPPORTED_GET(ByVal node_id As Integer, Optional Instance As Integer = -1) As Boolean
        ' Sends the commands-supported get without waiting, using undefined transport security,
        ' and discards any reply. It returns True only when MASTER_Send_Data accepts the frame
        ' without throwing, so it reports that the send happened, not what the node supports.
        Dim msg_bytes() As Byte
        Dim Data() As Byte = Nothing
        Try
            msg_bytes = FrameGenerator.Zw_SecurityCommandsSupportedGetFrame()
            If mvarAPI.MASTER_Send_Data(node_id, Instance, msg_bytes, False, Zensys.ZWave.CommandClasses.Types.SECURITY, New Byte() {3}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    'ZW096 Z-Wave Plus
    'all implemented
    'SECURITY COMMANDS SUPPORTED GET MANDATORY REQUIREMENTS
    Friend Function SECURITY_COMMANDS_SUPPORTED_GET(ByVal node_id As Integer, Optional Instance As Integer = -1) As Byte()
        ' Same frame as the method above, but it waits for a reply whose command byte is 3 and
        ' forces Secure transport. It returns the reply bytes, or Nothing when the send is refused
        ' or throws.
        Dim msg_bytes() As Byte
        Dim Data() As Byte = Nothing
        Try
            msg_bytes = FrameGenerator.Zw_SecurityCommandsSupportedGetFrame()
            If mvarAPI.MASTER_Send_Data(node_id, Instance, msg_bytes, True, Zensys.ZWave.CommandClasses.Types.SECURITY, New Byte() {3}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Secure, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        Return Data
    End Function

    ''' <summary>
    ''' Sends a scheme get carrying SS0Flag unsecured and waits for a reply whose command byte is 5.
    ''' It then requires at least three bytes, class &amp;H98 and command 5. Because SS0Flag is 0,
    ''' the mask test at the end holds for any third byte, so the result is True exactly when a
    ''' well-formed three-byte report arrives. For example, {&amp;H98, 5, &amp;H00} gives 0 And 0 =
    ''' 0, which is True.
    ''' </summary>
    Friend Function SECURITY_SECURITY_SCHEME_GET(ByVal NodeID As Integer) As Boolean
        Dim msg_bytes(2) As Byte
        Dim Data() As Byte = Nothing
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        Dim SS0Flag As Byte = 0 'Supported Security Scheme "S0" Flag 0x00 on
        msg_bytes(0) = &H98
        msg_bytes(1) = &H4
        msg_bytes(2) = SS0Flag
        Try
            ' Sent explicitly as UnSecured, unlike the Secure supported-commands get above.
            If mvarAPI.MASTER_Send_Data(NodeID, -1, msg_bytes, True, Zensys.ZWave.CommandClasses.Types.SECURITY, New Byte() {5}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.UnSecured, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return False
            If Data Is Nothing Then Return False
        Catch ex As Exception
            Return False
        End Try
        ' These checks run after the Try, and they guard the indexing below against a short or
        ' foreign reply.
        If Data.Length < 3 Then Return False
        If Not Data(0) = &H98 Then Return False
        If Not Data(1) = 5 Then Return False
        Dim NetworkSchemeReportByteThird As Byte = Data(2) 'third byte of the security network scheme report holds the security scheme by bit

        If (NetworkSchemeReportByteThird And SS0Flag) = SS0Flag Then
            'secure
            Return True
        Else
            'unsecured
            Return False
        End If
    End Function

#End Region

#Region "SENSOR_ALARM Command Class"

    'ZW098 Z-Wave Plus
    'all required functions added and implemented
    'also implemented was
    'SENSOR_ALARM_SUPPORTED_GET(4)
    'SENSOR_ALARM_SUPPORTED_GET MANDATORY REQUIREMENTS
    Friend Function SENSOR_ALARM_SENSOR_ALARM_GET(ByVal node_id As Integer, ByVal SensorType As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        ' Waits for a reply whose command byte is 2 and passes Priority through to the send. A
        ' refused send or an exception returns the default-encoded bytes of "ERROR", not Nothing,
        ' so callers must compare the content. A send that is accepted but leaves Data as Nothing
        ' returns Nothing.
        Dim cmd() As Byte
        Dim Data() As Byte = Nothing
        Dim szData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            cmd = FrameGenerator.Zw_SensorAlarmGetFrame(SensorType)
            If mvarAPI.MASTER_Send_Data(node_id, Instance, cmd, True, Zensys.ZWave.CommandClasses.Types.SensorAlarm, New Byte() {2}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) = False Then Return szData
        Catch ex As Exception
            Return szData
        End Try
        Return Data
    End Function

    ''' <summary>
    ''' Splits the 16-bit silence duration into a high byte and a low byte. For example, 300 s is
    ''' &amp;H012C, giving Duration(0)=&amp;H01 and Duration(1)=&amp;H2C. It passes 1 together with
    ''' the one-byte Mask array, then sends the frame to every node parsed from the NodeList string.
    ''' A list that parses to Nothing or to no nodes returns 0 without sending. There is no Try
    ''' here, so conversion or send exceptions reach the caller.
    ''' </summary>
    Friend Function SENSOR_ALARM_SENSOR_ALARM_SET(ByVal AlarmMode As ZW_ConstantsEnums.ZW_SENSOR_ALARM_MODE, ByVal AlarmSilenceMASK As ZW_ConstantsEnums.ZW_SENSOR_ALARM_MASKS, ByVal SilenceDurationSec As UInt16, ByVal NodeList As String, ByVal noqueue As Boolean) As Integer
        Dim Frame() As Byte
        Dim Duration(1) As Byte
        Dim Mask(0) As Byte
        Duration(0) = (SilenceDurationSec And &HFF00) >> 8
        Duration(1) = (SilenceDurationSec And &HFF)
        Dim alm As Byte = Convert.ToByte(AlarmMode)
        Mask(0) = Convert.ToByte(AlarmSilenceMASK)
        Frame = FrameGenerator.Zw_SensorAlarmSetFrame(alm, Duration(0), Duration(1), 1, Mask)
        Dim NewList As List(Of Byte) = ZWave_Utils.Convert_NodeList_String_to_Byte_List(NodeList)
        If NewList Is Nothing Then Return 0
        If NewList.Count = 0 Then Return 0
        Return mvarAPI.gZWave.Send_To_NodeList_Real(NewList.ToArray, Frame, False)

    End Function

    'SENSOR_ALARM_SUPPORTED_GET MANDATORY REQUIREMENTS
    Friend Function SENSOR_ALARM_SENSOR_ALARM_SUPPORTED_GET(ByVal node_id As Integer, Optional Instance As Integer = -1) As Byte()
        ' Waits for a reply whose command byte is 4. It follows the same convention as the alarm
        ' get: "ERROR" bytes on a refused send or an exception, otherwise the raw Data.
        Dim msg_bytes() As Byte
        Dim Data() As Byte = Nothing
        Dim szData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            msg_bytes = FrameGenerator.Zw_SensorAlarmSupportedGetFrame()
            If mvarAPI.MASTER_Send_Data(node_id, Instance, msg_bytes, True, Zensys.ZWave.CommandClasses.Types.SensorAlarm, New Byte() {4}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return szData
        Catch ex As Exception
            Return szData
        End Try
        Return Data
    End Function

#End Region

#Region "SENSOR_BINARY Command Class"

    'ZW098 Z-Wave Plus
    'SENSOR_BINARY_GET(2) MANDATORY REQUIREMENTS
    Friend Function SENSOR_BINARY_SENSOR_BINARY_GET(ByVal node_id As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        ' A two-byte version-1 get that waits only when eWait is Wait and expects a reply whose
        ' command byte is 3. The send result is ignored, and an exception yields Nothing.
        Dim cmd(1) As Byte
        Dim Data() As Byte = Nothing
        Try
            cmd(0) = 48
            cmd(1) = 2
            mvarAPI.MASTER_Send_Data(node_id, Instance, cmd, IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Zensys.ZWave.CommandClasses.Types.SensorBinary, New Byte() {3}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

        Catch ex As Exception
            Data = Nothing
        End Try
        Return Data

    End Function
    'SENSOR_BINARY_GET(2) MANDATORY REQUIREMENTS
    'SENSOR_BINARY_SUPPORTED_GET_SENSOR(4) OPTIONAL REQUIREMENTS
    Friend Function SENSOR_BINARY_SENSOR_BINARY_GET_V2(ByVal node_id As Integer, ByVal Sensor As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        ' Adds the requested sensor type as a third byte. The reply is kept only if it has at
        ' least 4 bytes and its fourth byte equals that type. For example, requesting type 6 and
        ' getting a reply with Data(3)=12 returns Nothing. Bytes 0-2 of the reply are not checked.
        Dim cmd(2) As Byte
        Dim Data() As Byte = Nothing
        Try
            cmd(0) = 48
            cmd(1) = 2
            cmd(2) = CByte(Sensor)
            mvarAPI.MASTER_Send_Data(node_id, Instance, cmd, IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Zensys.ZWave.CommandClasses.Types.SensorBinary, New Byte() {3}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)
            If Data Is Nothing Then Return Nothing
            If Data.Length < 4 Then Return Nothing
            If Not Data(3) = CByte(Sensor) Then Return Nothing
        Catch ex As Exception
            Data = Nothing
        End Try
        Return Data
    End Function
    'SENSOR_BINARY_SUPPORTED_GET_SENSOR(4) OPTIONAL REQUIREMENTS
    Friend Function SENSOR_BINARY_SUPPORTED_GET_SENSOR(ByVal node_id As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        ' Sends command 1 and expects a reply whose command byte is 4. It returns the raw
        ' supported-sensor report, which is meant to be decoded by
        ' Handle_SENSOR_BINARY_SUPPORTED_SENSOR_REPORT.
        Dim cmd(1) As Byte
        Dim Data() As Byte = Nothing
        Try
            cmd(0) = 48
            cmd(1) = 1
            mvarAPI.MASTER_Send_Data(node_id, Instance, cmd, IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Zensys.ZWave.CommandClasses.Types.SensorBinary, New Byte() {4}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

        Catch ex As Exception
            Data = Nothing
        End Try
        Return Data
    End Function
    'SENSOR_BINARY_SUPPORTED_SENSOR_REPORT(5) MANDATORY REQUIREMENTS
    Friend Function Handle_SENSOR_BINARY_SUPPORTED_SENSOR_REPORT(ByVal bte() As Byte, ByRef Data As clsZWaveDataV3dot0, ByRef Sensors() As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE) As Boolean
        ' Checks the &H30 &H04 header, stores the raw report in Data.Support_Byte, and decodes the
        ' bitmask that starts at byte 2. Bit k of byte i stands for sensor type (i-2)*8+k. For
        ' example, {&H30,&H04,&H06} yields types 1 and 2, and a following byte &H01 adds type 8.
        ' An early False leaves Sensors untouched.
        If Data Is Nothing Then Return False
        If bte Is Nothing Then Return False
        If bte.Length < 3 Then Return False
        Dim Sensorlist As New List(Of ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE)
        Dim bit As ZW_ConstantsEnums.SENSOR_BINARY_SENSOR_TYPE = &HFD
        Try
            ' And does not short-circuit, but the length check above already guarantees that both
            ' indexes exist.
            If bte(0) = &H30 And bte(1) = &H4 Then
            Else
                Return False
            End If
            ' Sensors is cleared before decoding, so an exception part way through leaves the
            ' caller with Nothing rather than a partial list.
            Sensors = Nothing
            Data.Support_Byte = bte
            For i As Integer = 2 To bte.Length - 1
                Dim k As Integer = 0
                Do Until k > 7
                    ' When a report has more than 32 mask bytes, the type number exceeds 255 and
                    ' CByte throws. That exception is caught below and returns False, after
                    ' Support_Byte has already been stored.
                    bit = CByte((i - 2) * 8 + k)
                    ' Type 0 is never added, so bit 0 of the first mask byte is ignored.
                    If bit = 0 Then
                    Else
                        ' Math.Pow gives the single-bit masks 1, 2, 4 up to 128 for k from 0 to 7.
                        Dim val As Byte = CByte(Math.Pow(2, k))
                        If (bte(i) And val) <> 0 Then
                            Sensorlist.Add(bit)
                        End If
                    End If
                    k += 1
                Loop
            Next
            Sensors = Sensorlist.ToArray
            Return True
        Catch ex As Exception
            LogError("Exception handling SENSOR BINARY SUPPORTED SENSOR REPORT: " & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

#End Region

#Region "SENSOR_MULTILEVEL Command Class"

    'ZW099 Z-Wave Plus
    'all required functions
    'SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(4) implemented and ZW_SENSOR_MULTILEVEL_COMMON_GET(3) located here
    'SENSOR_MULTILEVEL_GET MANDATORY REQUIREMENTS
    'if the requested unit is not unique, the device MUST decide upon and set SensorScale accordingly in the
    'REPORT Command
    Friend Shared Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(ByVal CCVer As Byte, ByVal SensorType As Byte, ByVal SensorScale As Byte) As Byte()
        ' Versions below 5 get a bare two-byte get with no type or scale. From version 5 onward,
        ' the frame adds the sensor type and a scale in bits 3-4. Luminance always uses scale 1.
        ' Other types in the listed groups get 1 or 2 only when SensorScale is nonzero and
        ' gGlobalTempScaleF is True; otherwise, and for any unlisted type, the scale is 0. An
        ' exception returns Nothing.
        Try
            If CCVer < 5 Then
                Dim frame1(1) As Byte
                frame1(0) = &H31
                frame1(1) = &H4
                Return frame1
            Else
                Dim frame(3) As Byte
                Dim SensorScaleSet As Byte = 0
                frame(0) = &H31
                frame(1) = &H4
                frame(2) = SensorType
                Select Case SensorType
                    Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance
                        SensorScaleSet = 1
                    Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature
                        ' SensorScale is already a Byte, so And &HFF leaves it unchanged and this
                        ' is simply a nonzero test.
                        If (SensorScale And &HFF) <> 0 Then 'zero
                            If gGlobalTempScaleF = True Then SensorScaleSet = 1 'Fahrenheit
                        End If
                    ' These non-temperature types are also gated by gGlobalTempScaleF, so the
                    ' preferred-scale flag affects them as well.
                    Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow
                        If (SensorScale And &HFF) <> 0 Then 'zero
                            If gGlobalTempScaleF = True Then SensorScaleSet = 1
                        End If
                    Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance
                        If (SensorScale And &HFF) <> 0 Then 'zero
                            If gGlobalTempScaleF = True Then SensorScaleSet = 2
                        End If
                End Select
                'shift accordingly
                frame(3) = SensorScaleSet << 3
                Return frame
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'SENSOR_MULTILEVEL_GET MANDATORY REQUIREMENTS
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(ByVal node_id As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, ByVal Frame() As Byte, ByVal Priority As Boolean) As Byte()

        ' Expects a Frame from SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame. The expected-reply
        ' bytes depend on its length: a two-byte frame expects only report command 5, while a
        ' longer frame also adds Frame(2), the requested sensor type. A Nothing frame, a refused
        ' send or an exception returns the "ERROR" bytes, and both Try levels return the same
        ' value.
        Dim Data() As Byte = Nothing
        Dim szData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        If Frame Is Nothing Then Return szData
        Try
            Dim rSup As Byte()
            If Frame.Length < 3 Then
                '4.66 of zw090
                ReDim rSup(0)
                rSup(0) = &H5
            Else
                ReDim rSup(1)
                rSup(0) = &H5
                rSup(1) = Frame(2)
            End If
            Try
                'ZW099 passing the supported sensor and scale here to conform specific to the command over z-wave
                If mvarAPI.MASTER_Send_Data(node_id, Instance, Frame, IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Zensys.ZWave.CommandClasses.Types.SensorMultiLevel, rSup, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) = False Then Return szData
            Catch ex As Exception
                Return szData
            End Try
            Return Data
        Catch ex As Exception
            Return szData
        End Try

    End Function
    'ZW099 Optional on this one SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE(6)
    'SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE MANDATORY REQUIREMENTS
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SCALE(ByVal node_id As Integer, ByVal SensorType As Byte, Optional Instance As Integer = -1) As Byte()
        ' Sends command 3 with the sensor type and expects reply command 6 together with that same
        ' type. It follows the "ERROR"-bytes convention on a refused send or an exception.
        Dim msg_bytes(2) As Byte
        Dim Data() As Byte = Nothing
        Dim szData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try

            Dim CmdRes As Byte = 6

            msg_bytes(0) = &H31
            msg_bytes(1) = &H3
            msg_bytes(2) = SensorType
            If mvarAPI.MASTER_Send_Data(node_id, Instance, msg_bytes, True, Zensys.ZWave.CommandClasses.Types.SensorMultiLevel, New Byte() {CmdRes, SensorType}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return szData
        Catch ex As Exception
            Return szData
        End Try
        Return Data
    End Function

    'ZW099 Z-Wave Plus
    'ZW_SENSOR_MULTILEVEL_SUPPORTED_SENSOR_REPORT(2) MANDATORY REQUIREMENTS
    'SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR(1) MANDATORY REQUIREMENTS
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_SUPPORTED_GET_SENSOR(ByVal node_id As Integer, Optional Instance As Integer = -1) As Byte()
        ' Sends command 1 and waits for reply command 2, the supported-sensor report. It returns
        ' the raw bytes, or the "ERROR" bytes on a refused send or an exception.
        Dim msg_bytes(1) As Byte
        Dim Data() As Byte = Nothing
        Dim szData() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            msg_bytes(0) = 49
            msg_bytes(1) = 1
            If mvarAPI.MASTER_Send_Data(node_id, Instance, msg_bytes, True, Zensys.ZWave.CommandClasses.Types.SensorMultiLevel, New Byte() {2}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then Return szData
        Catch ex As Exception
            Return szData
        End Try
        Return Data
    End Function

#End Region


End Class
End Namespace
