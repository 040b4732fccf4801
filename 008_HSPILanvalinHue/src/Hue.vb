''' <summary>
''' Declares the data shapes for Hue bridge replies, each nested in Hue so names like Light and
''' BridgeScene do not clash with the same names nested in DeCONZ. Several types extend shared base
''' types and add only Hue-specific keys as plain public fields, with Nullable values left Nothing
''' when a key is missing. BridgeCacheBase gathers string-keyed dictionaries of lights, groups,
''' scenes, rules, sensors and resourcelinks beside one BridgeConfig. Capabilities holds one
''' CapabilityDetail per resource kind, and CapabilityDetail nests itself.
''' </summary>
<System.SerializableAttribute()> Friend Class Hue

    <System.SerializableAttribute()> Friend Class bridge
        Inherits BaseBridge
    End Class

    <System.SerializableAttribute()> Friend Class BridgeCacheBase
        Public lights As Dictionary(Of String, Light) = Nothing
        Public groups As Dictionary(Of String, Group) = Nothing
        Public config As BridgeConfig = Nothing
        Public schedules As Object = Nothing
        Public scenes As Dictionary(Of String, BridgeScene) = Nothing
        Public rules As Dictionary(Of String, Rule) = Nothing
        Public sensors As Dictionary(Of String, Sensor) = Nothing
        ''' <summary>
        ''' resourcelinks appears only in this cache, not in the DeCONZ one, and maps string keys to
        ''' Resourcelink entries.
        ''' </summary>
        Public resourcelinks As Dictionary(Of String, Resourcelink) = Nothing

    End Class

    <System.SerializableAttribute()> Friend Class BridgeConfig
        Inherits BaseBridgeConfig
        ''' <summary>
        ''' The update data is split into nested classes: ObjSwupdate2 holds the overall update
        ''' fields and points to ObjBridge for the bridge's own state and to ObjAutoinstall for the
        ''' automatic install settings.
        ''' </summary>
        <System.SerializableAttribute()> Friend Class ObjSwupdate2
            Public bridge As ObjBridge = Nothing
            Public checkforupdate As Boolean? = Nothing
            Public state As String = Nothing
            ''' <summary>
            ''' install is a plain Boolean rather than Nullable, so a missing key reads as False and
            ''' cannot be told apart from an explicit False.
            ''' </summary>
            Public install As Boolean = False
            Public autoinstall As ObjAutoinstall = Nothing
            Public lastchange As String = Nothing
            Public lastinstall As String = Nothing
            ' Eigentlich sollte so nur ein Wert übertragen werden
        End Class
        <System.SerializableAttribute()> Friend Class ObjBridge
            ' Hier gibt es zwei INSTALL Werte
            Public state As String = Nothing
            Public lastinstall As String = Nothing
        End Class
        <System.SerializableAttribute()> Friend Class ObjAutoinstall
            Public updatetime As String = Nothing
            ''' <summary>
            ''' The name is bracketed because On is a Visual Basic keyword, and the brackets keep
            ''' the field named on so that it matches the key.
            ''' </summary>
            Public [on] As Boolean? = Nothing
        End Class

        Public swupdate2 As ObjSwupdate2 = Nothing
        Public proxyport As Integer? = Nothing

        Public touchlink As Boolean? = Nothing

    End Class

    <System.SerializableAttribute()> Public Class Light
        Inherits BaseLight
        ' Hmmm, ist das schlaue Code oder wie fies kann man noch schreiben?
        Public luminaireuniqueid As String = Nothing

    End Class
    <System.SerializableAttribute()> Public Class Group
        Inherits BaseGroup
        Public modelid As String = Nothing
        Public recycle As Boolean? = Nothing
        Public uniqueid As String = Nothing

    End Class

    <System.SerializableAttribute()> Friend NotInheritable Class BridgeScene
        Public name As String
        ''' <summary>
        ''' Scene lights are plain strings here, unlike the DeCONZ scene, which holds State objects.
        ''' </summary>
        Public lights As List(Of String)
        Public active As Boolean?
        Public owner As String
        Public recycle As Boolean?
        Public locked As Boolean?
        ''' <summary>
        ''' appdata is Object, so any structure is kept as received.
        ''' </summary>
        Public appdata As Object
        Public picture As String
        Public lastupdated As String
        Public version As Integer?
    End Class

    <System.SerializableAttribute()> Friend Class Sensor
        Inherits BaseSensor
        ' einige Parameter sind dem LanvalinHue nicht vorgehalten
        Public recycle As Boolean? = Nothing
        Public swconfigid As String = Nothing

    End Class

    <System.SerializableAttribute()> Friend Class Resourcelink
        ' For rooms and zones
        Public name As String = Nothing
        Public description As String = Nothing
        Public type As String = Nothing
        Public classid As Integer? = Nothing
        Public owner As String = Nothing
        Public recycle As Boolean? = Nothing
        Public links As List(Of String) = Nothing
    End Class

    <System.SerializableAttribute()> Friend Class Capabilities
        'PoC: We will deserialize select values. Probably just at config/capiblity
        Public lights As CapabilityDetail = Nothing
        Public sensors As CapabilityDetail = Nothing
        Public groups As CapabilityDetail = Nothing
        Public scenes As CapabilityDetail = Nothing
        Public rules As CapabilityDetail = Nothing
        Public schedules As CapabilityDetail = Nothing
        Public resourcelinks As CapabilityDetail = Nothing
        ''' <summary>
        ''' timezones is Object, so its shape is left to whatever arrives.
        ''' </summary>
        Public timezones As Object = Nothing
    End Class
    <System.SerializableAttribute()> Friend Class CapabilityDetail
        Public available As Integer? = Nothing
        ''' <summary>
        ''' clip, zll, zgp, lightstates and actions reuse CapabilityDetail, so the same shape
        ''' repeats at each level, and a level that lacks one of these keys leaves that field
        ''' Nothing.
        ''' </summary>
        Public clip As CapabilityDetail = Nothing
        Public zll As CapabilityDetail = Nothing
        Public zgp As CapabilityDetail = Nothing
        Public lightstates As CapabilityDetail = Nothing
        Public actions As CapabilityDetail = Nothing

    End Class

End Class
