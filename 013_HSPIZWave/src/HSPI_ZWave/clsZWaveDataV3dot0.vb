Namespace HSPI_ZWave
''' <summary>
''' The Z-Wave side of one HomeSeer device: the node (RootNodeID on the network HomeIDRaw) and
''' endpoint, the command class it shows with its type, scale and support data, polling, scene
''' and relationship. The data manager keeps it by device reference; the database stores it.
''' </summary>
<Serializable()> Friend Class clsZWaveDataV3dot0
    ''' <summary>
    ''' A constant read-only property with no backing field, so every instance reports 3.0. It is
    ''' not itself part of the serialized state, since formatter serialization stores fields.
    ''' </summary>
    Friend ReadOnly Property Version As Double
        Get
            Return 3.0
        End Get
    End Property

    ''' <summary>
    ''' The HomeSeer device reference. The Relationship setter looks the device up by it, and
    ''' Scene_KeepManual builds the manual scene name from it.
    ''' </summary>
    Friend dvRef As Integer
    Friend RootNodeID As Byte
    ''' <summary>
    ''' Starts as its own four-byte array. SetToNode then assigns the root's array reference, so
    ''' after that both objects share one array and a change through either shows in both.
    ''' </summary>
    Friend HomeIDRaw() As Byte = New Byte(3) {}
    ''' <summary>
    ''' Scene_KeepManual sets this when it replaces the scene; nothing in this class clears it.
    ''' </summary>
    Friend Dirty As Boolean

    Friend CommandClass As Zensys.ZWave.CommandClasses.Types
    Friend CommandClass_Instance As Integer
    Friend CommandClass_Version As Byte
    Friend GotCCVersion As Boolean
    Friend CCBasic As Boolean
    ''' <summary>
    ''' ccs_Type also picks the notification type. Notification_Event_Types uses it when no type is
    ''' passed, and EventEnum maps it to the enum that names events.
    ''' </summary>
    Friend ccs_Type As Byte
    Friend ccs_SubType As Byte
    Friend ccs_Scale As Byte
    Friend ScaleSet As Boolean
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, as SceneName does.
    ''' </summary>
    Friend ScaleText As String = ""
    ''' <summary>
    ''' These arrays stay Nothing until filled. SimpleAVCommandSupported treats a Nothing
    ''' Support_UShort as no command supported.
    ''' </summary>
    Friend AdditionalDisplayData() As String
    Friend Support_Byte() As Byte
    Friend Support_UShort() As UShort
    Friend support_byte_switch_multilevel() As Byte
    Friend Alarm_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
    Friend Sensor_Alarm_Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
    Friend Sensor_Multilevel_Types() As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
    Friend CentralScene() As clsCentralSceneKeys
    Friend Meter_Support_Obj As clsMETER_SUPPORTED
    Friend Meter_Energy_Rate As Single
    Friend Climate_Control_Setback As Byte
    Friend Door_Lock_Logging_Max_Records As Int16
    Friend User_Codes_Count As Integer
    Friend DimmingDuration As Byte
    Friend LevelChangeStart As Date
    Friend LevelChangeStartLevel As Integer
    Friend LevelChangeDecrease As Boolean
    Friend LevelChangeIgnoreStart As Boolean
    Friend LevelChangeStartLevelOption50 As Boolean
    Friend ThermSetPointPrecision As Byte
    Friend ThermSetPointSize As Byte
    Friend ThermSetPointPrecisionValid As Boolean
    Friend PollRate As Integer
    Friend PollCounter As Integer
    Friend Poll_Failures As Integer
    ''' <summary>
    ''' Created empty with the object, so a constructed record always has a list to add to.
    ''' </summary>
    Friend PollChanges As New List(Of Class_NoObfuscation.PollChange)
    Friend Scene As clsZWScene
    ''' <summary>
    ''' Scene_KeepManual keeps this equal to Scene.SceneName when it creates a manual scene.
    ''' </summary>
    Friend SceneName As String = ""
    Friend Scene_Button As Byte
    ''' <summary>
    ''' Backing field for Relationship, RelationshipNoHS, PARENT and CHILD. Of these, only the
    ''' Relationship setter pushes a new value on to the HomeSeer device.
    ''' </summary>
    Friend mvRelate As HomeSeerAPI.Enums.eRelationship
    ''' <summary>The event ids a node reported for each notification type.</summary>
    Private NotificationEvents As New Dictionary(Of Byte, List(Of Byte))

    ''' <summary>
    ''' Records the device reference, then takes the node id and home id from the root. A Nothing
    ''' root leaves RootNodeID at 0 and HomeIDRaw as its fresh array. Root is passed ByRef but never
    ''' reassigned, so the caller's variable stays as it was.
    ''' </summary>
    Friend Sub New(ByRef Root As clsZWaveRoot_3dot0, ByVal Ref As Integer)
        dvRef = Ref
        SetToNode(Root)
    End Sub

    ''' <summary>
    ''' Recomputed from HomeIDRaw on every read, so it follows any later SetToNode.
    ''' </summary>
    Friend ReadOnly Property HomeID As String
        Get
            Return Util.HomeIDRawToString(HomeIDRaw)
        End Get
    End Property

    ''' <summary>
    ''' A Nothing root is ignored and the previous node id and home id stay. Otherwise both come
    ''' from the root, and the home id shares the root's array.
    ''' </summary>
    Friend Sub SetToNode(ByRef Root As clsZWaveRoot_3dot0)
        If Root Is Nothing Then Exit Sub
        RootNodeID = Root.NodeID
        HomeIDRaw = Root.HomeIDRaw
    End Sub

    ''' <summary>The device no longer stands for a node.</summary>
    Friend Sub SetNonNode()
        ' Only the node id is cleared; HomeIDRaw, the command class data and the scene are left as
        ' they are.
        RootNodeID = 0
    End Sub

    ''' <summary>The relationship as stored, without touching the HomeSeer device.</summary>
    Friend Property RelationshipNoHS As HomeSeerAPI.Enums.eRelationship
        Get
            Return mvRelate
        End Get
        Set(value As HomeSeerAPI.Enums.eRelationship)
            mvRelate = value
        End Set
    End Property

    ''' <summary>The relationship, set on the HomeSeer device too.</summary>
    Friend Property Relationship As HomeSeerAPI.Enums.eRelationship
        Get
            Return mvRelate
        End Get
        Set(value As HomeSeerAPI.Enums.eRelationship)
            ' The value is stored first, so it changes even when hs is Nothing, the device is not
            ' found, or the HomeSeer call throws. A failure is only logged at debug level and
            ' never reaches the caller.
            mvRelate = value
            Try
                If hs IsNot Nothing Then
                    Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(dvRef)
                    If dv IsNot Nothing Then dv.Relationship(hs) = value
                End If
            Catch ex As Exception
                LogDebug("Could not set the relationship of device " & dvRef.ToString & ": " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>The node's own (root) device: a parent root, or the one standalone device of a node.</summary>
    Friend ReadOnly Property PARENT As Boolean
        Get
            ' Standalone counts as a parent too, so the single device of a node without children
            ' answers True. clsZWaveDataV2dot2.PARENT accepts only Parent_Root.
            Return mvRelate = HomeSeerAPI.Enums.eRelationship.Parent_Root OrElse mvRelate = HomeSeerAPI.Enums.eRelationship.Standalone
        End Get
    End Property

    Friend ReadOnly Property CHILD As Boolean
        Get
            ' A device whose relationship is neither Child nor a parent value answers False to
            ' both PARENT and CHILD.
            Return mvRelate = HomeSeerAPI.Enums.eRelationship.Child
        End Get
    End Property

    ''' <summary>
    ''' The notification event ids reported for a notification type; without one, for this
    ''' device's notification type (ccs_Type). Nothing when none were reported.
    ''' </summary>
    Friend Property Notification_Event_Types(Optional ByVal NotificationType As Integer = -1) As Byte()
        Get
            Dim l As List(Of Byte) = Nothing
            ' A negative type, including the default -1, falls back to ccs_Type: with ccs_Type 7
            ' and no argument the key is 7. The result is a new array from ToArray, so changing it
            ' leaves the stored list alone.
            If Not NotificationEvents.TryGetValue(CByte(If(NotificationType < 0, ccs_Type, NotificationType)), l) Then Return Nothing
            Return l.ToArray
        End Get
        Set(value As Byte())
            Dim k As Byte = CByte(If(NotificationType < 0, ccs_Type, NotificationType))
            ' Setting Nothing removes the type's entry, so the getter then returns Nothing. Any
            ' other array is copied into a new list that replaces the old one.
            If value Is Nothing Then NotificationEvents.Remove(k) Else NotificationEvents(k) = value.ToList
        End Set
    End Property

    ''' <summary>The event ids reported for a notification type.</summary>
    Default Friend Property Item(ByVal NotificationType As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE) As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE()
        Get
            ' Reads through Notification_Event_Types with the enum's value as the key, then casts
            ' each stored byte to the enum; Nothing stays Nothing.
            Dim l As Byte() = Notification_Event_Types(NotificationType)
            Return If(l Is Nothing, Nothing, l.Select(Function(b) CType(b, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)).ToArray)
        End Get
        Set(value As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE())
            ' Each enum value is narrowed with CByte before the array is stored through
            ' Notification_Event_Types.
            Notification_Event_Types(NotificationType) = If(value Is Nothing, Nothing, value.Select(Function(v) CByte(v)).ToArray)
        End Set
    End Property

    ''' <summary>
    ''' A Byte argument is never negative, so unlike the optional -1 default this never falls back
    ''' to ccs_Type.
    ''' </summary>
    Friend Property Notification_Event_Types_Any(ByVal NotificationType As Byte) As Byte()
        Get
            Return Notification_Event_Types(NotificationType)
        End Get
        Set(value As Byte())
            Notification_Event_Types(NotificationType) = value
        End Set
    End Property

    ''' <summary>The event enum of this device's notification type, or Nothing.</summary>
    Private Function EventEnum() As Type
        ' Depends only on ccs_Type, never on a type argument, so Notification_Event and
        ' Notification_Event_More_Data interpret ids in this device's own notification type. Any
        ' type not listed yields Nothing.
        Select Case CType(ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2 : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL)
            Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Light_Detected : Return GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_LIGHT_DETECTED)
        End Select
        Return Nothing
    End Function

    ''' <summary>The text of an event of this device's notification type ("No Event" for 0).</summary>
    Friend Function Notification_Event(ByVal EventID As Byte) As String
        ' Id 0 is answered before any enum lookup, so it reads "No Event" even for an unlisted
        ' type.
        If EventID = 0 Then Return "No Event"
        Dim t As Type = EventEnum()
        ' An unlisted type, or an id the enum lacks, gives a generic text, for example "Event 254"
        ' for id 254.
        If t Is Nothing OrElse Not [Enum].IsDefined(t, EventID) Then Return "Event " & EventID.ToString
        ' The order of replacements matters. "_DATA" is removed first, then "__" becomes one space
        ' before single underscores do. So Enter_New_User_Code__while_programming_a_user_code_
        ' becomes "Enter New User Code while programming a user code" once Trim drops the trailing
        ' space.
        Return [Enum].GetName(t, EventID).Replace("_DATA", "").Replace("__", " ").Replace("_", " ").Trim
    End Function

    Friend Function get_Notification_Event(ByVal EventID As Byte) As String
        Return Notification_Event(EventID)
    End Function

    ''' <summary>Whether the event carries parameters (a location, a code or a user).</summary>
    Friend Function Notification_Event_More_Data(ByVal EventID As Byte) As Boolean
        ' An unknown type or id means the event carries no parameters.
        Dim t As Type = EventEnum()
        If t Is Nothing OrElse Not [Enum].IsDefined(t, EventID) Then Return False
        Dim n As String = [Enum].GetName(t, EventID)
        ' AndAlso binds tighter than OrElse, so each of the two Access Control ids counts only
        ' when the type is Access Control. The name tests apply to every type: "location_provided"
        ' ignores case, while the two suffix tests match case.
        Return n.EndsWith("_DATA") OrElse n.ToLower.Contains("location_provided") OrElse n.EndsWith("_Operation_Code") OrElse
               EventID = ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.New_User_Code_Enter_Key_Pressed AndAlso t Is GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL) OrElse
               EventID = ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Enter_New_User_Code__while_programming_a_user_code_ AndAlso t Is GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL)
    End Function

    ''' <summary>
    ''' Same result as Notification_Event_More_Data.
    ''' </summary>
    Friend Function get_Notification_Event_More_Data(ByVal EventID As Byte) As Boolean
        Return Notification_Event_More_Data(EventID)
    End Function

    ''' <summary>Whether the Simple AV command is one the device reported.</summary>
    Friend Function SimpleAVCommandSupported(ByVal Command As UShort) As Boolean
        ' Enumerable.Contains over the reported list; a Nothing list gives False.
        Return Support_UShort IsNot Nothing AndAlso Support_UShort.Contains(Command)
    End Function

    ''' <summary>Gives the device its manual scene when it has no scene or another one.</summary>
    Friend Sub Scene_KeepManual()
        ' An existing manual scene is kept. A missing or non-manual scene is replaced by a new one
        ' for HomeIDRaw, named from dvRef (for example "ManualScene_1234" for device 1234), and
        ' the record is marked Dirty.
        If Scene IsNot Nothing AndAlso Scene.IsManual Then Exit Sub
        Scene = New clsZWScene(HomeIDRaw)
        Scene.SceneName = "ManualScene_" & dvRef.ToString
        SceneName = Scene.SceneName
        Dirty = True
    End Sub
End Class
End Namespace
