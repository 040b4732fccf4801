Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.GenericDevices


Namespace HSPI_ZWave
Partial Friend Class ZWApplication

#Region "Command Class handling - Class specific functions"

 

    'Returns false if something went wrong
    Friend Function METER_PULSE_METER_PULSE_GET(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Priority As Boolean) As Byte()
        ' Failures return the ASCII bytes of "ERROR" rather than Nothing, so callers must compare
        ' against that marker and not just test for Nothing.
        If zd Is Nothing = True Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        Dim frame As Byte()
        Dim response As Byte() = Nothing
        Dim status As Boolean

        If ZWave_Utils.InvalidNode(zd.Node_ID) = True Then
            Util.LogError("Cannot get the meter pulse count for " & Util.DeviceName(zd.dvRef) & " as the node ID cannot be determined.")
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        frame = FrameGenerator.Zw_MeterPulseGetFrame()

        Try
            ' The device's own command class instance is used here, where the multi-channel and
            ' power level calls pass -1. The send is accepted only when a Meter_Pulse reply with
            ' command &H5 is expected.
            status = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, frame, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), CommandClasses.Types.Meter_Pulse, {&H5}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)

            If status = False Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            ' With DoNotWait the reply is handed back unchecked, and it may be Nothing; only
            ' waited calls get the class, command and length checks below.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
                Return response
            End If
        Catch ex As Exception
            ' An exception is folded into the same "ERROR" marker as a failed send, so callers see
            ' one failure shape.
            response = Nothing
        End Try

        If response Is Nothing Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        ' A reply shorter than six bytes is refused here, before any byte is read, so the index
        ' checks below cannot run past the end.
        If response.Length < 6 Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        ' Only a Meter_Pulse report (command 5) is passed on; any other reply that reached here is
        ' turned into the "ERROR" marker.
        If response(0) = CommandClasses.Types.Meter_Pulse And response(1) = 5 And response.Length > 5 Then
        Else
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        Return response
    End Function


    ''' <summary>
    ''' Execute the Multi_Channel_Capability_Get command
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="EndPoint"></param>
    ''' <returns></returns>
    Friend Function MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_GET(ByVal NodeID As Integer, ByVal EndPoint As Byte) As Byte()
        Dim DataSet(2) As Byte
        Dim DataReceived As Byte() = Nothing

        Try
            Dim DeviceEP As Byte = &H7F And EndPoint
            DataSet(0) = CommandClasses.Types.Multi_Channel
            DataSet(1) = 9
            DataSet(2) = EndPoint
            ' Waits for command 10, the capability report. Failure and exceptions both return
            ' Nothing here, not the "ERROR" marker used by the meter pulse call.
            If Not mvarAPI.MASTER_Send_Data(NodeID, -1, DataSet, True, CommandClasses.Types.Multi_Channel, {10}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return Nothing
            End If
            Return DataReceived
        Catch excep As Exception
            Util.LogError("Exception in Z-Wave Multi_Channel_Capability_Get for node " & NodeID.ToString & ": " & excep.Message)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Execute the Multi_Channel_End_Point_Get command
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <returns></returns>
    Friend Function MULTI_CHANNEL_MULTI_CHANNEL_END_POINT_GET(ByVal NodeID As Integer) As Byte()
        Dim DataSet(1) As Byte
        Dim DataReceived As Byte() = Nothing

        Try
            DataSet(0) = CommandClasses.Types.Multi_Channel
            DataSet(1) = 7
            ' Command 7 is the request and command 8 the awaited reply; failures return Nothing.
            If Not mvarAPI.MASTER_Send_Data(NodeID, -1, DataSet, True, CommandClasses.Types.Multi_Channel, {8}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return Nothing
            End If
            Return DataReceived
        Catch excep As Exception
            Util.LogError("Exception in Z-Wave Multi_Channel_End_Point_Get for node " & NodeID.ToString & ": " & excep.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Execute the Multi_Instance_Get command
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ZWCC"></param>
    ''' <returns></returns>
    Friend Function MULTI_INSTANCE_MULTI_INSTANCE_GET(ByVal NodeID As Integer, ByVal ZWCC As CommandClasses.Types) As Byte()
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend As Byte()
        Try
            DataToSend = FrameGenerator.Zw_MultiInstanceGetFrame(Convert.ToByte(ZWCC))
            ' The reply filter is Multi_Channel command 5, although the frame comes from the
            ' multi-instance generator.
            If Not mvarAPI.MASTER_Send_Data(NodeID, -1, DataToSend, True, CommandClasses.Types.Multi_Channel, {5}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return Nothing
            End If
            Return DataReceived
        Catch excep As Exception
            Util.LogError("Exception in Z-Wave Multi_Instance_Get for node " & NodeID.ToString & ": " & excep.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Requests a Multi Channel Capability for a device
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="EP"></param>
    ''' <param name="ReceiveFlags">We will need to pass on any received security options to the reply</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_REPORT(ByVal NodeID As Integer, ByVal EP As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        Dim DataSet As Byte()
        Dim DataReceived As Byte() = Nothing
        Dim SC As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        Dim CRC As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined

        ' The reply is sent back with the same CRC16 and security settings the request arrived
        ' with; with no flags both stay Undefined.
        If ReceiveFlags IsNot Nothing Then
            'we will preserve any received security flags
            If ReceiveFlags.IsCRC16 Then CRC = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then SC = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Try
            Dim GD As GenericDevice = Nothing

            ' Both lookups must succeed or nothing is sent and False is returned, because their
            ' keys become bytes 3 and 4 of the report.
            GD = FindByKey(&H2)
            If GD Is Nothing Then Return False

            Dim SD As SpecificDevice = Nothing
            Dim SDs As List(Of SpecificDevice) = GD.SpecificDevices
            SD = GD.FindSpecificByName(SpecificDeviceTypes.Multilevel_Remote_Controll)

            If SD Is Nothing Then Return False

            ' First make a list of supported classes:
            Dim CCs As New List(Of CommandClasses.Types)

            'First those in the above specific device type:
            CCs.Add(CommandClasses.Types.BASIC)
            CCs.Add(CommandClasses.Types.SWITCH_MULTILEVEL)
            CCs.Add(CommandClasses.Types.SWITCH_BINARY)
            CCs.Add(CommandClasses.Types.ASSOCIATION)
            CCs.Add(CommandClasses.Types.MULTI_INSTANCE_ASSOCIATION)
            CCs.Add(CommandClasses.Types.SCENE_ACTIVATION)
            CCs.Add(CommandClasses.Types.SCENE_ACTUATOR_CONF)
            CCs.Add(CommandClasses.Types.SCENE_CONTROLLER_CONF)

            'Now the Actual list we report:
            Dim Classes() As CommandClasses.Types = CCs.ToArray()

            ' The upper bound 3 + n + 1 gives 5 + n bytes: class, command, EP, generic key,
            ' specific key, then one byte per class. With the eight classes above that is 13
            ' bytes, and the classes fill indices 5 to 12.
            ReDim DataSet(3 + Classes.Length + 1)
            DataSet(0) = CommandClasses.Types.Multi_Channel
            DataSet(1) = 10 ' Command for Multi_Channel_Capability_Report
            DataSet(2) = EP
            DataSet(3) = GD.Key
            DataSet(4) = SD.Key
            Array.Copy(Classes, 0, DataSet, 5, Classes.Length)

            ' This is a report, so no reply is awaited; True means only that the send call
            ' succeeded.
            If Not mvarAPI.MASTER_Send_Data(NodeID, -1, DataSet, False, CommandClasses.Types.Multi_Channel, Nothing, DataReceived, False, SC, CRC, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return False
            End If

            Return True

        Catch excep As Exception
            Util.LogError("Exception in Z-Wave Multi_Channel_Capability_Report for node " & NodeID.ToString & ", EP " & EP.ToString & " := " & excep.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' This function is used to send a NULL command to a Z-Wave device.
    ''' </summary>
    ''' <param name="nodeid">Node ID of device to send message to.</param>
    ''' <returns>True if success, false otherwise.</returns>
    ''' <remarks></remarks>
    Friend Function NO_OPERATION_NO_OPERATION_SET(ByVal nodeid As Integer, Optional ByVal Priority As Boolean = False) As Boolean
        Dim msgTosend(0) As Byte
        Dim result() As Byte = Nothing

        Try
            msgTosend(0) = CommandClasses.Types.NOP
            ' A one-byte frame with no reply awaited. Failures are logged only when debug logging
            ' is on, and exceptions give False without any log entry.
            If Not mvarAPI.MASTER_Send_Data(nodeid, -1, msgTosend, False, CommandClasses.Types.NOP, Nothing, result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then
                If gDebugLog = True Then Util.LogDebug("Unable to send a NULL command to Z-Wave device " & nodeid.ToString)
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This function is used to send a NULL command to a Z-Wave device.
    ''' </summary>
    ''' <param name="nodeid">Node ID of device to send message to.</param>
    ''' <returns>True if success, false otherwise.</returns>
    ''' <remarks></remarks>
    Friend Function NO_OPERATION_NO_OPERATION_SET_TX_OPTION(ByVal nodeid As Integer, ByVal txoption As ZW_ControllerConst.transmit_options_values) As Boolean
        Dim msgTosend(0) As Byte
        Dim result() As Byte = Nothing

        Try
            msgTosend(0) = CommandClasses.Types.NOP
            ' Here the caller chooses the transmit options, and the priority flag is always False.
            If Not mvarAPI.MASTER_Send_Data(nodeid, -1, msgTosend, False, CommandClasses.Types.NOP, Nothing, result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, txoption, False) Then
                If gDebugLog = True Then Util.LogDebug("Unable to send a NULL command to Z-Wave device " & nodeid.ToString)
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Node Naming Node Location Get
    ''' </summary>
    ''' <param name="nodeid"></param>
    ''' <returns></returns>
    Friend Function NODE_NAMING_NODE_LOCATION_GET(ByVal nodeid As Integer) As String
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend As Byte()
        Dim MyString As String = ""

        ' *******************************n********************************************
        ' Can't just call the Name_Get anymore as we may have to convert the string
        ' to a host string and replacement characters.
        ' *************************************************************************

        DataToSend = FrameGenerator.Zw_NodeNamingNodeLocationGetFrame()
        Try
            If Not mvarAPI.MASTER_Send_Data(nodeid, -1, DataToSend, True, CommandClasses.Types.Node_Naming, {6}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return ""
            End If
            If DataReceived Is Nothing Then
                Return ""
            Else
                ' A reply that decodes to "ERROR" is treated as no answer, matching the failure
                ' marker used elsewhere in this class.
                MyString = System.Text.Encoding.Default.GetString(DataReceived)
                If MyString = "ERROR" Then Return ""
            End If
        Catch ex As Exception
        End Try

        ' Exceptions from the send are swallowed above, so a missing reply for any reason ends up
        ' here and is logged as a time out.
        If DataReceived Is Nothing Then
            'there was a time out
            Util.LogWarning("No response to Get Location request for node " & nodeid.ToString)
            Return ""
        End If
        Try
            ' Convert_ZWave_Name turns the raw reply into a host string; its failures are logged
            ' and give an empty string.
            MyString = Convert_ZWave_Name(DataReceived)
        Catch ex As Exception
            Util.LogError("Exception converting Z-Wave name for Location: " & ex.Message)
            Return ""
        End Try

        Return MyString
    End Function

    ''' <summary>
    ''' Change the location name for a Z-Wave device.
    ''' </summary>
    ''' <param name="nodeid">Node ID of device to change name of.</param>
    ''' <param name="location">New location name</param>
    ''' <param name="ASCII">If true, locationName is interpreted as an ASCII string,
    ''' otherwise it is interpreted as a Unicode string.</param>
    ''' <returns>true on success, false on error.</returns>
    ''' <remarks></remarks>
    Friend Function NODE_NAMING_NODE_LOCATION_SET(ByVal nodeid As Integer, ByVal location As String, ByVal ASCII As Boolean) As Boolean
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend As Byte()
        Dim btLocationName() As Byte
        Dim btType As Byte

        ' Truncation to 16 characters happens before Trim, so leading spaces use up part of the 16
        ' and shorten the kept text. In Unicode mode 16 characters become up to 32 bytes. location
        ' must not be Nothing, since this runs outside the Try.
        If location.Length > 16 Then
            location = Left(location, 16)
        End If
        location = location.Trim()
        Util.LogDebug("Changing location name for node " & nodeid.ToString & " to /" & location & "/")
        If ASCII Then
            btType = Convert.ToByte(ZW_ConstantsEnums.ZWNameType.ASCII)
            btLocationName = System.Text.Encoding.ASCII.GetBytes(location)
        Else
            btType = Convert.ToByte(ZW_ConstantsEnums.ZWNameType.Unicode)
            btLocationName = System.Text.Encoding.Unicode.GetBytes(location)
        End If
        DataToSend = FrameGenerator.Zw_NodeNamingNodeLocationSetFrame(btType, btLocationName)
        Try
            ' No reply is awaited; True means only that the send call succeeded.
            If Not mvarAPI.MASTER_Send_Data(nodeid, -1, DataToSend, False, CommandClasses.Types.NOP, Nothing, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Node Naming Node_Name_Get
    ''' </summary>
    ''' <param name="nodeid"></param>
    ''' <returns></returns>
    Friend Function NODE_NAMING_NODE_NAME_GET(ByVal nodeid As Integer) As String
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend As Byte()
        Dim MyString As String = ""

        ' *******************************n********************************************
        ' Can't just call the Name_Get anymore as we may have to convert the string
        ' to a host string and replacement characters.
        ' *************************************************************************

        DataToSend = FrameGenerator.Zw_NodeNamingNodeNameGetFrame()
        Try
            If Not mvarAPI.MASTER_Send_Data(nodeid, -1, DataToSend, True, CommandClasses.Types.Node_Naming, {3}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return ""
            End If
            If DataReceived Is Nothing Then
                Return ""
            Else
                MyString = System.Text.Encoding.Default.GetString(DataReceived)
                If MyString = "ERROR" Then Return ""
            End If
        Catch ex As Exception
        End Try

        If DataReceived Is Nothing Then
            'there was a time out
            Util.LogWarning("No response to Get Location request for node " & nodeid.ToString)
            Return ""
        End If
        Try
            ' Same flow as the location get, with reply command 3 instead of 6.
            MyString = Convert_ZWave_Name(DataReceived)
        Catch ex As Exception
            Util.LogError("Exception converting Z-Wave name for Name: " & ex.Message)
            Return ""
        End Try

        Return MyString
    End Function

    ''' <summary>
    ''' Change the name for a Z-Wave device.
    ''' </summary>
    ''' <param name="nodeid">Node ID of device to change name of.</param>
    ''' <param name="name">New name.</param>
    ''' <param name="ASCII">If true, deviceName is interpreted as an ASCII string,
    ''' otherwise it is interpreted as a Unicode string.</param>
    ''' <returns>true on success, false on error.</returns>
    ''' <remarks></remarks>
    Friend Function NODE_NAMING_NODE_NAME_SET(ByVal nodeid As Integer, ByVal name As String, ByVal ASCII As Boolean) As Boolean
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend As Byte()
        Dim btDeviceName() As Byte
        Dim btType As Byte

        ' As with the location, the name must not be Nothing and is cut to 16 characters before
        ' trimming; Unicode doubles the byte count.
        If name.Length > 16 Then
            name = Left(name, 16)
        End If
        name = name.Trim()
        Util.LogDebug("Changing name of node " & nodeid.ToString & " to /" & name & "/")
        If ASCII = True Then
            btDeviceName = System.Text.Encoding.ASCII.GetBytes(name)
            btType = Convert.ToByte(ZW_ConstantsEnums.ZWNameType.ASCII)
        Else
            btDeviceName = System.Text.Encoding.Unicode.GetBytes(name)
            btType = Convert.ToByte(ZW_ConstantsEnums.ZWNameType.Unicode)
        End If
        DataToSend = FrameGenerator.Zw_NodeNamingNodeNameSetFrame(btType, btDeviceName)
        Try
            ' Fire-and-forget as with the location set; the device's acceptance of the name is not
            ' confirmed here.
            If Not mvarAPI.MASTER_Send_Data(nodeid, -1, DataToSend, False, CommandClasses.Types.NOP, Nothing, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Notification Supported Event Get
    ''' </summary>
    ''' <param name="node_id"></param>
    ''' <param name="Notify_Type"></param>
    ''' <returns></returns>
    Friend Function NOTIFICATION_EVENT_SUPPORTED_GET(ByVal node_id As Integer, ByVal Notify_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE, Optional ByVal Instance As Integer = -1) As Byte()
        Dim command_data(2) As Byte
        Dim command_result As Byte() = Nothing
        Dim status As Boolean
        Dim byteZeroError As Byte() = System.Text.Encoding.Default.GetBytes("ERROR")
        Try

            Dim Response As Byte = &H2
            command_data(0) = &H71
            command_data(1) = &H1
            command_data(2) = Notify_Type
            ' The filter lists both the reply command and the requested type, so a report for a
            ' different notification type does not satisfy this wait.
            status = mvarAPI.MASTER_Send_Data(node_id, Instance, command_data, True, CommandClasses.Types.Notification, {Response, CType(Notify_Type, Byte)}, command_result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If Not status Then Return byteZeroError
            If command_result Is Nothing Then Return byteZeroError
            If command_result.Length < 3 Then Return byteZeroError
            ' The reply must begin with &H71 and the expected command byte. At least three bytes
            ' are required, so the type byte is present for the caller.
            If command_result(0) = &H71 AndAlso command_result(1) = Response Then
                Return command_result
            Else
                Return byteZeroError
            End If
        Catch ex As Exception
            Return byteZeroError
        End Try
    End Function

    'Version 1 of the notification report is defined as
    '  BYTE           cmdClass;   /* The command class -  COMMAND_CLASS_ALARM_V2 */
    '  BYTE           cmd;        /* The command -                 NOTIFICATION_REPORT */
    '  BYTE           vtype;      /* The type of notification */
    '  BYTE           vlevel;     /* The type level notification */
    'To remove ambiguity about whether the message is version 1 or higher
    'if the message length is 4 bytes, assume version 2
    'changes have to be made also in ZWave.vb ReportHandler for notification

    Friend Shared Function NOTIFICATION_NOTIFICATION_GET_V1_Frame(ByVal Alarm_Type As Integer) As Byte()
        'Version 1 of the notification report is defined as
        '  BYTE           cmdClass;   /* The command class -  COMMAND_CLASS_ALARM_V2 */
        '  BYTE           cmd;        /* The command -                 NOTIFICATION_REPORT */
        '  BYTE           vtype;      /* The type of notification */
        '  BYTE           vlevel;     /* The type level notification */
        Dim command_data(2) As Byte

        Try
            command_data(0) = &H71
            command_data(1) = &H4
            ' CType to Byte raises an overflow for values outside 0 to 255; the Catch turns that
            ' into a Nothing return, so 300 gives Nothing rather than a truncated byte.
            command_data(2) = CType(Alarm_Type, Byte)
            Return command_data
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Friend Function NOTIFICATION_NOTIFICATION_GET_V1(ByVal NodeID As Integer, ByVal Frame As Byte(), ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        Dim command_result As Byte() = Nothing

        If ZWave_Utils.InvalidNode(NodeID) Then Return Nothing

        If Frame Is Nothing Then Return Nothing

        Try
            Dim Reply As Byte = &H5
            ' The Boolean result of the send is not used. The caller gets command_result as it
            ' stands and must check it for Nothing and for content itself.
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, True, CommandClasses.Types.Notification, {Reply}, command_result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return command_result
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Friend Shared Function NOTIFICATION_NOTIFICATION_GET_V2_Frame(ByVal Alarm_Type As Byte, ByVal ZWave_Alarm_Type As Byte) As Byte()
        'Version 2 of the notification report is defined as
        '  BYTE           cmdClass;   /* The command class -  COMMAND_CLASS_ALARM_V2 */
        '  BYTE           cmd;        /* The command -                 NOTIFICATION_REPORT */
        '  BYTE           vType;      /* The alarm type - not set here */
        '  BYTE           vlevel;     /* The alarm status - not set here */

        Dim command_data(3) As Byte

        Try
            command_data(0) = &H71
            command_data(1) = &H4
            command_data(2) = Alarm_Type
            command_data(3) = ZWave_Alarm_Type
            Return command_data
        Catch ex As Exception
        End Try
        Return Nothing

    End Function

    Friend Function NOTIFICATION_NOTIFICATION_GET_V2(ByVal NodeID As Integer, ByVal Frame As Byte(), ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()
        If Frame Is Nothing Then Return Nothing
        Dim command_result As Byte() = Nothing
        If ZWave_Utils.InvalidNode(NodeID) Then
            Return Nothing
        End If
        Try
            Dim Reply As Byte = &H5
            ' As in the V1 call, only the reply buffer is returned; the caller has to validate it.
            mvarAPI.MASTER_Send_Data(NodeID, Instance, Frame, True, CommandClasses.Types.Notification, {Reply}, command_result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)
            Return command_result
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    Friend Function NOTIFICATION_NOTIFICATION_SET(ByVal AlarmType As Byte, ByVal AlarmStatus As Byte, ByRef zd As clsZWaveDevice, Optional ByVal noqueue As Boolean = False) As Boolean
        Dim DataSet(3) As Byte

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

        DataSet(0) = CommandClasses.Types.Notification
        DataSet(1) = 6  'Notification_Report
        DataSet(2) = AlarmType
        DataSet(3) = AlarmStatus

        Dim Dummy1 As Byte() = Nothing
        ' There is no Try here, so exceptions from the send reach the caller; the checks above
        ' cover only null and invalid-node input.
        Return mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, DataSet, False, CommandClasses.Types.Notification, Nothing, Dummy1, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)

    End Function

    ''' <summary>
    ''' Get the supported notifications from a node
    ''' </summary>
    ''' <param name="node_id"></param>
    ''' <param name="Instance"></param>
    ''' <returns></returns>
    Friend Function NOTIFICATION_NOTIFICATION_SUPPORTED_GET(ByVal node_id As Byte, Optional ByVal Instance As Integer = -1) As Byte()
        ' node_id is a Byte here, unlike the Integer node IDs in the other methods, so only node
        ' IDs up to 255 can be passed.
        Dim command_data(1) As Byte
        Dim command_result As Byte() = Nothing
        Dim status As Boolean
        Dim byteZeroError As Byte() = System.Text.Encoding.Default.GetBytes("ERROR")
        Try

            Dim Response As Byte = &H8

            command_data(0) = &H71
            command_data(1) = &H7
            status = mvarAPI.MASTER_Send_Data(node_id, Instance, command_data, True, CommandClasses.Types.Notification, {Response}, command_result, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If Not status Then Return byteZeroError
            If command_result Is Nothing Then Return byteZeroError
            If command_result.Length < 3 Then Return byteZeroError
            ' The same marker convention as the event supported query applies: anything but a
            ' matching command &H71 report of three or more bytes becomes "ERROR".
            If command_result(0) = &H71 AndAlso command_result(1) = Response Then
                Return command_result
            Else
                Return byteZeroError
            End If
        Catch ex As Exception
            Return byteZeroError
        End Try
    End Function

    ''' <summary>
    ''' Get the current power level.
    ''' </summary>
    ''' <param name="zd">Z-Wave device to get information for.</param>
    ''' <returns>true on success, false on error.</returns>
    ''' <remarks></remarks>
    Friend Function POWERLEVEL_POWERLEVEL_GET(ByRef zd As clsZWaveDevice, ByRef PowerLevel As Byte, ByRef Timeout As Byte) As Boolean
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend(1) As Byte

        If zd Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If zd.ZWData Is Nothing Then Return False

        ' These defaults are written only after the checks above pass. An early False leaves the
        ' caller's values untouched, while a later failure leaves 255 and 0.
        PowerLevel = 255
        Timeout = 0

        DataToSend(0) = CommandClasses.Types.Power_Level
        DataToSend(1) = 2
        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, DataToSend, True, CommandClasses.Types.Power_Level, {3}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False
        If DataReceived Is Nothing Then Return False
        If DataReceived(0) = CommandClasses.Types.Power_Level And DataReceived(1) = 3 Then
        Else
            Return False
        End If
        If DataReceived.Length < 4 Then Return False
        ' Byte 2 is the level and byte 3 the timeout; the length check above guarantees both
        ' exist.
        PowerLevel = DataReceived(2)
        Timeout = DataReceived(3)
        Return True
    End Function

    ''' <summary>
    ''' Sets the current power level for the controller.  Any subsequent
    ''' application communication will be at the new power level (until it expires or is
    ''' changed again).
    ''' </summary>
    ''' <param name="zd">Z-Wave device to add the power level for.</param>
    ''' <param name="PowerLevel">New power level.</param>
    ''' <param name="Timeout">Timeout in seconds (1-255) </param>
    ''' <returns>true on success, false on error.</returns>
    ''' <remarks></remarks>
    Friend Function POWERLEVEL_POWERLEVEL_SET(ByRef zd As clsZWaveDevice, ByRef PowerLevel As ZW_ConstantsEnums.ZW_POWERLEVEL_Level, ByRef Timeout As Byte) As Boolean
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend(3) As Byte

        If zd Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If zd.ZWData Is Nothing Then Return False

        DataToSend(0) = CommandClasses.Types.Power_Level
        DataToSend(1) = 1
        DataToSend(2) = CType(PowerLevel, Byte)
        DataToSend(3) = Timeout
        ' The ByRef arguments are only read; no reply is awaited, so True does not confirm the
        ' node applied the level.
        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, DataToSend, False, CommandClasses.Types.Power_Level, Nothing, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Test power level
    ''' </summary>
    ''' <param name="zd">Z-Wave device to ping.</param>
    ''' <param name="TestNode">NodeID of device to test</param>
    ''' <returns>True on success, false on error.</returns>
    ''' <remarks></remarks>
    Friend Function POWERLEVEL_POWERLEVEL_TEST_NODE_GET(ByRef zd As clsZWaveDevice, ByVal TestNode As Byte, ByRef Status As Byte, ByRef FramesAck As UInt16) As Boolean
        Dim DataReceived As Byte() = Nothing
        Dim DataToSend(1) As Byte

        If zd Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If zd.ZWData Is Nothing Then Return False

        DataToSend(0) = CommandClasses.Types.Power_Level
        DataToSend(1) = 5
        ' Command 5 is sent and command 6 awaited; Status and FramesAck are written only when
        ' every check below passes.
        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, DataToSend, True, CommandClasses.Types.Power_Level, {6}, DataReceived, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False
        If DataReceived Is Nothing Then Return False
        If DataReceived(0) = CommandClasses.Types.Power_Level And DataReceived(1) = 6 Then
        Else
            Return False
        End If
        If DataReceived.Length < 6 Then Return False
        ' A report for a different test node is refused, so a stale or unrelated test result is
        ' not taken as this one.
        If DataReceived(2) <> TestNode Then Return False

        Status = DataReceived(3)
        ' Bytes 4 and 5 form a big-endian count; << binds tighter than Or, so &H01 and &H2C give
        ' 300.
        FramesAck = CUShort(DataReceived(4)) << 8 Or DataReceived(5)
        Return True
    End Function

  
#End Region

End Class
End Namespace
