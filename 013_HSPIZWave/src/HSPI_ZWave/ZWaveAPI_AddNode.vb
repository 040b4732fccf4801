Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI
    Partial Friend Class clsAddRemReplicate
        ''' <summary>
        ''' Records the node an add node run included: its root (from the node information the
        ''' controller reported) in the interface and the network, with its command classes
        ''' (those after the mark are the ones it controls).
        ''' </summary>
        Private Sub SaveNewRoot(ByVal Resp As Response_Frame_Object)
            If Resp Is Nothing Then Exit Sub
            Dim Node As Byte = Resp.StatusReturn.ADD_NODE_NETWORK_NodeID
            If ZWave_Utils.InvalidNode(Node) Then Exit Sub
            Dim Root As New clsZWaveRoot_3dot0(Node, mvarAPI.CTRL_HomeIDRaw)
            Root.Exists = True
            If Resp.StatusBytes IsNot Nothing AndAlso Resp.StatusBytes.Length >= 3 Then
                Root.BasicType = Resp.StatusBytes(0)
                Root.GenericType = Resp.StatusBytes(1)
                Root.SpecificType = Resp.StatusBytes(2)
            End If
            NewRoot = Root
            mvarAPI.LocalRoot(Node) = Root
            Dim Net As clsZWNetwork_V3dot0 = mvarAPI.MyNetwork
            If Net Is Nothing Then Exit Sub
            Net.ZWRoot(Node) = Root
            Net(Node) = mvarAPI.CTRL_Node
            Dim Classes() As Byte = Resp.ADD_NODE_Classes
            If Classes Is Nothing Then Exit Sub
            Dim Mark As Integer = Array.IndexOf(Classes, CByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK))
            Dim Supported As IEnumerable(Of Byte) = If(Mark < 0, Classes, Classes.Take(Mark))
            Dim Controlled As IEnumerable(Of Byte) = If(Mark < 0, New Byte() {}, Classes.Skip(Mark + 1))
            Net.Classes_Supported(Node) = Supported.Select(Function(b) CType(b, Zensys.ZWave.CommandClasses.Types)).ToArray
            Net.Classes_Controlled(Node) = Controlled.Select(Function(b) CType(b, Zensys.ZWave.CommandClasses.Types)).ToArray
            Net.Classes_Present(Node) = True
        End Sub
    End Class
End Class
End Namespace
