''' <summary>
''' How a scene detail gives its colour; the numbers are the values of the colour mode radio.
''' </summary>
Public Enum ColorMethod
    HueSat = 0
    Whites = 1
    CieColorSpace = 2
    BrightOnly = 3
End Enum

Module LanvalinStructures
    ''' <summary>
    ''' The result code and the entries of a bridge reply. A structure, so that a call without
    ''' one still has a place to put them.
    ''' </summary>
    Friend Structure ReturnResultJson
        Public rc As Integer
        Public JsonResult As List(Of JsonResultDetail)
    End Structure
End Module

Partial Class JsonResultDetail
    Inherits JsonResultEntry
End Class

''' <summary>
''' Holds the error entry type of a bridge reply, apart from the error property's own field.
''' </summary>
Class JsonResultEntry
    ''' <summary>
    ''' An error entry of a bridge reply: {"type":1,"address":"","description":"unauthorized user"}.
    ''' </summary>
    Class _Error
        Public type As Integer
        Public address As String
        Public description As String
    End Class
End Class

Friend Class MyPluginConfig
    Friend Enum PrefixPolicy
        sensors
    End Enum
End Class

Friend Module PluginConfig
    ''' <summary>
    ''' The prefix of the plug-in's device names of a kind: its location, the plug-in name.
    ''' </summary>
    Friend Function AllowedPrefix(policy As MyPluginConfig.PrefixPolicy) As String
        Return IFACE_NAME
    End Function
End Module

''' <summary>
''' Writes a changed plug-in scene again to the bridge scene that stands for it.
''' </summary>
Friend Class updateScene
    Private ReadOnly scene As HueDataSet.MyScenesTableRow
    Private ReadOnly bridgescene As HueDataSet.MyBridgeSceneTableRow
    Friend Sub New(scene As HueDataSet.MyScenesTableRow, bridgescene As HueDataSet.MyBridgeSceneTableRow)
        Me.scene = scene
        Me.bridgescene = bridgescene
    End Sub
    Friend Sub StartUpdate()
        MyBridgeScenes.SaveSceneBridge(scene, bridgescene.BridgeSerial)
    End Sub
End Class

''' <summary>
''' Rebuilds a bridge scene row, and the scene on its bridge, from a plug-in scene.
''' </summary>
Friend Class ConvertToBridgeSceneTable
    Inherits updateScene
    Friend Sub New(scene As HueDataSet.MyScenesTableRow, bridgescene As HueDataSet.MyBridgeSceneTableRow)
        MyBase.New(scene, bridgescene)
    End Sub
    Friend Sub AddToBridgeSceneTable()
        StartUpdate()
    End Sub
End Class
