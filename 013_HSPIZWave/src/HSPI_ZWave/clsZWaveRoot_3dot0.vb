Namespace HSPI_ZWave
''' <summary>
''' What the plug-in knows of one Z-Wave node (the root of its devices): its protocol info, its
''' manufacturer and version, associations, endpoints and wake-up data. The command classes it
''' supports are kept by its network, found by HomeID.
''' </summary>
<Serializable()> Friend Class clsZWaveRoot_3dot0
    Friend NodeID As Byte
    Friend HomeIDRaw() As Byte
    Friend Exists As Boolean
    Friend BasicType As Byte
    Friend GenericType As Byte
    Friend SpecificType As Byte
    Friend Capability As Byte
    Friend Security As Byte
    Friend Reserved As Byte
    ''' <summary>The node's generic device type, however the node came in (add node, import, database).</summary>
    Friend ReadOnly Property Node_Type As Zensys.ZWave.GenericDevices.Types
        Get
            Return CType(GenericType, Zensys.ZWave.GenericDevices.Types)
        End Get
    End Property
    Friend IgnorantNonListener As Boolean
    Friend SecuritySchemeDone As Boolean
    Friend Set_Remote_Interface As Boolean
    Friend Got_Assoc_Group_Limits As Boolean
    Friend Manufacturer_ID As Integer
    Friend Property Manufacturer_Prod_ID As UShort
    Friend Manufacturer_Prod_Type As UShort
    Friend Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)
    Friend Multi_Instance_Info As New Class_NoObfuscation.MIPacket
    Friend Neighbor_Info() As Byte
    Friend Neighbor_Info_Updated As Date
    Friend Node_Location_Retrieved As String = ""
    Friend Node_Name_Retrieved As String = ""
    Friend Node_Version_Info As New Class_NoObfuscation.ZWaveVersionInfo
    Friend Associations As New Class_NoObfuscation.clsAssInformationV3
    ''' <summary>Commands waiting for the node to wake up (clsWakeUp_Queue_Item).</summary>
    Friend WakeUp_CQ As New Queue
    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported
    Friend ZWPlusInfo As Class_NoObfuscation.ZWavePlusInfo
    Private ConfigParameters As New SortedList(Of Integer, Class_NoObfuscation.clsConfigParameter)

    Friend ReadOnly Property Version As Double
        Get
            Return 3.0
        End Get
    End Property

    Friend Sub New(ByVal Node As Byte, ByVal HomeIDRawIn As Byte())
        NodeID = Node
        HomeIDRaw = HomeIDRawIn
    End Sub

    Friend ReadOnly Property HomeID As String
        Get
            Return Util.HomeIDRawToString(HomeIDRaw)
        End Get
    End Property

    ''' <summary>A configuration parameter the node reported, by its number; Nothing if unknown.</summary>
    Default Friend Property Item(ByVal Parameter As Integer) As Class_NoObfuscation.clsConfigParameter
        Get
            Return FindOrNothing(ConfigParameters, Parameter)
        End Get
        Set(value As Class_NoObfuscation.clsConfigParameter)
            If value Is Nothing Then ConfigParameters.Remove(Parameter) Else ConfigParameters(Parameter) = value
        End Set
    End Property

    Friend ReadOnly Property ConfigParametersAll As Class_NoObfuscation.clsConfigParameter()
        Get
            Return ConfigParameters.Values.ToArray
        End Get
    End Property

    Private ReadOnly Property Network As clsZWNetwork_V3dot0
        Get
            If Globals.DM Is Nothing Then Return Nothing
            Return Globals.DM.Network_Get(HomeIDRaw)
        End Get
    End Property

    ''' <summary>Forgets the node's security: its scheme and the classes it supports securely.</summary>
    Friend Sub ClearSecure()
        SecuritySchemeDone = False
        Dim net As clsZWNetwork_V3dot0 = Network
        If net Is Nothing Then Exit Sub
        net.Classes_Supported_Secure(NodeID) = Nothing
        net.Classes_Controlled_Secure(NodeID) = Nothing
        net.Secure_Classes_Present(NodeID) = False
    End Sub

    ''' <summary>Whether the node supports the command class, secure or not.</summary>
    Friend Function CheckClass(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Dim net As clsZWNetwork_V3dot0 = Network
        Return net IsNot Nothing AndAlso net.NodeSupportsClass(NodeID, CC)
    End Function

    ''' <summary>Whether the node controls the command class.</summary>
    Friend Function CheckClass_Controlled(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
        Dim net As clsZWNetwork_V3dot0 = Network
        If net Is Nothing Then Return False
        Return (net.Classes_Controlled(NodeID) IsNot Nothing AndAlso net.Classes_Controlled(NodeID).Contains(CC)) OrElse
               (net.Classes_Controlled_Secure(NodeID) IsNot Nothing AndAlso net.Classes_Controlled_Secure(NodeID).Contains(CC))
    End Function

    ''' <summary>Whether the node's command classes have been received.</summary>
    Friend ReadOnly Property Classes_Present As Boolean
        Get
            Dim net As clsZWNetwork_V3dot0 = Network
            Return net IsNot Nothing AndAlso net.Classes_Present(NodeID)
        End Get
    End Property

    Friend ReadOnly Property Secure_Classes_Present As Boolean
        Get
            Dim net As clsZWNetwork_V3dot0 = Network
            Return net IsNot Nothing AndAlso net.Secure_Classes_Present(NodeID)
        End Get
    End Property
End Class
End Namespace
