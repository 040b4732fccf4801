' Declares the data shapes for one bridge's replies and websocket messages, each nested in DeCONZ
' so that names like Light stay apart from the same names nested in Hue. Most types extend a
' shared base type and add only this bridge's own keys as plain public fields, which the imported
' Newtonsoft.Json can fill by name. BridgeCacheBase holds string-keyed dictionaries of lights,
' groups, scenes, rules and sensors beside one config. WebMessage, Webstate and Webconfig carry
' websocket events, while Websensor and SensorExtra reuse Sensor with event fields added.
Imports Newtonsoft.Json
<System.SerializableAttribute()> Friend Class DeCONZ
    ' Ja hier vererben wir von der Bridge base class
    <System.SerializableAttribute()> Friend Class Bridge
        Inherits BaseBridge
    End Class

    <System.SerializableAttribute()> Public Class BridgeCacheBase
        Public lights As Dictionary(Of String, Light) = Nothing
        Public groups As Dictionary(Of String, Group) = Nothing
        Public config As BridgeConfig = Nothing
        ''' <summary>
        ''' schedules is typed Object, so whatever shape arrives is kept without a dedicated class.
        ''' </summary>
        Public schedules As Object = Nothing
        Public scenes As Dictionary(Of String, BridgeScene) = Nothing
        Public rules As Dictionary(Of String, Rule) = Nothing
        Public sensors As Dictionary(Of String, Sensor) = Nothing
    End Class


    ' DECONZ und Hue haben bei gleichem Namen dann doch wieder unterschiedliche Stukturen. 
    <System.SerializableAttribute()> Friend Class BridgeConfig
        Inherits BaseBridgeConfig
        ''' <summary>
        ''' Nullable fields stay Nothing when a key is absent, so a missing value can be told apart
        ''' from a real 0 or False.
        ''' </summary>
        Public networkopenduration As Integer? = Nothing
        Public panid As Integer? = Nothing
        Public devicename As String = Nothing
        Public timeformat As String = Nothing
        Public uuid As String = Nothing
        Public websocketnotifyall As Boolean? = Nothing
        Public websocketport As String = Nothing
        Public wifi As String = Nothing
        Public wifiappw As String = Nothing
        Public wifichannel As String = Nothing
        Public wifiip As String = Nothing
        Public wifiname As String = Nothing
        Public wifitype As String = Nothing
        Public rfconnected As Boolean? = Nothing
        Public permitjoin As Integer? = Nothing
        Public updatechannel As String = Nothing
        Public groupdelay As Integer? = Nothing
        Public otauactive As Boolean? = Nothing
        Public discovery As Boolean? = Nothing
        Public unlock As Integer? = Nothing
    End Class
    ' Hmmm, ist das schlaue Code oder wie fies kann man noch schreiben?
    <System.SerializableAttribute()> Public Class Light ' <--- Achtung doppelter Name mit Hue.Light
        Inherits BaseLight
        Public etag As String = Nothing
        Public hascolor As Boolean? = Nothing
        Public reset As Boolean? = Nothing
    End Class


    <System.SerializableAttribute()> Public Class Group
        Inherits BaseGroup
        Public devicemembership As List(Of String) = Nothing
        Public etag As String = Nothing
        Public hidden As Boolean? = Nothing
        Public scenes As List(Of Scene)
        Public lightsequence As List(Of String)
        Public multideviceids As List(Of String)

    End Class

    <System.SerializableAttribute()> Friend NotInheritable Class BridgeScene
        Public name As String
        ''' <summary>
        ''' Each scene lists State objects here, where Hue.BridgeScene lists plain strings, so code
        ''' walking scene lights must use the class that matches the bridge.
        ''' </summary>
        Public lights As List(Of State)
    End Class
    <System.SerializableAttribute()> Friend Class Sensor
        Inherits BaseSensor
        ' einige Parameter sind dem BaseSensor nicht vorgehalten oder Unterschiedliche Datentypen
        Public ep As Integer? = Nothing
        Public etag As String = Nothing
        Public mode As Integer? = Nothing

    End Class


    <System.SerializableAttribute()> Public Class WebMessage
        ' Webmessage is what we get via websocket
        Public t As String = Nothing ' What
        Public e As String = Nothing ' event
        ''' <summary>
        ''' r is Object rather than String so it can hold any value the message carries, whereas
        ''' Websensor declares the same key as a String.
        ''' </summary>
        Public r As Object = Nothing ' ressource
        ''' <summary>
        ''' state and config are created up front, so a message that lacks these keys still leaves
        ''' empty objects in place of Nothing.
        ''' </summary>
        Public state As New Webstate
        Public config As New Webconfig
        Public id As String = Nothing

    End Class

    ''' <summary>
    ''' Sensor events are read as a sensor with the message keys t, e, r and id added, and the
    ''' sensor body nested in SensorExtra.
    ''' </summary>
    <System.SerializableAttribute()> Public Class Websensor
        Inherits Sensor
        Public t As String = Nothing
        Public e As String = Nothing
        Public r As String = Nothing
        Public id As String = Nothing
        Public sensor As SensorExtra = Nothing

    End Class

    <System.SerializableAttribute()> Public Class Webstate
        ' Achtung: Doppelte Namen auf verschiedener Ebene!! 
        Inherits State
        Public daylight As Boolean? ' Why. Something like this does not fit into the state class.
        Public buttonevent As Integer?
        Public status As Integer?
        Public flag As Boolean?
        ''' <summary>
        ''' For example, a raw value of 4550 means 45.5 percent.
        ''' </summary>
        Public humidity As Integer? '  // humidity = val/100  // percent
        ''' <summary>
        ''' All readings are Nullable, so only those a given sensor reports carry a value and the
        ''' rest stay Nothing.
        ''' </summary>
        Public temperature As Integer?
        Public presence As Boolean?
        Public open As Boolean?
        Public lastupdated As String = Nothing
        Public lightlevel As Integer?
        Public dark As Boolean?
    End Class

    <System.SerializableAttribute()> Public Class Webconfig
        Inherits SensorConfig
    End Class
    ''' <summary>
    ''' SensorExtra is a Sensor plus its own id, and it is the type that Websensor.sensor holds.
    ''' </summary>
    <System.SerializableAttribute()> Public Class SensorExtra
        Inherits Sensor
        Public id As String = Nothing
    End Class

End Class
