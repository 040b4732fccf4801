Namespace HSPI_ZWave
''' <summary>The V1 node record (read from old databases), kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveRoot
    ''' <summary>
    ''' Every class here is Serializable and read back from stored data, and formatter serialization
    ''' matches fields by name and type. Renaming or retyping a field therefore stops its stored
    ''' value from loading. The constructor sets only NodeID and HomeIDRaw; the rest keep their
    ''' defaults until assigned or restored.
    ''' </summary>
    Friend BasicType As Byte
    Friend Capability As Byte
    Friend Exists As Boolean
    Friend GenericType As Byte
    ''' <summary>
    ''' Keeps the array passed in, not a copy. The clsZWaveData and clsZWaveDataV2dot2 constructors
    ''' then take this same reference.
    ''' </summary>
    Friend HomeIDRaw As Byte()
    Friend NodeID As Byte
    Friend Reserved As Byte
    Friend Security As Byte
    Friend SpecificType As Byte

    ''' <summary>
    ''' clsZWaveData and clsZWaveDataV2dot2 read exactly these two fields when built from a root.
    ''' </summary>
    Friend Sub New(ByVal Node As Byte, ByVal HomeIDRawIn As Byte())
        NodeID = Node
        HomeIDRaw = HomeIDRawIn
    End Sub
End Class

