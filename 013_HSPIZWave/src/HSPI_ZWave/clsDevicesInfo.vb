Namespace HSPI_ZWave
''' <summary>
''' What a node sync learns of one node before its HomeSeer devices are made or matched: the
''' node's root and protocol data, and one data object per command class, endpoint and type
''' (the child devices to create). FoundDevice is the existing device it matched.
''' </summary>
<Serializable()> Friend Class clsDevicesInfo
    Friend Node_ID As Byte
    Friend ZWRoot As clsZWaveRoot_3dot0
    Friend Found As Boolean
    Friend FoundDevice As clsZWaveDevice
    Friend StopCreate As Boolean
    Friend NotListening As Boolean
    Friend SecurityDevice As Boolean
    Friend SecuritySchemeDone As Boolean
    Friend Got_Assoc_Group_Limits As Boolean
    Friend Manufacturer_ID As Integer
    Friend Manufacturer_Prod_ID As UShort
    Friend Manufacturer_Prod_Type As UShort
    Friend Node_Name_Retrieved As String = ""
    Friend Node_Location_Retrieved As String = ""
    Friend Node_Version_Info As New Class_NoObfuscation.ZWaveVersionInfo
    Friend ZWPlusInfo As Class_NoObfuscation.ZWavePlusInfo
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
    Friend Associations As New Class_NoObfuscation.clsAssInformationV3
    Friend Multi_Channel As ZW_ConstantsEnums.Multi_Channel_Status
    Friend Multi_Channel_Endpoints As Integer
    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
    Friend Multi_Instance_Info As New Class_NoObfuscation.MIPacket
    Friend Support_Byte() As Byte
    Friend Support_UShort() As UShort
    Friend Meter_Support_Obj As clsMETER_SUPPORTED
    Friend Notification_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
    Friend Sensor_Alarm_Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
    Friend Sensor_Multilevel_Types() As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type

    ''' <summary>A child data object and the key it is kept under.</summary>
    <Serializable()> Private Class ChildEntry
        Friend Key() As Integer
        Friend Data As clsZWaveDataV3dot0
    End Class
    Private ReadOnly Children As New List(Of ChildEntry)

    Friend ReadOnly Property ChildClasses As List(Of clsZWaveDataV3dot0)
        Get
            Return Children.Select(Function(c) c.Data).ToList
        End Get
    End Property

    Friend ReadOnly Property ChildClassesCount As Integer
        Get
            Return Children.Count
        End Get
    End Property

    Private Shared Function Matches(ByVal Key() As Integer, ByVal Wanted() As Integer) As Boolean
        If Key.Length <> Wanted.Length Then Return False
        For i As Integer = 0 To Key.Length - 1
            If Wanted(i) <> -1 AndAlso Key(i) <> Wanted(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The child whose key matches (-1 matches anything), else a new one of the node that its
    ''' caller fills and sets; setting Nothing removes every match, setting a value replaces the
    ''' child the getter gives (the first match) or adds it. A child kept with -1 (its endpoint,
    ''' type, subtype or scale not known yet) is the one that a full key, read from its existing
    ''' device, then sets, and it takes that key.
    ''' </summary>
    Private Property Child(ByVal Wanted() As Integer) As clsZWaveDataV3dot0
        Get
            Dim e As ChildEntry = Children.FirstOrDefault(Function(c) Matches(c.Key, Wanted))
            Return If(e Is Nothing, New clsZWaveDataV3dot0(ZWRoot, 0), e.Data)
        End Get
        Set(value As clsZWaveDataV3dot0)
            If value Is Nothing Then
                Children.RemoveAll(Function(c) Matches(c.Key, Wanted))
                Exit Property
            End If
            Dim Full As Boolean = Not Wanted.Contains(-1)
            Dim e As ChildEntry = Children.FirstOrDefault(Function(c) If(Full, Matches(Wanted, c.Key), Matches(c.Key, Wanted)))
            If e Is Nothing Then Children.Add(New ChildEntry With {.Key = Wanted, .Data = value}) Else e.Data = value
            If e IsNot Nothing AndAlso Full Then e.Key = Wanted
        End Set
    End Property

    ''' <summary>The child for a class, endpoint, type, subtype and scale.</summary>
    Default Friend Property Data6(ByVal CC As Integer, ByVal Instance As Integer, Optional ByVal SType As Integer = -1, Optional ByVal SubType As Integer = -1, Optional ByVal Scale As Integer = -1) As clsZWaveDataV3dot0
        Get
            Return Child({0, CC, Instance, SType, SubType, Scale})
        End Get
        Set(value As clsZWaveDataV3dot0)
            Child({0, CC, Instance, SType, SubType, Scale}) = value
        End Set
    End Property

    Friend Property Device(ByVal CC As Integer, ByVal Instance As Integer, ByVal SType As Integer, ByVal SubType As Integer, ByVal Scale As Integer) As clsZWaveDataV3dot0
        Get
            Return Data6(CC, Instance, SType, SubType, Scale)
        End Get
        Set(value As clsZWaveDataV3dot0)
            Data6(CC, Instance, SType, SubType, Scale) = value
        End Set
    End Property

    ''' <summary>The child for a button of a scene controller class.</summary>
    Friend Property ChildClassButton(ByVal CC As Integer, ByVal Instance As Integer, ByVal Button As Integer) As clsZWaveDataV3dot0
        Get
            Return Child({1, CC, Instance, Button, 0, 0})
        End Get
        Set(value As clsZWaveDataV3dot0)
            ' Clearing button 0 clears every button of the class and endpoint.
            Child({1, CC, Instance, If(value Is Nothing AndAlso Button = 0, -1, Button), 0, 0}) = value
        End Set
    End Property

    ''' <summary>Whether the node supports the command class (its network's class lists).</summary>
    Friend Function CheckClass(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        If ZWRoot Is Nothing Then Return False
        Return ZWRoot.CheckClass(CC)
    End Function
End Class
End Namespace
