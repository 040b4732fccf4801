' Plain data classes that together describe one controller backup. A root object holds backup
' metadata, controller state and application configuration. The controller state nests a per-node
' table, with neighbour lists and route caches, plus a list of pending node-list updates. The
' classes hold no logic. Each nested object and List is created by its property initializer, so a
' newly constructed tree has no Nothing children apart from the Integer() array properties.
Option Strict Off
Option Explicit On

Namespace HSPI_ZWave
Public Class BackupInfo
    Public Property backupFormatVersion As Integer
    Public Property sourceProtocolVersion As String
    Public Property sourceAppVersion As String
    ''' <summary>
    ''' Square brackets let the keyword Date serve as a property name; the value is kept as a String
    ''' and is not parsed.
    ''' </summary>
    Public Property [date] As String
End Class

Public Class NodeInfo
    Public Property capability As Integer
    Public Property security As Integer
    Public Property reserved As Integer
    Public Property generic As Integer
    Public Property specific As Integer
End Class

Public Class LWR
    Public Property routecacheLineConf As Integer
    Public Property repeaters As New List(Of Integer)
End Class

''' <summary>
''' Has the same shape as LWR but is a separate type, so RouteCache holds two independent entries.
''' </summary>
Public Class NLWR
    Public Property routecacheLineConf As Integer
    Public Property repeaters As New List(Of Integer)
End Class

Public Class RouteCache
    Public Property applock As Boolean
    Public Property LWR As New LWR()
    Public Property NLWR As New NLWR()
End Class

Public Class NodeTable
    Public Property nodeId As Integer
    Public Property pendingUpdate As Boolean
    Public Property pendingDiscovery As Boolean
    Public Property routeSlaveSuc As Boolean
    Public Property controllerSucUpdateIndex As Integer
    Public Property neighbours As New List(Of Integer)
    Public Property nodeInfo As New NodeInfo()
    Public Property routeCache As New RouteCache()
End Class

Public Class UpdateNodeList
    Public Property nodeId As Integer
    Public Property changeType As Integer
    Public Property nodeInfo As New List(Of Integer)
End Class

Public Class SucState
    Public Property lastIndex As Integer
    Public Property updateNodeList As New List(Of UpdateNodeList)
End Class

Public Class ZwController
    Public Property nodeId As Integer
    Public Property ownHomeId As String
    Public Property learnedHomeId As String
    Public Property lastUsedNodeId As Integer
    Public Property staticControllerNodeId As Integer
    Public Property controllerConfiguration As Integer
    Public Property systemState As Integer
    ''' <summary>
    ''' Unlike the List properties, this array starts as Nothing until it is assigned; the same
    ''' holds for the arrays in AppConfig.
    ''' </summary>
    Public Property cmdClassList As Integer()
    Public Property nodeTable As New List(Of NodeTable)
    Public Property sucState As New SucState()
End Class

Public Class AppConfig
    Public Property watchdogStarted As Integer
    Public Property powerLevelNormal As Integer()
    Public Property powerLevelLow As Integer()
    Public Property powerMode As Integer
    Public Property powerModeExtintEnable As Integer
    Public Property powerModeWutTimeout As Integer()
    Public Property rfRegion As Integer
    Public Property txPower As Integer
    Public Property power0dbmMeasured As Integer
End Class

''' <summary>
''' Root of the tree; all three sections are created on construction, so callers can set fields
''' directly without allocating the parent objects first.
''' </summary>
Public Class NodeBackup
    Public Property backupInfo As New BackupInfo()
    Public Property zwController As New ZwController()
    Public Property appConfig As New AppConfig()
End Class
End Namespace
