' Saves interface and per-network option settings to the INI store, starts the configured Z-Wave
' interfaces, finds a running API by its unique id, rates how many radio neighbors a node has,
' formats time spans and looks up an address by name in a downloaded list. InitInterfaces reloads
' settings through RestoreInterfaceSettings, starts each enabled interface one at a time under
' StartingAPILock and the Globals.StartingAPI flag, and registers it with its network's interface
' store. It then re-keys the entry in HSPI.gInterfaceSettings and calls SaveSettings, which
' rewrites the Interfaces section and the Networks list from that shared collection and from
' Globals.DM. Neighbor_Count_Rating uses GetInterfaceZWAPICount as the denominator of its neighbor
' ratio.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Permissions
Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.Win32
Imports System.Runtime.CompilerServices
Imports Zensys.ZWave.Enums
Imports System.Net
Imports HSPI_ZWave.ZW_ConstantsEnums

Namespace HSPI_ZWave
Partial Module Util

#Region "Process and Save Settings/Options"

    ''' <summary>
    ''' With OptionsOnly False, old entries are erased first and each non-null interface is
    ''' rewritten under "Interfaces"; the network options block below runs in both modes. Each block
    ''' has its own Try, so a failure while saving interfaces still lets the options be saved.
    ''' </summary>
    Friend Sub SaveSettings(Optional OptionsOnly As Boolean = False)
        Dim IFace_Data As Interface_INI_Data = Nothing
        Dim IFaceCount As Integer = 0
        Dim IFaceSection As String = ""
        Dim IFaceKey As String

        If Not OptionsOnly Then
            Try

                'need to clear out stuff from the INI file so that items don't keep re-adding
                EraseOldSettings()

                ' Exiting here also skips the network options block, so when the list is missing
                ' or empty nothing is written after the erase.
                If (HSPI.gInterfaceSettings Is Nothing) OrElse (HSPI.gInterfaceSettings.Count < 1) Then
                    Exit Sub
                End If

                'Save the interface settings
                IFaceSection = "Interfaces"
                IFaceCount = 0
                ' Entries are read by index, so the collection's SyncRoot is held for the whole
                ' walk to keep other code that locks it from changing it mid-loop.
                SyncLock HSPI.gInterfaceSettings.SyncRoot
                    For IFCtr As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                        IFace_Data = DirectCast(HSPI.gInterfaceSettings.GetByIndex(IFCtr), Interface_INI_Data)
                        If (IFace_Data Is Nothing) Then Continue For
                        ' IFaceCount advances only for written entries, so keys stay gap-free.
                        ' Example: valid entries at indexes 0 and 2 with Nothing at 1 are saved as
                        ' IFace_0 and IFace_1.
                        IFaceKey = "IFace_" & IFaceCount.ToString

                        SaveINISetting(IFaceSection, IFaceKey & "_Name", IFace_Data.FriendlyName.Trim)
                        SaveINISetting(IFaceSection, IFaceKey & "_Unique", IFace_Data.Unique.Trim)
                        SaveINISetting(IFaceSection, IFaceKey & "_IsMain", IFace_Data.IsMain.ToString)
                        SaveINISetting(IFaceSection, IFaceKey & "_HomeID", HomeIDRawToINIString(IFace_Data.HomeIDRaw))
                        ' The node is stored in hex, e.g. node 26 is written "1A". The model on
                        ' the next line is stored as the integer value of the ZModel enum.
                        SaveINISetting(IFaceSection, IFaceKey & "_Node", Hex(IFace_Data.Node))
                        SaveINISetting(IFaceSection, IFaceKey & "_Model", Convert.ToInt32(IFace_Data.IFace.ZModel).ToString)
                        SaveINISetting(IFaceSection, IFaceKey & "_COMPort", IFace_Data.COMPort)
                        SaveINISetting(IFaceSection, IFaceKey & "_EthernetIP", IFace_Data.IPAddress)
                        SaveINISetting(IFaceSection, IFaceKey & "_EthernetPort", IFace_Data.Port.ToString)
                        SaveINISetting(IFaceSection, IFaceKey & "_Disabled", IFace_Data.Disabled.ToString)
                        SaveINISetting(IFaceSection, IFaceKey & "_ZNETName", IFace_Data.ZNETName)

                        IFaceCount += 1
                    Next
                End SyncLock

            Catch ex As Exception
                LogError("Exception saving the INTERFACE SETTINGS - some INI settings may be incomplete!  Restore settings from backup if necessary. Ex=" & ex.Message)
            End Try
        End If

        Try
            Dim netHomeIDList As New List(Of String)

            Dim nets() As clsZWNetwork_V3dot0 = Nothing

            ' HomeIDs are collected before each per-network save, and a failing save is swallowed,
            ' so a network whose options fail to save still appears in the Networks list.
            If Globals.DM.Network_Count() > 0 Then
                Dim nt As clsZWNetwork_V3dot0 = Nothing
                nets = Globals.DM.Network_Get_All()
                If (nets IsNot Nothing) AndAlso (nets.Count > 0) Then
                    For Each nt In nets
                        If nt Is Nothing Then Continue For
                        netHomeIDList.Add(nt.HomeID)
                        Try
                            SaveNetworkOptionsSettings(nt)
                        Catch
                        End Try
                    Next
                End If
                ' The list is never Nothing here, so the check only keeps the Networks key from
                ' being written when no non-null network was found.
                If (netHomeIDList IsNot Nothing) AndAlso (netHomeIDList.Count > 0) Then
                    SaveINISetting("Settings", "Networks", Join(netHomeIDList.ToArray, ","))
                End If
            End If

        Catch ex As Exception
            LogError("Exception saving the OPTIONS - some options may be incomplete!  Restore settings INI from backup if necessary. Ex=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches case-insensitively and ignores surrounding spaces, checking every interface of every
    ''' network in order and returning the first hit. A null or blank id, or no match, returns
    ''' Nothing.
    ''' </summary>
    Friend Function Get_API_by_Unique(ByVal Unique As String) As ZWaveAPI
        If (Unique Is Nothing) Then Return Nothing
        If (String.IsNullOrEmpty(Unique.Trim)) Then Return Nothing

        If Globals.DM.Network_Count() > 0 Then
            Dim nt As clsZWNetwork_V3dot0 = Nothing
            Dim ifc As ZWaveAPI = Nothing
            Dim nets() As clsZWNetwork_V3dot0 = Nothing
            nets = Globals.DM.Network_Get_All()
            If (nets IsNot Nothing) AndAlso (nets.Count > 0) Then
                For Each nt In nets
                    If (nt.gZWave IsNot Nothing) Then
                        If (nt.gZWave.IFace_Count() > 0) Then
                            For i As Integer = 0 To nt.gZWave.IFace_Count_MinusOne
                                ifc = nt.gZWave.IFace_Get_ByIndex(i)
                                If (ifc Is Nothing) Then Continue For
                                If (ifc.Unique.Trim.ToUpper = Unique.Trim.ToUpper) Then
                                    Return ifc
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End If

        Return Nothing
    End Function


