Namespace HSPI_ZWave
''' <summary>
''' The plug-in's small serializable data types: association members and groups (three storage
''' versions), endpoint capability packets, poll-rate changes by time of day, node test results
''' and version data.
''' </summary>
Friend Module Class_NoObfuscation

    ''' <summary>The value under a key, or Nothing when the key is not there.</summary>
    Friend Function FindOrNothing(Of TKey, TValue)(ByVal Items As IDictionary(Of TKey, TValue), ByVal Key As TKey) As TValue
        Dim Found As TValue = Nothing
        Items.TryGetValue(Key, Found)
        Return Found
    End Function

    ''' <summary>One association member: a node and its endpoint (0 for the node itself).</summary>
    <Serializable()> Friend Structure AssNodeEnd
        Public Node As Byte
        Public Endpoint As Byte
    End Structure

    ''' <summary>One entry of an Association Group Command List: class, command, extended class.</summary>
    <Serializable()> Friend Structure AssInfoCCCs
        Public CCExtended As Byte
        Public CC As Byte
        Public Command As Byte
    End Structure

    ''' <summary>From the time of day of ChangeAt on, the device is polled every ChangeTo seconds.</summary>
    <Serializable()> Friend Structure PollChange
        Public ChangeAt As Date
        Public ChangeTo As Integer
    End Structure

    ''' <summary>The poll changes keyed and ordered by their time of day.</summary>
    Friend Function PollChanges_GetListSorted(ByVal Changes As List(Of PollChange)) As SortedList
        Dim sl As New SortedList
        If Changes Is Nothing Then Return sl
        For Each pc As PollChange In Changes
            sl(pc.ChangeAt.TimeOfDay) = pc
        Next
        Return sl
    End Function

    ''' <summary>Adds the change, in place of one at the same time of day.</summary>
    Friend Sub PollChanges_Add(ByVal Change As PollChange, ByRef Changes As List(Of PollChange))
        If Changes Is Nothing Then Changes = New List(Of PollChange)
        PollChanges_Remove(Change.ChangeAt, Changes)
        Changes.Add(Change)
    End Sub

    Friend Sub PollChanges_Remove(ByVal ChangeAt As Date, ByRef Changes As List(Of PollChange))
        If Changes Is Nothing Then Exit Sub
        Changes.RemoveAll(Function(pc) pc.ChangeAt.TimeOfDay = ChangeAt.TimeOfDay)
    End Sub

    ''' <summary>
    ''' The poll interval in effect now: that of the last change at or before this time of day,
    ''' else the last change of the day (it still runs from yesterday); CurrentRate when there is none.
    ''' </summary>
    Friend Function PollChanges_GetCurrent(ByVal Changes As List(Of PollChange), ByVal CurrentRate As Integer) As Integer
        Dim sl As SortedList = PollChanges_GetListSorted(Changes)
        If sl.Count = 0 Then Return CurrentRate
        Dim now As TimeSpan = Date.Now.TimeOfDay
        Dim current As PollChange = DirectCast(sl.GetByIndex(sl.Count - 1), PollChange)
        For i As Integer = 0 To sl.Count - 1
            If DirectCast(sl.GetKey(i), TimeSpan) <= now Then current = DirectCast(sl.GetByIndex(i), PollChange)
        Next
        Return current.ChangeTo
    End Function

    ''' <summary>The Version report of a node: library type, protocol and application versions, hardware and firmware targets.</summary>
    <Serializable()> Friend Class ZWaveVersionInfo
        Public _LibType As Integer
        Public _ZWave As Single
        Public _App As Single
        Public _AppString As String = ""
        Public _Hardware As Byte
        Public _Firm_Sub_0 As Single
        Public _Firm_Sub_1 As Single
        Public _Firm_Sub_2 As Single

        ''' <summary>For example "Lib 4.05, App 1.2".</summary>
        Friend Function ToVersionString() As String
            Return "Lib " & _ZWave.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) & ", App " & If(String.IsNullOrEmpty(_AppString), _App.ToString(System.Globalization.CultureInfo.InvariantCulture), _AppString)
        End Function

        Friend Sub CopyFrom(ByVal Other As ZWaveVersionInfo)
            If Other Is Nothing Then Exit Sub
            _LibType = Other._LibType
            _ZWave = Other._ZWave
            _App = Other._App
            _AppString = Other._AppString
            _Hardware = Other._Hardware
            _Firm_Sub_0 = Other._Firm_Sub_0
            _Firm_Sub_1 = Other._Firm_Sub_1
            _Firm_Sub_2 = Other._Firm_Sub_2
        End Sub
    End Class

    ''' <summary>The Z-Wave Plus Info report of a node: a value, as ZWAVEPLUS_INFO_GET fills a Nothing one.</summary>
    <Serializable()> Friend Structure ZWavePlusInfo
        Public Populated_Valid As Boolean
        Public ZWP_Version As Byte
        Public ZWP_Role_Type As Byte
        Public ZWP_Node_Type As Byte
        Public ZWP_Installer_Icon_MSB As Byte
        Public ZWP_Installer_Icon_LSB As Byte
        Public ZWP_User_Icon_MSB As Byte
        Public ZWP_User_Icon_LSB As Byte
    End Structure

    ''' <summary>Capabilities of one multi channel endpoint.</summary>
    <Serializable()> Friend Class MCPacket
        Public EP As Byte
        Public Generic As Byte
        Public Specific As Byte
        Public CC As List(Of Zensys.ZWave.CommandClasses.Types)
    End Class

    ''' <summary>The older stored form of MCPacket, with the classes as bytes.</summary>
    <Serializable()> Friend Class MCPacketSTORAGE
        Public EP As Byte
        Public Generic As Byte
        Public Specific As Byte
        Public CC As List(Of Byte)
    End Class

    ''' <summary>Number of instances of a command class (multi instance v1).</summary>
    <Serializable()> Friend Class MIPacket
        Public MICC As Zensys.ZWave.CommandClasses.Types
        Public MICCCount As Byte
    End Class

    <Serializable()> Friend Class MIPacketSTORAGE
        Public MICC As Byte
        Public MICCCount As Byte
    End Class

    ''' <summary>Arguments and results of a powerlevel node test.</summary>
    <Serializable()> Friend Class clsSendTestNode
        Public NodeID As Byte
        Public PowerLevel As ZW_ConstantsEnums.ZW_POWERLEVEL_Level
        Public Priority As Boolean
        Public Count As Integer
        Public Success As Integer
        Public Status As ZW_ConstantsEnums.ZW_POWERLEVEL_TEST_NODE_RESULT
        Public Start As Date
        Public Complete As Date
    End Class

    <Serializable()> Friend Structure COLOR_CONTROL_CAPABILITY_PAIR
        Public Capability_ID As Byte
        Public Capability_State As Byte
    End Structure

    ''' <summary>The version of one command class on one node.</summary>
    <Serializable()> Friend Structure strCCVer
        Public Node As Byte
        Public CC As Zensys.ZWave.CommandClasses.Types
        Public CCVer As Byte
    End Structure

    <Serializable()> Friend Class clsConfigParameter
        Public Parameter As Integer
    End Class

    ''' <summary>Association groups in the first stored form: plain node ids.</summary>
    <Serializable()> Friend Class clsAssInformation
        <Serializable()> Friend Class clsAssDetail
            Public MaxThisGroup As Integer
            Public Associations As New List(Of Byte)
        End Class

        Public Num_Ass_Groups_Reported As Integer
        Private Groups As New SortedList(Of Byte, clsAssDetail)

        Friend ReadOnly Property AssGroupList As Byte()
            Get
                Return Groups.Keys.ToArray
            End Get
        End Property

        Default Friend ReadOnly Property Item(ByVal Group As Byte) As clsAssDetail
            Get
                Return FindOrNothing(Groups, Group)
            End Get
        End Property

        Friend Function AssGroup_GetAssociations(ByVal Group As Byte) As Byte()
            If Item(Group) Is Nothing Then Return Nothing
            Return Item(Group).Associations.ToArray
        End Function
    End Class

    ''' <summary>Association groups in the second stored form: node and endpoint pairs.</summary>
    <Serializable()> Friend Class clsAssInformationV2
        <Serializable()> Friend Class clsAssDetailMulti
            Public MaxThisGroup As Integer
            Public Associations As New List(Of AssNodeEnd)
        End Class

        Public Num_Ass_Groups_Reported As Integer
        Private Groups As New SortedList(Of Byte, clsAssDetailMulti)

        Friend ReadOnly Property AssGroupList As Byte()
            Get
                Return Groups.Keys.ToArray
            End Get
        End Property

        Default Friend ReadOnly Property Item(ByVal Group As Byte) As clsAssDetailMulti
            Get
                Return FindOrNothing(Groups, Group)
            End Get
        End Property

        Friend Function AssGroup_GetAssociations(ByVal Group As Byte) As AssNodeEnd()
            If Item(Group) Is Nothing Then Return Nothing
            Return Item(Group).Associations.ToArray
        End Function

        ''' <summary>The first form's plain node ids become nodes at endpoint 0.</summary>
        Public Shared Widening Operator CType(ByVal v1 As clsAssInformation) As clsAssInformationV2
            If v1 Is Nothing Then Return Nothing
            Dim v2 As New clsAssInformationV2 With {.Num_Ass_Groups_Reported = v1.Num_Ass_Groups_Reported}
            For Each grp As Byte In v1.AssGroupList
                Dim d As New clsAssDetailMulti With {.MaxThisGroup = v1(grp).MaxThisGroup}
                For Each n As Byte In v1(grp).Associations
                    d.Associations.Add(New AssNodeEnd With {.Node = n, .Endpoint = 0})
                Next
                v2.Groups.Add(grp, d)
            Next
            Return v2
        End Operator
    End Class

    ''' <summary>
    ''' A node's association groups: per group its size and members, and per endpoint and group
    ''' the Association Group Information (name, profile and command list).
    ''' </summary>
    <Serializable()> Friend Class clsAssInformationV3
        <Serializable()> Friend Class clsAssDetailMultiV2
            Public GroupID As Byte
            Public MaxThisGroup As Integer
            Public Associations As New List(Of AssNodeEnd)

            Friend Sub New(ByVal Group As Byte)
                GroupID = Group
            End Sub

            Friend Sub AddAssNode(ByVal ANE As AssNodeEnd)
                If Not Associations.Contains(ANE) Then Associations.Add(ANE)
            End Sub

            Friend Sub ClearAssNodes()
                Associations.Clear()
            End Sub
        End Class

        <Serializable()> Friend Class clsAGITable
            Public GroupID As Byte
            Public GroupName As String = ""
            Public GIProfile_MSB As Byte
            Public GIProfile_LSB As Byte
            Public Commands As New List(Of AssInfoCCCs)

            Friend Sub New(ByVal Group As Byte)
                GroupID = Group
            End Sub

            Friend Sub AddCCC(ByVal CCC As AssInfoCCCs)
                If Not Commands.Contains(CCC) Then Commands.Add(CCC)
            End Sub
        End Class

        Public Num_Ass_Groups_Reported As Integer
        Public Last_Modified As Date
        Private Groups As New SortedList(Of Byte, clsAssDetailMultiV2)
        Private AGI As New Dictionary(Of Integer, clsAGITable)

        Friend ReadOnly Property AssGroupList As Byte()
            Get
                Return Groups.Keys.ToArray
            End Get
        End Property

        Friend ReadOnly Property Num_Ass_Groups_Added As Integer
            Get
                Return Groups.Count
            End Get
        End Property

        Friend ReadOnly Property AssGroupListString As String
            Get
                Return String.Join(",", Groups.Keys.Select(Function(g) g.ToString))
            End Get
        End Property

        Friend ReadOnly Property Highest_Ass_Group As Byte
            Get
                If Groups.Count = 0 Then Return 0
                Return Groups.Keys(Groups.Count - 1)
            End Get
        End Property

        Default Friend Property Item(ByVal Group As Byte) As clsAssDetailMultiV2
            Get
                Return FindOrNothing(Groups, Group)
            End Get
            Set(value As clsAssDetailMultiV2)
                Groups(Group) = value
                Last_Modified = Date.Now
            End Set
        End Property

        Friend Property AGIEndPoint(ByVal EP As Integer, ByVal Group As Byte) As clsAGITable
            Get
                Return FindOrNothing(AGI, EP * 256 + Group)
            End Get
            Set(value As clsAGITable)
                AGI(EP * 256 + Group) = value
            End Set
        End Property

        Friend Sub AddGroup(ByVal Group As Byte)
            If Not Groups.ContainsKey(Group) Then Groups.Add(Group, New clsAssDetailMultiV2(Group))
            Last_Modified = Date.Now
        End Sub

        Friend Sub ClearGroup(ByVal Group As Byte)
            If Groups.ContainsKey(Group) Then Groups(Group).ClearAssNodes()
            Last_Modified = Date.Now
        End Sub

        Friend Sub ClearAll()
            Groups.Clear()
            AGI.Clear()
            Num_Ass_Groups_Reported = 0
            Last_Modified = Date.Now
        End Sub

        ''' <summary>The group's size; setting it empties the group's node list.</summary>
        Friend Property Max_For_Group(ByVal Group As Byte) As Integer
            Get
                If Item(Group) Is Nothing Then Return 0
                Return Item(Group).MaxThisGroup
            End Get
            Set(value As Integer)
                If Item(Group) Is Nothing Then AddGroup(Group)
                Item(Group).MaxThisGroup = value
                Item(Group).ClearAssNodes()
                Last_Modified = Date.Now
            End Set
        End Property

        Friend Function AssGroup_GetAssociations(ByVal Group As Byte) As AssNodeEnd()
            If Item(Group) Is Nothing Then Return Nothing
            Return Item(Group).Associations.ToArray
        End Function

        Friend Function AssGroup_GetAssociationCount(ByVal Group As Byte) As Integer
            If Item(Group) Is Nothing Then Return 0
            Return Item(Group).Associations.Count
        End Function
    End Class
End Module
End Namespace
