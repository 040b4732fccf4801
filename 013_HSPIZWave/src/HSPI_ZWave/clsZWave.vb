Option Explicit On
Option Strict Off
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text
Imports System.Collections.Concurrent
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports HSPI_ZWave.ZW_ConstantsEnums

Namespace HSPI_ZWave
<Serializable()> _
Partial Friend Class clsZwave

#Region "Properties"

    Dim mvarMyNetwork As clsZWNetwork_V3dot0 = Nothing
    Friend Function MyNetwork() As clsZWNetwork_V3dot0
        Return mvarMyNetwork
    End Function

    Public LastCreatedRootDeviceRef As Integer
#End Region

#Region "Constructor & Destructor"

#End Region

#Region "Report Buffer"

    Public report_buf(50) As ReportData
    Public report_buf_lock As New Object

    ''' <summary>
    ''' Counts filled slots without taking report_buf_lock, so the result is a snapshot from 0 to 51
    ''' that ReportQAdd or ReportQReset may change at any moment.
    ''' </summary>
    Friend Function ReportBufSize() As Integer
        Dim cnt As Integer

        For i As Integer = 0 To report_buf.Count - 1
            If Not report_buf(i) Is Nothing Then
                cnt += 1
            End If
        Next

        Return cnt
    End Function

    Friend Sub ReportQReset()

        SyncLock report_buf_lock
            For i As Integer = 0 To report_buf.Count - 1
                report_buf(i) = Nothing
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Fills the first empty slot of the 51-slot buffer (indices 0 to 50). When every slot is
    ''' taken, all held reports are discarded and the new one goes to slot 0, so an overflow keeps
    ''' only the newest report rather than failing.
    ''' </summary>
    Friend Sub ReportQAdd(ByRef rd As ReportData)

        SyncLock report_buf_lock
            For i As Integer = 0 To report_buf.Count - 1
                If report_buf(i) Is Nothing Then
                    report_buf(i) = rd
                    Exit Sub
                End If
            Next

            ' Looks like we didn't find one.
            For i As Integer = 0 To report_buf.Count - 1
                report_buf(i) = Nothing
            Next

            ' After the clear, slot 0 holds rd and slots 1 to 50 are empty, so the next 50 adds
            ' fill in order before another wipe.
            report_buf(0) = rd

        End SyncLock

    End Sub

#End Region

#Region "State"

    Private GetAllLevels_Check(255) As DateTime
    Friend IgnoreHAIL(233) As Boolean
    Private ZHStatLong(255) As ZHealthStat
    Friend zwNonListenerFail(233) As DateTime
    Private LastSceneLevel As Byte
    Private LastSceneSet As Byte
    Private AREV_NodeChangeEvent As New AutoResetEvent(False)
    Private NodeChangeEvent_Queue As New ConcurrentQueue(Of strNodeChangeEvent)
    Private NodeChangeEvent_Thread As Thread
    Private Set_New_Level_MRE As New ManualResetEvent(False)
    Private Set_New_Level_Thread As Thread
    Private SetLevelQ As Queue
    Private SetLevelQ_real As Queue
    Friend ZHealthThread As Thread
    Friend zwWakeUp_OK As Boolean = False
    Friend zwWakeUp_Start As DateTime = DateTime.MinValue
    Friend zwWakeUpQ As ConcurrentQueue(Of WakeUp_Object)
    Private DelayedExecute_Queue As Queue
    Private DelayedExecute_Threads As List(Of Thread)
    Private initDone As Boolean = False
    Private WakeUpProcessingThread As Thread
    Friend WakeUpProcessingARE As AutoResetEvent
    Private AeonFlawNote As Boolean = False
    Private CentralSceneSequence(233) As Byte
    Private CentralSceneButtonTime(233) As DateTime
    Private LastZHealthChange As DateTime = DateTime.Now.AddMinutes(-2)

#End Region

#Region "Interface Objects"

    Private colWrapper As New ArrayList
    Friend colDevicesCreate As ArrayList
    Private FindDeviceLock As New Object

    Friend Function IFace_Count() As Integer


        If MyNetwork() Is Nothing Then Return 0

        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing

        'phantom errors were being thrown here
        Try
            ' Any exception from GetStuff is treated as having no interfaces, so callers get 0
            ' instead of an exception.
            IFStuff = MyNetwork().GetStuff
        Catch ex As Exception
            IFStuff = Nothing
        End Try 'GetStuff throws it's own exception

        If IFStuff Is Nothing Then Return 0

        Return IFStuff.IFace_Count

    End Function

    Friend Function IFace_Count_MinusOne() As Integer


        If MyNetwork() Is Nothing Then Return 0

        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing

        'phantom errors were being thrown here
        Try
            IFStuff = MyNetwork().GetStuff
        Catch ex As Exception
            IFStuff = Nothing
        End Try 'GetStuff throws it's own exception

        If IFStuff Is Nothing Then Return 0

        Return IFStuff.IFace_Count_MinusOne

    End Function

    ' all I need this for now is the CallBackSupression in DeviceCreate(node_id as byte)
    Friend Function IFace_Get_ByIndex(ByVal Index As Integer) As ZWaveAPI
        ' get interface thats lined up with Index spot in the object
        ' if it doesn't exist, then return nothing

        If MyNetwork() Is Nothing Then Return Nothing

        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing

        'phantom errors were being thrown here
        Try
            IFStuff = MyNetwork().GetStuff
        Catch ex As Exception
            IFStuff = Nothing
        End Try 'GetStuff throws it's own exception

        If IFStuff Is Nothing Then Return Nothing

        ' Returns Nothing when there is no network, when GetStuff fails, or when GetStuff returns
        ' nothing.
        Return IFStuff.IFace_Get_ByIndex(Index)

    End Function

    Friend ReadOnly Property ZWMain() As ZWaveAPI
        Get

            If MyNetwork() Is Nothing Then Return Nothing

            If Globals.DM Is Nothing Then Return Nothing

            Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing

            'phantom errors were being thrown here
            Try
                IFStuff = Globals.DM.IFStuff_Get(MyNetwork.HomeID)
            Catch ex As Exception
                IFStuff = Nothing
            End Try 'GetStuff throws it's own exception

            If IFStuff Is Nothing Then Return Nothing

            Dim IFAce As ZWaveAPI = Nothing

            ' With no interfaces there is nothing to return. Otherwise slot 0 is preferred, then
            ' slots 1 to Count-1 are tried in order and the first non-null one is returned.
            If IFStuff.IFace_Count < 1 Then Return Nothing

            ' one is in object, so return the one and only interface
            IFAce = IFStuff.IFace_Get_ByIndex(0)
            If IFAce IsNot Nothing Then Return IFAce

            If IFStuff.IFace_Count > 1 Then
                For i As Integer = 1 To IFStuff.IFace_Count_MinusOne
                    IFAce = IFStuff.IFace_Get_ByIndex(i)
                    If IFAce Is Nothing Then Continue For
                    Return IFAce
                Next
            End If
            Return Nothing

        End Get
    End Property

    Friend Function GetInterfaceZWAPI(ByVal NodeID As Byte) As ZWaveAPI

        Return Globals.DM.GetNodeIF(NodeID, MyNetwork.HomeID)

    End Function

#End Region

#Region "Initialize and Classes"

    ''' <summary> New Constructor to replace the compiler generated default </summary>
    ''' <param name="Network"></param>
    Sub New(ByRef Network As clsZWNetwork_V3dot0)

        ' A network is required because every lookup in this class goes through MyNetwork's home
        ' ID and device lists.
        If Network Is Nothing Then
            Throw New Exception("When initializing clsZWave, a Network object (clsHomeRoot) is required.")
        End If
        mvarMyNetwork = Network

        'need to do a class now too that can handle each controller
        zwWakeUpQ = New ConcurrentQueue(Of WakeUp_Object)
        SetLevelQ_real = New Queue

        ' SetLevelQ and SetLevelQ_real are the same queue. Only calls made through the
        ' synchronized wrapper take its lock.
        SetLevelQ = Queue.Synchronized(SetLevelQ_real)
    End Sub

#End Region
    ''' <summary> Check to see if we have a real physical controller, not a listener or a bad stick </summary>
    ''' <param name="zwapi"></param>
    Friend Function ValidZWAPI(ByRef zwapi As ZWaveAPI) As Boolean

        If zwapi Is Nothing Then Return False
        ' Returns False before indexing LocalRoot when the controller node ID is invalid.
        If ZWave_Utils.InvalidNode(zwapi.CTRL_Node) Then Return False
        If zwapi.LocalRoot(zwapi.CTRL_Node) Is Nothing Then Return False
        If zwapi.LocalRoot(zwapi.CTRL_Node).Exists = False Then Return False
        ' Static and portable controllers are accepted. Any other generic type is accepted only
        ' when the library type is Controller_Bridge.
        If zwapi.LocalRoot(zwapi.CTRL_Node).GenericType <> Zensys.ZWave.GenericDevices.Types.Controller_Static And zwapi.LocalRoot(zwapi.CTRL_Node).GenericType <> Zensys.ZWave.GenericDevices.Types.Controller_Portable Then
            If zwapi.m_LibType <> Libraries.Controller_Bridge Then
                Return False
            End If
        End If
        Return True

    End Function

#Region "Helpers"

    ''' <summary>
    ''' Given two command class frames, returns the entire command class packet.
    ''' This function will handle one or both of the frames as null byte arrays.
    ''' </summary>
    ''' <param name="Frame1"></param>
    ''' <param name="Frame2"></param>
    ''' <returns></returns>
    Friend Function Append_Frames(Frame1 As Byte(), Frame2 As Byte()) As Byte()

        ' When only one frame is given, that same array is returned rather than a copy, so
        ' changing the result also changes the caller's frame. Two frames {1,2} and {3} give a new
        ' array {1,2,3}.
        If Frame1 Is Nothing Then
            If Frame2 Is Nothing Then
                Return Nothing
            Else
                Return Frame2
            End If
        Else
            If Frame2 Is Nothing Then
                Return Frame1
            End If
        End If

        'Now we know both frames are not null
        Dim len As Integer = Frame1.Length + Frame2.Length
        Dim frame As Byte() = New Byte(len - 1) {}

        Array.Copy(Frame1, frame, Frame1.Length)
        Array.Copy(Frame2, 0, frame, Frame1.Length, Frame2.Length)

        Return frame

    End Function
    Friend Function FilterCharacters(ByVal sIn As String) As String

        ' Null and whitespace-only input both return an empty string.
        If sIn Is Nothing Then sIn = ""
        If sIn.Trim = "" Then Return ""

        Dim sOut As String = ""
        ' Works on bytes of the system default code page and keeps only 32 to 126. Tabs, newlines,
        ' other control characters, and characters that encode to bytes of 127 or above are
        ' dropped, so "A" & vbTab & "B" becomes "AB".
        Dim b As Byte() = System.Text.Encoding.Default.GetBytes(sIn)

        For i As Integer = 0 To b.Length - 1
            If b(i) > 31 And b(i) < 127 Then
                sOut &= System.Text.Encoding.Default.GetString(b, i, 1)
            End If
        Next
        Return sOut
    End Function

    Friend Function Get_Node_List(ByVal SortOrder As enum_Get_Node_List) As SortedList
        ' this is the core function for any node list, it checks out all the nodes
        ' contained in the .netconfig arrays and gets them setup.
        ' it goes through in nodeID order 1 - 232 and will report the nodeID and the name of the device (if found)

        Dim arr As New SortedList
        Dim arrBool(255) As Boolean

        Try
            ' With no devices an empty list is returned. Errors while building are logged, and
            ' whatever was collected so far is still returned.
            If Globals.DM.Device_Count < 1 Then Return arr

            Dim AllRoots As List(Of clsZWaveDevice)

            Dim DEV As clsZWaveDevice = Nothing

            If SortOrder = enum_Get_Node_List.By_NodeNumber Then
                AllRoots = MyNetwork.MyDevicesSortedNode(True)
            Else
                AllRoots = MyNetwork.MyDevicesSortedName(True)
            End If

            If Not AllRoots Is Nothing AndAlso AllRoots.Count > 0 Then
                For Each DEV In AllRoots

                    If DEV Is Nothing Then Continue For

                    ' Only parent devices are listed; children share their root's node ID.
                    If Not DEV.PARENT Then Continue For

                    ' branch here on node type
                    If ZWave_Utils.InvalidNode(DEV.Node_ID) Then Continue For 'ignore this node
                    ' Only the first parent device seen for each node ID is listed; later parents
                    ' with the same ID are skipped.
                    If arrBool(DEV.Node_ID) = False Then  'got one - first one Root of this raw device

                        arrBool(DEV.Node_ID) = True

                        If SortOrder = enum_Get_Node_List.By_NodeNumber Then
                            Try
                                ' The zero-padded key makes string order match node order: K005
                                ' sorts before K042, and K042 before K232. Without padding, K42
                                ' would sort after K232.
                                arr.Add("K" & DEV.Node_ID.ToString("000"), DEV)
                            Catch ex As Exception
                            End Try
                        Else
                            Dim sName As String = ""
                            Dim sTemp As String = ""
                            Dim ikk As Integer = 0

                            Try

                                sName = Util.DeviceName(DEV.dvRef)

                                ' 5/24/2015 have to make sure with a sorted list that there are not any dups (not likely with a name but possible
                                ' the name might be name_child, name_child, and also name_0, and name_child which with _0 and no _child priority 
                                ' this may cause an error and fail the network load if there are any duplicates 

                                sTemp = sName
                                ikk = 0

                                ' Names must be unique keys in the SortedList. If "Lamp" is taken,
                                ' the name becomes "Lamp_0", then "Lamp_1" and so on until a free
                                ' key is found, so a repeated name cannot make Add throw and drop
                                ' the device.
                                If arr.ContainsKey(sTemp) Then
                                    Do
                                        sTemp = sName & "_" & ikk.ToString
                                        If Not arr.ContainsKey(sTemp) Then Exit Do
                                        ikk += 1
                                    Loop
                                End If

                                arr.Add(sTemp, DEV)
                            Catch ex As Exception
                            End Try
                        End If

                    End If

                Next
            End If
        Catch ex As Exception
            Util.LogError("Exception building node list: " & ex.Message, Nothing, "")
        End Try

        Return arr

    End Function

    Friend Function Get_Optimize_NonListeners_ARR_List() As Queue
        'This function checks all the nodes in this device class to find non-listeners that are routing
        'This is for optomization where you would optomize a node by directly calling the node with an NOP instead of a route
        ' This allows you to do better routes for other nodes if you cancel them spreading a network out to better reception

        Dim DEV As clsZWaveDevice = Nothing

        Dim arr As New Queue
        Dim arrBool(232) As Boolean
        ' 8/27/2012 to get primary controller being excluded as a node out altho zil caught it here not not making it to webpage controller with home id requirement
        'from get optimize nodelist build, was doing nodeID based on home id and cleaned up here.  Might of caused issue if nodeID optimize was called with home id issue
        Dim cArr As New SortedList

        Dim zi As ZWaveAPI
        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing


        Dim ztype As Byte

        Try
            'primary controller section added to make sure it doesn't get on optimize list
            Try
                IFStuff = Globals.DM.IFStuff_Get(MyNetwork.HomeID)
            Catch ex As Exception
                IFStuff = Nothing
            End Try
            If IFStuff IsNot Nothing Then
                For j As Integer = 0 To IFStuff.IFace_Count_MinusOne
                    zi = IFStuff.IFace_Get_ByIndex(j)
                    If zi Is Nothing Then Continue For
                    If zi.InitFull = True Then
                        ' Controller keys are "K" plus the unpadded node ID. The device check
                        ' below builds its key the same way, so both sides must keep one format.
                        ' This differs from the padded keys in Get_Node_List.
                        If cArr.ContainsKey("K" & zi.CTRL_Node.ToString) = True Then Continue For
                        Try
                            cArr.Add("K" & zi.CTRL_Node, zi.CTRL_Node)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            If Globals.DM.Device_Count < 1 Then Return arr

            Dim AllRoots As List(Of clsZWaveDevice)

            AllRoots = MyNetwork.MyDevicesSortedNode(True)

            If Not AllRoots Is Nothing AndAlso AllRoots.Count > 0 Then
                For Each DEV In AllRoots

                    If DEV Is Nothing Then Continue For

                    If DEV.ZWData Is Nothing Then Continue For
                    If DEV.CHILD Then Continue For
                    If ZWave_Utils.InvalidNode(DEV.Node_ID) Then Continue For 'ignore this node

                    If cArr.Count > 0 AndAlso cArr.ContainsKey("K" & DEV.Node_ID.ToString) = True Then Continue For

                    IFStuff = Nothing

                    Try
                        IFStuff = Globals.DM.IFStuff_Get(DEV.HomeID)
                    Catch ex As Exception
                        IFStuff = Nothing
                    End Try

                    If IFStuff IsNot Nothing Then
                        ' Nodes the data manager lists as controller nodes for the device's own
                        ' home ID are skipped too, not just the interfaces of this network's home
                        ' ID.
                        If IFStuff.ControllerNodes_Contains(DEV.Node_ID) Then Continue For
                    End If


                    ' This list is the opposite of Get_Optimize_Node_List: listeners are skipped
                    ' here and only non-listeners go on.
                    If IsListener(DEV) Then Continue For

                    'moved the code to use routing state machine to find root device object here and forward to set beam info if we have more than one

                    'this was becoming a problem because some devices think the beam info is in the child record like Ring_Codeangel motion sensor, so it 
                    'fails here with wrong info  7/13/2012


                    ztype = 0
                    If DEV.API.Root Is Nothing Then
                        If DEV.API.MyNetwork IsNot Nothing AndAlso DEV.API.MyNetwork.ZWRoot(DEV.Node_ID) IsNot Nothing Then
                            ztype = DEV.API.MyNetwork.ZWRoot(DEV.Node_ID).BasicType
                        End If
                    Else
                        ztype = DEV.API.Root.BasicType
                    End If


                    'only the routing slave here
                    If ztype <> Zensys.ZWave.BasicDevices.Types.RoutingSlave Then Continue For

                    ' arrBool has 233 entries (0 to 232). It is indexed only after InvalidNode has
                    ' passed, and it queues each node ID at most once.
                    If arrBool(DEV.Node_ID) = False Then  'got one - first one Root of
                        arrBool(DEV.Node_ID) = True

                        arr.Enqueue(DEV)
                    End If

                Next
            End If
        Catch ex As Exception
            Util.LogError("Exception building optimization node list: " & ex.Message, Nothing, "")
        End Try

        Return arr

    End Function
    ''' <summary>
    ''' SkipList is appended to and not cleared: each skipped node adds its ID and a space, for
    ''' example "5 12 ". Quietly only suppresses the warnings, and the skip list is still filled.
    ''' </summary>
    Friend Function Get_Optimize_Node_List(ByRef SkipList As String, ByVal Quietly As Boolean) As Queue

        Dim DEV As clsZWaveDevice = Nothing
        Dim arr As New Queue
        Dim arrBool(255) As Boolean
        ' 8/27/2012 to get primary controller being excluded as a node out altho zil caught it here not not making it to webpage controller with home id requirement
        'from get optimize nodelist build, was doing nodeID based on home id and cleaned up here.  Might of caused issue if nodeID optimize was called with home id issue
        Dim cArr As New SortedList

        Dim zi As ZWaveAPI = Nothing
        Dim IFStuff As clsZWDataManager.clsZWStuff = Nothing

        Try
            'primary controller section added to make sure it doesn't get on optimize list
            Try
                IFStuff = Globals.DM.IFStuff_Get(MyNetwork.HomeID)
            Catch ex As Exception
                IFStuff = Nothing
            End Try
            If IFStuff IsNot Nothing Then
                For j As Integer = 0 To IFStuff.IFace_Count_MinusOne
                    zi = IFStuff.IFace_Get_ByIndex(j)
                    If zi Is Nothing Then Continue For
                    If zi.InitFull = True Then
                        If cArr.ContainsKey("K" & zi.CTRL_Node.ToString) = True Then Continue For
                        Try
                            cArr.Add("K" & zi.CTRL_Node, zi.CTRL_Node)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try


        Try
            If Globals.DM.Device_Count < 1 Then Return arr

            Dim AllRoots As List(Of clsZWaveDevice)

            AllRoots = MyNetwork.MyDevicesSortedNode(True)

            If Not AllRoots Is Nothing AndAlso AllRoots.Count > 0 Then
                For Each DEV In AllRoots

                    If DEV Is Nothing Then Continue For

                    If DEV.ZWData Is Nothing Then Continue For
                    If DEV.CHILD Then Continue For
                    If ZWave_Utils.InvalidNode(DEV.Node_ID) Then Continue For 'ignore this node

                    If cArr.Count > 0 Then
                        If cArr.ContainsKey("K" & DEV.Node_ID.ToString) = True Then
                            If Not Quietly Then Util.LogWarning("Device " & Util.DeviceName(DEV.dvRef) & " (" & DEV.Node_ID & ") will not be optimized because it is a HomeSeer controller.", Nothing, "")
                            SkipList &= DEV.Node_ID & " "
                            Continue For
                        End If
                    End If

                    IFStuff = Nothing

                    Try
                        IFStuff = Globals.DM.IFStuff_Get(DEV.HomeID)
                    Catch ex As Exception
                        IFStuff = Nothing
                    End Try

                    If IFStuff IsNot Nothing Then
                        If IFStuff.ControllerNodes_Contains(DEV.Node_ID) Then
                            If Not Quietly Then Util.LogWarning("Device " & Util.DeviceName(DEV.dvRef) & " (" & DEV.Node_ID & ") will not be optimized because it is a HomeSeer controller interface.", Nothing, "")
                            SkipList &= DEV.Node_ID & " "
                            Continue For
                        End If
                    End If


                    ' Non-listening nodes are left out because they may be asleep. Controllers and
                    ' interfaces are excluded before this point.
                    If Not IsListener(DEV) Then
                        If Not Quietly Then Util.LogWarning("Device " & Util.DeviceName(DEV.dvRef) & " (" & DEV.Node_ID & ") will not be optimized because it is a non-listening device.  Please use Optimize from the device properties for this device after placing the node in an awake state.", Nothing, "")
                        SkipList &= DEV.Node_ID & " "
                        Continue For
                    End If

                    If arrBool(DEV.Node_ID) = False Then  'got one - first one Root of
                        arrBool(DEV.Node_ID) = True

                        arr.Enqueue(DEV)
                    End If

                Next
            End If
        Catch ex As Exception
            Util.LogError("Exception building optimization node list: " & ex.Message, Nothing, "")
        End Try

        Return arr

    End Function

