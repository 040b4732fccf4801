Namespace HSPI_ZWave
''' <summary>
''' One Z-Wave network (HomeID): per node (1 to 233) its root, the interface that reaches it,
''' its command classes and versions and multi channel data; the network's saved scenes, its
''' settings, and the clsZwave object that works it through its interfaces.
''' </summary>
<Serializable()> Friend Class clsZWNetwork_V3dot0
    Friend Const MaxNode As Integer = 233

    Friend ReadOnly Property Version As Double
        Get
            Return 3.0
        End Get
    End Property

    Friend HomeIDRaw() As Byte = New Byte(3) {}
    ''' <summary>While set (during a load), changes are not saved.</summary>
    Friend SkipSave As Boolean
    Friend Modified As Boolean
    ''' <summary>The object that works this network through its interfaces (kept with them).</summary>
    Friend ReadOnly Property gZWave As clsZwave
        Get
            Dim s As clsZWDataManager.clsZWStuff = GetStuff()
            Return If(s Is Nothing, Nothing, s.gZWave)
        End Get
    End Property

    Private mvarRID(MaxNode) As Byte
    Private mvarZWRoot(MaxNode) As clsZWaveRoot_3dot0
    Private mvarMulti_Channel(MaxNode) As ZW_ConstantsEnums.Multi_Channel_Status
    Private mvarMulti_Channel_Endpoints(MaxNode) As Byte
    Private mvarClasses_Present(MaxNode) As Boolean
    Private mvarSecure_Classes_Present(MaxNode) As Boolean
    ' The class lists are held as Array: the database and import code hand in Byte() arrays, which Mono
    ' won't store in a Types()() array.
    Private mvarClasses_Supported(MaxNode) As Array
    Private mvarClasses_Supported_Secure(MaxNode) As Array
    Private mvarClasses_Controlled(MaxNode) As Array
    Private mvarClasses_Controlled_Secure(MaxNode) As Array
    Private mvarLastComm(MaxNode) As Date
    ''' <summary>The command class versions each node reported.</summary>
    Friend mvarCCVer(MaxNode) As List(Of Class_NoObfuscation.strCCVer)
    Private mvarZWSceneTest(255) As Boolean
    Private Scenes As New List(Of clsZWScene)

    ''' <summary>The node id of the SIS, once asked for (SISNodeIDRetrieved).</summary>
    Friend SISNodeID As Byte
    Friend SISNodeIDRetrieved As Boolean
    Friend LastNodeInfo As Byte
    Friend Optimizing As Boolean
    ''' <summary>The scene action list the event pages show (SortedList of K1, K2, ...).</summary>
    <NonSerialized()> Friend colMD As New SortedList
    ''' <summary>The poll intervals in use, so a new device gets one of its own.</summary>
    Friend PollTimes As New List(Of Integer)

    ' Settings of the network.
    Friend gLogZWPollErrors As Boolean
    Friend gNoHSZWave As Boolean
    Friend gZwavePollFailures As Integer = 5
    Friend Property AlwaysAllowNonSceneDevices As Boolean
    ' Which kinds of event action the network's devices allow.
    Friend bConfigSet As Boolean
    Friend bCooperPanic As Boolean
    Friend bHasWX200Device As Boolean
    Friend bIndicator As Boolean
    Friend bMeter As Boolean
    Friend bProtection As Boolean
    Friend bScene As Boolean
    Friend bSimpleAV As Boolean
    Friend bSwitchAll As Boolean
    Friend bUserCodes As Boolean

    Friend ReadOnly Property HomeID As String
        Get
            Return Util.HomeIDRawToString(HomeIDRaw)
        End Get
    End Property

    Private Shared Function Valid(ByVal Node As Integer) As Boolean
        Return Node >= 1 AndAlso Node <= MaxNode
    End Function

    ''' <summary>A node's entry of a per-node array; the type's default for a node out of range.</summary>
    Private Shared Function NodeGet(Of T)(ByVal Values As T(), ByVal Node As Integer) As T
        Return If(Valid(Node), Values(Node), Nothing)
    End Function

    ''' <summary>Sets a node's entry of a per-node array and marks the network modified.</summary>
    Private Sub NodeSet(Of T)(ByVal Values As T(), ByVal Node As Integer, ByVal value As T)
        If Valid(Node) Then Values(Node) = value : Modified = True
    End Sub

    ''' <summary>The node id of the interface that reaches a node (0 when none is known).</summary>
    Default Friend Property Item(ByVal Node As Integer) As Byte
        Get
            Return NodeGet(mvarRID, Node)
        End Get
        Set(value As Byte)
            If Not Valid(Node) Then Exit Property
            If mvarRID(Node) <> value Then Modified = True
            mvarRID(Node) = value
        End Set
    End Property

    Friend ReadOnly Property Node(ByVal NodeID As Integer) As Byte
        Get
            Return Item(NodeID)
        End Get
    End Property

    Friend Property ZWRoot(ByVal Node As Integer) As clsZWaveRoot_3dot0
        Get
            Return NodeGet(mvarZWRoot, Node)
        End Get
        Set(value As clsZWaveRoot_3dot0)
            NodeSet(mvarZWRoot, Node, value)
        End Set
    End Property

    Friend Property Multi_Channel(ByVal Node As Integer) As ZW_ConstantsEnums.Multi_Channel_Status
        Get
            Return NodeGet(mvarMulti_Channel, Node)
        End Get
        Set(value As ZW_ConstantsEnums.Multi_Channel_Status)
            NodeSet(mvarMulti_Channel, Node, value)
        End Set
    End Property

    Friend Property Multi_Channel_Endpoints(ByVal Node As Integer) As Byte
        Get
            Return NodeGet(mvarMulti_Channel_Endpoints, Node)
        End Get
        Set(value As Byte)
            NodeSet(mvarMulti_Channel_Endpoints, Node, value)
        End Set
    End Property

    Friend Property Classes_Present(ByVal Node As Integer) As Boolean
        Get
            Return NodeGet(mvarClasses_Present, Node)
        End Get
        Set(value As Boolean)
            NodeSet(mvarClasses_Present, Node, value)
        End Set
    End Property

    Friend Property Secure_Classes_Present(ByVal Node As Integer) As Boolean
        Get
            Return NodeGet(mvarSecure_Classes_Present, Node)
        End Get
        Set(value As Boolean)
            NodeSet(mvarSecure_Classes_Present, Node, value)
        End Set
    End Property

    Friend Property Classes_Supported(ByVal Node As Integer) As Zensys.ZWave.CommandClasses.Types()
        Get
            Return NodeGet(mvarClasses_Supported, Node)
        End Get
        Set(value As Zensys.ZWave.CommandClasses.Types())
            NodeSet(mvarClasses_Supported, Node, value)
        End Set
    End Property

    Friend Property Classes_Supported_Secure(ByVal Node As Integer) As Zensys.ZWave.CommandClasses.Types()
        Get
            Return NodeGet(mvarClasses_Supported_Secure, Node)
        End Get
        Set(value As Zensys.ZWave.CommandClasses.Types())
            NodeSet(mvarClasses_Supported_Secure, Node, value)
        End Set
    End Property

    Friend Property Classes_Controlled(ByVal Node As Integer) As Zensys.ZWave.CommandClasses.Types()
        Get
            Return NodeGet(mvarClasses_Controlled, Node)
        End Get
        Set(value As Zensys.ZWave.CommandClasses.Types())
            NodeSet(mvarClasses_Controlled, Node, value)
        End Set
    End Property

    Friend Property Classes_Controlled_Secure(ByVal Node As Integer) As Zensys.ZWave.CommandClasses.Types()
        Get
            Return NodeGet(mvarClasses_Controlled_Secure, Node)
        End Get
        Set(value As Zensys.ZWave.CommandClasses.Types())
            NodeSet(mvarClasses_Controlled_Secure, Node, value)
        End Set
    End Property

    ''' <summary>Whether a node supports a command class, secure or not.</summary>
    Friend Function NodeSupportsClass(ByVal NodeID As Integer, ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        If Not Valid(NodeID) Then Return False
        Return (mvarClasses_Supported(NodeID) IsNot Nothing AndAlso Classes_Supported(NodeID).Contains(CC)) OrElse
               (mvarClasses_Supported_Secure(NodeID) IsNot Nothing AndAlso Classes_Supported_Secure(NodeID).Contains(CC))
    End Function

    Friend Function NodeSupportsClass(ByVal zd As clsZWaveDevice, ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        If zd Is Nothing Then Return False
        Return NodeSupportsClass(zd.Node_ID, CC)
    End Function

    ''' <summary>The version of a command class on a node; 0 when not known.</summary>
    Friend Property CCVersion(ByVal Node As Integer, ByVal CC As Zensys.ZWave.CommandClasses.Types) As Byte
        Get
            If Not Valid(Node) OrElse mvarCCVer(Node) Is Nothing Then Return 0
            For Each v As Class_NoObfuscation.strCCVer In mvarCCVer(Node)
                If v.CC = CC Then Return v.CCVer
            Next
            Return 0
        End Get
        Set(value As Byte)
            If Not Valid(Node) Then Exit Property
            If mvarCCVer(Node) Is Nothing Then mvarCCVer(Node) = New List(Of Class_NoObfuscation.strCCVer)
            mvarCCVer(Node).RemoveAll(Function(v) v.CC = CC)
            mvarCCVer(Node).Add(New Class_NoObfuscation.strCCVer With {.Node = CByte(Node), .CC = CC, .CCVer = value})
            Modified = True
        End Set
    End Property

    Friend Property LastComm(ByVal Node As Integer) As Date
        Get
            Return NodeGet(mvarLastComm, Node)
        End Get
        Set(value As Date)
            If Valid(Node) Then mvarLastComm(Node) = value
        End Set
    End Property

    ''' <summary>The interface node a node was last routed through, as Item holds it.</summary>
    Friend ReadOnly Property Current_Remote_Node_ARR_Iface(ByVal Node As Integer) As Byte
        Get
            Return Item(Node)
        End Get
    End Property

    ''' <summary>Forgets what was known of a node that left the network.</summary>
    Friend Sub NodeRemovedCheckData(ByVal Node As Integer)
        If Not Valid(Node) Then Exit Sub
        mvarRID(Node) = 0
        mvarMulti_Channel(Node) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown
        mvarMulti_Channel_Endpoints(Node) = 0
        mvarClasses_Present(Node) = False
        mvarSecure_Classes_Present(Node) = False
        mvarClasses_Supported(Node) = Nothing
        mvarClasses_Supported_Secure(Node) = Nothing
        mvarClasses_Controlled(Node) = Nothing
        mvarClasses_Controlled_Secure(Node) = Nothing
        mvarCCVer(Node) = Nothing
        If mvarZWRoot(Node) IsNot Nothing Then mvarZWRoot(Node).Exists = False
        Modified = True
    End Sub

    ''' <summary>The roots of the nodes that exist.</summary>
    Friend Function GetNodeList() As clsZWaveRoot_3dot0()
        Return mvarZWRoot.Where(Function(r) r IsNot Nothing AndAlso r.Exists).ToArray
    End Function

    Friend ReadOnly Property NodeCount As Integer
        Get
            Return mvarZWRoot.Count(Function(r) r IsNot Nothing AndAlso r.Exists)
        End Get
    End Property

    ''' <summary>Takes the node roots the main interface holds for this network.</summary>
    Friend Sub UpdateNodeList()
        If gZWave Is Nothing OrElse gZWave.ZWMain Is Nothing Then Exit Sub
        Dim api As ZWaveAPI = gZWave.ZWMain
        For n As Integer = 1 To MaxNode
            Dim r As clsZWaveRoot_3dot0 = Nothing
            Try
                r = api.LocalRoot(n)
            Catch ex As Exception
                r = Nothing
            End Try
            If r Is Nothing Then Continue For
            If mvarZWRoot(n) Is Nothing Then
                mvarZWRoot(n) = r
                Modified = True
            ElseIf mvarZWRoot(n).Exists <> r.Exists Then
                mvarZWRoot(n).Exists = r.Exists
                Modified = True
            End If
            If r.Exists AndAlso mvarRID(n) = 0 Then mvarRID(n) = api.CTRL_Node
        Next
    End Sub

    ''' <summary>The network's devices known to the data manager.</summary>
    Friend Function MyDevices() As List(Of clsZWaveDevice)
        If Globals.DM Is Nothing Then Return New List(Of clsZWaveDevice)
        Return Globals.DM.Device_Get_All.Where(Function(d) d IsNot Nothing AndAlso d.HomeID = HomeID).ToList
    End Function

    Friend Function MyDevicesParents() As List(Of clsZWaveDevice)
        Return MyDevices.Where(Function(d) d.PARENT).ToList
    End Function

    Friend Function MyDevicesSortedNode(ByVal ParentsOnly As Boolean) As List(Of clsZWaveDevice)
        Return MyDevices.Where(Function(d) Not ParentsOnly OrElse d.PARENT).OrderBy(Function(d) d.Node_ID).ThenBy(Function(d) d.dvRef).ToList
    End Function

    Friend Function MyDevicesSortedName(Optional ByVal ParentsOnly As Boolean = False) As List(Of clsZWaveDevice)
        Return MyDevices.Where(Function(d) Not ParentsOnly OrElse d.PARENT).OrderBy(Function(d) Util.DeviceName(d)).ToList
    End Function

    ''' <summary>The interfaces of this network.</summary>
    Friend Function GetStuff() As clsZWDataManager.clsZWStuff
        If Globals.DM Is Nothing Then Return Nothing
        Return Globals.DM.IFStuff_Get(HomeID)
    End Function

    ''' <summary>A poll interval (seconds) no other device uses, from one hour up; it is then taken.</summary>
    Friend Function GetNextPollSecondAndAdd() As Integer
        SyncLock PollTimes
            Dim s As Integer = 3600
            Do While PollTimes.Contains(s)
                s += 1
            Loop
            PollTimes.Add(s)
            Return s
        End SyncLock
    End Function

    ''' <summary>Whether a controller scene is being tested (its test button toggles it).</summary>
    Friend Property ZWSceneTest(ByVal Scene As Integer) As Boolean
        Get
            Return Scene >= 0 AndAlso Scene <= 255 AndAlso mvarZWSceneTest(Scene)
        End Get
        Set(value As Boolean)
            If Scene >= 0 AndAlso Scene <= 255 Then mvarZWSceneTest(Scene) = value
        End Set
    End Property

