''' <summary>
''' Holds a plugin identity parsed from "name:instance" text and reads the plugin's capabilities by
''' calling its "Capabilities" function through Util.hs.PluginFunction with no arguments. The
''' constructor splits at colons, so "Player:Kitchen" gives name "Player" and instance "Kitchen".
''' Without a colon, the instance stays Nothing. Only the first two pieces are kept. The multi-zone,
''' instance-count and callback properties return the fixed values Nothing, 1 and False.
''' </summary>
Public Class PluginObject
    Private sName As String
    Private sInstance As String

    Public ReadOnly Property Capabilities As String
        Get
            Return CStr(Util.hs.PluginFunction(sName, sInstance, "Capabilities", Nothing))
        End Get
    End Property

    Public Property Name() As String
        Get
            Name = sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property

    Public Property Instance() As String
        Get
            Instance = sInstance
        End Get
        Set(value As String)
            sInstance = value
        End Set
    End Property

    ReadOnly Property GetMultiZoneAPI As String
        Get
            GetMultiZoneAPI = Nothing
        End Get
    End Property

    ReadOnly Property NumInstances As Integer
        Get
            NumInstances = 1
        End Get
    End Property

    ReadOnly Property GetInstanceName As String
        Get
            GetInstanceName = sInstance
        End Get
    End Property

    ReadOnly Property RaisesGenericCallbacks() As Boolean
        Get
            RaisesGenericCallbacks = False
        End Get
    End Property

    ' constructor to create the plugin object name
    Public Sub New(PluginName As String)
        If PluginName.Contains(":") Then
            Dim strSplit() As String = PluginName.Split(":"c)
            sName = strSplit(0)
            sInstance = strSplit(1)
        Else
            sName = PluginName
        End If
    End Sub
End Class
