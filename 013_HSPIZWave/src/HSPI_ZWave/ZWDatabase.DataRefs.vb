' Reads every row of the ZWData table and collects the positive values that SQLReader_ZWDataRef
' extracts from each row. A read-mode connection is opened for each call under DBLock, and the
' Finally block closes it whatever the outcome.
Imports System.Data.SQLite

Imports HomeSeerAPI
Imports Scheduler
Imports HSPI_ZWave.clsZWaveData

Namespace HSPI_ZWave
Partial Friend Class ZWDatabase


    Private Function GetZWDatasRefs() As List(Of Integer)
        If gDebugLog Then LogDebugDB("GetZWDatasRefs", Nothing, "")
        Dim zwdata As clsZWaveDataV3dot0 = Nothing
        Dim datas As New List(Of Integer)
        Dim SQLCon As SQLiteConnection = Nothing
        Dim SQLCmd As SQLiteCommand = Nothing
        Dim SQLReader As SQLiteDataReader = Nothing
        Dim result As Integer

        ' Holding DBLock keeps this read from running at the same time as any other code that
        ' locks on DBLock.
        SyncLock (DBLock)
            Try
                SQLCon = GetConnectionADODB(DBOpenMode.Read)
                ' A missing connection gives Nothing, the same result as a thrown exception.
                If SQLCon Is Nothing Then Return Nothing

                SQLCmd = SQLCon.CreateCommand
                SQLCmd.CommandText = "select * from ZWData"
                SQLReader = SQLCmd.ExecuteReader()
                ' A table with no rows returns the empty list rather than Nothing.
                If SQLReader.HasRows Then
                    While SQLReader.Read()
                        result = -1
                        result = SQLReader_ZWDataRef(SQLReader)
                        ' Only values above zero are kept, so row values 5, 0 and -1 give the list
                        ' {5}.
                        If result > 0 Then datas.Add(result)
                    End While
                    SQLReader.Close()
                    Return datas
                End If
                SQLReader.Close()
                Return datas
            Catch e As Exception
                If gDebugLog Then LogDebugDB("Exception in GetZWDatasRefs: " & e.Message, Nothing, "")
                ' Returns Nothing so callers can tell a failed read from a complete list.
                Return Nothing
            Finally
                ' This cleanup runs on a normal return, on the early Nothing return and on an
                ' exception alike.
                If SQLCmd IsNot Nothing Then SQLCmd.Dispose()
                If SQLCon IsNot Nothing Then
                    SQLCon.Close()
                    SQLCon.Dispose()
                End If
            End Try
        End SyncLock


    End Function


End Class
End Namespace
