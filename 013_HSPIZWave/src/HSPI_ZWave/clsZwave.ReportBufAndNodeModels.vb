' Groups target nodes by the controller interface that reaches them, waits for and takes matching
' inbound reports from a shared report buffer, answers role questions about a node (controller,
' listener, FLiRS), and recognises particular device models from their manufacturer, product type
' and product ID. GetReportBuf is the waiting side: it polls report_buf under report_buf_lock and
' hands each live entry to GetReportBuf_Match, which copies out the first match. That entry is
' then cleared, so one report satisfies one waiter. The model predicates mostly come in pairs, one
' for a clsZWaveDevice and one for a clsDevicesInfo record, and some accept ranges that overlap
' with others.
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Reflection
Imports HomeSeerAPI
Imports System.Web
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave


Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Based on knowledge of which nodes can talk with which, return a list of nodes and ZWAPI pointers
    ''' allowing up to two ZWAPI pointers to be returned.  Only to be called interally from HSPI level
    ''' calling programs, does not deal with timeouts and non-responses.
    ''' </summary>
    ''' <param name="NodeList">Input list of nodes</param>
    ''' <returns>Array type ZW_ConstantsEnums.ZWAPINodes.  </returns>
    ''' <remarks></remarks>
    Friend Function MatchNodesToZWAPI(ByVal NodeList() As Byte) As ZW_ConstantsEnums.ZWAPINodes()

        Dim iNC As Boolean
        Dim nmap As ZWaveAPI

        ' With no list at all, the caller still gets one group, bound to ZWMain with an empty node
        ' list, so callers can index element 0 without a null check.
        If NodeList Is Nothing Then
            Dim FirstButSecond1() As ZW_ConstantsEnums.ZWAPINodes = New ZW_ConstantsEnums.ZWAPINodes(0) {}
            FirstButSecond1(0) = New ZW_ConstantsEnums.ZWAPINodes
            FirstButSecond1(0).ZWAPI = ZWMain
            FirstButSecond1(0).colNodes = New List(Of Byte)
            Return FirstButSecond1
        End If

        iNC = False
        ' With fewer than two interfaces there is nothing to choose between, so every valid node
        ' goes to ZWMain without asking GetInterfaceZWAPI.
        If IFace_Count() < 2 Then
            iNC = True
        End If

        If iNC Then
            Dim FirstButSecond(0) As ZW_ConstantsEnums.ZWAPINodes
            FirstButSecond(0) = New ZW_ConstantsEnums.ZWAPINodes
            FirstButSecond(0).ZWAPI = ZWMain
            FirstButSecond(0).colNodes = New List(Of Byte)
            ' Invalid node IDs are dropped silently here and in the multi-interface loop below, so
            ' the output can hold fewer nodes than the input. Duplicate IDs are kept.
            For Each nde As Byte In NodeList
                If (ZWave_Utils.ValidNode(nde)) Then
                    FirstButSecond(0).colNodes.Add(nde)
                End If
            Next

            Return FirstButSecond
        End If

        ' Builds one group per distinct interface, in the order each interface first appears.
        ' Example: nodes {3,7,9}, with 3 and 9 on interface A and 7 on B, give
        ' [{A,[3,9]},{B,[7]}].
        Dim colOutput As New List(Of ZW_ConstantsEnums.ZWAPINodes)
        Dim OI As ZW_ConstantsEnums.ZWAPINodes
        Dim Found As Boolean = False

        For Each nde As Byte In NodeList
            If (ZWave_Utils.ValidNode(nde)) Then
                nmap = Nothing
                ' A node whose interface lookup throws or returns Nothing is left out of every
                ' group rather than falling back to ZWMain.
                Try
                    nmap = GetInterfaceZWAPI(nde)
                Catch ex As Exception
                    nmap = Nothing
                End Try
                If nmap IsNot Nothing Then
                    If colOutput.Count = 0 Then
                        OI = New ZW_ConstantsEnums.ZWAPINodes
                        OI.ZWAPI = nmap
                        OI.colNodes = New List(Of Byte)
                        OI.colNodes.Add(nde)
                        colOutput.Add(OI)
                    Else
                        Found = False
                        ' Interfaces are compared with Equals against each existing group, and a
                        ' node joins the group whose interface matches. A new group is opened only
                        ' when none does.
                        For Each [iN] As ZW_ConstantsEnums.ZWAPINodes In colOutput
                            If [iN].ZWAPI IsNot Nothing Then
                                If [iN].ZWAPI.Equals(nmap) Then
                                    Found = True
                                    If [iN].colNodes Is Nothing Then [iN].colNodes = New List(Of Byte)
                                    [iN].colNodes.Add(nde)
                                End If
                            End If
                        Next
                        If Not Found Then
                            OI = New ZW_ConstantsEnums.ZWAPINodes
                            OI.ZWAPI = nmap
                            OI.colNodes = New List(Of Byte)
                            OI.colNodes.Add(nde)
                            colOutput.Add(OI)
                        End If
                    End If
                End If
            End If
        Next

        Return colOutput.ToArray

    End Function

    ''' <summary>
    ''' In GetReportBuf_Match, 6 and 13 are treated as interchangeable in the first MoreMatch
    ''' position, and a leading 6 or 13 enables the skip of the third MoreMatch byte for function
    ''' &amp;H60.
    ''' </summary>
    Private Shared Function OneOfThem(ByVal bte As Byte) As Boolean
        Return bte = 6 Or bte = 13
    End Function

    ''' <param name="MoreMatch">This is used to perform quicker matching on inbound reports.  We will match the incoming reports buffer one byte
    ''' at a time against the bytes in this array.  If we start with the first byte of the ZWaveAPI report, then this array cannot contain the 
    ''' function_id, since in looping, we lose track of exactly where in the ZWaveAPI report we can expect the first byte to be.
    ''' </param>
    Friend Function GetReportBuf(nodeid As Byte, function_id As Byte, MoreMatch() As Byte,
                                 Optional ByVal SentSecure As Boolean = False) As Byte()
        ' The wait limit in milliseconds depends on network size for normal sends: 400 ms per
        ' node, clamped to 5000..30000. Examples: 20 nodes give 8000, 5 nodes give 2000 raised to
        ' 5000, and 100 nodes give 40000 cut to 30000. A secure send starts at 10000 and the
        ' 10000..40000 clamp leaves it there, so it always waits 10000 ms.
        Dim secs As Integer
        Dim NN As Integer = GetNumberOfNodes()
        Dim i As ReportData
        Dim j As Integer
        Dim tmst2 As String
        Dim sw As New Stopwatch()
        Dim buf() As Byte
        Dim rd As ReportData
        Dim de As System.Collections.IDictionaryEnumerator = Nothing
        Dim de1 As DictionaryEntry = Nothing

        If SentSecure Then
            secs = 10000
        Else
            secs = (NN * 400)
        End If

        If SentSecure Then
            If secs > 40000 Then secs = 40000
            If secs < 10000 Then secs = 10000
        Else
            If secs > 30000 Then secs = 30000
            If secs < 5000 Then secs = 5000
        End If

        If gDebugLog Then LogDebug("ENTERING GetReportBuf which has " & ReportBufSize.ToString & " entries, for node=" & nodeid.ToString & ", Func=" & function_id.ToString & IIf(MoreMatch IsNot Nothing, ", MM=" & ZWaveAPI.Debug_Frame(MoreMatch), "") & ", Secure=" & SentSecure.ToString, Nothing, "")

        ' The stopwatch measures the whole polling loop, so the limit covers all passes together,
        ' including the 10 ms waits between them.
        sw.Start()
        Try
            Do
                WakeUpProcessing_Start()

                ' The lock is held for one full scan of the buffer and released before DoWait, so
                ' producers can add reports between passes. Returning from inside SyncLock still
                ' releases it.
                SyncLock report_buf_lock
                    For j = 0 To report_buf.Count - 1
                        i = report_buf(j)
                        If i Is Nothing Then Continue For

                        ' Entries older than 20 seconds are cleared whether or not they would
                        ' match, so stale replies cannot satisfy a later request.
                        If DateTime.Now.Subtract(i.ReportTime).TotalSeconds > 20 Then
                            report_buf(j) = Nothing
                            Continue For
                        End If

                        buf = Nothing
                        ' The first matching entry in buffer order wins. Clearing its slot
                        ' consumes it, so a second caller waiting for the same pattern needs a
                        ' second report.
                        If GetReportBuf_Match(nodeid, function_id, MoreMatch, SentSecure, i, buf) Then
                            Try
                                report_buf(j) = Nothing
                            Catch ex As Exception

                            End Try
                            Return buf
                        End If
                    Next

                End SyncLock
                DoWait(10)
            Loop Until sw.ElapsedMilliseconds >= secs

            If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITHOUT a data frame because SW=" & sw.ElapsedMilliseconds.ToString & "ms > " & secs.ToString & "ms.", Nothing, "")

        Catch ex As Exception
            LogWarning("Processing Z-Wave response(A) on " & Erl().ToString & ": " & ex.Message, Nothing, "")
        End Try
        ' Nothing is returned both on timeout and when an exception ends the loop early. Callers
        ' cannot tell the two apart from the result.
        Return Nothing
    End Function


    ''' <summary>
    ''' With nodeid = 0 the report's node is ignored and only the function (plus MoreMatch) has to
    ''' agree. With a nonzero nodeid the node must agree, and function_id = 0 then accepts any
    ''' function from that node. Only buf is written. On success it receives a copy of ReportBuffer
    ''' one element longer than the source, because ReDim takes an upper bound, so the extra last
    ''' byte is zero.
    ''' </summary>
    Public Function GetReportBuf_Match(ByRef nodeid As Byte, ByRef function_id As Byte, ByRef MoreMatch() As Byte,
                                       ByRef SentSecure As Boolean,
                                       ByRef rd As ReportData, ByRef buf() As Byte) As Boolean

        Dim ok_match As Boolean = False
        Dim skip_third As Boolean = False

        Try
            If nodeid = 0 Then

                If rd.ReportFunction = function_id Then
                    ' A missing or empty MoreMatch means the function match alone is enough.
                    If MoreMatch Is Nothing Then
                        ReDim buf(rd.ReportBuffer.Length)
                        rd.ReportBuffer.CopyTo(buf, 0)
                        If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")
                        Return True
                    Else
                        If MoreMatch.Length < 1 Then
                            ReDim buf(rd.ReportBuffer.Length)
                            rd.ReportBuffer.CopyTo(buf, 0)
                            If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")
                            Return True
                        End If
                        ok_match = True
                        'Confirm additional parameters
                        If MoreMatch.Length > 3 Then
                            If function_id = &H60 Then
                                If OneOfThem(MoreMatch(0)) Then
                                    skip_third = True
                                End If
                            End If
                        End If

                        ' MoreMatch(n) is compared with ReportBuffer(n + 1), so the report's first
                        ' byte is never checked here. Positions past the end of ReportBuffer are
                        ' not compared and count as agreeing, so a short report can still match a
                        ' long pattern. Example for function &H60 and MoreMatch {6,a,b,c}:
                        ' ReportBuffer(1) must be 6 or 13, ReportBuffer(2) must be a, index 2 is
                        ' skipped, and ReportBuffer(4) must be c.
                        For n = 0 To MoreMatch.Length - 1
                            If n = 2 And skip_third Then Continue For
                            If n + 1 <= rd.ReportBuffer.Length - 1 Then
                                If MoreMatch(n) <> rd.ReportBuffer(n + 1) Then
                                    If n = 0 And OneOfThem(MoreMatch(n)) And OneOfThem(rd.ReportBuffer(n + 1)) Then
                                        'This would be ok Node 16 report includes both CC and Command class
                                    Else
                                        ok_match = False
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If ok_match Then
                            ReDim buf(rd.ReportBuffer.Length)
                            rd.ReportBuffer.CopyTo(buf, 0)
                            If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.", Nothing, "")
                            Return True
                        End If
                    End If
                End If
            Else
                ' This branch applies the same function and MoreMatch rules as the nodeid = 0
                ' branch, but only to reports from the requested node.
                If rd.ReportNode = nodeid Then
                    If function_id = 0 Then
                        ReDim buf(rd.ReportBuffer.Length)
                        rd.ReportBuffer.CopyTo(buf, 0)
                        If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by NODE" & IIf(function_id > 0, " and FUNCTION.", "."), Nothing, "")
                        Return True
                    Else
                        If function_id = rd.ReportFunction Then
                            If MoreMatch Is Nothing Then
                                ReDim buf(rd.ReportBuffer.Length)
                                rd.ReportBuffer.CopyTo(buf, 0)
                                If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")
                                Return True
                            Else
                                If MoreMatch.Length < 1 Then
                                    ReDim buf(rd.ReportBuffer.Length)
                                    rd.ReportBuffer.CopyTo(buf, 0)
                                    If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by FUNCTION.", Nothing, "")
                                    Return True
                                End If
                                ok_match = True
                                'Confirm additional parameters

                                If MoreMatch.Length > 3 Then
                                    If function_id = &H60 Then
                                        If OneOfThem(MoreMatch(0)) Then
                                            skip_third = True
                                        End If
                                    End If
                                End If

                                For n = 0 To MoreMatch.Length - 1
                                    If n = 2 And skip_third Then Continue For
                                    If n + 1 <= rd.ReportBuffer.Length - 1 Then
                                        If MoreMatch(n) <> rd.ReportBuffer(n + 1) Then
                                            If n = 0 And OneOfThem(MoreMatch(n)) And OneOfThem(rd.ReportBuffer(n + 1)) Then
                                                'This would be ok Node 16 report includes both CC and Command class
                                            Else
                                                ok_match = False
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                                If ok_match Then
                                    ReDim buf(rd.ReportBuffer.Length)
                                    rd.ReportBuffer.CopyTo(buf, 0)
                                    If gDebugLog Then LogDebug(" LEAVING GetReportBuf which has " & ReportBufSize.ToString & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.", Nothing, "")
                                    Return True
                                End If
                            End If
                        End If
                    End If

                End If

            End If

            Return False
        Catch ex As Exception
            If gDebugLog Then LogDebug("ERROR: Exception in GetReportBuf Match Proc: " & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verify the the passed in node is a Z-Wave controller interface ID
    ''' </summary>
    ''' <param name="NodeID">Z-Wave NodeID to a put a check in as.  Usually the nodeid parameter of SendZWaveControllerCommand.</param>
    ''' <returns>True if the node is that of controller, False if not.</returns>
    ''' <remarks>Allows general diagnositc visiblity into the zwave module.
    ''' </remarks>
    Friend Function IsControllerInterface(ByVal NodeID As Byte) As Boolean
        ' Checks the node against each interface's own controller node ID. Interfaces that come
        ' back Nothing are skipped.
        If InvalidNode(NodeID) Then Return False
        Dim Z As ZWaveAPI = Nothing
        For i As Integer = 0 To IFace_Count_MinusOne()
            Z = IFace_Get_ByIndex(i)
            If Z Is Nothing Then Continue For
            If Z.CTRL_Node = NodeID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Verify the the passed in zd is a Z-Wave listener.  Listeners are sort-of Z-Wave mains powered devices, they can listen to other nodes, 
    ''' sent reports, etc.
    ''' </summary>
    ''' <param name="zd">clsZWaveDevice instance to check.</param>
    ''' <returns>True if the ZWaveAPI is listening and is mains powered, False if not.</returns>
    ''' <remarks>Allows general diagnositc visiblity into the zwave module.
    ''' </remarks>
    Friend Function IsListener(ByRef zd As clsZWaveDevice) As Boolean
        Return ZWave_Utils.IsListener(zd)
    End Function

    ''' <summary>
    ''' Verify the the passed in nodeid is a Z-Wave listener.  Listeners are sort-of Z-Wave mains powered devices, they can listen to other nodes, 
    ''' sent reports, etc.
    ''' </summary>
    ''' <param name="NodeID">Z-Wave NodeID of the candidate for verification.</param>
    ''' <returns>True if the ZWaveAPI is listening and is mains powered, False if not.</returns>
    ''' <remarks>Allows general diagnositc visiblity into the zwave module.
    ''' </remarks>
    Friend Function IsListener(ByVal NodeID As Byte) As Boolean
        ' Listening data is read from the interface that holds this node's local root, when the
        ' node's root device and its API have one. Otherwise it comes from ZWMain. A lookup that
        ' throws is treated like a missing device.
        If InvalidNode(NodeID) Then Return False
        Dim zd As clsZWaveDevice = Nothing
        Try
            zd = Find_Root_Device_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            zd = Nothing
        End Try
        Dim LocalRoot As Boolean
        If zd IsNot Nothing Then
            If zd.ZWData IsNot Nothing Then
                If zd.API(Nothing) IsNot Nothing Then
                    LocalRoot = zd.API(Nothing).LocalRoot(NodeID) IsNot Nothing
                Else
                    LocalRoot = False
                End If
            Else
                LocalRoot = False
            End If
        Else
            LocalRoot = False
        End If
        If LocalRoot Then
            If zd.API(Nothing).LocalRoot(NodeID) Is Nothing Then Return False
            ' On the device's own interface, a root flagged IgnorantNonListener is reported as not
            ' listening whatever IsListening says.
            If zd.ZWRoot.IgnorantNonListener Then Return False
            If Not zd.API(Nothing).IsListening(NodeID) Then Return False
        Else
            If ZWMain.LocalRoot(NodeID) Is Nothing Then Return False
            If Not ZWMain.IsListening(NodeID) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Verify the the passed in zd runs FLiRS.
    ''' </summary>
    ''' <param name="zd">clsZWaveDevice instance to check.</param>
    ''' <returns>True if the ZWaveAPI is running FLiRS, False if not.</returns>
    ''' <remarks>Allows general diagnositc visiblity into the zwave module.
    ''' </remarks>
    Friend Function IsFLiRS(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot Is Nothing Then Return False
        ' True when bit &H40 or bit &H20 of the root's Security byte is set. Example: &H60 or &H20
        ' gives True, &H10 gives False.
        If (zd.ZWRoot.Security And &H40) = &H40 Then Return True
        If (zd.ZWRoot.Security And &H20) = &H20 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Verify the the passed in NodeID runs FLiRS.
    ''' </summary>
    ''' <param name="NodeID">NodeID of Z-Wave device to check.</param>
    ''' <returns>True if the ZWaveAPI is running FLiRS, False if not.</returns>
    ''' <remarks>Allows general diagnositc visiblity into the zwave module.
    ''' </remarks>
    Friend Function IsFLiRS(ByVal NodeID As Byte) As Boolean
        If InvalidNode(NodeID) Then Return False
        ' Same bit test as the device overload, but the root is looked up by node ID in the
        ' current network. A missing network or root gives False.
        Dim zNet As clsZWNetwork_V3dot0 = MyNetwork()
        If zNet Is Nothing Then Return False
        If zNet.ZWRoot(NodeID) Is Nothing Then Return False
        If (zNet.ZWRoot(NodeID).Security And &H40) = &H40 Then Return True
        If (zNet.ZWRoot(NodeID).Security And &H20) = &H20 Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Either of two manufacturer IDs is accepted with product type &amp;H6401, and the product ID
    ''' is not checked.
    ''' </summary>
    Friend Shared Function Is2GigCT100(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H9B Or zd.ZWRoot.Manufacturer_ID = &H98 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H6401 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function Is2GigCT30(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H9B Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H1 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsHomeSeerWaterValve(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        ' The HomeSeer predicates here all require manufacturer &HC and tell the models apart by
        ' the exact pair of product type and product ID.
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H3 And zd.ZWRoot.Manufacturer_Prod_ID = &H2 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsHomeSeerDimmer(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H4447 And zd.ZWRoot.Manufacturer_Prod_ID = &H3034 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsHomeSeerSwitch(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H4447 And zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsHomeSeerDWSensor(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H201 And zd.ZWRoot.Manufacturer_Prod_ID = &H8 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsAEONWaterSensor(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = &H2 And zd.ZWRoot.Manufacturer_Prod_ID = &H2D Then Return True
        Return False
    End Function

    ''' <summary>
    ''' One exact manufacturer/ID/type triple is accepted first. After that, any product ID under
    ''' manufacturer &amp;H86 with type &amp;H2 counts, so this also returns True for devices that
    ''' narrower predicates in this file single out with that same type.
    ''' </summary>
    Friend Shared Function IsAEONMultiSensor(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H16A And zd.ZWRoot.Manufacturer_Prod_ID = &H64 And zd.ZWRoot.Manufacturer_Prod_Type = &H202 Then Return True
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H2 Then Return False
        Return True
    End Function

    Friend Shared Function IsAEONWallMote(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = &H2 Or zd.ZWRoot.Manufacturer_Prod_Type = &H102 Or zd.ZWRoot.Manufacturer_Prod_Type = &H202 _
            Or zd.ZWRoot.Manufacturer_Prod_Type = &H1D02 Then
            If zd.ZWRoot.Manufacturer_Prod_ID = &H82 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same type and ID rules as the clsZWaveDevice overload, read directly from the device info
    ''' record.
    ''' </summary>
    Friend Shared Function IsAEONWallMote(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> &H86 Then Return False
        If CD.Manufacturer_Prod_Type = &H2 Or CD.Manufacturer_Prod_Type = &H102 Or CD.Manufacturer_Prod_Type = &H202 _
            Or CD.Manufacturer_Prod_Type = &H1D02 Then
            If CD.Manufacturer_Prod_ID = &H82 Then Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Mirrors the clsZWaveDevice overload without a Nothing check, so CD must not be Nothing.
    ''' </summary>
    Friend Shared Function IsAEONMultiSensor(ByRef CD As clsDevicesInfo) As Boolean
        If CD.Manufacturer_ID = &H16A And CD.Manufacturer_Prod_ID = &H64 And CD.Manufacturer_Prod_Type = &H202 Then Return True
        If CD.Manufacturer_ID <> &H86 Then Return False
        If CD.Manufacturer_Prod_Type <> &H2 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Unlike the clsZWaveDevice overload, product ID &amp;HB is not excluded here, so this also
    ''' returns True for records that IsAEONEnergyPowerStrip accepts.
    ''' </summary>
    Friend Shared Function IsAEONMicroEnergySwitch(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> &H86 Then Return False
        If CD.Manufacturer_Prod_Type <> &H3 Then Return False
        Return True
    End Function
    Friend Shared Function IsAEONMicroEnergySwitch(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H3 Then Return False
        ' Excluding product ID &HB keeps this disjoint from IsAEONEnergyPowerStrip, which accepts
        ' exactly type &H3 with ID &HB.
        If zd.ZWRoot.Manufacturer_Prod_ID = &HB Then Return False
        Return True
    End Function


    Friend Shared Function IsAEONEnergyPowerStrip(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = &H3 And zd.ZWRoot.Manufacturer_Prod_ID = &HB Then Return True
        Return False
    End Function

    Friend Shared Function IsAEONEnergyHDSwitch(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = &H103 And zd.ZWRoot.Manufacturer_Prod_ID = &H4E Then Return True
        Return False
    End Function

    Friend Shared Function IsAEONSmartSwitch6(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = &H103 And zd.ZWRoot.Manufacturer_Prod_ID = &H60 Then Return True
        Return False
    End Function

    Friend Shared Function IsAEONSmartDimmer6(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = &H103 And zd.ZWRoot.Manufacturer_Prod_ID = &H63 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Reads the IDs through CD.ZWRoot rather than the record's own Manufacturer fields, unlike the
    ''' other clsDevicesInfo overloads.
    ''' </summary>
    Friend Shared Function IsAEONSmartDimmer6(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If CD.ZWRoot.Manufacturer_Prod_Type = &H103 And CD.ZWRoot.Manufacturer_Prod_ID = &H63 Then Return True
        Return False
    End Function


    Friend Shared Function IsAEONEnergyPowerStrip(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> &H86 Then Return False
        If CD.Manufacturer_Prod_Type = &H3 And CD.Manufacturer_Prod_ID = &HB Then Return True
        Return False
    End Function

    Friend Shared Function IsZOOZPowerStripZEN20(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> &H27A Then Return False
        If CD.Manufacturer_Prod_Type = &HA000 And CD.Manufacturer_Prod_ID = &HA004 Then Return True
        Return False
    End Function

    Friend Shared Function IsAEONMicroEnergySwitchG2(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H3 Then Return False
        ' Only the four listed product IDs pass. The empty Case falls through to the version check
        ' below.
        Select Case zd.ZWRoot.Manufacturer_Prod_ID
            Case &H12, &H13, &H1A, &H1B
            Case Else
                Return False
        End Select
        'Don't check for other classes supported when creating the device originally.
        If zd.ZWData Is Nothing Then Return False
        ' A zero _ZWave value in the node version info rejects the device even when its IDs match.
        If zd.ZWRoot.Node_Version_Info._ZWave = 0 Then Return False 'May be a Z-Wave (1) device, we don't support that here.
        Return True
    End Function

    Friend Shared Function IsAEONHomeEnergyMeterG1(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H86 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H2 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_ID <> &H9 Then Return False
        Return True
    End Function

    Friend Shared Function IsAEONHomeEnergyMeterG2orG5(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        ' Two separate type/ID pairs under the same manufacturer are accepted.
        If zd.ZWRoot.Manufacturer_ID = &H86 And zd.ZWRoot.Manufacturer_Prod_Type = &H2 And zd.ZWRoot.Manufacturer_Prod_ID = &H1C Then Return True
        If zd.ZWRoot.Manufacturer_ID = &H86 And zd.ZWRoot.Manufacturer_Prod_Type = &H102 And zd.ZWRoot.Manufacturer_Prod_ID = &H5F Then Return True
        Return False
    End Function

    Friend Shared Function IsCooperSceneController(ByRef zd As clsZWaveDevice) As Boolean
        ' Any exception while inspecting the device is written to the console and treated as not a
        ' match.
        Try
            If zd Is Nothing Then Return False
            If zd.ZWRoot Is Nothing Then Return False
            If zd.ZWRoot.Manufacturer_ID = &H1A Or zd.ZWRoot.Manufacturer_ID = &H79 Then
                ' The command-class check only runs once the root reports that its class list is
                ' present, so a node that has not been interviewed yet gives False.
                If zd.ZWRoot.Classes_Present Then
                    If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then Return True
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error in IsCooperSceneController: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Instance method because it asks the current network whether the node's class list is present
    ''' before checking the class on the record.
    ''' </summary>
    Friend Function IsCooperSceneController(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H1A Or CD.Manufacturer_ID = &H79 Then
            If MyNetwork() IsNot Nothing AndAlso MyNetwork().Classes_Present(CD.Node_ID) Then
                If CD.CheckClass(CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then Return True
            End If
        End If
        Return False
    End Function

    Friend Shared Function IsDanfossANYTHING(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Manufacturer ID alone decides this one, so it is true for every device the other
        ' manufacturer-&H2 predicates accept.
        If zd.ZWRoot.Manufacturer_ID = &H2 Then Return True
        Return False
    End Function

    Friend Shared Function IsDanfossRXZ(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H8004 And zd.ZWRoot.Manufacturer_Prod_ID = &H400 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsDanfossRXZ(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H2 Then
            If CD.Manufacturer_Prod_Type = &H8004 And CD.Manufacturer_Prod_ID = &H400 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsDanfossRXZ_123(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H804 And zd.ZWRoot.Manufacturer_Prod_ID = &H2000 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsDanfossRXZ_123(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H2 Then
            If CD.Manufacturer_Prod_Type = &H804 And CD.Manufacturer_Prod_ID = &H2000 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Any product ID with type &amp;H8004 passes, which includes the &amp;H8004/&amp;H400 pair
    ''' that IsDanfossRXZ accepts. A caller that must tell them apart has to test IsDanfossRXZ
    ''' first.
    ''' </summary>
    Friend Shared Function IsDanfossRETBZ(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H8004 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsDanfossRETBZ(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H2 Then
            If CD.Manufacturer_Prod_Type = &H8004 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsAeonDSB05ZW_US(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H86 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H2 And zd.ZWRoot.Manufacturer_Prod_ID = &H5 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsAeonDSB05ZW_US(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H86 Then
            If CD.Manufacturer_Prod_Type = &H2 And CD.Manufacturer_Prod_ID = &H5 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Manufacturer &amp;H2 with product type &amp;H64 passes whatever the product ID.
    ''' </summary>
    Friend Shared Function IsDanfossRadiator(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H64 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsDanfossRadiator(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H2 Then
            If CD.Manufacturer_Prod_Type = &H64 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Instance methods that need both the type and the ID to equal &amp;H1.
    ''' </summary>
    Friend Function IsEUROtronicsStellaRadiator(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H148 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H1 AndAlso zd.ZWRoot.Manufacturer_Prod_ID = &H1 Then Return True
        End If
        Return False
    End Function

    Friend Function IsEUROtronicsStellaRadiator(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H148 Then
            If CD.Manufacturer_Prod_Type = &H1 AndAlso CD.Manufacturer_Prod_ID = &H1 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Manufacturer and product type must both match, and then either of the two product IDs is
    ''' accepted.
    ''' </summary>
    Friend Shared Function IsEvolveThermostat(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H113 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H4556 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_ID = &H5434 Then Return True
        If zd.ZWRoot.Manufacturer_Prod_ID = &H5435 Then Return True
        Return False
    End Function

End Class
End Namespace
