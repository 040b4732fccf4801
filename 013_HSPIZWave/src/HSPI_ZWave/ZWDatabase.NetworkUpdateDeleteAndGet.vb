' Saves and loads Z-Wave network records and per-device data rows in a SQLite database.
' ZWNetworkUpdate turns eleven per-node collections of a network into binary blobs and writes
' them, in one transaction, to the ZWNetwork row with the same HomeID. GetZWNetworks and
' GetZWDatas_Real read rows back through the row mappers SQLReader_ZWNetwork and SQLReader_ZWData.
' DeleteZWNetwork and DeleteZWData remove rows. Each method that touches the database takes
' DBLock, opens its own connection, and closes and disposes it in Finally. Failures come back as
' False or Nothing rather than as exceptions.
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Text

Imports Scheduler
Imports HSPI_ZWave.Class_NoObfuscation

Namespace HSPI_ZWave

Partial Friend Class ZWDatabase

    Private Function ZWNetworkUpdate(ByRef Net As clsZWNetwork_V3dot0) As Boolean
        If (Net Is Nothing) Then Return False
        Dim errMsg As String = ""
        Dim recordFound As Boolean = False
        If (gDebugLog) Then Call LogDebugDB("ZWNetworkUpdate(Home=" & Net.HomeID & ")", Nothing, "")
        Dim conn As SQLiteConnection = Nothing
        Dim tx As SQLiteTransaction = Nothing
        Dim cmd As SQLiteCommand = Nothing
        ' The lock is held across opening, executing and closing, so database calls from this
        ' class run one at a time.
        SyncLock DBLock
            conn = Me.GetConnectionADODB(ZWDatabase.DBOpenMode.ReadWrite)
            ' A Return inside SyncLock still releases the lock.
            If conn Is Nothing Then Return False
            Try
                cmd = conn.CreateCommand
                ' The transaction starts before any blob is built. Any Return False during
                ' serialization leaves through Finally, which disposes the transaction without
                ' Commit, so nothing is written.
                tx = conn.BeginTransaction
                ' Add Parameters (ByteArrays) 0 to 10
                Dim par(10) As SQLiteParameter
                Dim ByteArray() As Byte = Nothing
                ' The index i chooses which column's blob is built, and the parameter name
                ' "@ByteArray" & i matches the placeholder of that column in the SQL below.
                For i As Integer = 0 To 10
                    par(i) = New SQLiteParameter("@ByteArray" & i.ToString)
                    ' This reset is needed because case 10 may skip serialization. Without it that
                    ' parameter would receive the previous case's blob instead of Nothing.
                    ByteArray = Nothing
                    Select Case i
                        Case 0
                            ' Dim arr(233) gives 234 elements, indices 0 to 233. Only 1 to 232 are
                            ' filled, so elements 0 and 233 keep their default value.
                            Dim arr(233) As Byte
                            ' The loop variable is a Byte, and 232 fits in its range.
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    ' For an existing node, the slot takes the network's default
                                    ' indexed value for node j.
                                    arr(j) = Net(j)
                                Else
                                    arr(j) = 0
                                End If
                            Next
                            Try
                                ' SerializeObject reports failure by returning False. Either that
                                ' or an exception aborts the whole update with False and no log
                                ' entry.
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 1 ' Multi_Channel
                            Dim arr(233) As Byte
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    ' Convert.ToByte throws if the value is outside 0..255. This
                                    ' conversion sits outside the inner Try, so such a value
                                    ' reaches the outer Catch, which logs it and returns False.
                                    arr(j) = System.Convert.ToByte(CInt(Net.Multi_Channel(j)))
                                Else
                                    arr(j) = System.Convert.ToByte(0)
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 2 ' Multi_Channel_Endpoints
                            Dim arr(233) As Byte
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    arr(j) = Net.Multi_Channel_Endpoints(j)
                                Else
                                    arr(j) = 0
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 3
                            ' Boolean arrays: absent nodes are stored as False.
                            Dim arr(233) As Boolean
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    arr(j) = Net.Classes_Present(j)
                                Else
                                    arr(j) = False
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 4
                            Dim arr(233) As Boolean
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    arr(j) = Net.Secure_Classes_Present(j)
                                Else
                                    arr(j) = False
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 5
                            ' Each existing node gets its own List(Of Byte). A Nothing or empty
                            ' source still gives an empty list, so slots 1 to 232 are never
                            ' Nothing, while slots 0 and 233 are.
                            Dim arr(233) As List(Of Byte)
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    If (Net.Classes_Supported(j) Is Nothing) OrElse (Net.Classes_Supported(j).Length < 1) Then
                                        arr(j) = New List(Of Byte)
                                    Else
                                        arr(j) = New List(Of Byte)
                                        For k As Integer = 0 To Net.Classes_Supported(j).Length - 1
                                            ' Each element passes through CByte, so values must
                                            ' fit in 0..255 or the conversion throws and the
                                            ' update fails through the outer Catch.
                                            arr(j).Add(System.Convert.ToByte(CByte(Net.Classes_Supported(j)(k))))
                                        Next
                                    End If
                                Else
                                    arr(j) = New List(Of Byte)
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 6
                            ' Same layout as case 5, built from Classes_Controlled.
                            Dim arr(233) As List(Of Byte)
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    If (Net.Classes_Controlled(j) Is Nothing) OrElse (Net.Classes_Controlled(j).Length < 1) Then
                                        arr(j) = New List(Of Byte)
                                    Else
                                        arr(j) = New List(Of Byte)
                                        For k As Integer = 0 To Net.Classes_Controlled(j).Length - 1
                                            arr(j).Add(System.Convert.ToByte(CByte(Net.Classes_Controlled(j)(k))))
                                        Next
                                    End If
                                Else
                                    arr(j) = New List(Of Byte)
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 7 ' Classes_Supported_Secure
                            ' Same layout as case 5, built from Classes_Supported_Secure.
                            Dim arr(233) As List(Of Byte)
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    If (Net.Classes_Supported_Secure(j) Is Nothing) OrElse (Net.Classes_Supported_Secure(j).Length < 1) Then
                                        arr(j) = New List(Of Byte)
                                    Else
                                        arr(j) = New List(Of Byte)
                                        For k As Integer = 0 To Net.Classes_Supported_Secure(j).Length - 1
                                            arr(j).Add(System.Convert.ToByte(CByte(Net.Classes_Supported_Secure(j)(k))))
                                        Next
                                    End If
                                Else
                                    arr(j) = New List(Of Byte)
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 8 ' Classes_Controlled_Secure
                            ' Same layout as case 5, built from Classes_Controlled_Secure.
                            Dim arr(233) As List(Of Byte)
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) AndAlso (Net.ZWRoot(j).Exists) Then
                                    If (Net.Classes_Controlled_Secure(j) Is Nothing) OrElse (Net.Classes_Controlled_Secure(j).Length < 1) Then
                                        arr(j) = New List(Of Byte)
                                    Else
                                        arr(j) = New List(Of Byte)
                                        For k As Integer = 0 To Net.Classes_Controlled_Secure(j).Length - 1
                                            arr(j).Add(System.Convert.ToByte(CByte(Net.Classes_Controlled_Secure(j)(k))))
                                        Next
                                    End If
                                Else
                                    arr(j) = New List(Of Byte)
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 9 ' mvarCCVer
                            ' Unlike the other cases, this array is sized from mvarCCVer itself
                            ' and is not gated on Exists. For example, a length of 233 gives
                            ' indices 0 to 232. Index 0 is never filled, and a Nothing entry
                            ' becomes an empty list. If mvarCCVer is Nothing, .Length throws and
                            ' the update fails.
                            Dim arr(Net.mvarCCVer.Length - 1) As List(Of strCCVer)
                            For j As Integer = 1 To Net.mvarCCVer.Length - 1
                                If (Net.mvarCCVer(j) Is Nothing) Then
                                    arr(j) = New List(Of strCCVer)
                                Else
                                    arr(j) = Net.mvarCCVer(j)
                                End If
                            Next
                            Try
                                If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                            Catch ex As Exception
                                Return False
                            End Try
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                        Case 10 ' ZWRoot
                            ' The ZWRoot blob is a list of converted device records rather than a
                            ' fixed 234-slot array, so its length equals the number of stored
                            ' nodes.
                            Dim arr As List(Of Database_Storage.clsDBStore) = New List(Of Database_Storage.clsDBStore)
                            Dim dev As Database_Storage.clsDBStore = Nothing
                            For j As Byte = 1 To 232
                                If (Net.ZWRoot(j) IsNot Nothing) Then
                                    ' An entry is stored only if its NodeID equals its slot index.
                                    ' An object sitting in another node's slot is skipped.
                                    If (Net.ZWRoot(j).Exists) AndAlso (Net.ZWRoot(j).NodeID = j) Then
                                        ' Convert_ROOT_to_DBStorage may return Nothing, and such
                                        ' nodes are silently left out.
                                        dev = Database_Utils.Convert_ROOT_to_DBStorage(Net.ZWRoot(j))
                                        If (dev IsNot Nothing) Then arr.Add(dev)
                                    End If
                                End If
                            Next
                            ' With no devices, ByteArray stays Nothing from the reset above, and
                            ' the ZWRoot column is set from a Nothing parameter value.
                            If (Not arr Is Nothing) AndAlso (arr.Count > 0) Then
                                ' Don't bother if there are no devices!
                                Try
                                    If Not (Util.SerializeObject(arr, ByteArray)) Then Return False
                                Catch ex As Exception
                                    Return False
                                End Try
                            End If
                            par(i).DbType = DbType.Binary
                            par(i).Value = ByteArray
                    End Select
                Next
                Dim sbSQL As New StringBuilder
                sbSQL.Append("UPDATE [ZWNetwork] SET ")
                sbSQL.Append("[object_version]=")
                ' object_version is written as literal text formatted with Database_Utils.P, not
                ' as a parameter.
                sbSQL.Append(Net.Version.ToString(Database_Utils.P) & ",")
                sbSQL.Append("[RID]=@ByteArray0,")
                sbSQL.Append("[MC]=@ByteArray1,")
                sbSQL.Append("[MCE]=@ByteArray2,")
                sbSQL.Append("[CP]=@ByteArray3,")
                sbSQL.Append("[SCP]=@ByteArray4,")
                sbSQL.Append("[CS]=@ByteArray5,")
                sbSQL.Append("[CC]=@ByteArray6,")
                sbSQL.Append("[CSS]=@ByteArray7,")
                sbSQL.Append("[CCS]=@ByteArray8,")
                sbSQL.Append("[CCVer]=@ByteArray9,")
                sbSQL.Append("[ZWRoot]=@ByteArray10")
                ' HomeID is the row key. Net.HomeID is passed unchanged, without trimming or
                ' upper-casing.
                sbSQL.Append(" WHERE [HomeID]=@HomeID")
                sbSQL.Append(";")
                cmd.CommandText = sbSQL.ToString
                ' All eleven parameters must be attached, because the SQL names each placeholder.
                For j As Integer = 0 To 10
                    cmd.Parameters.Add(par(j))
                Next
                cmd.Parameters.AddWithValue("@HomeID", Net.HomeID)
                cmd.ExecuteNonQuery()
                ' Commit only after the UPDATE succeeds. An exception thrown by ExecuteNonQuery
                ' skips Commit.
                tx.Commit()
                Return True
            Catch SELEx As SQLiteException
                Call LogError("SQL Exception updating Z-Wave Network record in the database: " & SELEx.Message & ", Code=" & SELEx.ErrorCode.ToString & ", Link=" & SELEx.HelpLink, Nothing, "")
                Return False
            Catch ex As Exception
                Call LogError("Exception updating Z-Wave Network record in the database: " & ex.Message, Nothing, "")
                Return False
            Finally
                ' Disposing an uncommitted transaction rolls it back under ADO.NET, so a failed
                ' update leaves the row unchanged.
                If tx IsNot Nothing Then tx.Dispose()
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Deletes every ZWNetwork row with this HomeID. A Nothing, empty or whitespace-only HomeID is
    ''' rejected. The value is matched as given, not trimmed or upper-cased. True is returned
    ''' whenever the statement runs, even if zero rows were deleted; the count is only written to
    ''' the debug log.
    ''' </summary>
    Friend Function DeleteZWNetwork(ByVal HomeID As String) As Boolean
        If (HomeID Is Nothing) Then Return False
        If String.IsNullOrEmpty(HomeID.Trim) Then Return False
        If (gDebugLog) Then Call LogDebugDB("DeleteZWNetwork(Home=" & HomeID & ")", Nothing, "")
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            conn = Me.GetConnectionADODB(ZWDatabase.DBOpenMode.ReadWrite)
            If conn Is Nothing Then Return False
            Try
                cmd = conn.CreateCommand
                cmd.CommandText = "DELETE from ZWNetwork where HomeID = @HomeID"
                cmd.Parameters.AddWithValue("@HomeID", HomeID)
                Dim i As Integer = cmd.ExecuteNonQuery()
                If (gDebugLog) Then Call LogDebugDB("Result of Delete ZW Network for " & HomeID & " is " & i.ToString, Nothing, "")
                Return True
            Catch ex As Exception
                Call LogError("Delete (ZWNetwork) Error: " & ex.Message, Nothing, "")
                Return False
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads all ZWNetwork rows. Rows the mapper rejects are skipped and logged at debug level.
    ''' Returns Nothing when the table is empty or on any error, so callers must test for Nothing
    ''' rather than for an empty list.
    ''' </summary>
    Friend Function GetZWNetworks() As List(Of clsZWNetwork_V3dot0)
        If (gDebugLog) Then Call LogDebugDB("GetZWNetworks", Nothing, "")
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim rdr As SQLiteDataReader = Nothing
        SyncLock DBLock
            Try
                ' The connection is opened in Read mode, and inside the Try, so the Finally below
                ' runs even on the early Return.
                conn = Me.GetConnectionADODB(ZWDatabase.DBOpenMode.Read)
                If conn Is Nothing Then Return Nothing
                ' Temp is declared once and passed to SQLReader_ZWNetwork for every row. Whatever
                ' the mapper leaves there is added when it is not Nothing.
                Dim Temp As clsZWNetwork_V3dot0 = Nothing
                Dim Ret As List(Of clsZWNetwork_V3dot0) = New List(Of clsZWNetwork_V3dot0)
                cmd = conn.CreateCommand
                cmd.CommandText = "select * from ZWNetwork"
                rdr = cmd.ExecuteReader
                ' An empty table yields Nothing here, while GetZWDatas_Real yields an empty list
                ' in the same situation.
                If (rdr.HasRows) Then
                    Do While (rdr.Read)
                        If SQLReader_ZWNetwork(Temp, rdr) Then
                            If (Temp IsNot Nothing) Then Ret.Add(Temp)
                        Else
                            ' The debug log call is wrapped so that a logging failure cannot end
                            ' the read loop.
                            Try
                                If (gDebugLog) Then Call LogDebugDB("Error in GetZWNetworkS reading row at depth " & rdr.Depth.ToString, Nothing, "")
                            Catch logEx As Exception
                            End Try
                        End If
                    Loop
                    rdr.Close()
                    Return Ret
                Else
                    rdr.Close()
                    Return Nothing
                End If
            Catch ex As Exception
                Call LogError("Error, Exception in GetZWNetworkS: " & ex.Message, Nothing, "")
                Return Nothing
            Finally
                ' These null checks matter because a Nothing connection also returns from inside
                ' the Try and reaches this Finally.
                If cmd IsNot Nothing Then cmd.Dispose()
                If conn IsNot Nothing Then conn.Close()
                If conn IsNot Nothing Then conn.Dispose()
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Thin alias; deleting a device means deleting its ZWData rows.
    ''' </summary>
    Friend Function DeleteZWDevice(dvRef As Integer) As Boolean
        Return DeleteZWData(dvRef)
    End Function

    ''' <summary>
    ''' Deletes all ZWData rows for the device reference, with no transaction. True is returned
    ''' whenever no exception occurs, including when no row matched.
    ''' </summary>
    Friend Function DeleteZWData(dvRef As Integer) As Boolean
        If (gDebugLog) Then Call LogDebugDB("DeleteZWData(Ref=" & dvRef.ToString & ")", Nothing, "")
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            conn = Me.GetConnectionADODB(ZWDatabase.DBOpenMode.ReadWrite)
            If conn Is Nothing Then Return False
            Try
                cmd = conn.CreateCommand
                ' dvRef is an Integer, so it is inlined as text formatted with Database_Utils.P
                ' rather than passed as a parameter.
                cmd.CommandText = "DELETE from ZWData where dvRef = " & dvRef.ToString(Database_Utils.P)
                Dim i As Integer = cmd.ExecuteNonQuery()
            Catch ex As Exception
                Call LogError("Delete (ZWData) Error: " & ex.Message, Nothing, "")
                Return False
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try
        End SyncLock
        ' Success is returned only after the lock is released and the connection disposed.
        Return True
    End Function

    ''' <summary>
    ''' Public entry point that delegates directly to GetZWDatas_Real.
    ''' </summary>
    Friend Function GetZWDatas(HomeID As String) As List(Of clsZWaveDataV3dot0)
        Return Me.GetZWDatas_Real(HomeID)
    End Function
    ''' <summary>
    ''' Reads ZWData rows for one HomeID, or all rows when HomeID is "*". Nothing is returned for
    ''' invalid input or on error. An empty list is returned when nothing matches.
    ''' </summary>
    Private Function GetZWDatas_Real(HomeID As String) As List(Of clsZWaveDataV3dot0)
        If (HomeID Is Nothing) Then Return Nothing
        If String.IsNullOrEmpty(HomeID.Trim) Then Return Nothing
        ' A one-character HomeID is accepted only if it is "*". For example, "X" returns Nothing,
        ' while " * " trims to "*" and selects every row.
        If ((HomeID.Trim.Length = 1) And (HomeID.Trim <> "*")) Then Return Nothing
        If (gDebugLog) Then Call LogDebugDB("GetZWDatas for " & HomeID, Nothing, "")
        Dim Temp As clsZWaveDataV3dot0 = Nothing
        Dim Ret As List(Of clsZWaveDataV3dot0) = New List(Of clsZWaveDataV3dot0)
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim rdr As SQLiteDataReader = Nothing
        SyncLock DBLock
            Try
                conn = Me.GetConnectionADODB(ZWDatabase.DBOpenMode.Read)
                If conn Is Nothing Then Return Nothing
                cmd = conn.CreateCommand
                If (HomeID.Trim = "*") Then
                    cmd.CommandText = "select * from ZWData"
                Else
                    cmd.CommandText = "select * from ZWData where [HomeID]=@HomeID"
                    ' The filter uses the trimmed, upper-cased HomeID. For example, " 0a1b " is
                    ' matched as "0A1B".
                    cmd.Parameters.AddWithValue("@HomeID", HomeID.Trim.ToUpper)
                End If
                rdr = cmd.ExecuteReader
                If rdr.HasRows Then
                    Do While (rdr.Read)
                        ' As in GetZWNetworks, Temp is reused for every row, and a failed row is
                        ' skipped rather than ending the read.
                        If SQLReader_ZWData(Temp, rdr) Then
                            If (Temp IsNot Nothing) Then Ret.Add(Temp)
                        Else
                            Try
                                If (gDebugLog) Then Call LogDebugDB("Error reading Z-Wave Data row at depth " & rdr.Depth.ToString, Nothing, "")
                            Catch EX2 As Exception
                            End Try
                        End If
                    Loop
                    rdr.Close()
                    Return Ret
                Else
                    rdr.Close()
                    ' No matching rows gives an empty list, unlike the Nothing returned by
                    ' GetZWNetworks.
                    Return Ret
                End If
            Catch ex As Exception
                ' Errors here are written only to the debug log, and only when gDebugLog is on.
                ' The other methods report errors through LogError.
                If (gDebugLog) Then Call LogDebugDB("Exception in GetZWDatas: " & ex.Message, Nothing, "")
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If conn IsNot Nothing Then conn.Close()
                If conn IsNot Nothing Then conn.Dispose()
            End Try
        End SyncLock
    End Function

End Class

End Namespace
