' Holds the state of one Z-Wave interface: serial and TCP transport fields, command, poll and
' transmit queues, worker threads and their events, function-ID trackers for pending controller
' operations, and security key buffers. Read-only properties work out the controller's role from
' capability flags and from the ZDK number parsed out of the library string. MyNetwork and gZWave
' use the 4-byte HomeID to look up, or create, the matching network and its data object. The
' constructor checks the interface node and HomeID and builds the root node object.
' Init_ZWSecurity, which does nothing until InitCOM is set, seeds a random generator, loads or
' creates the 16-byte network key, then calls LoadKeys.
Imports Zensys.ZWave.Enums
Imports System.Net.Sockets
Imports System.Collections.Concurrent

Namespace HSPI_ZWave
    <Serializable()>
    Partial Friend Class ZWaveAPI

        Public NetworkKeyVerifyReceived As Boolean
        Public NetworkKeySecuritySchemeInheritReportRecieved As Boolean
        ''' <summary>
        ''' networkKey, encKey and authKey start as 16 zero bytes; Init_ZWSecurity swaps networkKey
        ''' for a generated or saved 16-byte key.
        ''' </summary>
        Private networkKey() As Byte = New Byte(15) {}
        Private encKey() As Byte = New Byte(15) {}
        Private authKey() As Byte = New Byte(15) {}
        ''' <summary>
        ''' Sized 20 bytes, unlike the 16-byte key buffers around it.
        ''' </summary>
        Private temporaryOctalExchangeKey() As Byte = New Byte(19) {}
        Private temporaryExchangeKey() As Byte = New Byte(15) {}
        Private temporaryExchangeNodeId As Byte
        ''' <summary>
        ''' Created in Init_ZWSecurity with a 3000 interval and AutoReset on, and left disabled
        ''' there.
        ''' </summary>
        Private temporaryExchangeKey_Timer As System.Timers.Timer
        Dim m_supportedCommandClasses() As Byte
        Friend m_AddedSecurely As Boolean = False
        Friend RandomBuffer() As Byte
        Private m_securityScheme As Byte = 0
        ''' <summary>
        ''' Shared, so one engine serves every ZWaveAPI instance, and each Init_ZWSecurity run
        ''' replaces it for all of them.
        ''' </summary>
        Private Shared AESEngine As Classes_Other_Security.ZWaveAES
        Friend Nonces As Classes_Other_Security.ZWaveNonces
        Private innerState() As Byte
        ''' <summary>
        ''' K1, K2 and H0 to H2 stay Nothing until Init_ZWSecurity allocates each as 16 bytes just
        ''' before PRNGUpdate.
        ''' </summary>
        Private K1() As Byte
        Private K2() As Byte
        Private H0() As Byte
        Private H1() As Byte
        Private H2() As Byte

#Region "Definitions"
        Friend Response As Response_Manager = Nothing
        Friend ControllerResetState As ZW_ControllerConst.Controller_Reset_States

        ''' <summary>
        ''' Both command queues are created in the constructor, so they are Nothing only before
        ''' construction finishes.
        ''' </summary>
        Friend zwCmdQ As ConcurrentQueue(Of zwque_entry)
        Friend zwPollDeviceQ As ConcurrentQueue(Of zwque_entry)

        Friend Frame_Request_Count As Int64
        Friend Frame_Response_Count As Int64
        Dim ExecThread As System.Threading.Thread
        ''' <summary>
        ''' Starts unsignaled, so a thread waiting on it blocks until some code calls Set.
        ''' </summary>
        Dim SSNR_MRE As New System.Threading.ManualResetEvent(False)
        Friend SSNR_Queue As New System.Collections.Queue
        Dim SSNR_Thread As System.Threading.Thread

        Friend AssociatedNodes As New System.Collections.SortedList
        Friend MCAssociatedNodesEndPoints As New System.Collections.SortedList
        Friend SimpleAVSeqNumber As Byte = 0

        ''' <summary>
        ''' DateTime.MinValue serves as the "not loaded yet" mark for the getter's lazy INI read.
        ''' </summary>
        Dim mvarLast_Network_Update As DateTime = DateTime.MinValue
        Friend Property Last_Network_Update As DateTime
            Get
                ' Once a real date is cached, later reads never touch the INI file again.
                If mvarLast_Network_Update <> DateTime.MinValue Then Return mvarLast_Network_Update
                ' Each guard returns MinValue without caching anything, so a later call tries the
                ' read again once Unique holds a real name; the constructor sets Unique to "NEW",
                ' which blocks the read until it is renamed.
                If hs Is Nothing Then Return DateTime.MinValue
                If Unique Is Nothing Then Return DateTime.MinValue
                If String.IsNullOrEmpty(Unique.Trim()) Then Return DateTime.MinValue
                If Unique.Trim.ToLower.StartsWith("new") Then Return DateTime.MinValue
                If HSPI.mvarShutDown Then Return DateTime.MinValue

                Try
                    ' The entry is keyed by the upper-cased Unique, and MinValue's text is the
                    ' default when the key is missing.
                    mvarLast_Network_Update = Convert.ToDateTime(hs.GetINISetting("Last_Network_Update", Unique.ToUpper, DateTime.MinValue.ToString, "Z-Wave.ini"))
                Catch ex As Exception
                    ' A value that won't convert is cached as MinValue, which is also the "not
                    ' loaded" mark, so the next get reads the file again.
                    mvarLast_Network_Update = DateTime.MinValue
                End Try
                Return mvarLast_Network_Update
            End Get
            Set(value As DateTime)

                ' Compares against the cached value before overwriting, so only a real change is
                ' written out; the cache is updated even when a guard below stops the save.
                Dim bDifferent As Boolean = mvarLast_Network_Update <> value
                mvarLast_Network_Update = value
                If bDifferent Then
                    If hs Is Nothing Then Exit Property
                    If Unique Is Nothing Then Exit Property
                    If String.IsNullOrEmpty(Unique.Trim()) Then Exit Property
                    If Unique.Trim.ToLower.StartsWith("new") Then Exit Property
                    Try
                        ' A failed save is swallowed, so the new value stays cached in memory
                        ' only.
                        hs.SaveINISetting("Last_Network_Update", Unique.ToString, mvarLast_Network_Update.ToString, "Z-Wave.ini")
                    Catch ex As Exception

                    End Try
                End If
            End Set
        End Property


        Friend zwCooperIndicatorQ As ConcurrentQueue(Of clsZWCI_Data)

        '=====zensys configuration items in minimum supported ZDK 2.72: UNICAST, ROUTE, ACK
        Friend NormalTX As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK


        Private mvarFN As String = "" 'The friendly name
        Friend Unique As String = ""
        Private mvarDisabled As Boolean = False 'so that we may disable/enable the interface
        Friend App As ZWApplication

        Friend gInterface As clsZW_IFace
        Friend gEthernetPort As Integer
        Friend gIPAddress As String
        Friend SupportsSecurity As Boolean = False


        Friend m_ControllerCaps As New clsControllerCaps
        Friend m_replicationStatus As ZW_ControllerConst.HOMESEER_REPLICATION_Status = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_NOT_STARTED

        Friend m_LibType As Libraries
        Friend ControllerSupports As New clsControllerSupports
        Friend SOFT_RESET_TIME As Integer = 4000


#End Region

        ''' <summary>
        ''' A Nothing or blank name falls back to "Node " plus the controller node, e.g. CTRL_Node 1
        ''' gives "Node 1".
        ''' </summary>
        Friend Property gFriendlyName As String
            Get
                If mvarFN Is Nothing Then mvarFN = ""
                If String.IsNullOrEmpty(mvarFN.Trim()) Then Return "Node " & CTRL_Node.ToString()
                Return mvarFN
            End Get
            Set(value As String)
                mvarFN = value
            End Set
        End Property

        Friend Property Disabled As Boolean
            Get
                Return mvarDisabled
            End Get
            Set(value As Boolean)
                ' Only the change from enabled to disabled sets ExitReceiveThread; enabling again
                ' does not clear it.
                If value AndAlso Not mvarDisabled Then ExitReceiveThread = True
                mvarDisabled = value
            End Set
        End Property

        Dim mvarCOMPort As String = ""
        Private rs232 As System.IO.Ports.SerialPort
        Dim FrameBuffer As New List(Of Byte)
        Dim FramesQReal As New System.Collections.Queue
        ''' <summary>
        ''' Not created here, unlike FramesQReal above, so it is Nothing until some code assigns it.
        ''' </summary>
        Dim FramesQ As Queue
        Dim initTime As DateTime = DateTime.MinValue
        Dim rcount As Integer
        Dim GotAck As Boolean
        Dim GotNak As Boolean
        Dim GotSOF, GotCount As Boolean
        Dim RThread As System.Threading.Thread
        Dim ExitReceiveThread As Boolean
        Public PortInitStatus As String = ""
        Dim inCheck_Devices As Boolean = False

        Friend CTRL_FWVersion As String
        Friend CTRL_MFG As UInt16
        Friend CTRL_MFG_ProdID As UInt16
        Friend CTRL_MFG_ProdType As UInt16
        Friend IsBridgeLib As Boolean
        Dim mvarZWLib As String = ""
        Dim mvarZDK As Single = 0
        Friend CTRL_SerialAPIVersion As Integer = 0

        Friend Property CTRL_ZWLibrary As String
            Get
                If mvarZWLib Is Nothing Then mvarZWLib = ""
                Return mvarZWLib
            End Get
            Set(value As String)
                ' A blank string leaves mvarZDK at its previous value, because the property exits
                ' before parsing.
                mvarZWLib = value
                If mvarZWLib Is Nothing Then mvarZWLib = ""
                If String.IsNullOrEmpty(mvarZWLib.Trim()) Then Exit Property
                ' Uppercases, strips "Z-WAVE" and spaces, e.g. "Z-Wave 4.05" becomes "4.05", which
                ' parses to 4.05.
                Dim sVersion As String = value.ToUpper().Trim().Replace("Z-WAVE", "").Replace(" ", "")
                Dim sngVersion As Single = 0
                Try
                    sngVersion = Convert.ToSingle(sVersion)
                Catch ex As Exception
                    ' Text that is not a number gives ZDK 0, which makes CTRL_SupportsNWI false.
                    sngVersion = 0
                End Try
                mvarZDK = sngVersion
            End Set
        End Property

        Friend ReadOnly Property CTRL_ZDKVersion As Single
            Get
                Return mvarZDK
            End Get
        End Property

        ''' <summary>
        ''' True only above 2.95 and not exactly 3.28: 2.80 gives False, 3.28 gives False, 4.05
        ''' gives True, 0 from a failed parse gives False.
        ''' </summary>
        Friend ReadOnly Property CTRL_SupportsNWI As Boolean
            Get
                If mvarZDK < 2.74 Then Return False
                If mvarZDK = 3.28F Then Return False
                If mvarZDK > 2.95F Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Mirrors CTRL_SupportsNWI exactly, so both change together.
        ''' </summary>
        Friend ReadOnly Property CTRL_SupportsExplorer As Boolean
            Get
                Return CTRL_SupportsNWI
            End Get
        End Property

        Friend ReadOnly Property CTRL_IsInstaller As Boolean
            Get
                If m_LibType = Libraries.InstallerLib Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Needs the caps loaded first; then any one of NODEID_SERVER_PRESENT, IS_REAL_PRIMARY or
        ''' IS_SUC answering Yes is enough.
        ''' </summary>
        Friend ReadOnly Property CTRL_IsAbleToAddNode As Boolean
            Get
                If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                    If m_ControllerCaps(ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then Return True
                    If m_ControllerCaps(ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then Return True
                    If m_ControllerCaps(ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True only when NODEID_SERVER_PRESENT is Yes and neither IS_SUC nor IS_REAL_PRIMARY is;
        ''' before caps load it is False.
        ''' </summary>
        Friend ReadOnly Property CTRL_IsInclusion As Boolean
            Get
                If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                    If m_ControllerCaps(ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                        If m_ControllerCaps(ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return False
                        If m_ControllerCaps(ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then Return False
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' With NODEID_SERVER_PRESENT, the answer depends on whether this controller is the
        ''' network's SIS node; without it, IS_SECONDARY decides.
        ''' </summary>
        Friend ReadOnly Property CTRL_IsSecondaryOrInclusion As Boolean
            Get
                If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                    If m_ControllerCaps(ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                        If MyNetwork().SISNodeID = CTRL_Node Then Return False
                        Return True
                    End If
                    If m_ControllerCaps(ControllerCapabilities.IS_SECONDARY) = clsControllerCaps.CapResult.Yes Then Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when IS_SUC or IS_REAL_PRIMARY is Yes; unlike CTRL_IsAbleToAddNode,
        ''' NODEID_SERVER_PRESENT alone is not enough.
        ''' </summary>
        Friend ReadOnly Property CTRL_IsSUCorSISorPrimary As Boolean
            Get
                If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                    If m_ControllerCaps(ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return True
                    If m_ControllerCaps(ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes Then Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only IS_SUC is checked here.
        ''' </summary>
        Friend ReadOnly Property CTRL_IsSUCorSIS As Boolean
            Get
                If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                    If m_ControllerCaps(ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes Then Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Needs all of explorer support, the static controller library and NODEID_SERVER_PRESENT,
        ''' and this controller must not be the network's SIS node.
        ''' </summary>
        Friend ReadOnly Property CTRL_SecondaryGetUpdates As Boolean
            Get
                If m_ControllerCaps.CapsSet And ControllerSupports IsNot Nothing Then
                    If CTRL_SupportsExplorer AndAlso m_LibType = Libraries.ControllerStaticLib AndAlso m_ControllerCaps(ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes Then
                        If MyNetwork().SISNodeID = CTRL_Node Then Return False
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property


        ''' <summary>
        ''' The latest node count reported directly from the Z-Wave device.
        ''' <para>    </para> 
        ''' This is the local memory for the node count and is only of relevance to the administration 
        ''' of this particular interface. This CTRL_NodeCountLocal SHOULD reflect the MyNetwork's Node-Count
        ''' if there is only one (1) interface PER network. See also <see cref=" MyNetwork().NodeCount"></see>
        ''' </summary>
        Friend CTRL_NodeCountLocal As Integer


        Dim mvarChipType As ChipTypes
        Dim mvarChipVersion As Byte

        Friend ReadOnly Property CTRL_ChipType As ChipTypes
            Get
                Return mvarChipType
            End Get
        End Property

        ''' <summary>
        ''' A Nothing value is stored as "", and other values are trimmed, so the getter never
        ''' returns Nothing.
        ''' </summary>
        Friend Property gCOMPort As String
            Get
                If mvarCOMPort Is Nothing Then mvarCOMPort = ""
                Return mvarCOMPort
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarCOMPort = ""
                Else
                    mvarCOMPort = value.Trim
                End If
            End Set
        End Property

        Friend ReadOnly Property CTRL_ChipInfo As String
            Get
                Return ZWave_Chip
            End Get
        End Property


        '-----controller device class data-----------
        ''' <summary>
        ''' The raw byte representation of the HomeID associated with this interface.
        ''' <para>    </para>
        ''' All nodes within a network share one HomeID; in this application 
        ''' the HomeID is the UNIQUE network ID for this network. 
        ''' This HomeID ALSO is the primary means of communication between the Z-Wave radio and this interface plugin
        ''' as all data that is communicated is also communicated with the HomeID of the associated network.
        ''' <para>    </para>
        ''' Note: Since it is a Byte array, use the <see cref="Util.HomeIDRawToString(Byte())">Util.HomeIDRawToString(Byte()) Function</see> 
        ''' to convert to a hex string.
        ''' <para>    </para>
        ''' <see cref="ZWaveAPI.CTRL_HomeID"/>
        ''' </summary>
        Friend ReadOnly Property CTRL_HomeIDRaw() As Byte()
            Get
                Return mvarCTRL_HomeID
            End Get
        End Property

        ''' <summary>
        ''' The hexidecimal string representation of the HomeID associated with this interface.
        ''' <para>    </para>
        ''' To provide a consistency between the interface and the bridging component, the HomeID as a string 
        ''' will be referenced simply as "HomeID", whereas the byte array will be noted
        ''' as "HomeIDRaw" or simply refer to the interface-only byte array of the HomeID in a hexadecimal string as "CTRL_HomeID" 
        ''' <para>    </para>
        ''' <see cref="ZWaveAPI.CTRL_HomeIDRaw"/>
        ''' </summary>
        Friend ReadOnly Property CTRL_HomeID() As String
            Get
                Return HomeIDRawToString(mvarCTRL_HomeID)
            End Get
        End Property
        ''' <summary>
        ''' Four bytes; the constructor stores the caller's array itself, not a copy, when it has
        ''' length 4.
        ''' </summary>
        Dim mvarCTRL_HomeID(3) As Byte
        Dim mvarCTRL_Node As Byte
        Friend ReadOnly Property CTRL_Node() As Byte
            Get
                Return mvarCTRL_Node
            End Get
        End Property
        ''' <summary>
        ''' No range check here; the constructor's InvalidNode check covers only the constructor's
        ''' own argument.
        ''' </summary>
        Friend Sub SetCTRL_Node(nodeID As Byte)
            mvarCTRL_Node = nodeID
        End Sub
        Friend InitCOM As Boolean = False
        Friend InitFull As Boolean = False
        Dim FirstInit As Boolean = True


        Friend ReadOnly Property ZWave_Chip As String
            Get
                ' Chip types not listed here give "UNKNOWN".
                Select Case mvarChipType
                    Case ChipTypes.ZW0102 : Return "ZW0102"
                    Case ChipTypes.ZW0201 : Return "ZW0201"
                    Case ChipTypes.ZW0301 : Return "ZW0301"
                    Case ChipTypes.ZM4102 : Return "ZM0401/ZM4102/SD3402"
                    Case ChipTypes.ZW050x : Return "ZW050x"
                    Case Else : Return "UNKNOWN"
                End Select
            End Get
        End Property

        Friend ReadOnly Property InterfaceModelName As String
            Get
                Try
                    ' Any exception, e.g. with gInterface not set, gives the placeholder text.
                    Return gInterface.ZModelName
                Catch ex As Exception
                    Return "(Error retrieving model)"
                End Try
            End Get
        End Property

        Private RootSet As Boolean = False
        ''' <summary>
        ''' 234 slots, 0 to 233; the node loops below read only 1 to 232, so slots 0 and 233 are
        ''' never reported.
        ''' </summary>
        Friend LocalRoot(233) As clsZWaveRoot_3dot0


        ''' <summary>
        ''' Builds a new array on each call with the existing nodes in ascending node order; empty
        ''' slots and nodes with Exists False are skipped.
        ''' </summary>
        Friend ReadOnly Property LocalNodeList() As clsZWaveRoot_3dot0()
            Get
                Dim Z As New List(Of clsZWaveRoot_3dot0)
                For X As Byte = 1 To 232
                    If LocalRoot(X) Is Nothing Then Continue For
                    If LocalRoot(X).Exists Then Z.Add(LocalRoot(X))
                Next
                Return Z.ToArray
            End Get
        End Property

        Friend ReadOnly Property BeamingNodeCount As Integer
            Get
                Dim Q As Integer = 0
                For X As Byte = 1 To 232
                    If LocalRoot(X) Is Nothing Then Continue For
                    ' Counts only nodes that exist and pass IsBeamingNode.
                    If LocalRoot(X).Exists Then If IsBeamingNode(X) Then Q += 1
                Next
                Return Q
            End Get
        End Property

        Dim mvarRoot As clsZWaveRoot_3dot0
        Private ReceiveTimeout As System.Diagnostics.Stopwatch
        Private client As TcpClient
        Private zstream As NetworkStream

        ''' <summary>
        ''' Returns Nothing while RootSet is False even if mvarRoot holds an object; the constructor
        ''' relies on this when it resets RootSet.
        ''' </summary>
        Friend Property Root() As clsZWaveRoot_3dot0
            Get
                If Not RootSet Then Return Nothing
                Return mvarRoot
            End Get
            Set(value As clsZWaveRoot_3dot0)
                ' Assigning Nothing clears both the object and the flag.
                If value Is Nothing Then
                    mvarRoot = Nothing
                    RootSet = False
                    Exit Property
                End If

                mvarRoot = value
                RootSet = True
            End Set
        End Property

        ''' <summary>
        ''' With a valid Home ID, gZWave returns the root object from the associated clsZWDataManager.clsZWStuff.
        ''' <para>    </para>
        ''' Only a Valid Home ID will cause this property to be set.
        ''' <para>    </para>
        ''' <see cref="Util.ValidHomeID()"></see>
        ''' </summary>
        Friend ReadOnly Property gZWave As clsZwave
            Get
                ' With an invalid HomeID it returns Nothing at once, without logging.
                If Not ValidHomeID(CTRL_HomeIDRaw) Then Return Nothing

                If DM Is Nothing Then
                    Util.LogError(gFriendlyName & ": ZWaveAPI/gZWave: DM is NOTHING.", Nothing, "")
                    Return Nothing
                End If
                Dim IF_Stuff As clsZWDataManager.clsZWStuff = Nothing
                Dim Q As Integer = 0
' Up to four IFStuff_Get calls: Q goes 0, 1, 2, 3 with a DoWait(100) after each of the first three
' failures, and the fourth failure returns Nothing.
RESTART_GZWAVE_GET:
                Try
                    IF_Stuff = DM.IFStuff_Get(CTRL_HomeID)
                Catch ex As Exception
                    IF_Stuff = Nothing
                End Try
                If IF_Stuff Is Nothing Then
                    If Q > 2 Then Return Nothing
                    Q += 1
                    DoWait(100)
                    GoTo RESTART_GZWAVE_GET
                End If

                Return IF_Stuff.gZWave
            End Get
        End Property

        ''' <summary>
        ''' Finds the network for this HomeID, adding it when missing, then makes sure its data
        ''' object exists and runs Init_clsZWave when the network has none. It returns Nothing for
        ''' an invalid HomeID, a failed add or any exception.
        ''' </summary>
        Friend Function MyNetwork() As clsZWNetwork_V3dot0
            Try
                Dim ZNet As clsZWNetwork_V3dot0 = Nothing
                If ValidHomeID() Then
                    Try
                        ZNet = DM.Network_Get(mvarCTRL_HomeID)
                    Catch ex As Exception
                        ZNet = Nothing
                    End Try
                    If ZNet Is Nothing Then
                        ' A failed lookup, whether a throw or Nothing, leads to Network_Add_New,
                        ' then one more lookup.
                        If DM.Network_Add_New(mvarCTRL_HomeID) Then
                            Try
                                ZNet = DM.Network_Get(mvarCTRL_HomeID)
                            Catch ex As Exception
                                ZNet = Nothing
                            End Try

                            If ZNet Is Nothing Then Return Nothing
                        Else
                            Return Nothing
                        End If
                    End If
                    If ZNet.gZWave Is Nothing Then
                        Dim IF_Stuff As clsZWDataManager.clsZWStuff = Nothing
                        Try
                            IF_Stuff = DM.IFStuff_Get(ZNet.HomeID)
                        Catch ex As Exception
                            IF_Stuff = Nothing
                        End Try

                        If IF_Stuff Is Nothing Then
                            ' Creates the missing data object and then fetches it again.
                            DM.IFStuff_Create(ZNet.HomeID)
                            IF_Stuff = DM.IFStuff_Get(ZNet.HomeID)
                            If Not IF_Stuff Is Nothing Then
                                If IF_Stuff.gZWave Is Nothing Then
                                End If
                            End If
                        End If

                        If Not IF_Stuff Is Nothing Then
                            Try
                                ' A failed init is swallowed, and ZNet is still returned even if
                                ' its gZWave stays Nothing.
                                IF_Stuff.gZWave.Init_clsZWave()
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    Return ZNet
                End If

            Catch ex As Exception
                Return Nothing
            End Try
            Return Nothing
        End Function


        Friend ReadOnly Property TransmitQCount As Integer
            Get
                ' Returns 0 rather than failing if the queue is ever Nothing.
                If TransmitQ Is Nothing Then Return 0
                Return TransmitQ.Count
            End Get
        End Property


        Private TransmitQ As New ConcurrentQueue(Of transmitq_item)
        Private AREV_ProcessFrame As New System.Threading.AutoResetEvent(False)
        Dim ProcessFrame_Thread As System.Threading.Thread

        Private _securedCommandClasses() As Byte = New Byte() {&H86, &H73, &H59, &H85, &H6C}


        Dim bSecurityDone As Boolean = False
        ''' <summary>
        ''' Starts signaled, so the first wait on it passes at once.
        ''' </summary>
        Dim RThreadProc_ARE As New System.Threading.AutoResetEvent(True)
        Dim PortWentAway As Boolean = False
        Dim GotByte As Boolean = False
        Dim ZW_RequestNetworkUpdate_FuncID As Byte = 1
        Dim GetNodeProtocolInfo As Byte
        Dim ZW_RFPowerLevelSet_ReturnNormal_Date As DateTime = DateTime.MinValue

        Dim SendTestFrame_FuncID As Byte
        Friend Test_Results As Class_NoObfuscation.clsSendTestNode = Nothing
        Dim SetSUCNodeID_FuncID As Byte
        Dim SetSUCNodeID_Node As Byte
        ''' <summary>
        ''' Each FuncID field starts at 0; zw_SetDefault_FuncID alone is a fixed constant.
        ''' </summary>
        Dim ADD_NODE_TO_NETWORK_FuncID As Byte = 0
        Dim CONTROLLER_CHANGE_FuncID As Byte = 0
        Dim REMOVE_NODE_FROM_NETWORK_FuncID As Byte = 0
        Dim REQUEST_NODE_NEIGHBOR_UPDATE_FuncID As Byte = 0
        Dim REMOVE_FAILED_NODE_FuncID As Byte = 0
        Dim ASSIGN_RETURN_ROUTE_FuncID As Byte = 0
        Dim ASSIGN_SUC_RETURN_ROUTE_FuncID As Byte = 0
        Dim DELETE_RETURN_ROUTE_FuncID As Byte = 0
        Dim DELETE_SUC_RETURN_ROUTE_FuncID As Byte = 0
        Dim SET_LEARN_MODE_FuncID As Byte = 0
        Dim SendSUCID_FuncID As Byte = 0
        Const zw_SetDefault_FuncID As Byte = 69
        Dim STORE_NODEINFO_FuncID As Byte = 0
        Dim zw_Send_ID As Byte
        Private SendLock As New Object
        ''' <summary>
        ''' 256 slots, 0 to 255, so any Byte value can index a session.
        ''' </summary>
        Private TransPortSessions(255) As TransportSession

        ''' <summary>
        ''' Shared, so all interfaces draw from one session counter, which starts at 1.
        ''' </summary>
        Private Shared SessionID As Byte = 1
        Private Const TransportFirstSegmentCommand As Byte = &H18
        Private Const TransportSubsequentSegmentCommand As Byte = &H1C
        Private Const TransportSegmentCompleteCommand As Byte = &H1D
        Private Const TransportSegmentWaitCommand As Byte = &H1E

        Dim SEND_NODE_INFORMATION_FuncID As Byte = 0

        Private MASTER_Send_Data_REAL_Busy As Boolean
        Private _multGroupCounter As Byte = 0
        Friend NodeRestoreInProgress As Boolean
        Dim rdReportNode As Byte
        Dim rdReportFunction As Byte
        Dim rdReportBuffLen As Integer


        Dim rdInterfaceNode As Byte
        Dim ACH_Thread As System.Threading.Thread
        Dim ACH_Queue As ConcurrentQueue(Of Byte())
        Dim ACH_MRE As System.Threading.ManualResetEvent
        Dim inCGI As Boolean = False

        Dim ZWaveAPIThread As System.Threading.Thread
        Dim ZWaveAPIThread_MRE As System.Threading.ManualResetEvent = Nothing
        Dim ZWaveAPIThread_Queue As New System.Collections.Queue
        Dim ZWaveAPIThread_Priority As New System.Collections.Queue

        Friend APIQueueCount As Integer
        Dim TransmitInterval As Integer
        Public ARE As New System.Threading.AutoResetEvent(False)
        Friend InitProcDone As New System.Threading.ManualResetEvent(False)
        Dim MemID As Integer
        Dim MemoryBuffer(31) As Byte

        ''' <summary>
        ''' Same 0 to 233 range as LocalRoot, so any node index from 1 to 232 fits.
        ''' </summary>
        Dim WUN_Time(233) As DateTime

        'begin security block
        Private securitySequenceList As New System.Collections.Generic.Dictionary(Of Byte, Byte())
        Private securitySequence As Byte = 0
        Private m_secureNodelist As New System.Collections.Generic.List(Of Byte)
        ''' <summary>
        ''' Starts at 1, while sequenceCounter below starts at 0.
        ''' </summary>
        Private PIS_Instance As Integer = 1
        Private sequenceCounter As Integer = 0
        'end secur block

        Public Sub New(ByVal InterfaceNode As Byte, ByVal HomeIDRawIn As Byte())
            ' Queues and helper objects are created before any check, so they exist even when the
            ' arguments turn out to be invalid.
            Response = New Response_Manager
            Dim bValid As Boolean
            Dim NI As clsZWNetwork_V3dot0
            App = New ZWApplication(Me)
            ' "NEW" makes Last_Network_Update skip all INI reads and writes until Unique is
            ' renamed.
            Unique = "NEW"

            zwCmdQ = New ConcurrentQueue(Of zwque_entry)
            zwPollDeviceQ = New ConcurrentQueue(Of zwque_entry)
            zwCooperIndicatorQ = New ConcurrentQueue(Of clsZWCI_Data)

            bValid = True
            ' 255 is rejected here even if InvalidNode would accept it.
            If InterfaceNode = 255 Then
                bValid = False
            ElseIf ZWave_Utils.InvalidNode(InterfaceNode) Then
                bValid = False
            End If

            NI = Nothing
            ' When HomeIDRawIn is Nothing or not 4 bytes, mvarCTRL_HomeID keeps its four zero
            ' bytes.
            If HomeIDRawIn Is Nothing Then
                bValid = False
            ElseIf HomeIDRawIn.Length <> 4 Then
                bValid = False
            Else
                mvarCTRL_HomeID = HomeIDRawIn
                ' A 4-byte HomeID that fails ValidHomeID skips the network lookup and does not
                ' itself clear bValid; only a valid HomeID with no network found does.
                If ValidHomeID() Then
                    Try
                        NI = DM.Network_Get(HomeIDRawIn)
                    Catch ex As Exception
                        NI = Nothing
                    End Try
                    If NI Is Nothing Then bValid = False
                End If
            End If

            Try
                ' The root object is built even when bValid is already False, and the Root setter
                ' sets RootSet True.
                Root = New clsZWaveRoot_3dot0(InterfaceNode, HomeIDRawIn)
                Root.Exists = True
            Catch ex As Exception
                bValid = False
            End Try

            ' Overwrites the True left by the Root setter, so Root reads Nothing whenever any
            ' check failed, though mvarRoot still holds the object.
            RootSet = bValid

        End Sub

        ''' <summary>
        ''' setup security after devices are added -- MUST be done prior to the steup of web pages.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Init_ZWSecurity()
            Try

                ' Does nothing until the port is marked ready; no log entry is written.
                If Not InitCOM Then Exit Sub

                ' Setup is skipped only when it finished before, the engine exists, the network
                ' key's bytes sum to more than zero, and Nonces exists; if any part is missing,
                ' everything is rebuilt.
                If bSecurityDone AndAlso AESEngine IsNot Nothing AndAlso networkKey IsNot Nothing Then
                    Dim tempTest As Integer = New Integer()
                    tempTest = 0
                    For j As Integer = 0 To networkKey.Length - 1
                        tempTest = tempTest + networkKey(j)
                    Next
                    If tempTest = 0 OrElse Nonces Is Nothing Then
                    Else
                        Return
                    End If
                End If

                ' A new nonce store is created on every run that gets past the check above.
                Nonces = New Classes_Other_Security.ZWaveNonces(Me)

                ' There's no need for setup, just generate a receive nonce
                Dim data As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                Dim randomSeedData() As Byte = Nothing
                randomSeedData = New Byte(31) {}
                ' RandomBuffer holds 32 fresh random bytes before PRNGUpdate is called.
                data.GetBytes(randomSeedData)
                RandomBuffer = randomSeedData
                Try
                    ' Replacing the shared engine affects every interface, and the 16-byte buffers
                    ' must be allocated before PRNGUpdate runs.
                    AESEngine = New Classes_Other_Security.ZWaveAES()
                    K1 = New Byte(15) {}
                    K2 = New Byte(15) {}
                    H0 = New Byte(15) {}
                    H1 = New Byte(15) {}
                    H2 = New Byte(15) {}
                    innerState = New Byte(15) {}
                    PRNGUpdate()
                Catch ex As Classes_Other_Security.ApplicationLayerNotSupportedException
                    ' The rewrapped exception is caught by the outer handler below, logged, and
                    ' leaves bSecurityDone False.
                    Throw New Classes_Other_Security.SecurityAPIException("Hardware Random Number Generator not supported", (ex))
                End Try


                Dim savedKey As String = ""
                ' A missing, blank or literal "NOTHING" setting makes a new key get generated and
                ' saved.
                savedKey = Util.GetINISetting("Z-Wave", "Key", "NOTHING")
                If savedKey Is Nothing Then savedKey = "NOTHING"
                If String.IsNullOrEmpty(savedKey.Trim) Then savedKey = "NOTHING"
                If savedKey.Trim.ToUpper = "NOTHING" Then
                    Dim seed1() As Byte = New Byte(7) {}
                    Dim seed2() As Byte = New Byte(7) {}
                    PRNGOutput(seed1)
                    PRNGOutput(seed2)
                    ' The two 8-byte outputs are joined: n = 0 to 7 take seed1(n), n = 8 to 15
                    ' take seed2(n - 8), e.g. n = 9 takes seed2(1).
                    For n As Integer = 0 To 15
                        If n > 7 Then
                            networkKey(n) = seed2(n - 8)
                        Else
                            networkKey(n) = seed1(n)
                        End If
                    Next n
                    savedKey = ""
                    If networkKey Is Nothing Then Throw New Exception("A new network key failed to be generated.")
                    If networkKey.Length <> 16 Then Throw New Exception("A new network key was not generated at the proper length.")
                    ' The key is saved only after it passes the null and length checks.
                    SaveKey()
                Else
                    ' A decoded key that is Nothing or not 16 bytes throws, and networkKey keeps
                    ' its earlier contents.
                    Dim tmpNetworkKey As Byte() = ExtractSavedNetworkKey(savedKey)

                    If tmpNetworkKey Is Nothing Then
                        Throw New Exception("LoadKey returned a NOTHING expression.")
                    ElseIf tmpNetworkKey.Length <> 16 Then
                        Throw New Exception("LoadKey returned a key that was of an invalid length = " + tmpNetworkKey.Length.ToString())
                    Else
                        networkKey = tmpNetworkKey
                    End If
                End If

                ' Runs after networkKey is set in either branch, so both paths reach it with a
                ' 16-byte key.
                LoadKeys()

                ' A new timer is built on each run; AutoReset and the 3000 interval are set, the
                ' handler is attached, and the timer ends disabled, so this method leaves it
                ' raising no Elapsed events.
                temporaryExchangeKey_Timer = New System.Timers.Timer()
                temporaryExchangeKey_Timer.Enabled = False
                temporaryExchangeKey_Timer.AutoReset = True
                AddHandler temporaryExchangeKey_Timer.Elapsed, AddressOf temporaryExchangeKey_Timer_Elapsed
                temporaryExchangeKey_Timer.Interval = 3000
                temporaryExchangeKey_Timer.Enabled = True
                temporaryExchangeKey_Timer.Start()
                temporaryExchangeKey_Timer.Enabled = False

                LogInfo(gFriendlyName & ": Z-Wave services for the SECURITY COMMAND CLASS were successfully started.", Nothing, "")
                ' Set only after every step succeeds, so any earlier exception leaves it False and
                ' the next call runs the full setup again.
                bSecurityDone = True
            Catch ex As Exception
                ' Logged and not rethrown, so callers can't tell that setup failed except from the
                ' log.
                LogError("Exception initializing Security interface for Z-Wave: " & ex.Message, Nothing, "")
            End Try
        End Sub
    End Class

End Namespace