#Region "Scenes"
    Friend ReadOnly Property Scene_Count As Integer
        Get
            Return Scenes.Count
        End Get
    End Property

    Friend ReadOnly Property Scene_Count_MinusOne As Integer
        Get
            Return Scenes.Count - 1
        End Get
    End Property

    Friend Function Scene_Exists(ByVal SceneName As String) As Boolean
        Return Scene_Get(SceneName) IsNot Nothing
    End Function

    ''' <summary>The scene of that name (case ignored), or Nothing.</summary>
    Friend Function Scene_Get(ByVal SceneName As String) As clsZWScene
        If SceneName Is Nothing Then Return Nothing
        Return Scenes.FirstOrDefault(Function(s) String.Equals(s.SceneName.Trim, SceneName.Trim, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Function Scene_Get_ByIndex(ByVal Index As Integer) As clsZWScene
        If Index < 0 OrElse Index >= Scenes.Count Then Return Nothing
        Return Scenes(Index)
    End Function

    ''' <summary>Adds a named scene; False when the name is blank or taken.</summary>
    Friend Function Scene_Add(ByVal Scene As clsZWScene) As Boolean
        If Scene Is Nothing OrElse String.IsNullOrEmpty(Scene.SceneName) OrElse Scene.SceneName.Trim = "" Then Return False
        If Scene_Exists(Scene.SceneName) Then Return False
        Scenes.Add(Scene)
        Modified = True
        Return True
    End Function

    Friend Function Scene_Remove(ByVal SceneName As String) As Boolean
        Dim s As clsZWScene = Scene_Get(SceneName)
        If s Is Nothing Then Return False
        Scenes.Remove(s)
        Modified = True
        Return True
    End Function

    Friend Sub Scene_ClearAll(ByVal Confirm As Boolean)
        If Not Confirm Then Exit Sub
        Scenes.Clear()
        Modified = True
    End Sub
#End Region
End Class
End Namespace
