Namespace HSPI_ZWave
''' <summary>
''' The plug-in's data in memory: the Z-Wave devices and their data by device reference, the
''' networks by HomeID with their friendly names, and per network the interfaces that work it
''' (clsZWStuff). Client.Main makes the one instance, Globals.DM.
''' </summary>
Friend Class clsZWDataManager

    ''' <summary>The interfaces (ZWaveAPI) of one network, the main one first, and its clsZwave.</summary>
    Friend Class clsZWStuff
        ''' <summary>
        ''' HomeID is copied from the network once; the data manager files this object under its
        ''' upper-case form.
        ''' </summary>
        Friend ReadOnly HomeID As String
        ''' <summary>
        ''' A clsZwave is made once per interface list; clsZWNetwork_V3dot0.gZWave reaches it
        ''' through GetStuff, so a network has one only while its list is filed.
        ''' </summary>
        Friend gZWave As clsZwave
        ''' <summary>
        ''' Every member locks the list itself, and callers get only counts, single items or
        ''' results, never the list.
        ''' </summary>
        Private ReadOnly IFaces As New List(Of ZWaveAPI)

        Friend Sub New(ByVal Network As clsZWNetwork_V3dot0)
            HomeID = Network.HomeID
            gZWave = New clsZwave(Network)
        End Sub

        Friend Function IFace_Count() As Integer
            SyncLock IFaces
                Return IFaces.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' This gives the upper bound for a For loop, and -1 when the list is empty; the count can
        ''' change between calls, which is why IFace_Get_ByIndex may return Nothing.
        ''' </summary>
        Friend Function IFace_Count_MinusOne() As Integer
            Return IFace_Count() - 1
        End Function

        ''' <summary>Adds an interface (the main one goes first), in place of one with its name.</summary>
        Friend Sub IFace_Add(ByVal API As ZWaveAPI, Optional ByVal IsMain As Boolean = False)
            If API Is Nothing Then Exit Sub
            SyncLock IFaces
                ' Both the same object and any entry with the same friendly name are dropped, so
                ' re-adding an interface leaves one entry: [A, B] plus a new B' named like B, not
                ' main, gives [A, B'].
                IFaces.RemoveAll(Function(a) a Is API OrElse a.gFriendlyName = API.gFriendlyName)
                ' Inserting at index 0 makes the interface the main one, which IFace_Get and
                ' GetNodeIF fall back to.
                If IsMain Then IFaces.Insert(0, API) Else IFaces.Add(API)
            End SyncLock
        End Sub

        Friend Function IFace_Get_ByIndex(ByVal Index As Integer) As ZWaveAPI
            SyncLock IFaces
                ' An out-of-range index gives Nothing instead of an exception, so a loop racing
                ' with a removal simply skips the entry.
                If Index < 0 OrElse Index >= IFaces.Count Then Return Nothing
                Return IFaces(Index)
            End SyncLock
        End Function

        ''' <summary>The interface that is node NodeID, else (when asked) the main one.</summary>
        Friend Function IFace_Get(ByVal NodeID As Byte, ByVal MainIfNone As Boolean) As ZWaveAPI
            SyncLock IFaces
                ' The first interface whose own controller node id matches is returned.
                Dim a As ZWaveAPI = IFaces.FirstOrDefault(Function(i) i.CTRL_Node = NodeID)
                If a Is Nothing AndAlso MainIfNone AndAlso IFaces.Count > 0 Then a = IFaces(0)
                Return a
            End SyncLock
        End Function

        Friend Function IFace_GetbyUnique(ByVal Unique As String) As ZWaveAPI
            If Unique Is Nothing Then Return Nothing
            SyncLock IFaces
                ' Both sides are trimmed and case is ignored.
                Return IFaces.FirstOrDefault(Function(i) String.Equals(i.Unique.Trim, Unique.Trim, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Friend Function IFace_Remove(ByVal NodeID As Byte) As Boolean
            SyncLock IFaces
                ' Every interface with that controller node is removed; the result is True if any
                ' was.
                Return IFaces.RemoveAll(Function(i) i.CTRL_Node = NodeID) > 0
            End SyncLock
        End Function

        Friend Function IFace_Remove(ByVal FriendlyName As String) As Boolean
            SyncLock IFaces
                ' The friendly name is compared exactly, with case counting, unlike the Unique
                ' lookup.
                Return IFaces.RemoveAll(Function(i) i.gFriendlyName = FriendlyName) > 0
            End SyncLock
        End Function

        Friend Sub IFace_Remove_ByIndex(ByVal Index As Integer)
            SyncLock IFaces
                If Index >= 0 AndAlso Index < IFaces.Count Then IFaces.RemoveAt(Index)
            End SyncLock
        End Sub

        ''' <summary>Whether a node is one of this network's interfaces.</summary>
        Friend Function ControllerNodes_Contains(ByVal NodeID As Byte) As Boolean
            ' MainIfNone is False, so only a real node match counts.
            Return IFace_Get(NodeID, False) IsNot Nothing
        End Function
    End Class

    ''' <summary>
    ''' Devices and Datas are both keyed by device reference but kept apart; Device_Delete clears
    ''' both.
    ''' </summary>
    Private ReadOnly Devices As New Dictionary(Of Integer, clsZWaveDevice)
    Private ReadOnly Datas As New Dictionary(Of Integer, clsZWaveDataV3dot0)
    Private ReadOnly Networks As New List(Of clsZWNetwork_V3dot0)
    ''' <summary>
    ''' Stuff and Friendly are keyed by upper-case HomeID, and their lookups trim and upper-case the
    ''' argument to match.
    ''' </summary>
    Private ReadOnly Stuff As New Dictionary(Of String, clsZWStuff)
    Private ReadOnly Friendly As New Dictionary(Of String, String)

#Region "Devices"
    ''' <summary>The Z-Wave data of a device reference (Nothing when there is none).</summary>
    Default Friend Property Item(ByVal dvRef As Integer) As clsZWaveDataV3dot0
        Get
            SyncLock Datas
                Return FindOrNothing(Datas, dvRef)
            End SyncLock
        End Get
        Set(value As clsZWaveDataV3dot0)
            SyncLock Datas
                ' Assigning Nothing removes the entry, so Item(x) = Nothing is how a device's data
                ' is dropped.
                If value Is Nothing Then Datas.Remove(dvRef) Else Datas(dvRef) = value
            End SyncLock
        End Set
    End Property

    Friend Function Device_Add(ByVal zd As clsZWaveDevice) As Boolean
        ' References below 1 are refused; an existing device with the same reference is replaced.
        If zd Is Nothing OrElse zd.dvRef < 1 Then Return False
        SyncLock Devices
            Devices(zd.dvRef) = zd
        End SyncLock
        Return True
    End Function

    Friend Function Device_Get(ByVal dvRef As Integer) As clsZWaveDevice
        SyncLock Devices
            Return FindOrNothing(Devices, dvRef)
        End SyncLock
    End Function

    Friend Function Device_Exists(ByVal dvRef As Integer) As Boolean
        Return Device_Get(dvRef) IsNot Nothing
    End Function

    Friend Function Device_Count() As Integer
        SyncLock Devices
            Return Devices.Count
        End SyncLock
    End Function

    Friend Function Device_Delete(ByVal dvRef As Integer) As Boolean
        ' The data is cleared first through Item, then the device; the result reports only whether
        ' the device was removed.
        Item(dvRef) = Nothing
        SyncLock Devices
            Return Devices.Remove(dvRef)
        End SyncLock
    End Function

    Friend Function Device_Delete(ByVal zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        Return Device_Delete(zd.dvRef)
    End Function

    Friend Function Device_Get_All() As clsZWaveDevice()
        SyncLock Devices
            ' This returns a copied array, so callers can enumerate it without holding the lock.
            Return Devices.Values.ToArray
        End SyncLock
    End Function

    Friend Function Device_Get_All_Collection() As List(Of clsZWaveDevice)
        Return Device_Get_All.ToList
    End Function
#End Region

#Region "Networks"
    Friend Function Network_Count() As Integer
        SyncLock Networks
            Return Networks.Count
        End SyncLock
    End Function

    Friend Function Network_Get_All() As clsZWNetwork_V3dot0()
        SyncLock Networks
            Return Networks.ToArray
        End SyncLock
    End Function

    ''' <summary>The network when there is exactly one.</summary>
    Friend Function Network_Get_One() As clsZWNetwork_V3dot0
        SyncLock Networks
            ' Zero or several networks give Nothing, so the caller must choose one itself.
            If Networks.Count <> 1 Then Return Nothing
            Return Networks(0)
        End SyncLock
    End Function

    Friend Function Network_Get(ByVal HomeIDRaw() As Byte) As clsZWNetwork_V3dot0
        ' A HomeID is four bytes; anything else gives Nothing.
        If HomeIDRaw Is Nothing OrElse HomeIDRaw.Length <> 4 Then Return Nothing
        Return Network_Get_30(Util.HomeIDRawToString(HomeIDRaw))
    End Function

    Friend Function Network_Get_30(ByVal HomeID As String) As clsZWNetwork_V3dot0
        If HomeID Is Nothing Then Return Nothing
        SyncLock Networks
            ' The argument is trimmed but the stored HomeID is not, and case is ignored.
            Return Networks.FirstOrDefault(Function(n) String.Equals(n.HomeID, HomeID.Trim, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    Friend Function Network_Exists(ByVal HomeIDRaw() As Byte) As Boolean
        Return Network_Get(HomeIDRaw) IsNot Nothing
    End Function

    Friend Function Network_Exists(ByVal HomeID As String) As Boolean
        Return Network_Get_30(HomeID) IsNot Nothing
    End Function

    ''' <summary>Adds a loaded network; False for a blank HomeID or one already there.</summary>
    Friend Function Network_Add(ByVal Net As clsZWNetwork_V3dot0) As Boolean
        If Net Is Nothing OrElse Net.HomeID = "00000000" Then Return False
        SyncLock Networks
            ' The duplicate check runs inside the lock; Network_Get_30 takes the same lock again,
            ' which SyncLock allows on the same thread.
            If Network_Get_30(Net.HomeID) IsNot Nothing Then Return False
            Networks.Add(Net)
        End SyncLock
        ' The interface list is made after the lock is released; IFStuff_Create finds the network
        ' again by its HomeID.
        IFStuff_Create(Net.HomeID)
        Return True
    End Function

    ''' <summary>Adds an empty network for a HomeID; True also when it is already there.</summary>
    Friend Function Network_Add_New(ByVal HomeIDRaw() As Byte) As Boolean
        If HomeIDRaw Is Nothing OrElse HomeIDRaw.Length <> 4 OrElse HomeIDRaw.All(Function(b) b = 0) Then Return False
        ' An existing network gives True here, unlike Network_Add, so IFStuff_Verify can go on and
        ' file the interface under it.
        If Network_Exists(HomeIDRaw) Then Return True
        Dim Net As New clsZWNetwork_V3dot0
        ' The array is cloned so that later changes to the caller's array do not change this
        ' network's HomeID.
        Net.HomeIDRaw = CType(HomeIDRaw.Clone, Byte())
        Return Network_Add(Net)
    End Function

    ''' <summary>
    ''' Only the network and its interface list are dropped; its friendly name and devices stay.
    ''' </summary>
    Friend Sub Network_Remove(ByVal HomeID As String)
        SyncLock Networks
            Networks.RemoveAll(Function(n) String.Equals(n.HomeID, HomeID, StringComparison.OrdinalIgnoreCase))
        End SyncLock
        SyncLock Stuff
            If HomeID IsNot Nothing Then Stuff.Remove(HomeID.Trim.ToUpper)
        End SyncLock
    End Sub

    ''' <summary>After an interface learned its HomeID, files every interface under its network.</summary>
    Friend Sub Network_Check_Change()
        IFStuff_Verify()
    End Sub
#End Region

#Region "Interfaces of a network"
    ''' <summary>Makes the interface list of a network that exists, once.</summary>
    Friend Sub IFStuff_Create(ByVal HomeID As String)
        ' This works only for a network already added; the key comes from the network's own
        ' HomeID, so spaces in the argument do not matter.
        Dim Net As clsZWNetwork_V3dot0 = Network_Get_30(HomeID)
        If Net Is Nothing Then Exit Sub
        SyncLock Stuff
            ' An existing list is kept, so its interfaces and clsZwave survive a second call.
            If Not Stuff.ContainsKey(Net.HomeID.ToUpper) Then Stuff(Net.HomeID.ToUpper) = New clsZWStuff(Net)
        End SyncLock
    End Sub

    Friend Function IFStuff_Get(ByVal HomeIDRaw() As Byte) As clsZWStuff
        If HomeIDRaw Is Nothing OrElse HomeIDRaw.Length <> 4 Then Return Nothing
        Return IFStuff_Get(Util.HomeIDRawToString(HomeIDRaw))
    End Function

    Friend Function IFStuff_Get(ByVal HomeID As String) As clsZWStuff
        If HomeID Is Nothing Then Return Nothing
        SyncLock Stuff
            Return FindOrNothing(Stuff, HomeID.Trim.ToUpper)
        End SyncLock
    End Function

    ''' <summary>Moves each interface to the network of the HomeID it now reports.</summary>
    Friend Sub IFStuff_Verify()
        Dim all As List(Of clsZWStuff)
        SyncLock Stuff
            ' A snapshot is taken because the loop below may add entries to Stuff, which would
            ' break an enumeration of the dictionary itself.
            all = Stuff.Values.ToList
        End SyncLock
        For Each s As clsZWStuff In all
            ' Walking backwards means removing index i does not shift entries not yet visited.
            For i As Integer = s.IFace_Count_MinusOne To 0 Step -1
                Dim api As ZWaveAPI = s.IFace_Get_ByIndex(i)
                If api Is Nothing Then Continue For
                Dim hid As String = api.CTRL_HomeID
                ' An interface stays when its HomeID matches this list or is the same value
                ' Network_Add refuses.
                If String.Equals(hid, s.HomeID, StringComparison.OrdinalIgnoreCase) OrElse hid = "00000000" Then Continue For
                ' The interface is removed before being filed, so if Network_Add_New returns False
                ' it ends up in no list.
                s.IFace_Remove_ByIndex(i)
                If Network_Add_New(api.CTRL_HomeIDRaw) Then
                    IFStuff_Create(hid)
                    Dim target As clsZWStuff = IFStuff_Get(hid)
                    ' The moved interface becomes the main one only if the target list was empty.
                    If target IsNot Nothing Then target.IFace_Add(api, target.IFace_Count = 0)
                End If
            Next
        Next
    End Sub

    ''' <summary>The interface that reaches a node: the one the network names for it, else its main one.</summary>
    Friend Function GetNodeIF(ByVal NodeID As Byte, ByVal HomeID As String) As ZWaveAPI
        Dim s As clsZWStuff = IFStuff_Get(HomeID)
        If s Is Nothing Then Return Nothing
        Dim Net As clsZWNetwork_V3dot0 = Network_Get_30(HomeID)
        ' Net(NodeID) is the interface node recorded for the node, and 0 when unknown or out of
        ' range.
        Dim ifNode As Byte = If(Net Is Nothing, CByte(0), Net(NodeID))
        If ifNode > 0 Then
            Dim api As ZWaveAPI = s.IFace_Get(ifNode, False)
            If api IsNot Nothing Then Return api
        End If
        ' For example, Net(5) = 3 with interface node 3 present returns that interface; Net(5) =
        ' 0, or no interface for node 3, returns index 0, or Nothing when the list is empty.
        Return s.IFace_Get_ByIndex(0)
    End Function

    ''' <summary>
    ''' Whether the interface may become an inclusion controller: its network has an SIS, and it
    ''' is another node.
    ''' </summary>
    Friend Function Interface_Can_Be_Inclusion(ByVal API As ZWaveAPI) As Boolean
        If API Is Nothing Then Return False
        Dim Net As clsZWNetwork_V3dot0 = Network_Get(API.CTRL_HomeIDRaw)
        If Net Is Nothing Then Return False
        ' The SIS must have been asked for, must be a real node, and must not be this interface's
        ' own node.
        Return Net.SISNodeIDRetrieved AndAlso Net.SISNodeID > 0 AndAlso Net.SISNodeID <> API.CTRL_Node
    End Function

    ''' <summary>Whether the controllers page may act on a request: the data is loaded.</summary>
    Friend Function ControllerPageGo() As Boolean
        Return True
    End Function
#End Region

#Region "Friendly names of networks"
    Friend Function GetFriendly(ByVal HomeID As String) As String
        If HomeID Is Nothing Then Return ""
        SyncLock Friendly
            Dim n As String = Nothing
            ' A stored name is returned as it was trimmed by AddFriendly.
            If Friendly.TryGetValue(HomeID.Trim.ToUpper, n) Then Return n
        End SyncLock
        ' With no stored name, the argument itself is returned, untrimmed.
        Return HomeID
    End Function

    Friend Function AddFriendly(ByVal HomeID As String, ByVal Name As String) As Boolean
        If HomeID Is Nothing OrElse Name Is Nothing Then Return False
        SyncLock Friendly
            ' A later call replaces the earlier name for the same HomeID.
            Friendly(HomeID.Trim.ToUpper) = Name.Trim
        End SyncLock
        Return True
    End Function

    Friend Sub RemoveFriendly(ByVal HomeID As String)
        If HomeID Is Nothing Then Exit Sub
        SyncLock Friendly
            Friendly.Remove(HomeID.Trim.ToUpper)
        End SyncLock
    End Sub
#End Region

#Region "Product data"
    ''' <summary>The certified product data of a device: not shipped here, so an invalid record.</summary>
    Friend Function ProdInfo(ByVal Mfg As Integer, ByVal ProdType As Integer, ByVal ProdID As Integer) As ZW_ConstantsEnums.strDeviceData
        ' Valid = False is what callers check before using the other fields.
        Return New ZW_ConstantsEnums.strDeviceData With {.Valid = False, .Cert_ID = "", .Prod_Image = "", .Prod_Image_Large = ""}
    End Function

    Friend Function ProdInfo_Type(ByVal Mfg As Integer, ByVal ProdType As Integer, ByVal Frequency As ZW_ConstantsEnums.eZWFrequency) As ZW_ConstantsEnums.strDeviceData()
        Return Nothing
    End Function
#End Region
End Class
End Namespace
