Imports System.Data.SQLite
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Friend Class ZWDatabase
    ''' <summary>
    ''' Returns False and leaves zNet Nothing when the homeid column is missing or is not exactly 8
    ''' characters, or when an exception escapes the per-column handlers. Returns True even if every
    ''' other column fails to deserialize. Those failures are logged or skipped, so zNet may be only
    ''' partly filled.
    ''' </summary>
    Private Function SQLReader_ZWNetwork(ByRef zNet As clsZWNetwork_V3dot0, ByRef SQLreader As SQLiteDataReader) As Boolean
        ' Everything runs inside one Try, so any exception that no column handler catches ends in
        ' the outer Catch, which clears zNet and returns False. Examples are a failure in ReadDB
        ' for the home ID or in HomeIDRawFromString.
        Try
            ' If the query has no homeid column, tmpSt keeps this starting value and fails the
            ' 8-character check below, so the row is rejected.
            Dim tmpSt As String = ""
            ' bb is shared by every binary column in the third pass. Each Case calls ReadDB on it
            ' before testing or using it.
            Dim bb() As Byte = Nothing

            ' Columns are matched by lower-cased name, not position. Home ID, version and data get
            ' separate passes, so column order in the query does not matter.
            For i As Integer = 0 To SQLreader.FieldCount - 1
                ' Both the column name and the Case labels are compared in lower case, so a column
                ' returned as "HomeID" or "HOMEID" still matches.
                Select Case SQLreader.GetName(i).ToLower
                    Case "homeid"
                        ReadDB(tmpSt, SQLreader, i)
                        ' Only the first homeid column is read. The loop stops there, so a second
                        ' column with the same name would be ignored.
                        Exit For
                End Select
            Next

            ' zNet is cleared before validation, so an early False never hands back a network the
            ' caller passed in.
            zNet = Nothing

            ' This check runs before the length test. Calling .Length on a Nothing string would
            ' throw and be caught by the outer handler instead of returning False here.
            If StringIsNullOrEmpty(tmpSt) Then Return False
            ' For example, an 8-character value such as "12345678" passes on to loading. A 7- or
            ' 9-character value returns False with zNet left Nothing.
            If Not (tmpSt.Length = 8) Then Return False

            ' A brand-new network object is filled. Nothing from a network the caller held before
            ' is merged in.
            zNet = New clsZWNetwork_V3dot0
            ' Set before any field below is assigned, so it is already in effect for every
            ' assignment made during the load.
            zNet.SkipSave = True

            ' The second pass looks only for object_version. Every other column is ignored until
            ' the third pass.
            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "object_version"
                        Dim db_ver As Double
                        ' The stored version is compared with the Version that the freshly
                        ' constructed network reports, not with a constant in this method.
                        ReadDB(db_ver, SQLreader, i)

                        ' An exact Double comparison. A mismatch is only reported, and only when
                        ' debug logging is on. The network still loads and True can still be
                        ' returned.
                        If Not (db_ver = zNet.Version) Then
                            ' id exists only to label the log message. It is built whether or not
                            ' debug logging is on.
                            Dim id As String
                            Try
                                id = String.Concat("HomeID=", tmpSt)
                            Catch ex As Exception
                                id = "(Unknown)"
                            End Try

                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                           "There is a Z-Wave Network with an unsupported version in the database - it MAY NOT be loaded! Root: ",
                                           id), Nothing, "")
                            End If
                        End If

                        ' Exit For sits outside the If, so the loop ends at the first
                        ' object_version column whether or not the versions matched.
                        Exit For
                End Select
            Next

            ' Assigned only after the 8-character check passed, so HomeIDRawFromString always gets
            ' an 8-character string here.
            zNet.HomeIDRaw = HomeIDRawFromString(tmpSt)

            ' Third pass: each recognised column is decoded on its own, inside its own Try. A
            ' failure in one Case affects only that column, and Continue For moves on to the next
            ' column. Names with no Case, including homeid and object_version, pass through the
            ' Select with no effect.
            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "rid"
                        ' ReadDB loads the column's blob into bb, replacing whatever the previous
                        ' column left there.
                        ReadDB(bb, SQLreader, i)
                        ' A Nothing or zero-length blob means no data is stored for this column.
                        ' Node values for it keep the defaults of the new network.
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        ' Node arrays are declared (233), giving indexes 0 to 233. Index 0 is
                        ' never copied, only nodes 1 to 233.
                        Dim rid(233) As Byte
                        ' This Try covers both DeSerializeObject and the copy through zNet's
                        ' default indexer, so an exception from either is logged and only this
                        ' column is abandoned.
                        Try
                            ' If deserialization fails, nothing is copied and this part of zNet
                            ' keeps its defaults.
                            If (Not DeSerializeObject(bb, rid, "[Convert Read Network, RID(Byte)]", False)) Then
                                ' A False result from DeSerializeObject skips the column without
                                ' writing a log line. Only exceptions reach the log calls below.
                                Continue For
                            End If
                            ' A Byte loop variable is fine up to 233. Raising the bound to 255
                            ' would overflow the increment after the last pass and throw.
                            For i1 As Byte = 1 To 233
                                ' Each node's byte is written through zNet's default indexed
                                ' property, using the node number as the index.
                                zNet(i1) = rid(i1)
                            Next
                        Catch ex As Exception
                            ' With debug logging on, the same message is written twice, once
                            ' through LogDebugDB and once through LogError. With it off, only
                            ' LogError writes.
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                   "Exception deserializing ZW Network (",
                                   SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                   "Exception deserializing ZW Network (",
                                   SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                        End Try


                    ' mc holds one multi-channel status per node. Older rows may hold it as the
                    ' enum type and others as plain bytes, so two decodings are tried.
                    Case "mc"
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        ' The enum-typed array is used for the first attempt, so data stored as
                        ' Multi_Channel_Status deserializes straight into the final form.
                        Dim mcs(233) As ZW_ConstantsEnums.Multi_Channel_Status
                        ' mcs1 is only the fallback buffer. Its values are converted into mcs
                        ' before anything reaches zNet.
                        Dim mcs1(233) As Byte

                        ' MC is tried first as an enum array, then as a plain byte array converted
                        ' value by value. If both fail, the column is skipped without logging.
                        Dim doByte As Boolean = False
                        ' The outer Try covers the final copy into zNet.Multi_Channel. The inner
                        ' Try blocks turn a failed decoding into the doByte flag instead of a log
                        ' line.
                        Try
                            Try
                                If (Not DeSerializeObject(bb, mcs, "[Convert Read Network(A), MC(MCS)]", False)) Then
                                    doByte = True
                                End If
                            Catch ex As Exception
                                doByte = True
                            End Try
                            If (doByte) Then
                                ' doByte is reset here so it can act again as the failure flag,
                                ' this time for the byte attempt.
                                doByte = False
                                Try
                                    If (Not DeSerializeObject(bb, mcs1, "[Convert Read Network(B), MC(Byte)]", False)) Then
                                        doByte = True
                                    End If
                                Catch ex As Exception
                                    doByte = True
                                End Try
                                If (doByte) Then
                                    Continue For
                                End If
                                ' Discards anything the failed enum attempt may have left in mcs
                                ' before the byte values are copied in.
                                ReDim mcs(233)
                                For i1 As Integer = 1 To 233
                                    ' Each byte is stored as the enum value with the same number.
                                    ' For example, a stored byte 2 becomes the
                                    ' Multi_Channel_Status whose underlying value is 2.
                                    mcs(i1) = mcs1(i1)
                                Next
                            End If

                            For i1 As Byte = 1 To 233
                                ' This copy runs for both paths: straight after a successful enum
                                ' decoding, or after the byte values were converted into mcs.
                                zNet.Multi_Channel(i1) = mcs(i1)
                            Next
                        Catch ex As Exception
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                    "Exception deserializing ZW Network (",
                                    SQLreader.GetName(i).ToLower, ") from the database: ",
                                    ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                "Exception deserializing ZW Network (",
                                SQLreader.GetName(i).ToLower, ") from the database: ",
                                ex.Message), Nothing, "")
                        End Try


                    ' mce holds one byte per node and is copied into Multi_Channel_Endpoints for
                    ' nodes 1 to 233.
                    Case "mce"
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        ' The array is sized 0 to 233 to match the node range used by the copy
                        ' loop below.
                        Dim mcse(233) As Byte
                        Try
                            If (Not DeSerializeObject(bb, mcse, "[Convert Read Network(C), MCE(Byte)]", False)) Then
                                Continue For
                            End If
                            For i1 As Byte = 1 To 233
                                zNet.Multi_Channel_Endpoints(i1) = mcse(i1)
                            Next
                        Catch ex As Exception
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                    "Exception deserializing ZW Network (",
                                    SQLreader.GetName(i).ToLower, ") from the database: ",
                                    ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                "Exception deserializing ZW Network (",
                                SQLreader.GetName(i).ToLower, ") from the database: ",
                                ex.Message), Nothing, "")
                        End Try


                    ' cp holds one Boolean per node and is copied into Classes_Present.
                    Case "cp"
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        Dim cp(233) As Boolean
                        Try
                            If (Not DeSerializeObject(bb, cp, "[Convert Read Network(D), CP(Bool)]", False)) Then
                                Continue For
                            End If
                            For i1 As Byte = 1 To 233
                                zNet.Classes_Present(i1) = cp(i1)
                            Next
                        Catch ex As Exception
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                           "Exception deserializing ZW Network (",
                                           SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                           "Exception deserializing ZW Network (",
                                           SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                        End Try


                    ' scp uses the same Boolean-per-node format as cp but fills
                    ' Secure_Classes_Present. The local name cp is scoped to this Case, so it does
                    ' not clash with the one above.
                    Case "scp"
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        Dim cp(233) As Boolean
                        Try
                            If (Not DeSerializeObject(bb, cp, "[Convert Read Network(E), SCP(Bool)]", False)) Then
                                Continue For
                            End If
                            For i1 As Byte = 1 To 233
                                zNet.Secure_Classes_Present(i1) = cp(i1)
                            Next
                        Catch ex As Exception
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                               "Exception deserializing ZW Network (",
                                               SQLreader.GetName(i).ToLower, ") from the database: ",
                                               ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                               "Exception deserializing ZW Network (",
                                               SQLreader.GetName(i).ToLower, ") from the database: ",
                                               ex.Message), Nothing, "")
                        End Try


                    Case "zwroot"
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        Dim ZWRoots As New List(Of clsZWaveRoot)
                        Dim ZWRootsST_v1 As New List(Of clsZWaveRootSTORAGE)
                        Dim ZWRootsST_v2 As New List(Of clsZWaveRootSTORAGE_V2)
                        Dim ZWRootsST_v3 As New List(Of clsZWaveRootSTORAGE)
                        Dim doIt As Boolean = False
                        ' zws starts as Nothing, so the check after layout F only applies roots
                        ' when a list was actually created and decoded.
                        Dim zws As List(Of Database_Storage.clsDBStore) = Nothing

                        '-------------------- UPDATED DB Version - 0 ----------
                        Try
                            ' The list is created inside the Try, so a constructor or decoding
                            ' exception counts as a failure of layout F and sends the bytes on to
                            ' G.
                            zws = New List(Of Database_Storage.clsDBStore)
                            If (Not DeSerializeObject(bb, zws, "[Convert Read Network(F), DBStore]", False)) Then
                                doIt = True
                            End If
                        Catch ex As Exception
                            doIt = True
                        End Try
                        ' Roots from layout F are applied only when DeSerializeObject reported
                        ' success. A False or thrown result leaves doIt set for G.
                        If ((zws IsNot Nothing) And (Not doIt)) Then
                            Try
                                Dim zwr As clsZWaveRoot_3dot0 = Nothing
                                For Each zt In zws
                                    ' Convert_DBStorage_to_ROOT may return Nothing, and such
                                    ' entries are skipped. Each root is stored at the index of its
                                    ' own NodeID, so a later entry with the same NodeID replaces
                                    ' an earlier one.
                                    zwr = Convert_DBStorage_to_ROOT(zt)
                                    If (zwr IsNot Nothing) Then
                                        zNet.ZWRoot(zwr.NodeID) = zwr
                                    End If
                                Next
                            Catch ex As Exception
                                ' If a conversion throws partway, roots already assigned from F
                                ' stay in zNet and the later formats may overwrite them by NodeID.
                                doIt = True
                            End Try
                        End If
                        '-------------------------------------------------------

                        If (doIt) Then
                            ' Clearing doIt means layout H is tried only if G in turn fails.
                            doIt = False
                            Try
                                ZWRoots = New List(Of clsZWaveRoot)
                                If (Not DeSerializeObject(bb, ZWRoots, "[Convert Read Network(G), ZWRoot]", False)) Then
                                    doIt = True
                                    ' Clearing the list skips the copy loop while doIt still sends
                                    ' the bytes on to the next format.
                                    ZWRoots = Nothing
                                End If
                                ' A successful decoding that yields an empty list still counts as
                                ' success. doIt stays False, no later layout is tried, and zNet's
                                ' roots stay as they were.
                                If ((ZWRoots IsNot Nothing) AndAlso (ZWRoots.Count > 0)) Then
                                    For Each zr In ZWRoots
                                        ' An entry is converted only when it is not Nothing, its
                                        ' NodeID passes ValidNode and Exists is True. Other
                                        ' entries are dropped without logging.
                                        If ((zr IsNot Nothing) AndAlso ValidNode(zr.NodeID) AndAlso zr.Exists) Then
                                            ' The new root takes its HomeIDRaw from the stored
                                            ' entry, not from the home ID just parsed for zNet.
                                            Dim zrn As New clsZWaveRoot_3dot0(zr.NodeID, zr.HomeIDRaw)
                                            zrn.BasicType = zr.BasicType
                                            zrn.Capability = zr.Capability
                                            zrn.Exists = zr.Exists
                                            zrn.GenericType = zr.GenericType
                                            zrn.Reserved = zr.Reserved
                                            zrn.Security = zr.Security
                                            zrn.SpecificType = zr.SpecificType
                                            zNet.ZWRoot(zr.NodeID) = zrn
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                ' An exception from G, during decoding or during the copy, sends
                                ' the bytes on to H without logging. Roots already assigned from G
                                ' stay in place.
                                doIt = True
                            End Try
                        End If


                        ' Layout H runs only when layout G failed, either in decoding or while
                        ' copying.
                        If (doIt) Then
                            doIt = False
                            Try
                                ZWRootsST_v1 = New List(Of clsZWaveRootSTORAGE)
                                If (Not DeSerializeObject(bb, ZWRootsST_v1, "[Convert Read Network(H), RootStorage]", False)) Then
                                    doIt = True
                                    ZWRootsST_v1 = Nothing
                                End If
                                If ((ZWRootsST_v1 IsNot Nothing) AndAlso (ZWRootsST_v1.Count > 0)) Then
                                    For Each zr In ZWRootsST_v1
                                        ' The same filter as layout G applies: entries that are
                                        ' Nothing, have a NodeID failing ValidNode or are not
                                        ' Exists are dropped.
                                        If ((zr IsNot Nothing) AndAlso ValidNode(zr.NodeID) AndAlso zr.Exists) Then
                                            Dim zrn As New clsZWaveRoot_3dot0(zr.NodeID, zr.HomeIDRaw)
                                            zrn.BasicType = zr.BasicType
                                            zrn.Capability = zr.Capability
                                            zrn.Exists = zr.Exists
                                            ' This format stores GenericType in another type, so
                                            ' it is cast to GenericDevices.Types. Every other
                                            ' field is copied as it is.
                                            zrn.GenericType = CType(zr.GenericType, GenericDevices.Types)
                                            zrn.Reserved = zr.Reserved
                                            zrn.Security = zr.Security
                                            zrn.SpecificType = zr.SpecificType
                                            zNet.ZWRoot(zr.NodeID) = zrn
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                ' An exception in H is not logged. It only passes the bytes on to
                                ' layout I.
                                doIt = True
                            End Try
                        End If


                        If (doIt) Then
                            doIt = False
                            Try
                                ZWRootsST_v3 = New List(Of clsZWaveRootSTORAGE)
                                If (Not DeSerializeObject(bb, ZWRootsST_v3, "[Convert Read Network(I), RootStorage]", False)) Then
                                    doIt = True
                                    ZWRootsST_v3 = Nothing
                                End If
                                If ((ZWRootsST_v3 IsNot Nothing) AndAlso (ZWRootsST_v3.Count > 0)) Then
                                    Dim zrn2 As clsZWaveRoot_3dot0 = Nothing
                                    For Each zr In ZWRootsST_v3
                                        If (zr IsNot Nothing) Then
                                            zrn2 = Convert_STORAGEV1_to_ROOTV3(zr)
                                            If (zrn2 IsNot Nothing) Then
                                                ' Each root is stored at the index of its converted
                                                ' NodeID, so duplicates resolve to the last entry in
                                                ' the list.
                                                zNet.ZWRoot(zrn2.NodeID) = zrn2
                                            End If
                                        End If
                                    Next
                                End If

                            Catch ex As Exception
                                If (gDebugLog) Then
                                    LogDebugDB(String.Concat(
                                   "Exception deserializing ZW Network (",
                                   SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                                End If
                                LogError(String.Concat(
                                   "Exception deserializing ZW Network (",
                                   SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                                ' After an exception in I, Continue For skips layout J entirely. J
                                ' is reached only when I's decoding returned False.
                                Continue For
                            End Try
                        End If


                        ' doIt is not reset here because J is the final layout, and nothing after
                        ' it reads the flag.
                        If (doIt) Then
                            Try
                                ZWRootsST_v2 = New List(Of clsZWaveRootSTORAGE_V2)
                                If (Not DeSerializeObject(bb, ZWRootsST_v2, "[Convert Read Network(J), RootStorageV2]", False)) Then
                                    ' This is the last format, so a False result drops the column
                                    ' without logging and leaves any earlier partial roots in
                                    ' place.
                                    Continue For
                                End If
                                If ((ZWRootsST_v2 IsNot Nothing) AndAlso (ZWRootsST_v2.Count > 0)) Then
                                    Dim zrn3 As clsZWaveRoot_3dot0 = Nothing
                                    For Each zr In ZWRootsST_v2
                                        If (zr IsNot Nothing) Then
                                            ' Convert_STORAGE_to_ROOT handles the V2 storage type.
                                            ' A Nothing result is skipped and other roots go to
                                            ' their NodeID slot.
                                            zrn3 = Convert_STORAGE_to_ROOT(zr)
                                            If (zrn3 IsNot Nothing) Then
                                                zNet.ZWRoot(zrn3.NodeID) = zrn3
                                            End If
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                ' An exception in J is logged and the column ends. Roots assigned
                                ' by earlier layouts before their failure remain in zNet.
                                If (gDebugLog) Then
                                    LogDebugDB(String.Concat(
                                               "Exception deserializing ZW Network (",
                                               SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                                End If
                                LogError(String.Concat(
                                               "Exception deserializing ZW Network (",
                                               SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                            End Try
                        End If


                    ' Unlike the other columns, every array slot from 0 is scanned. The target
                    ' node comes from each entry's Node field, not the slot index. Deserialization
                    ' failures here are skipped without logging.
                    Case "ccver"
                        ' ccver holds per-node lists of command-class versions. Every list is
                        ' applied through zNet.CCVersion, using each entry's Node and CC.
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        ' Each slot holds a list of strCCVer entries and may be Nothing. Nothing
                        ' and empty slots are skipped in the scan below.
                        Dim cvs(233) As List(Of Class_NoObfuscation.strCCVer)
                        Try
                            ' Both a False result and an exception from decoding skip the column
                            ' silently. No log line is written for ccver decoding failures.
                            If (Not DeSerializeObject(bb, cvs, "[Convert Read Network(K), CCVer]", False)) Then
                                Continue For
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try

                        ' A separate Try covers applying the entries, and an exception here is
                        ' logged. Entries applied before the exception stay in zNet.
                        Try
                            Dim c As List(Of Class_NoObfuscation.strCCVer) = Nothing
                            ' The upper bound comes from the array's Length rather than a fixed
                            ' 233, and slot 0 is included.
                            For i1 As Integer = 0 To cvs.Length - 1
                                c = Nothing
                                c = cvs(i1)
                                If (c IsNot Nothing) AndAlso (c.Count > 0) Then
                                    ' Each entry names its own node and command class. For
                                    ' example, an entry with Node 5, CC 37 and CCVer 2 sets
                                    ' version 2 for class 37 on node 5, whatever slot it came
                                    ' from.
                                    For Each sz In c
                                        ' Entries whose node fails the InvalidNode check are
                                        ' dropped one by one, and the rest of the list still
                                        ' loads.
                                        If Not InvalidNode(sz.Node) Then _
                                            zNet.CCVersion(sz.Node, sz.CC) = sz.CCVer
                                    Next
                                End If
                            Next
                        Catch ex As Exception
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                           "Exception deserializing ZW Network (",
                                           SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                           "Exception deserializing ZW Network (",
                                           SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                        End Try


                    ' Four columns share one list-of-bytes format. The column name is read again
                    ' inside the loop to pick the zNet property to fill.
                    Case "cs", "cc", "css", "ccs"
                        ' cs, cc, css and ccs each store one list of bytes per node. Each node's
                        ' list becomes a byte array on zNet.
                        ReadDB(bb, SQLreader, i)
                        If bb Is Nothing OrElse (bb.Length < 1) Then
                            Continue For
                        End If
                        ' Each slot is a List(Of Byte), and any slot may be Nothing. Nodes with a
                        ' Nothing or empty list are left as they were.
                        Dim gcc(233) As List(Of Byte)
                        Try
                            ' A False decoding result skips the column without logging. An
                            ' exception is logged by the Catch below.
                            If (Not DeSerializeObject(bb, gcc, "[Convert Read Network(L), GCol/Byte]", False)) Then
                                Continue For
                            End If
                            ' Only nodes 1 to 233 are applied, so anything decoded into slot 0 is
                            ' ignored.
                            For i1 As Byte = 1 To 233
                                ' The column name is re-read on every one of the 233 passes to
                                ' choose which zNet property receives the node's array.
                                Select Case SQLreader.GetName(i).ToLower
                                    Case "cs"
                                        ' A Nothing or empty list leaves that node's current value
                                        ' untouched instead of assigning an empty array.
                                        If (gcc(i1) IsNot Nothing) AndAlso (gcc(i1).Count > 0) Then _
                                            zNet.Classes_Supported(i1) = gcc(i1).ToArray
                                    Case "cc"
                                        ' The node's list is turned into a new array and becomes
                                        ' that node's Classes_Controlled value.
                                        If (gcc(i1) IsNot Nothing) AndAlso (gcc(i1).Count > 0) Then _
                                            zNet.Classes_Controlled(i1) = gcc(i1).ToArray
                                    Case "css"
                                        ' The node's list fills Classes_Supported_Secure in the
                                        ' same way.
                                        If (gcc(i1) IsNot Nothing) AndAlso (gcc(i1).Count > 0) Then _
                                            zNet.Classes_Supported_Secure(i1) = gcc(i1).ToArray
                                    Case "ccs"
                                        ' The node's list fills Classes_Controlled_Secure in the
                                        ' same way.
                                        If (gcc(i1) IsNot Nothing) AndAlso (gcc(i1).Count > 0) Then _
                                            zNet.Classes_Controlled_Secure(i1) = gcc(i1).ToArray
                                End Select
                            Next
                        Catch ex As Exception
                            ' A failure here stops copying for this column partway. Nodes already
                            ' assigned keep their new arrays, and later nodes keep their old
                            ' values.
                            If (gDebugLog) Then
                                LogDebugDB(String.Concat(
                                           "Exception deserializing ZW Network (",
                                           SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                            End If
                            LogError(String.Concat(
                                           "Exception deserializing ZW Network (",
                                           SQLreader.GetName(i).ToLower, ") from the database: ", ex.Message), Nothing, "")
                        End Try


                End Select
            Next

            ' Reaching here means the home ID was valid. Individual columns may still have been
            ' skipped or partly applied.
            Return True

        Catch ex As Exception
            ' The outer handler logs only when debug logging is on. Unlike the per-column
            ' handlers, it never calls LogError.
            If (gDebugLog) Then
                LogDebugDB(String.Concat("Exception in SQLReader for ZW Network Record: ", ex.Message), Nothing, "")
            End If
            ' Any escaping exception discards the partly built network, so callers see either
            ' Nothing or a network with a checked home ID.
            zNet = Nothing
            ' Returning False together with a Nothing zNet keeps this path matching the early home
            ' ID rejections above.
            Return False
        End Try
    End Function

End Class
End Namespace
