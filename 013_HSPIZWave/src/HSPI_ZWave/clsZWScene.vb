Namespace HSPI_ZWave
<Serializable>
Class clsZWSceneData
    Public NodeID As Byte
    Public dvRef As Integer
    Public Level As Short
    Friend ThermScene As Cooper_Therm_Scene
    Public NonSceneCapable As Boolean = False
    Public Delay As Short
End Class

''' <summary>
''' A class that stores the information for an individual Scene AND ZWave data.
''' </summary>
''' <remarks></remarks>
<Serializable>
Class clsZWScene
    Public ReadOnly Property Version As Double
        Get
            Return 1.2
        End Get
    End Property
    ''' <summary>
    ''' True only when the name is "ManualScene_" followed by a positive device reference that
    ''' resolves to a device. For example, "ManualScene_42" checks device 42.
    ''' </summary>
    Public ReadOnly Property IsManual As Boolean
        Get
            If mvarSceneName Is Nothing Then Return False
            If String.IsNullOrEmpty(mvarSceneName.Trim) Then Return False
            ' The prefix test is case-sensitive, so "manualscene_42" is not manual.
            If Not mvarSceneName.StartsWith("ManualScene_") Then Return False

            Dim dvRef As Integer
            Try
                ' Skips the 12-character "ManualScene_" prefix. Non-numeric or overflowing text
                ' counts as 0 and gives False.
                dvRef = Convert.ToInt32(mvarSceneName.Substring(12).Trim)
            Catch ex As Exception
                dvRef = 0
            End Try

            If dvRef < 1 Then Return False

            Dim d As clsZWaveDevice = Nothing
            ' A failing lookup is treated the same as a missing device.
            Try
                d = DM.Device_Get(dvRef)
            Catch ex As Exception
                d = Nothing
            End Try
            If d Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always exactly four bytes (indices 0 to 3), filled by the constructor.
    ''' </summary>
    Private mvar_HomeID(3) As Byte   'binary string that represents the Home ID of the network



    ''' <summary>
    ''' Holds clsZWSceneData items. Searches skip Nothing entries, and only the first match is used.
    ''' </summary>
    Private colData As New ArrayList
    Private mvarSceneName As String = ""
    ''' <summary>
    ''' The Scene name.
    ''' </summary>
    ''' <value>the name to set</value>
    ''' <returns>the name saved</returns>
    Public Property SceneName() As String
        Get
            If mvarSceneName Is Nothing Then mvarSceneName = ""
            Return mvarSceneName
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = ""
            mvarSceneName = Value
        End Set
    End Property

    ''' <summary>
    ''' Rate at which a zwave device change state
    ''' </summary>
    ''' <remarks></remarks>
    Public RampRate As Integer
    ''' <summary>
    ''' Scene is deviceless to represent a HomeSeer scene (default = False)
    ''' </summary>
    ''' <remarks></remarks>
    Public IncludeHS As Boolean
    ''' <summary>
    ''' ID for a Aspire RF Z-Wave device (default = 0)
    ''' </summary>
    ''' <remarks></remarks>
    Public AspireScene As Integer
    ''' <summary>
    ''' ID of the Z-Wave scene that is represented by this class
    ''' </summary>
    ''' <remarks></remarks>
    Public HomeScene As Integer
    ''' <summary>
    ''' Scene is saved and controlled by a primary ZWave controller
    ''' </summary>
    ''' <remarks></remarks>
    Public InController As Boolean
    ''' <summary>
    ''' Search and return the ZWave scene data for a specific HomeSeer device
    ''' </summary>
    ''' <value>HomeSeer device ID number</value>
    ''' <returns>the associated ZWave scene data</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property GetSceneDevice(ByVal dvRef As Integer) As clsZWSceneData
        Get
            Dim Data As clsZWSceneData

            ' An empty scene returns Nothing, the same result as when no device matches.
            If colData.Count = 0 Then Return Nothing

            'Search through the scene node data for the request Device's data
            For i As Integer = 0 To colData.Count - 1
                Data = colData.Item(i)
                If Not Data Is Nothing Then
                    If Data.dvRef = dvRef Then Return Data
                End If
            Next i

            'unable to locate scene data for the specified device, return Nothing
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Delete the ZWave data for a specific HomeSeer device from the Scene
    ''' </summary>
    ''' <param name="dvRef">Homeseer device ID</param>
    ''' <returns>TRUE is successfully deleted, FALSE if not delete</returns>
    ''' <remarks></remarks>
    Friend Function DeleteSceneDevice(ByVal dvRef As Integer) As Boolean
        Dim Data As clsZWSceneData

        If colData.Count = 0 Then Return False

        'Search through the scene node data for the request Device's data
        For i As Integer = 0 To colData.Count - 1
            ' Returns right after RemoveAt, so the shifting indices never affect the loop. Only
            ' the first matching entry is removed.
            Data = colData.Item(i)
            If Not Data Is Nothing Then
                If Data.dvRef = dvRef Then
                    Data = Nothing
                    colData.RemoveAt(i)
                    Return True
                End If
            End If
        Next i

        'unable to locate scene data for the specified device
        Return False
    End Function
    ''' <summary>
    ''' Retrieve an array of scene data for devices included in the ZWave Scene
    ''' </summary>
    ''' <value>Nothing (no data written to variable)</value>
    ''' <returns>array of scene data</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AllSceneData_Array() As clsZWSceneData()
        Get
            AllSceneData_Array = Nothing
            ' An empty scene gives Nothing rather than an empty array.
            If colData.Count = 0 Then Return Nothing

            ReDim AllSceneData_Array(colData.Count - 1)

            For i As Integer = 0 To colData.Count - 1
                ' The array holds the same objects as the scene, so editing an element edits the
                ' scene data.
                AllSceneData_Array.SetValue(colData.Item(i), i)
            Next i
        End Get
    End Property
    ''' <summary>
    ''' Clear out existing scene data and load in a new set of ZWave scene data
    ''' </summary>
    ''' <value>new ZWave scene data array</value>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Friend Function AllSceneData_Set_Array(ByVal value() As clsZWSceneData) As Boolean
        ' A null or empty array leaves the existing data untouched and returns False.
        If value Is Nothing Then Return False
        If value.Length < 1 Then Return False

        ' Existing data is cleared before copying. Nothing entries are dropped, and duplicate
        ' dvRefs are not checked, unlike in AddDevice.
        colData.Clear()

        Try
            'Add in each of the scene data items
            For i As Integer = 0 To value.Length - 1
                If Not value(i) Is Nothing Then colData.Add(value(i))
            Next i
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Delete the scene data for a specific ZWave node from the scene
    ''' </summary>
    ''' <param name="NodeID">ZWave node ID</param>
    ''' <returns>TRUE successfully deleted, FALSE if not deleted.</returns>
    ''' <remarks></remarks>
    Friend Function NodeDataDelete(ByVal NodeID As Integer) As Boolean
        Dim Data As clsZWSceneData

        ' An invalid node returns False before any search. Only the first entry with this NodeID
        ' is removed.
        If InvalidNode(NodeID) Then Return False
        If colData.Count = 0 Then Return False

        'Search through the scene node data for the request Device's data
        For i As Integer = 0 To colData.Count - 1
            Data = colData.Item(i)
            If Not Data Is Nothing Then
                If Data.NodeID = NodeID Then
                    colData.RemoveAt(i)
                    Data = Nothing
                    Return True
                End If
            End If
        Next i

        Return False
    End Function
    Friend Function AddDevice(ByVal Data As clsZWSceneData) As Boolean
        If Data Is Nothing Then Return False
        Dim dtST As clsZWSceneData
        Dim bFound As Boolean = False

        ' Rejects a second entry with the same dvRef. Duplicate NodeIDs are not checked.
        For i As Integer = 0 To colData.Count - 1
            dtST = colData.Item(i)
            If Not dtST Is Nothing Then
                If dtST.dvRef = Data.dvRef Then
                    bFound = True
                    Exit For
                End If
            End If
        Next

        If bFound Then Return False
        colData.Add(Data)
        Return True
    End Function
    ''' <summary>
    ''' Search and return the scene data for a specific ZWave device
    ''' </summary>
    ''' <value>ZWave node ID number</value>
    ''' <returns>ZWave scene data for the specifiec node</returns>
    ''' <remarks></remarks>
    Public Property NodeData(ByVal NodeID As Byte) As clsZWSceneData
        Get
            Dim Data As clsZWSceneData

            ' An invalid node returns Nothing without searching.
            If InvalidNode(NodeID) Then Return Nothing
            If colData.Count = 0 Then Return Nothing

            'Search through the scene node data for the request Device's data
            For i As Integer = 0 To colData.Count - 1
                Data = colData.Item(i)
                If Not Data Is Nothing Then
                    If Data.NodeID = NodeID Then Return Data
                End If
            Next i

            'Unable to find data
            Return Nothing
        End Get
        Set(ByVal Value As clsZWSceneData)
            If Value Is Nothing Then Return
            If InvalidNode(Value.NodeID) Then Return
            ' Both the index NodeID and Value.NodeID must be valid. They are not required to be
            ' equal, so Value may be stored under a different node.
            If InvalidNode(NodeID) Then Return

            'Validates the current node item for the Scene and deletes it out.
            Dim Data As clsZWSceneData
            ' Removes only the first entry with the index NodeID. If none exists, this becomes a
            ' plain add.
            For i As Integer = 0 To colData.Count - 1
                Data = colData.Item(i)
                If Not Data Is Nothing Then
                    If Data.NodeID = NodeID Then
                        colData.RemoveAt(i)
                        Data = Nothing
                        Exit For
                    End If
                End If
            Next i

            ' The replacement goes to the end, so entry order changes. Its dvRef is not checked
            ' for duplicates.
            colData.Add(Value)
        End Set
    End Property
    ''' <summary>
    ''' Retrieve the number of ZWave Scene devices defined for the scene
    ''' </summary>
    ''' <value>Nothing (no data written to variable)</value>
    ''' <returns>Number of devices defined for the Scene</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return colData.Count
        End Get
    End Property

    ''' <summary>
    ''' Clear out all of the Zwave Scene data
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Clear()
        colData.Clear()
    End Sub
    ''' <summary>
    ''' The HomeID for the ZWave Scene.  HomeIDs can change, requiring scenes to be cleared out, previous
    ''' node information removed and new node information added in
    ''' </summary>
    ''' <value>4 byte</value>
    ''' <returns>4 byte HomeID of the saved Scene</returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property HomeIDRaw() As Byte()
        Get
            ' Returns the internal array itself, so writing to it changes this scene's HomeID.
            HomeIDRaw = mvar_HomeID
        End Get
    End Property
    ''' <summary>
    ''' The HomeID for the ZWave Scene.  HomeIDs can change, requiring scenes to be cleared out, previous
    ''' node information removed and new node information added in
    ''' </summary>
    ''' <value>Nothing (no data is written to the variable)</value>
    ''' <returns>Homeseer String reprentation of the HomeID</returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property HomeID() As String
        Get
            HomeID = Util.HomeIDRawToString(mvar_HomeID)
        End Get
    End Property
    ''' <summary>
    ''' Initialize the ZWave scene class for a specific Home ID
    ''' </summary>
    ''' <param name="HomeIDRawIn">4 Byte ZWave Home ID number</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal HomeIDRawIn As Byte())
        Dim ErrFlag As Boolean = False

        'Confirm a valid HomeID has been passed in as a number
        If HomeIDRawIn Is Nothing Then
            ErrFlag = True
        Else
            ' The HomeID must be exactly four bytes. Nothing or any other length throws.
            If Not HomeIDRawIn.Length = 4 Then ErrFlag = True
        End If

        If ErrFlag Then
            MyBase.Finalize()
            Throw New Exception("Initialization of the ZWave Scene class requires a HomeID argument.")
        End If

        ' The bytes are copied, so later changes to the caller's array do not affect this scene.
        For i As Integer = 0 To 3
            mvar_HomeID(i) = HomeIDRawIn(i)
        Next
    End Sub
End Class
End Namespace
