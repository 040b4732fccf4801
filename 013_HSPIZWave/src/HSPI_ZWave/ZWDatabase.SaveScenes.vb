' Stores Z-Wave scene objects in the ZWScenes SQLite table as serialized binary blobs. It also
' checks whether a ZWNetwork row exists and reads a device reference from a data reader.
' SaveZWScenes is the entry point. A single scene goes through ZWSceneAddUpdate, which asks
' ZWSceneExistsInDB and then routes to ZWSceneUpdate or ZWSceneAdd, each with its own connection
' and transaction. Two or more scenes go through SaveZWScenesArray, which loads the existing keys
' once and writes every row on one connection and one transaction. Each method here that opens a
' connection does so while holding DBLock, and scene rows are keyed by upper-cased scene name plus
' HomeID.
Imports System.Data.SQLite
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace HSPI_ZWave
Partial Class ZWDatabase

    ''' <summary>
    ''' This method extracts the Z-Wave device reference from the SQL Reader object (if it exists).
    ''' </summary>
    ''' <param name="SQLreader"></param>
    ''' <returns>Reference value or -1 on error</returns>
    ''' <remarks></remarks>
    Private Function SQLReader_ZWDataRef(ByRef SQLreader As SQLiteDataReader) As Integer
        ' Starts at -1, so a reader with no column named dvref returns the same value as a
        ' failure.
        Dim RetVal As Integer = -1
        Try
            For i As Integer = 0 To SQLreader.FieldCount - 1
                ' Field names are lower-cased before comparing, so a column named DVRef or DvRef
                ' also matches.
                Dim FName As String = SQLreader.GetName(i).ToLower
                Select Case FName
                    Case "dvref"
                        ReadDB(RetVal, SQLreader, i)
                        ' Only the first dvref column is read; any later one is ignored.
                        Exit For
                End Select
            Next
            Return RetVal
        Catch ex As Exception
            If gDebugLog Then LogDebugDB("Exception in SQLReader for ZW Data DEVICE REFERENCE Record: " & ex.Message)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Please call this method to determine if an ZWNetwork record exists.
    ''' </summary>
    ''' <returns>
    ''' NO         - Network does not exist,
    ''' YES        - Network does exist,
    ''' ERROR      - An error occurred
    ''' </returns>
    ''' <remarks></remarks>
    Friend Function ZWNetworkExistsInDB(ByVal HomeID As String) As enumExistsDB
        ' A null or whitespace-only HomeID counts as an error, not as a missing network.
        If HomeID Is Nothing Then Return enumExistsDB.Error_Occurred
        If String.IsNullOrEmpty(HomeID.Trim) Then Return enumExistsDB.Error_Occurred

        If gDebugLog Then LogDebugDB("ZWNetworkExistsInDB(HomeID=" & HomeID.ToString & ")")

        'Defaults to No unless it finds the record
        If HomeID = "00000000" Then Return enumExistsDB.No

        Dim AdoCon As SQLiteConnection = Nothing
        Dim AdoCmd As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        SyncLock DBLock

            Try
                AdoCon = GetConnectionADODB(DBOpenMode.Read)
                ' The Finally block still runs after this early return, but it has nothing to
                ' close because AdoCon is Nothing.
                If AdoCon Is Nothing Then Return enumExistsDB.Yes 'could not open the DB to check,

                AdoCmd = AdoCon.CreateCommand
                ' Only existence matters, so LIMIT 1 with HasRows is enough; the HomeID is
                ' embedded as quoted text from DBTextQ rather than bound as a parameter.
                AdoCmd.CommandText = "SELECT * from ZWNetwork WHERE HomeID = " & DBTextQ(HomeID) & " LIMIT 1"

                SQLreader = AdoCmd.ExecuteReader()
                If SQLreader.HasRows Then
                    SQLreader.Close()
                    Return enumExistsDB.Yes
                Else
                    SQLreader.Close()
                    Return enumExistsDB.No
                End If
            Catch ex As Exception
                LogError("Exception in ZWNetworkExistsInDB (HomeID=" & HomeID.ToString & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                ' Finally runs after every Return in the Try, so the command and connection are
                ' released on both the Yes and No paths.
                If AdoCmd IsNot Nothing Then AdoCmd.Dispose()
                If AdoCon IsNot Nothing Then AdoCon.Close()
                If AdoCon IsNot Nothing Then AdoCon.Dispose()
            End Try

        End SyncLock
    End Function

    '''
    ''' ZWAVE METHODS
    '''

    Friend Function SaveZWScenes(ByRef colScenes As List(Of clsZWScene)) As Boolean
        ' A null list is a failure, while an empty list counts as success because there is nothing
        ' to save.
        If colScenes Is Nothing Then Return False
        If colScenes.Count < 1 Then Return True

        Dim MassSaveSuccess As Boolean = True
        Try
            ' Lists of two or more take the single-transaction batch path; a one-item list goes
            ' through the per-scene add/update logic.
            If colScenes.Count > 1 Then
                MassSaveSuccess = SaveZWScenesArray(colScenes)
            Else
                For Each Scene As clsZWScene In colScenes
                    ' A list holding only Nothing is skipped and still reports True.
                    If Scene Is Nothing Then Continue For
                    If Not ZWSceneAddUpdate(Scene) Then
                        MassSaveSuccess = False
                        LogError("ERROR, ZWave Scene " & Scene.SceneName & " failed to be updated or added to the database.")
                    End If
                Next
            End If
            Return MassSaveSuccess
        Catch ex As Exception
            If gDebugLog Then LogDebugDB("Exception in SaveZWScenes: " & ex.Message)
            LogError("ERROR, Exception in SaveZWScenes: " & ex.Message)
            Return False
        End Try
    End Function

    Friend Function ZWSceneAddUpdate(ByRef Scene As clsZWScene) As Boolean
        If Scene Is Nothing Then Return False

        If gDebugLog Then LogDebugDB("ZWSceneAddUpdate(Net/Name=" & Scene.HomeID & "/" & Scene.SceneName & ")")

        ' Preset to the error value, so an exception thrown by the existence check falls into the
        ' final error branch and returns False.
        Dim RecExists As enumExistsDB = enumExistsDB.Error_Occurred
        Try
            RecExists = Me.ZWSceneExistsInDB(Scene.SceneName, Scene.HomeID)
        Catch
            RecExists = enumExistsDB.Error_Occurred
        End Try

        ' Yes leads to UPDATE and No leads to INSERT; Error_Occurred writes nothing.
        If RecExists = enumExistsDB.Yes Then
            If gDebugLog Then LogDebugDB("ZWSceneAddUpdate(Name=" & Scene.SceneName & ") CALLING UPDATE")
            Return ZWSceneUpdate(Scene)
        ElseIf RecExists = enumExistsDB.No Then
            If gDebugLog Then LogDebugDB("ZWSceneAddUpdate(Name=" & Scene.SceneName & ") CALLING ADD")
            Return ZWSceneAdd(Scene)
        Else
            LogError("An attempt to check for Z-Wave Scene (HomeID/Name=" & Scene.HomeID & "/" & Scene.SceneName & ") returned an error.")
            Return False
        End If
    End Function

    Private Function SaveZWScenesArray(ByRef colScenes As List(Of clsZWScene)) As Boolean
        If colScenes Is Nothing Then Return False
        If colScenes.Count < 1 Then Return True

        ' Holds existing keys built as HomeID & "_" & SceneName. For example, HomeID "ABCD1234"
        ' with scene "Movie" gives "ABCD1234_Movie". List.Contains compares strings
        ' case-sensitively, so a key that differs only in case or spacing counts as absent and is
        ' inserted.
        Dim SceneIDHashList As List(Of String)

        'Reuse The same connection (and command) for ALL records
        'Also reuse a single transaction that is rolled back if some error occurred
        Dim AdoCon As SQLiteConnection = Nothing
        Dim AdoCmd As SQLiteCommand = Nothing
        Dim AdoTrans As SQLiteTransaction = Nothing
        Dim AdoParam As SQLiteParameter = Nothing
        ' Every parameter is added to the same reused command and never removed, so each scene
        ' needs its own name. For example, the third valid scene binds @ByteArray3.
        Dim ParamIndex As Integer = 0
        Dim ResponseInfo As Byte() = Nothing
        Dim scene_id As String = ""
        ' Scenes that fail to serialize are skipped while the rest are still written and
        ' committed; this flag then makes the method return False.
        Dim PassAllSerialization As Boolean = True
        Dim sqlCmd As New StringBuilder
        SyncLock DBLock
            ' The connection is opened before the Try, so a failed open returns False without
            ' reaching the Finally block.
            AdoCon = GetConnectionADODB(DBOpenMode.ReadWrite)
            If AdoCon Is Nothing Then Return False
            Try
                'Check for existing records and pop all the IDs we need to a list to stop hammering the DB...
                SceneIDHashList = GetZWSceneNamesAndHomeIDs()
                ' If the key list cannot be loaded, it is treated as empty and every scene takes
                ' the INSERT branch.
                If SceneIDHashList Is Nothing Then SceneIDHashList = New List(Of String)
                AdoCmd = AdoCon.CreateCommand
                ' One transaction covers all rows. If any ExecuteNonQuery throws, Commit is
                ' skipped and disposing the uncommitted transaction in Finally rolls back every
                ' row written so far.
                AdoTrans = AdoCon.BeginTransaction()
                For Each Scene As clsZWScene In colScenes
                    ' Scenes with a missing or blank HomeID or name are skipped silently and do
                    ' not change the return value.
                    If Scene Is Nothing Then Continue For
                    Dim hid As String = Scene.HomeID
                    If hid Is Nothing Then Continue For
                    If String.IsNullOrEmpty(hid.Trim) Then Continue For

                    Dim sname As String = Scene.SceneName
                    If sname Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sname.Trim) Then Continue For

                    ' Increments before serialization is tried, so a failed scene leaves a gap in
                    ' parameter numbering, which does no harm.
                    ParamIndex += 1
                    scene_id = Scene.HomeID & "_" & Scene.SceneName
                    Dim RecExists As Boolean = SceneIDHashList.Contains(scene_id)
                    If RecExists Then
                        'Use an update statement
                        AdoParam = New SQLiteParameter("@ByteArray" & ParamIndex.ToString)
                        Try
                            If Not SerializeObject(Scene, ResponseInfo) Then
                                PassAllSerialization = False
                                Continue For
                            End If
                        Catch SerEx As Exception
                            PassAllSerialization = False
                            Continue For
                        End Try
                        AdoParam.Value = ResponseInfo
                        AdoParam.DbType = DbType.Binary

                        ' The shared StringBuilder is emptied before each scene's statement is
                        ' built.
                        sqlCmd.Length = 0
                        sqlCmd.Append("UPDATE [ZWScenes] SET ")
                        sqlCmd.Append("[SceneName]=")
                        sqlCmd.Append(DBTextQ(Scene.SceneName.Trim) & ",")
                        sqlCmd.Append("[SceneNameUCASE]=")
                        sqlCmd.Append(DBTextQ(Scene.SceneName.Trim.ToUpper) & ",")
                        sqlCmd.Append("[HomeID]=")
                        sqlCmd.Append(DBTextQ(Scene.HomeID.Trim.ToUpper) & ",")
                        sqlCmd.Append("[object_version]=")
                        sqlCmd.Append(Scene.Version.ToString(P) & ",")
                        sqlCmd.Append("[object_data]=@ByteArray" & ParamIndex.ToString)
                        ' The WHERE clause uses the trimmed, upper-cased name but compares HomeID
                        ' exactly as passed, while the SET clause writes HomeID trimmed and
                        ' upper-cased.
                        sqlCmd.Append(" WHERE [SceneNameUCASE]=" & DBTextQ(Scene.SceneName.Trim.ToUpper) & " AND [HomeID]=" & DBTextQ(Scene.HomeID))
                        sqlCmd.Append(";")
                        AdoCmd.CommandText = sqlCmd.ToString
                        ' Earlier parameters stay attached to the command; the statement text only
                        ' references this scene's parameter.
                        AdoCmd.Parameters.Add(AdoParam)
                        AdoCmd.ExecuteNonQuery()
                    Else
                        'Use an insert statement
                        AdoParam = New SQLiteParameter("@ByteArray" & ParamIndex.ToString)
                        Try
                            If Not SerializeObject(Scene, ResponseInfo) Then
                                PassAllSerialization = False
                                Continue For
                            End If
                        Catch SerEx As Exception
                            PassAllSerialization = False
                            Continue For
                        End Try
                        AdoParam.Value = ResponseInfo
                        AdoParam.DbType = DbType.Binary

                        sqlCmd.Length = 0
                        sqlCmd.Append("INSERT INTO [ZWScenes] (")
                        sqlCmd.Append("[SceneName],")
                        sqlCmd.Append("[SceneNameUCASE],")
                        sqlCmd.Append("[HomeID],")
                        sqlCmd.Append("[object_version],")
                        sqlCmd.Append("[object_data]")
                        sqlCmd.Append(") VALUES (")
                        sqlCmd.Append(DBTextQ(Scene.SceneName.Trim) & ",")
                        sqlCmd.Append(DBTextQ(Scene.SceneName.Trim.ToUpper) & ",")
                        sqlCmd.Append(DBTextQ(Scene.HomeID.Trim.ToUpper) & ",")
                        sqlCmd.Append(Scene.Version.ToString(P) & ",")
                        sqlCmd.Append("@ByteArray" & ParamIndex.ToString)
                        sqlCmd.Append(");")
                        AdoCmd.CommandText = sqlCmd.ToString
                        AdoCmd.Parameters.Add(AdoParam)
                        AdoCmd.ExecuteNonQuery()
                    End If
                Next
                ' Rows are committed even if some scenes failed to serialize; the return value
                ' reports that separately.
                AdoTrans.Commit()
                Return PassAllSerialization
            Catch ex As Exception
                LogError("Exception in SaveZWScenes(Array): " & ex.Message)
                Return False
            Finally
                ' The transaction is disposed first, then the command, then the connection is
                ' closed on every path out of the Try.
                If AdoTrans IsNot Nothing Then AdoTrans.Dispose()
                If AdoCmd IsNot Nothing Then AdoCmd.Dispose()
                AdoCon.Close()
                AdoCon.Dispose()
            End Try
        End SyncLock
    End Function

    Private Function ZWSceneAdd(ByRef Scene As clsZWScene) As Boolean
        If Scene Is Nothing Then Return False
        ' Both a non-blank name and a non-blank HomeID are required before anything is written.
        If Scene.HomeID Is Nothing Then Return False
        If String.IsNullOrEmpty(Scene.SceneName.Trim) Then Return False
        If String.IsNullOrEmpty(Scene.HomeID.Trim) Then Return False

        If gDebugLog Then LogDebugDB("ZWSceneAdd(Net/Name=" & Scene.HomeID & "/" & Scene.SceneName & ")")

        Dim AdoCon As SQLiteConnection = Nothing
        Dim AdoCmd As SQLiteCommand = Nothing
        SyncLock DBLock

            AdoCon = GetConnectionADODB(DBOpenMode.ReadWrite)
            ' SyncLock releases DBLock on this early return.
            If AdoCon Is Nothing Then Return False
            Dim AdoTrans As SQLiteTransaction = Nothing

            Try
                AdoCmd = AdoCon.CreateCommand()
                AdoTrans = AdoCon.BeginTransaction()

                Dim AdoParam As New SQLiteParameter("@ByteArray")
                Dim ResponseInfo As Byte() = Nothing
                ' On a serialization failure nothing has been executed, so returning here writes
                ' nothing.
                If Not SerializeObject(Scene, ResponseInfo) Then
                    AdoTrans.Dispose()
                    Return False
                End If
                AdoParam.Value = ResponseInfo
                AdoParam.DbType = DbType.Binary

                Dim sqlCmd As New StringBuilder
                sqlCmd.Append("INSERT INTO [ZWScenes] (")
                sqlCmd.Append("[SceneName],")
                sqlCmd.Append("[SceneNameUCASE],")
                sqlCmd.Append("[HomeID],")
                sqlCmd.Append("[object_version],")
                sqlCmd.Append("[object_data]")
                sqlCmd.Append(") VALUES (")
                ' The name is stored trimmed as typed, with an upper-cased copy used as the lookup
                ' key by update and delete. For example, " Movie Night " gives SceneName "Movie
                ' Night" and SceneNameUCASE "MOVIE NIGHT"; HomeID is stored trimmed and
                ' upper-cased.
                sqlCmd.Append(DBTextQ(Scene.SceneName.Trim) & ",")
                sqlCmd.Append(DBTextQ(Scene.SceneName.Trim.ToUpper) & ",")
                sqlCmd.Append(DBTextQ(Scene.HomeID.Trim.ToUpper) & ",")
                sqlCmd.Append(Scene.Version.ToString(P) & ",")
                sqlCmd.Append("@ByteArray")
                sqlCmd.Append(");")

                AdoCmd.CommandText = sqlCmd.ToString
                AdoCmd.Parameters.Add(AdoParam)
                AdoCmd.ExecuteNonQuery()
                ' This single-row insert gets its own transaction, which is committed only after
                ' ExecuteNonQuery succeeds.
                AdoTrans.Commit()
                Return True
            Catch SQLex As SQLiteException
                ' SQLite-specific failures log the provider error code in addition to the message.
                LogError("SQL Exception adding ZWave Scene record to the database: " & SQLex.Message & ", Code=" & SQLex.ErrorCode.ToString & ", Link=" & SQLex.HelpLink)
                Return False
            Catch ex As Exception
                LogError("Exception adding ZWave Scene record to the database: " & ex.Message)
                Return False
            Finally
                If AdoTrans IsNot Nothing Then AdoTrans.Dispose()
                AdoCmd.Dispose()
                AdoCon.Close()
                AdoCon.Dispose()
            End Try
        End SyncLock
    End Function

    Private Function ZWSceneUpdate(ByRef Scene As clsZWScene) As Boolean
        If Scene Is Nothing Then Return False
        ' Only the name is checked here; the HomeID is used later without a separate check.
        If StringIsNullOrEmpty(Scene.SceneName) Then Return False

        If gDebugLog Then LogDebugDB("ZWSceneUpdate(Name=" & Scene.SceneName & ")")

        Dim AdoCon As SQLiteConnection = Nothing
        Dim AdoCmd As SQLiteCommand = Nothing
        SyncLock DBLock

            AdoCon = GetConnectionADODB(DBOpenMode.ReadWrite)
            If AdoCon Is Nothing Then Return False
            Dim AdoTrans As SQLiteTransaction = Nothing

            Try
                AdoCmd = AdoCon.CreateCommand()
                AdoTrans = AdoCon.BeginTransaction()

                Dim AdoParam As New SQLiteParameter("@ByteArray")
                Dim ResponseInfo As Byte() = Nothing
                ' This return still passes through Finally, where the uncommitted transaction is
                ' disposed, so nothing is written.
                If Not SerializeObject(Scene, ResponseInfo) Then Return False
                AdoParam.DbType = DbType.Binary
                AdoParam.Value = ResponseInfo

                Dim sqlCmd As New StringBuilder
                sqlCmd.Append("UPDATE [ZWScenes] SET ")
                sqlCmd.Append("[SceneName]=")
                sqlCmd.Append(DBTextQ(Scene.SceneName.Trim) & ",")
                sqlCmd.Append("[SceneNameUCASE]=")
                sqlCmd.Append(DBTextQ(Scene.SceneName.Trim.ToUpper) & ",")
                sqlCmd.Append("[HomeID]=")
                sqlCmd.Append(DBTextQ(Scene.HomeID.Trim.ToUpper) & ",")
                sqlCmd.Append("[object_version]=")
                sqlCmd.Append(Scene.Version.ToString(P) & ",")
                sqlCmd.Append("[object_data]=@ByteArray")
                ' Unlike the batch UPDATE, the HomeID here is trimmed and upper-cased, which
                ' matches the form ZWSceneAdd stores.
                sqlCmd.Append(" WHERE [SceneNameUCASE]=" & DBTextQ(Scene.SceneName.Trim.ToUpper) & " AND [HomeID]=" & DBTextQ(Scene.HomeID.Trim.ToUpper))
                sqlCmd.Append(";")

                AdoCmd.CommandText = sqlCmd.ToString
                AdoCmd.Parameters.Add(AdoParam)
                ' The affected row count is not checked, so the method returns True even when no
                ' row matched the WHERE clause.
                AdoCmd.ExecuteNonQuery()
                AdoTrans.Commit()
                Return True
            Catch SQLex As SQLiteException
                LogError("SQL Exception updating ZWave Scene record in the database: " & SQLex.Message & ", Code=" & SQLex.ErrorCode.ToString & ", Link=" & SQLex.HelpLink)
                Return False
            Catch ex As Exception
                LogError("Exception updating ZWave Scene record in the database: " & ex.Message)
                Return False
            Finally
                If AdoTrans IsNot Nothing Then AdoTrans.Dispose()
                AdoCmd.Dispose()
                AdoCon.Close()
                AdoCon.Dispose()
            End Try
        End SyncLock
    End Function

    Friend Function DeleteZWScene(ByRef Scene As clsZWScene) As Boolean
        If Scene Is Nothing Then Return False
        ' Forwards the scene's own name and HomeID; a null scene returns False without touching
        ' the database.
        Return DeleteZWScene(Scene.SceneName, Scene.HomeID)
    End Function

    ''' <summary>
    ''' Name and HomeID must both be non-blank; HomeID is always compared trimmed and upper-cased,
    ''' the same form the add path stores.
    ''' </summary>
    Friend Function DeleteZWScene(ByVal SceneName As String, ByVal HomeID As String) As Boolean
        If SceneName Is Nothing Then Return False
        If String.IsNullOrEmpty(SceneName.Trim) Then Return False
        If HomeID Is Nothing Then Return False
        If String.IsNullOrEmpty(HomeID.Trim) Then Return False

        If gDebugLog Then LogDebugDB("DeleteZWScene(" & SceneName & ")")

        Dim AdoCon As SQLiteConnection = Nothing
        Dim AdoCmd As SQLiteCommand = Nothing
        SyncLock DBLock

            AdoCon = GetConnectionADODB(DBOpenMode.ReadWrite)
            If AdoCon Is Nothing Then Return False

            Try
                AdoCmd = AdoCon.CreateCommand
                ' First tries an exact match on the trimmed name as stored.
                AdoCmd.CommandText = "DELETE from ZWScenes where [SceneName] = " & DBTextQ(SceneName.Trim) & " AND [HomeID]=" & DBTextQ(HomeID.Trim.ToUpper)
                ' If nothing was deleted, it retries on the upper-cased key. For example, "movie
                ' night" finds no exact row but then deletes the row stored as "Movie Night".
                If AdoCmd.ExecuteNonQuery() < 1 Then
                    AdoCmd.CommandText = "DELETE from ZWScenes where [SceneNameUCASE] = " & DBTextQ(SceneName.Trim.ToUpper) & " AND [HomeID]=" & DBTextQ(HomeID.Trim.ToUpper)
                    If AdoCmd.ExecuteNonQuery() < 1 Then
                        ' Returns False only when neither DELETE removed a row. No transaction is
                        ' used, so each statement takes effect immediately.
                        Return False
                    End If
                End If
                Return True
            Catch ex As Exception
                LogError("Delete (ZWScenes) Error: " & ex.Message)
                Return False
            Finally
                ' The command and connection are released on every exit from the Try, including
                ' both early returns.
                AdoCmd.Dispose()
                AdoCon.Close()
                AdoCon.Dispose()
            End Try
        End SyncLock
    End Function

End Class
End Namespace
