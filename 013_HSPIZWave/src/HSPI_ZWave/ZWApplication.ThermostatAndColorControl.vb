Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.FrameGenerator
Imports Zensys.ZWave
Imports System.Threading.Timer

Namespace HSPI_ZWave
Partial Friend Class ZWApplication


    ''' <summary>
    ''' This function asks for the current fan mode of the thermostat
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <param name="eWait">eWaitOrNot.Wait = Wait for the response frame, use for polling, GUI, etc, eWaitOrNot.NotWait = do not ineed to wait for the response, use when events sending commands</param>
    ''' <param name="Instance">Supported endpoint instance (enhanced addressing)</param>
    ''' <param name="Priority">Priority of execution of this command</param>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_GET(ByRef zd As clsZWaveDevice, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim response() As Byte = Nothing

        If zd Is Nothing Then
            ' Failure is reported as the ASCII bytes of "ERROR", not Nothing, so callers must
            ' compare the contents. An exception in the send instead leaves response as Nothing.
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If

        If zd.API Is Nothing Then
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End If


        Try

            'corresponds to the Zensys function 
            '/*===============================  Zw_ThermostatFanModeGet =============================
            '**    Request the current mode of the thermostat.
            '**
            '** Frame size hint: ZW_THERMOSTAT_FAN_MODE_GET_FRAME_LENGTH
            '**--------------------------------------------------------------------------*/
            Dim f() As Byte = FrameGenerator.Zw_ThermostatFanModeGetFrame()

            ' The result of the send is ignored; the caller learns of failure only through
            ' response. This function sends through zd.API, not mvarAPI.
            zd.API.MASTER_Send_Data(zd.Node_ID, Instance, f, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)), CommandClasses.Types.ThermostatFanMode, New Byte() {ZW_ThermostatFanModeCmd.FAN_MODE_REPORT}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

            Return response

        Catch ex As Exception

        End Try

        Return response

    End Function

    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_SET(ByVal Mode As ZW_Thermostat_Fan_Mode_Type, ByRef NodeList As List(Of ZWExecSet), ByVal noqueue As Boolean) As Integer


        'this command is used to set the thermostat fan mode on the device(s) specified in ZWExecSetActions()

        'only defined Off, On,or Auto modes are permitted, if Mode is undefined, it will not be able to be sent

        If Not [Enum].IsDefined(GetType(ZW_Thermostat_Fan_Mode_Type), Mode) Then Return -1 '   do not return a command to bs sent that is undefined

        ' A null list returns -1 and an empty list returns 0, so callers can tell bad input from
        ' nothing to do.
        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return 0

        Dim f() As Byte = FrameGenerator.Zw_ThermostatFanModeSetFrame(Convert.ToByte(Mode))

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, f, noqueue, False)


    End Function

    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_SET(ByVal Mode As ZW_Thermostat_Fan_Mode_Type, ByRef zd As clsZWaveDevice, ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Boolean

        'this command is used to set the thermostat fan mode on the device(s) passed in zd

        'only defined Off, On,or Auto modes are permitted, if Mode is undefined, it will not be able to be sent

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

        ' An undefined mode returns True, so the caller sees success although nothing was sent.
        ' The list overload returns -1 for the same input.
        If Not [Enum].IsDefined(GetType(ZW_Thermostat_Fan_Mode_Type), Mode) Then Return True '   do not return a command to be sent that is undefined



        Dim f() As Byte = FrameGenerator.Zw_ThermostatFanModeSetFrame(Convert.ToByte(Mode))

        Dim response() As Byte = Nothing

        ' The send does not wait for a report, so True means the frame was sent, not that the
        ' device applied the mode. The device value is updated to Mode only on that result.
        Dim Ret As Boolean = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, f, False, Nothing, Nothing, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

        If Ret Then
            UpdateValueMarkChange(zd, Mode, "", "", "", False)
            Return True
        Else
            ' Any failed send marks the device invalid here, whatever UpdateOnError holds.
            SetDeviceInvalidValue(zd.dvRef)
            Return False
        End If

    End Function


    ''' <summary>
    ''' THERMOSTAT_THERMOSTAT_FAN_MODE_SUPPORTED_GET
    ''' </summary>
    ''' <param name="node_id"></param>
    ''' <param name="Instance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim response() As Byte = Nothing

        Dim sFrame() As Byte

        Dim ErrResponse() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            sFrame = FrameGenerator.Zw_ThermostatFanModeSupportedGetFrame()
            Dim Ret As Boolean = mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sFrame, True, CommandClasses.Types.ThermostatFanMode, New Byte() {ZW_ThermostatFanModeCmd.FAN_MODE_SUPPORTED_REPORT}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            ' A failed send gives the "ERROR" bytes, and so does an exception, for example CByte
            ' of a node ID above 255.
            If Not Ret Then Return ErrResponse

            Return response

        Catch ex As Exception
            Return ErrResponse
        End Try

    End Function


    ''' <summary>
    ''' This function reads information about the fan's operating state
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="eWait">eWaitOrNot.Wait = Wait for the response frame, use for polling, GUI, etc, eWaitOrNot.NotWait = do not ineed to wait for the response, use when events sending commands</param>
    ''' <param name="Instance">Supported endpoint instance (enhanced addressing)</param>
    ''' <param name="Priority">Priority of Execution of Command</param>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_STATE_GET(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        '    /**
        '* Request fan operating state.
        '*
        '* Always affects the root device.
        '*
        '* Frame size hint: ZW_THERMOSTAT_FAN_STATE_GET_FRAME_LENGTH
        '*/

        Dim Response() As Byte = Nothing

        Try

            Dim f() As Byte = FrameGenerator.Zw_ThermostatFanStateGetFrame()

            ' CByte throws for a NodeID above 255. The exception is swallowed, and Response is
            ' returned as Nothing.
            mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, f, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)), CommandClasses.Types.ThermostatFanState, New Byte() {ZW_ThermostatFanStateCmd.FAN_STATE_REPORT}, Response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

            Return Response

        Catch ex As Exception

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' This function asks for the current mode of the thermostat
    ''' where 0-12 are the possible current modes
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="eWait">eWaitOrNot.Wait = Wait for the response frame, use for polling, GUI, etc, eWaitOrNot.NotWait = do not ineed to wait for the response, use when events sending commands</param>
    ''' <param name="Instance">Supported endpoint instance (enhanced addressing)</param>
    ''' <param name="Priority">Priority of execution of this command</param>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_GET(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim response() As Byte = Nothing

        Try

            'corresponds to the Zensys function 
            '/*===============================  Zw_ThermostatModeGet =============================
            '**    Request the current mode of the thermostat.
            '**
            '** Frame size hint: ZW_THERMOSTAT_MODE_GET_FRAME_LENGTH
            '**--------------------------------------------------------------------------*/
            Dim f() As Byte = FrameGenerator.Zw_ThermostatModeGetFrame()

            ' The send result is ignored and exceptions are swallowed, so a failure shows only as
            ' response staying Nothing.
            mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, f, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)), CommandClasses.Types.ThermostatMode, New Byte() {ZW_ThermostatModeCmd.MODE_REPORT}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

            Return response

        Catch ex As Exception

        End Try

        Return response

    End Function
    ''' <summary>
    ''' This function sets the thermostat Mode to be passed in Mode
    ''' </summary>
    ''' <param name="Mode">the new Mode to be set</param>
    ''' <param name="NodeList">collection of nodes to send to</param>
    ''' <param name="noqueue">tells if the command is  to be placed at the bottom of the send queue</param>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_SET(ByVal Mode As ZW_Thermostat_Mode_Type, ByRef NodeList As List(Of ZWExecSet), ByVal noqueue As Boolean) As Integer

        'this command is used to set the thermostat mode on the device(s) specified in ZWExecSetActions()

        'only defined modes are permitted, if Mode is undefined, it will not be able to be sent

        If Not [Enum].IsDefined(GetType(ZW_Thermostat_Mode_Type), Mode) Then Return -1 '   do not return a command to bs sent that is undefined

        ' A null list returns -1, an empty list returns 0, and otherwise the result of
        ' Send_To_Collection is returned.
        If NodeList Is Nothing Then Return -1
        If NodeList.Count < 1 Then Return 0

        Dim f() As Byte = FrameGenerator.Zw_ThermostatModeSetFrame(Convert.ToByte(Mode))

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, f, noqueue, False)


    End Function

    Friend Function THERMOSTAT_THERMOSTAT_MODE_SET(ByVal Mode As ZW_Thermostat_Mode_Type, ByRef zd As clsZWaveDevice, ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Boolean

        'this command is used to set the thermostat mode on the device(s) passed in zd

        'only defined modes are permitted, if Mode is undefined, it will not be able to be sent

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

        ' An undefined mode returns True without sending, as in the fan-mode overload, while the
        ' list overload returns -1.
        If Not [Enum].IsDefined(GetType(ZW_Thermostat_Mode_Type), Mode) Then Return True '   do not return a command to be sent that is undefined

        Dim f() As Byte = FrameGenerator.Zw_ThermostatModeSetFrame(Convert.ToByte(Mode))
        Dim response() As Byte = Nothing

        ' The send does not wait for a report. The device value is set to Mode only when the send
        ' returns True.
        Dim T As Boolean = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, f, False, Nothing, Nothing, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

        If T Then
            UpdateValueMarkChange(zd, Mode, "", "", "", False)
            Return True
        Else
            SetDeviceInvalidValue(zd.dvRef)
            Return False
        End If

    End Function


    ''' <summary>
    ''' THERMOSTAT_THERMOSTAT_MODE_SUPPORTED_GET
    ''' </summary>
    ''' <param name="node_id"></param>
    ''' <param name="Instance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim response() As Byte = Nothing
        Dim sFrame() As Byte
        Dim ErrResponse() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            sFrame = FrameGenerator.Zw_ThermostatModeSupportedGetFrame()
            Dim ret As Boolean = mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sFrame, True, CommandClasses.Types.ThermostatMode, New Byte() {ZW_ThermostatModeCmd.MODE_SUPPORTED_REPORT}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            ' A failed send or an exception gives the "ERROR" bytes; otherwise the report in
            ' response is returned.
            If Not ret Then Return ErrResponse

            Return response

        Catch ex As Exception
            Return ErrResponse
        End Try


    End Function


    ''' <summary>
    ''' This function reads information about the thermostat's operating 
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="eWait">eWaitOrNot.Wait = Wait for the response frame, use for polling, GUI, etc, eWaitOrNot.NotWait = do not ineed to wait for the response, use when events sending commands</param>
    ''' <param name="Instance">Supported endpoint instance (enhanced addressing)</param>
    ''' <param name="Priority">Priority of Execution of Command</param>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        '    
        '/*
        '* This function reads information about the thermostat's operating 
        '* state.
        '*
        '* This function is the same for both single and multi-setpoint thermostats.
        '* Always affects the root device.
        '*
        '* Frame size hint: ZW_THERMOSTAT_OPERATING_STATE_GET_FRAME_LENGTH
        '*/

        Dim Response() As Byte = Nothing

        Try

            Dim f() As Byte = FrameGenerator.Zw_ThermostatOperatingStateGetFrame()

            ' As with the other GET functions, the send result is discarded, and Response is all
            ' the caller gets.
            mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, f, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)), CommandClasses.Types.ThermostatOperatingState, New Byte() {ZW_ThermostatOperatingStateCmd.OPERATING_STATE_REPORT}, Response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

            Return Response

        Catch ex As Exception

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' This function reads information about the setback 
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="eWait">eWaitOrNot.Wait = Wait for the response frame, use for polling, GUI, etc, eWaitOrNot.NotWait = do not ineed to wait for the response, use when events sending commands</param>
    ''' <param name="Instance">Supported endpoint instance (enhanced addressing)</param>
    ''' <param name="Priority">Priority of Execution of Command</param>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_SETBACK_GET(ByVal NodeID As Integer, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim Response() As Byte = Nothing

        Try


            '/*===========================  Zw_thermostat_setback_get  ============================
            '** Request the current setback state
            '**
            '** Frame size hint: ZW_THERMOSTAT_SETBACK_GET_FRAME_LENGTH
            '**--------------------------------------------------------------------------*/


            Dim f() As Byte = FrameGenerator.Zw_ThermostatSetbackGetFrame()
            ' The send result is discarded, and a failure shows only as Response staying Nothing.
            mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, f, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)), CommandClasses.Types.ThermostatSetback, New Byte() {ZW_ThermostatSetbackCmd.SETBACK_REPORT}, Response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

            Return Response

        Catch ex As Exception

        End Try

        Return Response

    End Function

    Friend Shared Function THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(ByVal WhichSetPoint As Byte) As Byte()

        ' Get a value for type WhichSetPoint


        Try

            Return FrameGenerator.Zw_ThermostatSetpointGetFrame(WhichSetPoint)

        Catch ex As Exception

        End Try

        ' Nothing signals that the frame could not be built; THERMOSTAT_THERMOSTAT_SETPOINT_GET
        ' returns early on it.
        Return Nothing


    End Function

    ''' <summary>
    ''' THERMOSTAT_THERMOSTAT_SETPOINT_GET
    ''' provides the generic thermostat set point get function that 
    ''' will try to get the setpoint specified in Frame
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Frame"></param>
    ''' <param name="eWait"></param>
    ''' <param name="Instance"></param>
    ''' <param name="Priority"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_GET(ByVal NodeID As Integer, ByVal Frame() As Byte, ByVal eWait As eWaitOrNot, ByVal Instance As Integer, ByVal Priority As Boolean) As Byte()

        Dim response() As Byte = Nothing

        ' A null frame returns Nothing rather than the "ERROR" bytes. This happens when
        ' THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame caught an exception.
        If Frame Is Nothing Then Return Nothing

        Try

            mvarAPI.MASTER_Send_Data(CByte(NodeID), Instance, Frame, CBool(IIf(eWait = eWaitOrNot.Wait, True, False)), CommandClasses.Types.ThermostatSetpoint, New Byte() {ZW_ThermostatSetpointCmd.SETPOINT_REPORT}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False)

            Return response

        Catch ex As Exception

        End Try

        Return response

    End Function

    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_SET(ByVal ToValue As Double, ByVal Scale As Byte, ByVal zd As clsZWaveDevice, ByVal noqueue As Boolean, Optional ByVal UpdateOnError As Boolean = False) As Boolean

        If zd Is Nothing Then Return False
        ' The device must be a ThermostatSetpoint device, otherwise the set is refused.
        If zd.ZWData.CommandClass <> CommandClasses.Types.ThermostatSetpoint Then Return False
        ' Only setpoint types 1 through 13 are accepted; anything else returns False before any
        ' frame is built.
        If zd.ZWData.ccs_Type < 1 Or zd.ZWData.ccs_Type > 13 Then Return False

        Dim Converted As Integer = 0

        Try

            '/*==================  Zw_ThermostatSetpointSet ==================================
            '**    Set what mode new setpoint values is.
            '**
            '** Frame size hint: ZW_THERMOSTAT_SETPOINT_REPORT_FRAME_LENGTH+SizeOfValue
            '**
            '*------------------------------------------------------------------------------*/


            '********************************************************************
            '* add in conversion
            '********************************************************************
            Dim s As String = ""
            ' Convert between scales when the requested Scale differs from the global display
            ' scale. Scale 0 is treated as Celsius and 1 as Fahrenheit. From here on, ToValue is
            ' in the device's scale, and that converted value is what gets logged and stored
            ' below.
            If (gGlobalTempScaleF And Scale = 0) Then
                'converting F to C
                ToValue = Convert_F_to_C(ToValue, s)
            ElseIf (Not gGlobalTempScaleF And Scale = 1) Then
                'converting C to F
                ToValue = Convert_C_to_F(ToValue, s)
            End If

            Dim IsOldDevice As Boolean = False

            Dim IsCelciousOnly As Boolean = False

            Dim sp As New ZWSensor_PrecisionScaleSize

            'HUBBELL THERMOSTAT + IBEE THERMOSTAT Rmeove / revert if we have new info
            'looks like these devices only support c values
            Select Case zd.ZWRoot.Manufacturer_ID
                ' Decide between a one-byte whole-number setpoint (IsOldDevice) and a two-byte
                ' value with one decimal. Case Else also sets IsOldDevice, so two bytes are sent
                ' only for the listed manufacturer and product combinations that are not flagged
                ' here. Examples are Hubbell 21570/21553 and a 0x5B device other than product 1/1.
                Case 0
                    IsOldDevice = True
                Case &H10 ' HUBBELL CONTROLS, INC.{16dec}
                    If (zd.ZWRoot.Manufacturer_Prod_Type = 21570 And zd.ZWRoot.Manufacturer_Prod_ID = 21553) Then '&H5442+&H5451 'HUBBELL CONTROLS, INC. - 5442:5451
                    Else
                        IsOldDevice = True
                    End If
                Case &H5B 'BRK BRANDS, INC.{91dec}
                    'Enerwave Thermos
                    If (zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 1) Then
                        IsOldDevice = True
                    End If
                Case &H22 'aka 34 IBEE HOMES, INC.  - 3030:5454 - ZW4003-IH
                    If zd.ZWRoot.Manufacturer_Prod_ID = 12336 And zd.ZWRoot.Manufacturer_Prod_Type = 21588 Then 'IBEE HOMES, INC. - 3030:5454 - ZW4003-IH - old devices need the IsOldDevice=true option, newer need IsOldDevice=false
                        IsOldDevice = True
                    End If
                Case &H1A 'PACIFIC RESEARCH & MANUFACTURING
                    If zd.ZWRoot.Manufacturer_Prod_Type = 21576 Then '54 48 - Pacific Research & Manufacturing Corp - Flair R1 Thermostat
                        IsOldDevice = True
                    End If
                Case &H8
                    If zd.ZWRoot.Manufacturer_Prod_ID = 32 And zd.ZWRoot.Manufacturer_Prod_Type = 7 Then  '8:7:20 = Bosch Thermostat (2 Size)
                        IsOldDevice = True
                    End If
                Case &H8B 'aka 139
                    'SimpleCare is an Amazon Alexa friendly thermostat
                    IsOldDevice = True
                Case &H113 '275
                    If clsZwave.IsEvolveThermostat(zd) Then
                        IsOldDevice = True
                    End If
                Case Else
                    IsOldDevice = True
            End Select

            If (IsCelciousOnly) Then
                'thermostat reporting in Celsius only
                Select Case sp.Precision
                    Case 0
                        Converted = Convert.ToInt32(Math.Round(ToValue, 0))
                    Case 1
                        Converted = Convert.ToInt32(Math.Round(ToValue, 1) * 10)
                    Case 2
                        Converted = Convert.ToInt32(Math.Round(ToValue, 2) * 100)
                End Select
            ElseIf (IsOldDevice) Then
                ' One byte with no decimals. Math.Round uses banker's rounding by default, so 21.6
                ' gives 22 but 72.5 gives 72.
                Converted = Convert.ToInt32(Math.Round(ToValue, 0))
                sp.Precision = 0
                sp.Size = 1
            Else
                'if the device must be sent a 2 byte value, also need to specify the precision and scale values with the ConfigBytes
                Converted = Convert.ToInt32(Math.Round(ToValue, 1) * 10)
                sp.Precision = 1
                sp.Size = 2
            End If

            'single byte precision override devices
            'horstmann HRT4-ZW
            If clsZwave.IsHorstmann_HRT4ZW_Transmitter(zd) Then
                Converted = Convert.ToInt32(Math.Round(ToValue, 1) * 10)
                sp.Precision = 1
                sp.Size = 2
            ElseIf zd.ZWRoot.Manufacturer_ID = 328 Then
                'Cannot determine Zagara thermostate setpoint precision
                Converted = Convert.ToInt32(Math.Round(ToValue, 1) * 10)
                sp.Precision = 1
                sp.Size = 2
            End If


            Dim ByteValue() As Byte
            ' Values are packed big-endian to match sp.Size. Only the low bits are kept in each
            ' case. For one byte, -5 becomes FB, which is the two's-complement signed byte. For
            ' two bytes, -5.5 becomes -55, which is sent as FF-C9.
            Select Case sp.Size
                Case 1
                    ReDim ByteValue(0)
                    ByteValue(0) = CByte(Converted And &HFF)
                Case 2
                    ReDim ByteValue(1)
                    ByteValue(0) = CByte((Converted And &HFF00) >> 8)
                    ByteValue(1) = CByte(Converted And &HFF)
                Case 4
                    ReDim ByteValue(3)
                    ByteValue(0) = CByte((Converted >> 24) And &HFF)
                    ByteValue(1) = CByte((Converted And &HFF0000) >> 16)
                    ByteValue(2) = CByte((Converted And &HFF00) >> 8)
                    ByteValue(3) = CByte(Converted And &HFF)
                Case Else
                    ReDim ByteValue(0)
                    ByteValue(0) = CByte(Converted And &HFF)
            End Select

            ' This hex string is only for the debug log. Hex() does not pad, so 215 in two bytes
            ' logs as "0-D7".
            Dim s1 As String = ""
            For a As Integer = 0 To ByteValue.Length - 1
                If a = (ByteValue.Length - 1) Then
                    s1 = s1 & Hex(ByteValue(a))
                Else
                    s1 = s1 & Hex(ByteValue(a)) & "-"
                End If
            Next

            LogDebug("Z-Wave Thermostat - Setting setpoint " & zd.ZWData.ccs_Type.ToString & " to value " & ToValue.ToString & ", Converted=" & Converted.ToString & ", Send as " & s1 & ", Scale=" & Scale.ToString, Nothing, "")

            ' Scale is set only after Precision and Size are final and before SetpointConfigByte
            ' is read for the frame.
            sp.Scale = Scale
            Dim f() As Byte = FrameGenerator.Zw_ThermostatSetpointSetFrame(zd.ZWData.ccs_Type, sp.SetpointConfigByte, ByteValue)

            ' The node is checked only after the frame is built. An invalid node returns False
            ' without sending and without marking the device invalid.
            If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False

            Dim ret As Boolean = False

            Dim response() As Byte = Nothing

            ret = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, f, False, Nothing, Nothing, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

            If ret Then
                ' A failure in ResetPoll is swallowed so that it cannot reach the outer Catch and
                ' turn a successful send into a False result.
                Try : clsZwave.ResetPoll(zd) : Catch : End Try
                ' The stored value is ToValue after scale conversion, not the value the caller
                ' passed in.
                UpdateValueMarkChange(zd, ToValue, ToValue.ToString, "", "", False)
            Else
                ' A failed send marks the device invalid only when the caller asks for it. The
                ' mode-set functions above do this on every failure.
                If UpdateOnError Then SetDeviceInvalidValue(zd.dvRef)
            End If

            Return ret

        Catch ex As Exception
            If gDebugLog Then LogDebug("Exception in Set_ThermostatSetPoint for " & DeviceName(zd) & ": " & ex.Message, Nothing, "")
            LogError("Exception assembling Thermostat Setpoint frame for " & DeviceName(zd) & " : " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET
    ''' provides the generic thermostat set point get function that 
    ''' will try to get the supported setpoints
    ''' </summary>
    ''' <param name="node_id"></param>
    ''' <param name="Instance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_SUPPORTED_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim response() As Byte = Nothing

        Dim sFrame() As Byte

        Dim ErrResponse() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try
            sFrame = FrameGenerator.Zw_ThermostatSetpointSupportedGetFrame()
            Dim Ret As Boolean = mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sFrame, True, CommandClasses.Types.ThermostatSetpoint, New Byte() {ZW_ThermostatSetpointCmd.SETPOINT_SUPPORTED_REPORT}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            ' A failed send or an exception gives the "ERROR" bytes; otherwise the report in
            ' response is returned.
            If Not Ret Then Return ErrResponse

            Return response

        Catch ex As Exception
            Return ErrResponse
        End Try


    End Function

    ''' <summary>
    ''' This function asks the device for the color components it supports
    ''' </summary>
    ''' <param name="node_id"></param>
    ''' <param name="Instance"></param>
    ''' <remarks></remarks>
    Friend Function COLOR_CONTROL_COLOR_CONTROL_CAPABILITY_GET(ByVal node_id As Integer, Optional ByVal Instance As Integer = -1) As Byte()

        Dim sFrame(1) As Byte
        Dim response() As Byte = Nothing

        Dim ErrResponse() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        Try

            sFrame(0) = CByte(Types.Colour_Control)
            sFrame(1) = CByte(Zensys.ZWave.CommandClasses.ColorControl.CommandTypes.Colour_Control_Capability_Get)
            Dim Ret As Boolean = mvarAPI.MASTER_Send_Data(CByte(node_id), Instance, sFrame, True, CommandClasses.Types.Colour_Control, New Byte() {2}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            ' A failed send gives the "ERROR" bytes. Only a successful send returns the raw
            ' report.
            If Not Ret Then Return ErrResponse

            Return response

        Catch ex As Exception
            Return ErrResponse
        End Try

    End Function

    ''' <summary>
    ''' This function sets colors on a device based on components provided in Capabilities
    ''' </summary>
    ''' <param name="Capabilities"> the colors to set</param>
    ''' <param name="NodeList"></param>
    ''' <param name="noqueue"></param>
    ''' <remarks></remarks>
    Friend Function COLOR_CONTROL_COLOR_CONTROL_STATE_SET(ByVal Capabilities() As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR, ByRef NodeList As List(Of ZWExecSet), ByVal noqueue As Boolean) As Integer

        ' The node list is checked before the capabilities, so an empty list returns 0 even when
        ' Capabilities is Nothing.
        If (NodeList Is Nothing) Then Return -1
        If (NodeList.Count < 1) Then Return 0
        If (Capabilities Is Nothing) Then Return -1
        If (Capabilities.Length < 1) Then Return -1

        ' CByte throws for more than 255 pairs. Here that exception reaches the caller, while the
        ' wake-up variant catches it and returns False.
        Dim numCapabilities As Byte = CByte(Capabilities.Length)
        ' The upper bound is 2n+2, so the frame holds 2n+3 bytes: class, command, count, then one
        ' ID/state pair per capability. Two pairs give 7 bytes.
        Dim Frame((numCapabilities * 2) + 2) As Byte

        Frame(0) = CByte(Types.Colour_Control) 'COLOR_CONTROL_CLASS 51
        Frame(1) = CByte(Zensys.ZWave.CommandClasses.ColorControl.CommandTypes.Colour_Control_Set)
        Frame(2) = numCapabilities

        Dim index As Integer = 3
        For x As Integer = 0 To numCapabilities - 1
            Frame(index) = Capabilities(x).Capability_ID
            Frame(index + 1) = Capabilities(x).Capability_State
            index += 2
        Next

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, Frame, noqueue, False)

    End Function

    Friend Function COLOR_CONTROL_COLOR_CONTROL_STATE_SET_WakeUp(ByVal Capabilities() As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR, ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        If Capabilities Is Nothing Then Return False
        If Capabilities.Length < 1 Then Return False

        Try

            Dim numCapabilities As Byte = CByte(Capabilities.Length)
            ' Same layout as the immediate color set: class, command, count, then ID/state pairs,
            ' 2n+3 bytes in all.
            Dim Frame((numCapabilities * 2) + 2) As Byte

            Frame(0) = CByte(Types.Colour_Control) 'COLOR_CONTROL_CLASS 51
            Frame(1) = CByte(Zensys.ZWave.CommandClasses.ColorControl.CommandTypes.Colour_Control_Set)
            Frame(2) = numCapabilities

            Dim index As Integer = 3
            For x As Integer = 0 To numCapabilities - 1
                Frame(index) = Capabilities(x).Capability_ID
                Frame(index + 1) = Capabilities(x).Capability_State
                index += 2
            Next

            ' The queue is created on first use. The frame is only stored to be sent when the
            ' device wakes, so True means queued, not delivered.
            If (zd.ZWRoot.WakeUp_CQ Is Nothing) Then zd.ZWRoot.WakeUp_CQ = New Queue
            Dim r As New clsWakeUp_Queue_Item
            r.item_type = enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES : r.send_bytes = Frame
            zd.ZWRoot.WakeUp_CQ.Enqueue(r)

            Return True

        Catch ex As Exception
            LogError("Exception putting color control command in the wake-up queue for " & DeviceName(zd) & ":=" & ex.Message, Nothing, "")
            Return False
        End Try


    End Function

    Friend Function TIME_DATE_GET(NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()
        ' The node is checked before any frame is built, so an invalid node returns "ERROR"
        ' without a send or a log entry.
        If ZWave_Utils.InvalidNode(NodeID) Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")

        Dim sFrame(1) As Byte
        Dim response() As Byte = Nothing

        Try

            sFrame(0) = CByte(Types.Time_Family) 'COMMAND_CLASS_TIME 0x8A=138
            sFrame(1) = CByte(ClockCommand.Time_Date_Get) 'DATE_GET 0x03

            Dim ret As Boolean = mvarAPI.MASTER_Send_Data(NodeID, Endpoint, sFrame, True, CommandClasses.Types.Time_Family, New Byte() {ClockReportCommand.Time_Date_Report}, response, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)

            If Not ret Then
                LogWarning("Error getting DATE information for node " & NodeID.ToString & ", Send failed.", Nothing, "")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            ' A send that succeeds but brings back no report is still reported as "ERROR", so
            ' callers never receive Nothing from this function.
            If response Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")

            Return response

        Catch ex As Exception
            ' Exceptions are logged only at debug level, unlike a failed send, which logs a
            ' warning.
            LogDebug("Exception getting DATE information (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End Try

    End Function

End Class
End Namespace
