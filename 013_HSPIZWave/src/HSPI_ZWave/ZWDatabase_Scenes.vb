Imports System.Data.SQLite

Namespace HSPI_ZWave
''' <summary>
''' Reading the ZWScenes table, which SaveZWScenes and DeleteZWScene write.
''' </summary>
Partial Friend Class ZWDatabase

    ''' <summary>A scene waiting to be saved or deleted by CheckProcess_Scene.</summary>
    Friend Structure str_ToProcess_Scene
        Public Scene As clsZWScene
    End Structure

    ''' <summary>
    ''' The stored scenes of one network, or of all networks for "*". Returns Nothing when the
    ''' table has no rows or cannot be read; rows that do not deserialize are skipped.
    ''' </summary>
    Friend Function GetZWScenes(ByVal HomeID As String) As List(Of clsZWScene)
        If gDebugLog Then LogDebugDB("GetZWScenes(HomeID=" & HomeID & ")")
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing
            Try
                cmd = conn.CreateCommand
                cmd.CommandText = "SELECT object_data FROM ZWScenes"
                If HomeID IsNot Nothing AndAlso HomeID.Trim <> "*" Then
                    cmd.CommandText &= " WHERE [HomeID]=@HomeID"
                    cmd.Parameters.AddWithValue("@HomeID", HomeID.Trim.ToUpper)
                End If
                Dim Ret As New List(Of clsZWScene)
                Using rdr As SQLiteDataReader = cmd.ExecuteReader
                    Do While rdr.Read
                        Dim bb() As Byte = Nothing
                        ReadDB(bb, rdr, 0)
                        Dim o As Object = Nothing
                        If bb IsNot Nothing AndAlso DeSerializeObject(bb, o, "[Read ZWScenes]") AndAlso TypeOf o Is clsZWScene Then
                            Ret.Add(DirectCast(o, clsZWScene))
                        End If
                    Loop
                End Using
                If Ret.Count = 0 Then Return Nothing
                Return Ret
            Catch ex As Exception
                LogError("Error, Exception in GetZWScenes: " & ex.Message)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try
        End SyncLock
    End Function

    ''' <summary>"HomeID_SceneName" of every stored scene, as SaveZWScenesArray matches them.</summary>
    Private Function GetZWSceneNamesAndHomeIDs() As List(Of String)
        Dim Ret As New List(Of String)
        Dim conn As SQLiteConnection = GetConnectionADODB(DBOpenMode.Read)
        If conn Is Nothing Then Return Nothing
        Try
            Using cmd As SQLiteCommand = conn.CreateCommand
                cmd.CommandText = "SELECT [HomeID], [SceneName] FROM ZWScenes"
                Using rdr As SQLiteDataReader = cmd.ExecuteReader
                    Do While rdr.Read
                        Ret.Add(rdr.GetString(0) & "_" & rdr.GetString(1))
                    Loop
                End Using
            End Using
            Return Ret
        Catch ex As Exception
            LogError("Error, Exception in GetZWSceneNamesAndHomeIDs: " & ex.Message)
            Return Nothing
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>Deletes, then saves, the scenes waiting in ToDelete_Scene and ToSave_Scene.</summary>
    Friend Sub CheckProcess_Scene()
        For Each p As str_ToProcess_Scene In ToDelete_Scene.ToArray
            If p.Scene IsNot Nothing Then DeleteZWScene(p.Scene)
        Next
        ToDelete_Scene.Clear()
        For Each p As str_ToProcess_Scene In ToSave_Scene.ToArray
            If p.Scene IsNot Nothing Then ZWSceneAddUpdate(p.Scene)
        Next
        ToSave_Scene.Clear()
    End Sub
End Class
End Namespace