''' <summary>The V1 stored node record, kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveRootSTORAGE
    ''' <summary>
    ''' Same field names and types as clsZWaveRoot but with no constructor, so every field stays at
    ''' its default until deserialization or code fills it.
    ''' </summary>
    Friend BasicType As Byte
    Friend Capability As Byte
    Friend Exists As Boolean
    Friend GenericType As Byte
    Friend HomeIDRaw As Byte()
    Friend NodeID As Byte
    Friend Reserved As Byte
    Friend Security As Byte
    Friend SpecificType As Byte
End Class

''' <summary>The V2 stored node record, kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveRootSTORAGE_V2
    ''' <summary>
    ''' Adds node-level data absent from clsZWaveRootSTORAGE: associations, configuration
    ''' parameters, manufacturer and product ids, neighbor data, endpoint and instance data, wake-up
    ''' data, security flags, and the retrieved node name, location and version.
    ''' </summary>
    Friend Associations As Class_NoObfuscation.clsAssInformationV2
    Friend BasicType As Byte
    Friend Capability As Byte
    Friend ConfigParameters As Class_NoObfuscation.clsConfigParameter()
    Friend Exists As Boolean
    Friend GenericType As Byte
    Friend HomeIDRaw As Byte()
    Friend IgnorantNonListener As Boolean
    Friend Manufacturer_ID As Integer
    Friend Manufacturer_Prod_ID As UShort
    Friend Manufacturer_Prod_Type As UShort
    ''' <summary>
    ''' Holds the STORAGE packet types, as clsZWaveDataSTORAGE does, while clsZWaveDataV2dot2 and
    ''' clsZWaveData hold MCPacket and MIPacket directly.
    ''' </summary>
    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacketSTORAGE)
    Friend Multi_Instance_Info As Class_NoObfuscation.MIPacketSTORAGE
    Friend Neighbor_Info As Byte()
    Friend Neighbor_Info_Updated As Date
    Friend NodeID As Byte
    Friend Node_Location_Retrieved As String
    Friend Node_Name_Retrieved As String
    Friend Node_Version As String
    Friend Reserved As Byte
    Friend Security As Byte
    Friend SecuritySchemeDone As Boolean
    Friend Set_Remote_Interface As Boolean
    Friend SpecificType As Byte
    ''' <summary>
    ''' The wake-up queue kept as a list of byte arrays; clsZWaveDataV2dot2 keeps a non-generic
    ''' Queue instead.
    ''' </summary>
    Friend WakeUp_CQ_Storage As List(Of Byte())
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
End Class

''' <summary>The V1 stored device data, kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveDataSTORAGE
    ''' <summary>
    ''' Mixes node-level fields (associations, manufacturer ids, neighbor and wake-up data) with the
    ''' device fields. clsZWaveDataSTORAGE_2dot0 keeps only the device fields, and
    ''' clsZWaveRootSTORAGE_V2 carries most of the node ones.
    ''' </summary>
    Friend AdditionalDisplayData As String()
    Friend Alarm_Types As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
    Friend Associations As Class_NoObfuscation.clsAssInformation
    Friend CCBasic As Boolean
    Friend Climate_Control_Setback As Byte
    ''' <summary>
    ''' A plain Byte here and in clsZWaveDataSTORAGE_2dot0, whereas clsZWaveDataV2dot2, clsZWaveData
    ''' and clsZWaveDataV3dot0 type it as Zensys.ZWave.CommandClasses.Types.
    ''' </summary>
    Friend CommandClass As Byte
    Friend CommandClass_Instance As Integer
    Friend CommandClass_Version As Byte
    Friend DimmingDuration As Byte
    Friend Dirty As Boolean
    Friend Door_Lock_Logging_Max_Records As Int16
    Friend GotCCVersion As Boolean
    Friend HomeIDRaw As Byte()
    Friend IgnorantNonListener As Boolean
    Friend LevelChangeDecrease As Boolean
    Friend LevelChangeIgnoreStart As Boolean
    Friend LevelChangeStart As Date
    Friend LevelChangeStartLevel As Integer
    Friend LevelChangeStartLevelOption50 As Boolean
    Friend Manufacturer_ID As Integer
    Friend Manufacturer_Prod_ID As UShort
    Friend Manufacturer_Prod_Type As UShort
    Friend Meter_Energy_Rate As Single
    Friend Meter_Support_Obj As clsMETER_SUPPORTED
    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacketSTORAGE)
    Friend Multi_Instance_Info As Class_NoObfuscation.MIPacketSTORAGE
    Friend Neighbor_Info As Byte()
    Friend Neighbor_Info_Updated As Date
    Friend Node_Location_Retrieved As String
    Friend Node_Name_Retrieved As String
    Friend Node_Version As String
    Friend PollChanges As List(Of Class_NoObfuscation.PollChange)
    Friend PollCounter As Integer
    Friend PollRate As Integer
    Friend Poll_Failures As Integer
    ''' <summary>
    ''' A plain field named Relationship here, where clsZWaveDataV2dot2, clsZWaveData and
    ''' clsZWaveDataV3dot0 keep the value in mvRelate.
    ''' </summary>
    Friend Relationship As HomeSeerAPI.Enums.eRelationship
    Friend ScaleSet As Boolean
    Friend ScaleText As String
    Friend Scene As clsZWScene
    Friend SceneName As String
    Friend Scene_Button As Byte
    Friend SecuritySchemeDone As Boolean
    ''' <summary>
    ''' Integer arrays here and in clsZWaveDataSTORAGE_2dot0; the later records type them as enum
    ''' arrays.
    ''' </summary>
    Friend Sensor_Alarm_Types As Integer()
    Friend Sensor_Multilevel_Types As Integer()
    Friend Set_Remote_Interface As Boolean
    Friend SimpleAVSeqNumber As Byte
    Friend Support_Byte As Byte()
    Friend Support_UShort As UShort()
    Friend User_Codes_Count As Integer
    Friend WakeUp_CQ_Storage As List(Of Byte())
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
    Friend dvRef As Integer
    Friend mvarNodeID As Byte
    ''' <summary>
    ''' A list of ZW_NOTIFICATION_TYPE values. clsZWaveDataV2dot2 and clsZWaveData keep
    ''' Notification_Event_Types as a list of Byte, and clsZWaveDataV3dot0 keeps a dictionary keyed
    ''' by type.
    ''' </summary>
    Friend mvarNotificationEventTypes As List(Of ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
    Friend mvarSomeScale As Byte
    Friend mvarSomeSubType As Byte
    Friend mvarSomeType As Byte
End Class

''' <summary>The V2 stored device data, kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveDataSTORAGE_2dot0
    ''' <summary>
    ''' The device fields of clsZWaveDataSTORAGE without its node-level ones. CommandClass stays a
    ''' Byte, and the mvar fields keep their names.
    ''' </summary>
    Friend AdditionalDisplayData As String()
    Friend Alarm_Types As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
    Friend CCBasic As Boolean
    Friend Climate_Control_Setback As Byte
    Friend CommandClass As Byte
    Friend CommandClass_Instance As Integer
    Friend CommandClass_Version As Byte
    Friend DimmingDuration As Byte
    Friend Dirty As Boolean
    Friend Door_Lock_Logging_Max_Records As Int16
    Friend GotCCVersion As Boolean
    Friend HomeIDRaw As Byte()
    Friend LevelChangeDecrease As Boolean
    Friend LevelChangeIgnoreStart As Boolean
    Friend LevelChangeStart As Date
    Friend LevelChangeStartLevel As Integer
    Friend LevelChangeStartLevelOption50 As Boolean
    Friend Meter_Energy_Rate As Single
    Friend Meter_Support_Obj As clsMETER_SUPPORTED
    Friend PollChanges As List(Of Class_NoObfuscation.PollChange)
    Friend PollCounter As Integer
    Friend PollRate As Integer
    Friend Poll_Failures As Integer
    Friend Relationship As HomeSeerAPI.Enums.eRelationship
    Friend ScaleSet As Boolean
    Friend ScaleText As String
    Friend Scene As clsZWScene
    Friend SceneName As String
    Friend Scene_Button As Byte
    Friend Sensor_Alarm_Types As Integer()
    Friend Sensor_Multilevel_Types As Integer()
    Friend Support_Byte As Byte()
    Friend Support_UShort As UShort()
    Friend User_Codes_Count As Integer
    Friend dvRef As Integer
    Friend mvarNodeID As Byte
    Friend mvarNotificationEventTypes As List(Of ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
    Friend mvarSomeScale As Byte
    Friend mvarSomeSubType As Byte
    Friend mvarSomeType As Byte
End Class

''' <summary>The version 2.2 device data (node and device in one record), kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveDataV2dot2
    ''' <summary>
    ''' Node and device fields together, with CommandClass as the enum type, ccs_ fields and
    ''' mvRelate. Over clsZWaveData it adds DimmingDuration, Dirty, two more level-change flags,
    ''' Neighbor_Info_Updated, SimpleAVSeqNumber and WakeUp_CQ.
    ''' </summary>
    Friend AdditionalDisplayData As String()
    Friend Alarm_Types As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
    Friend Associations As Class_NoObfuscation.clsAssInformationV2
    Friend CCBasic As Boolean
    Friend Climate_Control_Setback As Byte
    Friend CommandClass As Zensys.ZWave.CommandClasses.Types
    Friend CommandClass_Instance As Integer
    Friend CommandClass_Version As Byte
    Friend DimmingDuration As Byte
    Friend Dirty As Boolean
    Friend Door_Lock_Logging_Max_Records As Int16
    Friend GotCCVersion As Boolean
    Friend HomeIDRaw As Byte()
    Friend IgnorantNonListener As Boolean
    Friend LevelChangeDecrease As Boolean
    Friend LevelChangeIgnoreStart As Boolean
    Friend LevelChangeStart As Date
    Friend LevelChangeStartLevel As Integer
    Friend LevelChangeStartLevelOption50 As Boolean
    Friend Manufacturer_ID As Integer
    Friend Manufacturer_Prod_ID As UShort
    Friend Manufacturer_Prod_Type As UShort
    Friend Meter_Energy_Rate As Single
    Friend Meter_Support_Obj As clsMETER_SUPPORTED
    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
    Friend Multi_Instance_Info As Class_NoObfuscation.MIPacket
    Friend Neighbor_Info As Byte()
    Friend Neighbor_Info_Updated As Date
    Friend Node_Location_Retrieved As String
    Friend Node_Name_Retrieved As String
    Friend Node_Version As String
    Friend PollChanges As List(Of Class_NoObfuscation.PollChange)
    Friend PollCounter As Integer
    Friend PollRate As Integer
    Friend Poll_Failures As Integer
    Friend RootNodeID As Byte
    Friend ScaleSet As Boolean
    Friend ScaleText As String
    Friend Scene As clsZWScene
    Friend SceneName As String
    Friend Scene_Button As Byte
    Friend SecuritySchemeDone As Boolean
    Friend Sensor_Alarm_Types As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES()
    Friend Sensor_Multilevel_Types As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type()
    Friend Set_Remote_Interface As Boolean
    Friend SimpleAVSeqNumber As Byte
    Friend Support_Byte As Byte()
    Friend Support_UShort As UShort()
    Friend User_Codes_Count As Integer
    ''' <summary>
    ''' A non-generic Queue, so its items come back as Object.
    ''' </summary>
    Friend WakeUp_CQ As Queue
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
    Friend ccs_Scale As Byte
    Friend ccs_SubType As Byte
    Friend ccs_Type As Byte
    Friend dvRef As Integer
    Friend mvRelate As HomeSeerAPI.Enums.eRelationship
    ''' <summary>
    ''' Only one list, for the record's own type ccs_Type; the Item setter drops lists given for any
    ''' other type.
    ''' </summary>
    Friend Notification_Event_Types As List(Of Byte)

    ''' <summary>
    ''' With a Nothing root, only dvRef is set and HomeIDRaw stays Nothing. This field has no
    ''' initializer, unlike the four-byte array in clsZWaveDataV3dot0.
    ''' </summary>
    Friend Sub New(ByVal Root As clsZWaveRoot, ByVal Ref As Integer)
        dvRef = Ref
        If Root Is Nothing Then Exit Sub
        RootNodeID = Root.NodeID
        HomeIDRaw = Root.HomeIDRaw
    End Sub

    ''' <summary>
    ''' Converted on every read through Util.HomeIDRawToString, so it tracks HomeIDRaw.
    ''' </summary>
    Friend ReadOnly Property HomeID As String
        Get
            Return Util.HomeIDRawToString(HomeIDRaw)
        End Get
    End Property

    ''' <summary>
    ''' Only Parent_Root counts here; clsZWaveDataV3dot0.PARENT also counts Standalone.
    ''' </summary>
    Friend ReadOnly Property PARENT As Boolean
        Get
            Return mvRelate = HomeSeerAPI.Enums.eRelationship.Parent_Root
        End Get
    End Property

    ''' <summary>
    ''' Only stores the value and sends nothing to HomeSeer, unlike the setter in
    ''' clsZWaveDataV3dot0.
    ''' </summary>
    Friend Property Relationship As HomeSeerAPI.Enums.eRelationship
        Get
            Return mvRelate
        End Get
        Set(value As HomeSeerAPI.Enums.eRelationship)
            mvRelate = value
        End Set
    End Property

    ''' <summary>The event ids of a notification type; the record keeps those of its own type (ccs_Type).</summary>
    Default Friend WriteOnly Property Item(ByVal NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE) As Byte()
        Set(value As Byte())
            ' Stored only when the type matches ccs_Type. With ccs_Type 6, setting Item(6) keeps a
            ' list copy of the array and setting Item(7) is ignored. Nothing clears the list.
            If CByte(NotificationType) = ccs_Type Then Notification_Event_Types = If(value Is Nothing, Nothing, value.ToList)
        End Set
    End Property
End Class

''' <summary>The version 2.1 device data (node and device in one record), kept so that old databases can be converted.</summary>
<Serializable()> Friend Class clsZWaveData
    ''' <summary>
    ''' Compared with clsZWaveDataV2dot2, it uses the older clsAssInformation association type. It
    ''' lacks DimmingDuration, Dirty, LevelChangeIgnoreStart, LevelChangeStartLevelOption50,
    ''' Neighbor_Info_Updated, SimpleAVSeqNumber and the wake-up queue.
    ''' </summary>
    Friend AdditionalDisplayData As String()
    Friend Alarm_Types As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
    Friend Associations As Class_NoObfuscation.clsAssInformation
    Friend CCBasic As Boolean
    Friend Climate_Control_Setback As Byte
    Friend CommandClass As Zensys.ZWave.CommandClasses.Types
    Friend CommandClass_Instance As Integer
    Friend CommandClass_Version As Byte
    Friend Door_Lock_Logging_Max_Records As Int16
    Friend GotCCVersion As Boolean
    Friend HomeIDRaw As Byte()
    Friend IgnorantNonListener As Boolean
    Friend LevelChangeDecrease As Boolean
    Friend LevelChangeStart As Date
    Friend LevelChangeStartLevel As Integer
    Friend Manufacturer_ID As Integer
    Friend Manufacturer_Prod_ID As UShort
    Friend Manufacturer_Prod_Type As UShort
    Friend Meter_Energy_Rate As Single
    Friend Meter_Support_Obj As clsMETER_SUPPORTED
    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
    Friend Multi_Instance_Info As Class_NoObfuscation.MIPacket
    Friend Neighbor_Info As Byte()
    Friend Node_Location_Retrieved As String
    Friend Node_Name_Retrieved As String
    Friend Node_Version As String
    Friend PollChanges As List(Of Class_NoObfuscation.PollChange)
    Friend PollCounter As Integer
    Friend PollRate As Integer
    Friend Poll_Failures As Integer
    Friend RootNodeID As Byte
    Friend ScaleSet As Boolean
    Friend ScaleText As String
    Friend Scene As clsZWScene
    Friend SceneName As String
    Friend Scene_Button As Byte
    Friend SecuritySchemeDone As Boolean
    Friend Sensor_Alarm_Types As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES()
    Friend Sensor_Multilevel_Types As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type()
    Friend Set_Remote_Interface As Boolean
    Friend Support_Byte As Byte()
    Friend Support_UShort As UShort()
    Friend User_Codes_Count As Integer
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
    Friend ccs_Scale As Byte
    Friend ccs_SubType As Byte
    Friend ccs_Type As Byte
    Friend dvRef As Integer
    Friend mvRelate As HomeSeerAPI.Enums.eRelationship
    ''' <summary>
    ''' A plain list with no indexer in this class, so it is filled only by direct assignment or
    ''' deserialization.
    ''' </summary>
    Friend Notification_Event_Types As List(Of Byte)

    ''' <summary>
    ''' Works as the clsZWaveDataV2dot2 constructor does: a Nothing root leaves RootNodeID at 0 and
    ''' HomeIDRaw Nothing.
    ''' </summary>
    Friend Sub New(ByVal Root As clsZWaveRoot, ByVal Ref As Integer)
        dvRef = Ref
        If Root Is Nothing Then Exit Sub
        RootNodeID = Root.NodeID
        HomeIDRaw = Root.HomeIDRaw
    End Sub

    ''' <summary>
    ''' Recomputed from HomeIDRaw on each read. Unlike clsZWaveDataV2dot2, this class has no PARENT
    ''' or Relationship property, only the mvRelate field.
    ''' </summary>
    Friend ReadOnly Property HomeID As String
        Get
            Return Util.HomeIDRawToString(HomeIDRaw)
        End Get
    End Property
End Class
End Namespace