#End Region

#Region "Interface Function Support"

    ''' <summary> Using the NodeID as a local variable in the interface functions to time if we should allow the get all levels funciton to run for a user </summary>
    ''' <param name="NodeID"></param>
    Private Function GetAllLevels_CheckOK(ByVal NodeID As Integer) As Boolean
        If ZWave_Utils.InvalidNode(NodeID) Then Return False
        Dim save_time As DateTime = GetAllLevels_Check(NodeID)
        ' The time is stored before the check, so a rejected call also restarts the window. Calls
        ' at 0 s, 5 s and 12 s return True, False, False, because 12 s is only 7 s after the call
        ' at 5 s. The first call for a node compares against DateTime.MinValue and always passes.
        GetAllLevels_Check(NodeID) = DateTime.Now

        Try
            If DateTime.Now.Subtract(save_time).TotalSeconds > 9 Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    'This function is solely for use with interface functions, and will return unknown unless the Root class has actually been created.
    'This function will modify a childs root for you and obtain the speed of the node from the Root Beam Info of the Root device
    'This function will return ZW_Unknown if a node class hasn't been created yet for the node ID given, otherwise it'll find the speed
    Friend Function GetNodeSpeed(ByVal NodeID As Integer) As ZWave_Node_Speed

        Dim DEV As clsZWaveDevice = Nothing

        Try
            ' CByte throws for IDs outside 0 to 255. The catch turns that into Unknown, the same
            ' result as a node with no root device.
            DEV = Find_Root_Device_Using_ZWave_NodeID(CByte(NodeID))
        Catch ex As Exception
            DEV = Nothing
        End Try

        If DEV Is Nothing Then Return ZWave_Node_Speed.Unknown

        If ZWave_Utils.InvalidNode(NodeID) Then Return ZWave_Node_Speed.Unknown

        If DEV.API.LocalRoot(NodeID) Is Nothing Then Return ZWave_Node_Speed.Unknown

        If Not DEV.API.LocalRoot(NodeID).Exists Then Return ZWave_Node_Speed.Unknown

        ' Speed comes from the capability and reserved bytes of the node's local root entry, so a
        ' node whose root entry is missing or not marked Exists reports Unknown.
        Return NodeSpeed(DEV.API.LocalRoot(NodeID).Capability, DEV.API.LocalRoot(NodeID).Reserved)

    End Function

    Friend Function GetNodeTypeString(ByRef node_type As Zensys.ZWave.GenericDevices.Types, ByVal CD As clsDevicesInfo) As String
        ' 8/7/2009 test for water valve family ONLY as leak gopher misconfigured...
        On Error Resume Next
        ' right now node_type is coming from RootBeam info that is double -- the clsZwave class is still using the old .net stuff which had a different
        ' set of node types.  This has to just change value with a new node type that is the one to use 

        Select Case node_type
            Case Zensys.ZWave.GenericDevices.Types.Audio_Video
                Return "A/V Controller"
            Case Zensys.ZWave.GenericDevices.Types.Display
                Return "Display Device"
            Case Zensys.ZWave.GenericDevices.Types.Entry_Control
                Return "Entry Control"
            Case Zensys.ZWave.GenericDevices.Types.Controller_Portable
                Return "Generic Controller"
            Case Zensys.ZWave.GenericDevices.Types.Meter
                Return "Meter"
            Case Zensys.ZWave.GenericDevices.Types.Format_Pulse_Meter
                Return "Pulse Meter"
            Case Zensys.ZWave.GenericDevices.Types.Non_Interoperable
                Return "Non-Interoperable Device"
            Case Zensys.ZWave.GenericDevices.Types.Repeater_Slave
                Return "Repeater Slave"
            Case Zensys.ZWave.GenericDevices.Types.Security_Panel
                Return "Security Panel"
            Case Zensys.ZWave.GenericDevices.Types.Name_Semi_Interoperable
                Return "Semi-Interoperable Device"
            Case Zensys.ZWave.GenericDevices.Types.Alarm_Sensor
                Return "Sensor Alarm"
            Case Zensys.ZWave.GenericDevices.Types.Binary_Sensor
                Return "On/Off Sensor"
            Case Zensys.ZWave.GenericDevices.Types.Multilevel_Sensor
                Return "Multilevel Sensor"
            Case Zensys.ZWave.GenericDevices.Types.Controller_Static
                Return "Static Controller"
            Case Zensys.ZWave.GenericDevices.Types.Switch_Binary
                ' 8/7/2009 testing for water valve family ONLY as leak gopher misconfigured - which will then show up 
                If IsLeakGopher(CD) Then
                    Return "Water Valve"
                Else
                    Return "Switch"
                End If
            Case Zensys.ZWave.GenericDevices.Types.Switch_MultiLevel
                Return "Switch Multilevel"
            Case Zensys.ZWave.GenericDevices.Types.Switch_Remote
                Return "Remote Switch"
            Case Zensys.ZWave.GenericDevices.Types.Switch_Toggle
                Return "Toggle Switch"
            Case Zensys.ZWave.GenericDevices.Types.Thermostat
                Return "Thermostat"
            Case Zensys.ZWave.GenericDevices.Types.Ventilation
                Return "Ventilation Device"
            Case Zensys.ZWave.GenericDevices.Types.Window_Covering
                Return "Window Covering"
            Case Zensys.ZWave.GenericDevices.Types.Zip_Node
                Return "Z/IP Node"
            Case Zensys.ZWave.GenericDevices.Types.Not_Used
                ' 9/8/2014 fibaro swipe key controller
                If IsFibaroSwipe(CD) Then
                    Return "Swipe Controller"
                End If
                Return "Wall Controller"
            Case Zensys.ZWave.GenericDevices.Types.Network_Extender
                Return "Network Extender"
            Case Zensys.ZWave.GenericDevices.Types.Appliance
                Return "Appliance"
            Case Zensys.ZWave.GenericDevices.Types.Format_Sensor_Notification
                Return "Notification Sensor"
            Case Else
                ' Unmapped types show their numeric value, so a value n gives "(Unknown Dev Type
                ' n)".
                Return "(Unknown Dev Type " & Convert.ToInt32(node_type).ToString & ")"
        End Select

    End Function
    Friend Function GetNumberOfNodes() As Integer

        ' Returns 0 when no network is attached.
        If MyNetwork() Is Nothing Then Return 0

        ' 7/16/2015

        Return MyNetwork.NodeCount
    End Function

#End Region

#Region "Central Scene Error Checks"

    Private Function GetZWaveSceneDevice(ByVal NodeID As Integer, ByVal ButtonID As Integer) As clsZWaveDevice

        Dim dv As clsZWaveDevice = Nothing

        If Globals.DM.Device_Count < 1 Then Return Nothing

        Dim AllRoots As List(Of clsZWaveDevice) = MyNetwork.MyDevicesSortedNode(False)

        If Not AllRoots Is Nothing AndAlso AllRoots.Count > 0 Then
            For Each dv In AllRoots

                If dv Is Nothing Then Continue For
                ' Only child devices are matched. The first child with this node ID and scene
                ' button is returned, and Nothing is returned when none matches or there are no
                ' devices.
                If dv.CHILD = False Then Continue For  'only children being tested here--the scene thing is a child in the device
                If dv.Node_ID = NodeID AndAlso dv.ZWData IsNot Nothing AndAlso dv.ZWData.Scene_Button = ButtonID Then Return dv
            Next
        End If

        Return Nothing

    End Function

#End Region

End Class
End Namespace
