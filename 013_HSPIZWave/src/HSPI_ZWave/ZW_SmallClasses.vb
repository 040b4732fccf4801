Namespace HSPI_ZWave
''' <summary>A device name and number, as the scene and neighbour lists show them.</summary>
Friend Class NodeStuff
    Friend NName As String = ""
    Friend NNum As String = ""
End Class

''' <summary>
''' One application command report from a node, held in the report buffer until a waiting
''' request takes it (GetReportBuf); it is stale 20 seconds after ReportTime.
''' </summary>
Friend Class ReportData
    Friend ReportNode As Byte
    Friend ReportFunction As Byte
    Friend ReportBuffer() As Byte
    Friend InterfaceNode As Byte
    Friend ReportTime As Date = Date.Now
    Friend ReceiveFlags As ReceiveFlags

    Friend Sub New(ByVal Flags As ReceiveFlags)
        ReceiveFlags = Flags
    End Sub
End Class

''' <summary>
''' The saved state of a thermostat in a controller scene: mode, fan mode and setpoint
''' (ThermScale True for Fahrenheit).
''' </summary>
<Serializable()> Friend Class Cooper_Therm_Scene
    Friend dvRef As Integer
    Friend ZWNodeID As Byte
    Friend SceneID As Integer
    Friend ThermMode As ZW_ConstantsEnums.ZW_Therm_Modes
    Friend ThermFanMode As ZW_ConstantsEnums.ZW_Therm_Fan_Modes
    Friend ThermSetpoint As Double
    Friend ThermScale As Boolean
End Class

''' <summary>
''' The precision, scale and size byte of sensor, meter and setpoint values: precision in bits
''' 7-5, scale in bits 4-3 and size in bits 2-0.
''' </summary>
Friend Class ZWSensor_PrecisionScaleSize
    Friend Precision As Byte
    Friend Scale As Byte
    Friend Size As Byte

    Friend WriteOnly Property Decode As Byte
        Set(value As Byte)
            Precision = value >> 5
            Scale = CByte((value >> 3) And &H3)
            Size = CByte(value And &H7)
        End Set
    End Property

    ''' <summary>Meter report v3 and up: the third scale bit is bit 7 of the meter type byte.</summary>
    Friend Sub Decode3(ByVal TypeByte As Byte, ByVal PSSByte As Byte)
        Decode = PSSByte
        Scale = CByte(Scale Or ((TypeByte And &H80) >> 5))
    End Sub

    Friend ReadOnly Property SetpointConfigByte As Byte
        Get
            Return CByte(((Precision And &H7) << 5) Or ((Scale And &H3) << 3) Or (Size And &H7))
        End Get
    End Property
End Class

''' <summary>
''' What a Meter Supported Report says: the meter type, whether it can be reset, and the scales
''' it reports, each accumulated (energy, volume, pulses) or instant (power, voltage, current).
''' </summary>
<Serializable()> Friend Class clsMETER_SUPPORTED
    Friend Populated As Boolean
    Friend Meter_Type As ZW_ConstantsEnums.METER_REPORT_METER_TYPE
    Friend Reset_Supported As Boolean
    Friend Scales As Integer

    ''' <summary>Parses a Meter Supported Report (command class, command, then the data) of a command class version.</summary>
    Default Friend WriteOnly Property Item(ByVal Version As Integer) As Byte()
        Set(value As Byte())
            Populated = False
            If value Is Nothing OrElse value.Length < 4 Then Exit Property
            If value(0) <> &H32 OrElse value(1) <> &H4 Then Exit Property
            Reset_Supported = (value(2) And &H80) <> 0
            Meter_Type = CType(value(2) And &H1F, ZW_ConstantsEnums.METER_REPORT_METER_TYPE)
            Scales = If(Version >= 3, value(3) And &H7F, value(3) And &HF)
            Populated = True
        End Set
    End Property

    Friend Function Scale_Supported(ByVal ScaleBit As Integer) As ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES
        If ScaleBit = 0 OrElse (Scales And ScaleBit) = 0 Then Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.NOT_SUPPORTED
        ' Electric W, V, A and power factor are instant values; the rest accumulate.
        If Meter_Type = ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter AndAlso (ScaleBit And &H74) <> 0 Then
            Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT
        End If
        Return ZW_ConstantsEnums.ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED
    End Function
End Class
''' <summary>A node's Z-Wave health statistics (clsZwave keeps one per node).</summary>
Friend Class ZHealthStat
End Class

End Namespace