#End Region

#Region "Util Functions"

    ''' <summary>
    ''' Units are skipped while they are zero, up to the first non-zero one, and after that every
    ''' lower unit is written. Scales False gives a "Y-D.H:MM:SS" style, Scales True gives short
    ''' suffixes, and LongScales gives words with singular or plural. Example with seconds: 400 days
    ''' 3 h 5 min 7 s gives "1y, 35d, 3h, 5m, 7s", or "1-35.3:05:07" without scales. With
    ''' IncludeSeconds False, a span under one minute returns "".
    ''' </summary>
    Friend Function FormatTimeSpan(ByVal TS As System.TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, Optional ByVal LongScales As Boolean = False) As String
        Dim Ret As String = ""
        Dim WroteSomething As Boolean = False
        Dim Yr As Integer
        Dim Day As Integer

        If (TS.Days <> 0) Then
            ' Years are the day count divided by 365.25 and truncated. For example, 400 days gives
            ' Fix(1.095) = 1 year, and 365 days gives 0 years, so the days are written as 365.
            Yr = CInt(Fix(TS.Days / 365.25))
            If (Yr > 0) Then
                WroteSomething = True
                ' The remainder of a Mod by 365.25 can be fractional and is rounded by CInt. For
                ' example, 400 Mod 365.25 = 34.75, which becomes 35 days.
                Day = CInt(TS.Days Mod 365.25)
                Ret = Yr.ToString
                If (Scales = True) Then
                    If (LongScales = True) Then
                        If (Yr = 1) Then
                            Ret = Ret & " Year"
                        Else
                            Ret = Ret & " Years"
                        End If
                    Else
                        Ret = Ret & "y"
                    End If
                Else
                    Ret = Ret & "-"
                End If
            Else
                Day = TS.Days
            End If
            If (WroteSomething = True) Or (Day <> 0) Then
                If (Scales = True) Then
                    Ret = Ret & IIf(WroteSomething, ", ", "") & Day.ToString & IIf(LongScales = True, IIf(Day = 1, " Day", " Days"), "d")
                    WroteSomething = True
                Else
                    If (WroteSomething = True) Then
                        ' Once a year has been written, days are padded to two digits, so 3 days
                        ' shows as "03.". Hours are never padded.
                        Ret = Ret & Day.ToString("00") & "."
                    Else
                        WroteSomething = True
                        Ret = Ret & Day.ToString & "."
                    End If
                End If
            End If
        End If
        ' Hours are written whenever anything larger was written, even if zero. For example, 2
        ' days and 0 h 4 min gives "2d, 0h, 4m".
        If (WroteSomething = True) Or (TS.Hours <> 0) Then
            If (Scales = True) Then
                Ret = Ret & IIf(WroteSomething, ", ", "") & TS.Hours.ToString & IIf(LongScales = True, IIf(TS.Hours = 1, " Hour", " Hours"), "h")
                WroteSomething = True
            Else
                Ret = Ret & TS.Hours.ToString & ":"
                WroteSomething = True
            End If
        End If

        If (WroteSomething = True) Or (TS.Minutes <> 0) Then
            If (Scales = True) Then
                Ret = Ret & IIf(WroteSomething, ", ", "") & TS.Minutes.ToString & IIf(LongScales = True, IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
                WroteSomething = True
            Else
                ' Minutes are padded only after a larger unit. For example, 0 h 5 min 7 s without
                ' scales gives "5:07", while 1 h 5 min gives "1:05:07".
                If (WroteSomething = True) Then
                    Ret = Ret & TS.Minutes.ToString("00") & IIf(IncludeSeconds = True, ":", "")
                Else
                    WroteSomething = True
                    Ret = Ret & TS.Minutes.ToString & IIf(IncludeSeconds = True, ":", "")
                End If
            End If
        End If
        ' With IncludeSeconds set, seconds are always written even when everything is zero, so a
        ' zero span gives "0s", "0 Seconds" or "0".
        If (IncludeSeconds = True) Then
            If (Scales = True) Then
                Ret = Ret & IIf(WroteSomething, ", ", "") & TS.Seconds.ToString & IIf(LongScales = True, IIf(TS.Seconds = 1, " Second", " Seconds"), "s")
                WroteSomething = True
            Else
                If (WroteSomething = True) Then
                    Ret = Ret & TS.Seconds.ToString("00")
                Else
                    Ret = Ret & TS.Seconds.ToString
                End If
            End If
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Counts the set bits in the node's neighbor bitmap, other than its own bit, and compares them
    ''' with the number of nodes on the same interface to set Rating. The function also fills
    ''' Neighbors, NetNodes and NetNodesSameIF. Count is set only when the bitmap scan is reached.
    ''' Every early exit and every exception leaves Rating as Unknown.
    ''' </summary>
    Friend Function Neighbor_Count_Rating(ByRef zd As clsZWaveDevice, ByRef Count As Integer) As strNeighbor_Rating
        Dim ns As New strNeighbor_Rating
        ns.Rating = eNeighbor_Rating.Unknown
        If (zd Is Nothing) Then Return ns
        If (zd.ZWData Is Nothing) Then Return ns

        ' The bitmap needs 29 bytes (29 x 8 = 232 node bits). A missing or shorter cache is
        ' refetched from the controller, timestamped and saved to the database. Errors from the
        ' fetch and the save are ignored, and the length check below then returns Unknown.
        If (zd.ZWRoot.Neighbor_Info Is Nothing) OrElse (zd.ZWRoot.Neighbor_Info.Length < 29) Then
            Try
                Dim b() As Byte = zd.API.GetRoutingInfo(zd.Node_ID, True, True, False)
                If (b IsNot Nothing) AndAlso (b.Length > 28) Then
                    zd.ZWRoot.Neighbor_Info = b
                    zd.ZWRoot.Neighbor_Info_Updated = DateTime.Now
                    Try
                        Database_Utils.DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                    Catch ex1 As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try
        End If

        If zd.ZWRoot.Neighbor_Info Is Nothing Then Return ns
        If (zd.ZWRoot.Neighbor_Info.Length < 29) Then Return ns

        Dim bcount As Integer = 0
        Dim NodeID As Integer = 0
        Dim sum As Integer = 0
        Dim nw As clsZWNetwork_V3dot0 = Nothing

        Try
            nw = Globals.DM.Network_Get_30(zd.HomeID)
        Catch nwex As Exception
            nw = Nothing

        End Try

        ' A result of -1 means the interface count could not be made. In that case the whole
        ' network's node count is used when the network is known.
        sum = GetInterfaceZWAPICount(nw, zd.Node_ID)
        If (sum = -1) AndAlso (nw IsNot Nothing) Then sum = nw.NodeCount

        Try
            ' If nw is Nothing, or sum does not fit in a Byte (for example -1), the exception is
            ' swallowed and that field keeps its default value.
            ns.NetNodes = nw.NodeCount
        Catch
        End Try

        Try
            ns.NetNodesSameIF = CByte(sum)
        Catch
        End Try

        ' With no nodes to compare against, the result stays Unknown and Count is not set.
        If (sum < 1) Then Return ns
        Dim NCount As Double = CDbl(0)

        Try
            For x As Integer = 0 To 28
                For y As Integer = 0 To 7
                    ' Bit y of byte x stands for node x*8+y+1. For example, byte 3 with mask &H4
                    ' is node 27, and byte 0 with mask &H1 is node 1. The device's own bit is
                    ' skipped.
                    NodeID = (x * 8) + (y + 1)
                    If (NodeID = zd.Node_ID) Then Continue For
                    Select Case y
                        Case 0
                            If (zd.ZWRoot.Neighbor_Info(x) And &H1) Then
                                bcount += 1
                            End If
                        Case 1
                            If (zd.ZWRoot.Neighbor_Info(x) And &H2) Then
                                bcount += 1
                            End If
                        Case 2
                            If (zd.ZWRoot.Neighbor_Info(x) And &H4) Then
                                bcount += 1
                            End If
                        Case 3
                            If (zd.ZWRoot.Neighbor_Info(x) And &H8) Then
                                bcount += 1
                            End If
                        Case 4
                            If (zd.ZWRoot.Neighbor_Info(x) And &H10) Then
                                bcount += 1
                            End If
                        Case 5
                            If (zd.ZWRoot.Neighbor_Info(x) And &H20) Then
                                bcount += 1
                            End If
                        Case 6
                            If (zd.ZWRoot.Neighbor_Info(x) And &H40) Then
                                bcount += 1
                            End If
                        Case 7
                            If (zd.ZWRoot.Neighbor_Info(x) And &H80) Then
                                bcount += 1
                            End If
                    End Select
                Next
            Next

            Count = bcount

            Try
                ns.Neighbors = CByte(bcount)
            Catch ex As Exception
            End Try

            ' Zero neighbors is rated Poor whatever the node count.
            If (bcount < 1) Then
                ns.Rating = eNeighbor_Rating.Poor
                Return ns
            End If

            ' The ratio is capped at 1 when more neighbors are seen than nodes counted on the
            ' interface.
            If (bcount > sum) Then
                NCount = CDbl(1)
            Else
                NCount = CDbl(bcount) / CDbl(sum)
            End If

            ' Thresholds: under 0.2 is Poor, under 0.45 is Acceptable, and anything else is
            ' Excellent. Examples against 20 nodes: 3 neighbors (0.15) is Poor, 6 (0.3) is
            ' Acceptable and 9 (0.45) is Excellent.
            Select Case NCount
                Case Is < 0.2
                    ns.Rating = eNeighbor_Rating.Poor
                    Return ns
                Case Is < 0.45
                    ns.Rating = eNeighbor_Rating.Acceptable
                    Return ns
                Case Else
                    ns.Rating = eNeighbor_Rating.Excellent
                    Return ns
            End Select

        Catch ex As Exception
            LogError("Exception calculating node neighbor rating for " & DeviceName(zd.dvRef) & ": " & ex.Message)
            ns.Rating = eNeighbor_Rating.Unknown
            Return ns
        End Try
    End Function

    ''' <summary>
    ''' Net.Item gives, per node, a controller node id; the values 0 and 254 are treated as the main
    ''' controller. The function counts existing nodes 1-232 whose value resolves to the same
    ''' controller as NodeID. It returns -1 for an invalid node, a null network, a missing gZWave or
    ''' ZWMain, or any exception.
    ''' </summary>
    Friend Function GetInterfaceZWAPICount(ByRef Net As clsZWNetwork_V3dot0, ByVal NodeID As Byte) As Integer
        If (ZWave_Utils.InvalidNode(NodeID)) Then Return -1
        If Net Is Nothing Then Return -1

        Dim sum As Integer = 0
        Dim MNodeID As Byte
        Dim CurrID As Byte
        Dim IfaceMainNodeID As Byte
        Dim TheRoot As clsZWaveRoot_3dot0 = Nothing

        Try
            MNodeID = Net.Item(NodeID)
            If (MNodeID = 254) Then MNodeID = CByte(0)
            If (Net.gZWave Is Nothing) Then
                Return -1
            End If

            If (Net.gZWave.ZWMain Is Nothing) Then
                Return -1
            End If
            IfaceMainNodeID = Net.gZWave.ZWMain.CTRL_Node
            ' Example: main controller node 1, and the target's value is 254, which becomes 0 and
            ' then 1. Nodes with values 1, 0 or 254 are then counted. A target mapped to node 5
            ' counts only nodes whose value is 5, because 1 does not equal 5.
            If (MNodeID = 0) Then
                MNodeID = Net.gZWave.ZWMain.CTRL_Node
            End If
            For CurrID = 1 To 232
                ' A node whose root record is missing or throws when read is skipped, not counted.
                Try
                    If (Net.ZWRoot(CurrID) Is Nothing) Then Continue For
                    If (Net.ZWRoot(CurrID).Exists = False) Then Continue For
                Catch ex As Exception
                    Continue For
                End Try
                If (Net.Item(CurrID) = MNodeID) Then
                    sum += 1
                ElseIf (Net.Item(CurrID) = 0) AndAlso (IfaceMainNodeID = MNodeID) Then
                    sum += 1
                ElseIf (Net.Item(CurrID) = 254) AndAlso (IfaceMainNodeID = MNodeID) Then
                    sum += 1
                End If

            Next
        Catch ex As Exception
            Return -1
        End Try

        Return sum

    End Function


    ''' <summary>
    ''' Returns one entry per interface that failed, plus entries for a timeout or an outer
    ''' exception; an empty list means no failure was found. The whole run holds StartingAPILock,
    ''' and each start blocks until its API signals completion. Settings are reloaded first, and
    ''' errors in that reload are ignored.
    ''' </summary>
    Friend Function InitInterfaces(ByVal ReInitAll As Boolean) As List(Of InterfaceInitFailure)
        Dim ret As New List(Of InterfaceInitFailure)
        Dim ifc As Interface_INI_Data = Nothing
        Dim fail As InterfaceInitFailure = Nothing
        Dim clobj As clsZWDataManager.clsZWStuff = Nothing

        SyncLock Globals.StartingAPILock
            Try
                RestoreInterfaceSettings()
            Catch ex As Exception

            End Try

            If (HSPI.gInterfaceSettings Is Nothing) Then Return ret
            If (HSPI.gInterfaceSettings.Count < 1) Then Return ret

            ifc = Nothing
            clobj = Nothing

            'If the startup of an API is in progress, which should only happen when configuration of a new interface ala adding a new zwave interface 
            'one interface at a time, wait up to twenty seconds for it to finish. 
            'This is needed because two or more interfaces could be initializing at the same time and the waits will be handled on hs3 startup (RestoreInterfaceSettings)
            If Globals.StartingAPI Then
                ' Polls every 100 ms. After 20 seconds the check below gives up with a single failure
                ' that has no ISet. StartingAPILock, held here as by InitSingleInterface, keeps the
                ' starts apart, so the flag is found clear.
                Dim sw As New Stopwatch
                sw.Start()
                Do
                    DoWait(100)
                Loop Until Not (Globals.StartingAPI) Or (sw.Elapsed.TotalSeconds > 20)
            End If

            If Globals.StartingAPI Then
                fail = New InterfaceInitFailure
                fail.Result = "Error, timeout in InitInterfaces waiting for another Z-Wave API to initialize."
                ret.Add(fail)
                Return ret
            End If

            Try
                For idx As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    ifc = DirectCast(HSPI.gInterfaceSettings.GetByIndex(idx), Interface_INI_Data)
                    If (ifc Is Nothing) Then Continue For
                    If (ifc.Disabled = True) Then Continue For
                    ' A missing API object is created with default arguments. If creation fails, a
                    ' failure naming this interface is recorded and the next interface is tried.
                    If (ifc.API Is Nothing) Then
                        Try
                            ifc.API = New ZWaveAPI(0, Nothing)
                        Catch ex As Exception
                            LogError("New ZWaveAPI=" & ex.Message)
                            ifc.API = Nothing
                        End Try

                        If (ifc.API Is Nothing) Then
                            fail = New InterfaceInitFailure
                            fail.ISet = ifc
                            fail.Result = "The Z-Wave API is NOTHING"
                            ret.Add(fail)
                            Continue For
                        End If
                    End If

                    ' An API whose InitCOM is True is left running unless ReInitAll is set. With
                    ' ReInitAll set, it is shut down (errors ignored) and started again.
                    If (ifc.API.InitCOM = True) Then
                        If (ReInitAll = False) Then Continue For
                        LogWarning("Z-Wave Interface " & ifc.FriendlyName & " (Node " & ifc.Node.ToString & ") on Network " & HomeIDRawToString(ifc.HomeIDRaw) & " was initialized and is being RE-initialized.")
                        Try
                            ifc.API.ShutDown_ZWaveAPI()
                        Catch ex As Exception

                        End Try

                    End If

                    fail = New InterfaceInitFailure
                    fail.ISet = ifc
                    ' Connection details are copied from the saved settings onto the API before
                    ' Init_ZWaveAPI reads them.
                    ifc.API.gIPAddress = ifc.IPAddress
                    ifc.API.gEthernetPort = ifc.Port
                    ifc.API.gCOMPort = ifc.COMPort
                    ifc.API.gInterface = ifc.IFace
                    ifc.API.gFriendlyName = ifc.FriendlyName

                    ifc.API.PortInitStatus = ""

                    ' The flag is set for each interface and cleared after each one. The outer
                    ' clear below also covers an exception that leaves the loop early.
                    Globals.StartingAPI = True
                    '''' CRITICAL
                    'NOTHING BELOW THIS POINT IN THIS LOOP SHOULD BE "CRITICAL" AND HAVE A VARIABLE FAILURE AFFECT THE REMAINING LOOPS
                    'ANY FUNCTION USED IN THIS LOOP SHOULD HAVE ITS OWN SAFETY MEASURES, DO NOT THROW UNCAUGHT EXCEPTIONS OR MODIFY 
                    'VARIABLES SHARED BY OTHER INTERFACES IN THIS LOOP
                    Try
                        ' Init_ZWaveAPI returns a status text in which empty or whitespace means
                        ' success. InitProcDone is then awaited with no timeout. A Nothing result
                        ' becomes "Init Status Unknown" and is reported as a failure.
                        fail.Result = ifc.API.Init_ZWaveAPI()
                        ifc.API.InitProcDone.WaitOne()
                    Catch ex As Exception
                        fail.Result = "Exception in Initialization: " & ex.Message
                    End Try

                    If (fail.Result Is Nothing) Then
                        fail.Result = "Init Status Unknown"
                    End If

                    Try
                        If (String.IsNullOrEmpty(fail.Result.Trim)) Then
                            ' On success, the controller's HomeID and node are written back into
                            ' the settings. If the HomeID is not valid, nothing is registered or
                            ' saved, and no failure is reported.
                            ifc.HomeIDRaw = ifc.API.CTRL_HomeIDRaw
                            ifc.Node = ifc.API.CTRL_Node

                            If (ifc.ValidHomeID = True) Then

                                Dim nt As clsZWNetwork_V3dot0 = Nothing

                                Try
                                    nt = Globals.DM.Network_Get(ifc.HomeIDRaw)
                                Catch ex As Exception
                                    nt = Nothing
                                End Try

                                ' The network record and its interface store are created on first
                                ' use.
                                If (nt Is Nothing) Then
                                    Globals.DM.Network_Add_New(ifc.HomeIDRaw)
                                    Try
                                        nt = Globals.DM.Network_Get(ifc.HomeIDRaw)
                                    Catch ex As Exception
                                        nt = Nothing
                                    End Try
                                End If

                                If (nt IsNot Nothing) Then

                                    clobj = Nothing
                                    Try
                                        clobj = Globals.DM.IFStuff_Get(nt.HomeID)
                                    Catch ex As Exception
                                        'ignore
                                        clobj = Nothing
                                    End Try
                                    If (clobj Is Nothing) Then
                                        Globals.DM.IFStuff_Create(nt.HomeID)
                                        clobj = Globals.DM.IFStuff_Get(nt.HomeID)
                                    End If

                                    If (clobj IsNot Nothing) Then
                                        ' Main-interface choice: if the API is not fully
                                        ' initialized, the saved IsMain decides. If it is fully
                                        ' initialized, an installer controller follows IsMain, and
                                        ' a ZW050x chip is made main when it is SUC, SIS or
                                        ' primary. Any other chip is not added to the store at
                                        ' all.
                                        If (ifc.API Is Nothing) OrElse (ifc.API.InitFull = False) Then
                                            If (ifc.IsMain) Then
                                                clobj.IFace_Add(ifc.API, True)
                                            Else
                                                clobj.IFace_Add(ifc.API)
                                            End If
                                        Else
                                            If ifc.API.CTRL_IsInstaller Then
                                                If (ifc.IsMain) Then
                                                    clobj.IFace_Add(ifc.API, True)
                                                Else
                                                    clobj.IFace_Add(ifc.API)
                                                End If
                                            ElseIf (ifc.API.CTRL_ChipType = ChipTypes.ZW050x) Then
                                                If ifc.API.CTRL_IsSUCorSISorPrimary Then
                                                    clobj.IFace_Add(ifc.API, True)
                                                Else
                                                    clobj.IFace_Add(ifc.API)
                                                End If
                                            End If
                                        End If

                                        ' Init_clsZWave runs once for each interface registered on
                                        ' that network, not once per network.
                                        If clobj.gZWave IsNot Nothing Then
                                            clobj.gZWave.Init_clsZWave()
                                        End If
                                    Else
                                        fail.Result = "Internal error initializing Z-Wave class object and interface storage."
                                    End If

                                End If

                                'save the interface
                                Try
                                    ' The entry is re-keyed by trimmed upper-case Unique by
                                    ' removing and then adding it, and errors from either step are
                                    ' ignored. SaveSettings then rewrites the full INI, options
                                    ' included, once for every interface that started with a valid
                                    ' HomeID.
                                    HSPI.gInterfaceSettings.Remove(ifc.Unique.Trim.ToUpper)
                                Catch ex As Exception

                                End Try

                                Try
                                    HSPI.gInterfaceSettings.Add(ifc.Unique.Trim.ToUpper, ifc)
                                Catch ex As Exception

                                End Try

                                SaveSettings()

                            End If
                        Else
                            ret.Add(fail)
                        End If
                    Catch ex As Exception
                        fail.Result = "Exception initializing interfaces AFTER API Init: " & ex.Message
                        ret.Add(fail)
                    End Try

                    Globals.StartingAPI = False
                Next
            Catch ex As Exception
                fail = New InterfaceInitFailure
                fail.Result = "Exception in InitInterfaces: " & ex.Message
                ret.Add(fail)
            End Try

            Globals.StartingAPI = False
        End SyncLock

        Return ret

    End Function


    ''' <summary>
    ''' Downloads a tab-separated list of name=value pairs and returns the value of the first pair
    ''' whose name matches ZNETName, ignoring case and spaces. When ZNETName is "auto", it returns
    ''' the first pair of any name. A failed download, no match or a null name returns "".
    ''' </summary>
    Private Function GetZNETIPFromFind(ByVal ZNETName As String) As String
        Dim WC As New WebClient
        Dim pdata() As Byte
        Dim ZIP As String = ""
        Try
            pdata = WC.DownloadData("http://locator.example/lookup/iplist.aspx")
            If (pdata IsNot Nothing) Then
                ' The bytes are decoded as ASCII. StripHTML with False also removes CR and LF, so
                ' only tabs separate the entries.
                ZIP = Encoding.ASCII.GetString(pdata)
                ZIP = StripHTML(ZIP, False)
            End If
        Catch ex As Exception

        End Try
        ' The exception from the download is caught above, so the WebClient is disposed on both
        ' the success and the failure paths.
        WC.Dispose()

        Try
            Dim TArr() As String = ZIP.Split(ControlChars.Tab)
            Dim l1 As Integer = TArr.Count - 1
            For X As Integer = 0 To l1
                If (TArr(X).Contains("=")) Then
                    If (TArr(X).Trim.Split("="c)(0).ToLower = ZNETName.Trim.ToLower) Or ZNETName.Trim.ToLower = "auto" Then
                        ' Only the text between the first and second "=" is returned, untrimmed.
                        ' For example, "a=b=c" gives "b".
                        Return TArr(X).Split("="c)(1)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Removes tags, &amp;nbsp; and, unless LeaveVBCrLF is set, all CR/LF characters. An empty input returns "", and if the
    ''' regex throws, the input is returned unchanged.
    ''' </summary>
    Public Function StripHTML(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String
        If StringIsNullOrEmpty(retbuf) Then Return ""

        Dim Result As String = ""
        Try
            ' Removes each "<...>" span that contains no inner angle bracket. For example,
            ' "<b>x</b>" becomes "x", while a lone "<" stays.
            Result = Regex.Replace(retbuf, "<[^<>]+>", "")
            Result = Result.Replace("&nbsp;", "")
            If Not LeaveVBCrLF Then
                Result = Result.Replace(vbCrLf, "")
                Result = Result.Replace(vbCr, "")
                Result = Result.Replace(vbLf, "")
            End If
            Return Result
        Catch ex As Exception
            Return retbuf
        End Try
    End Function

#End Region

End Module
End Namespace
