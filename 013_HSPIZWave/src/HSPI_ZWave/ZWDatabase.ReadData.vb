' Rebuilds a Z-Wave data object from the current row of a SQLite reader: it deserializes the
' object_data column into a storage record and converts that record, and falls back to an
' older-format reader when deserialization fails.
Imports System.Data.SQLite
Imports HSPI_ZWave.Database_Storage

Namespace HSPI_ZWave
Partial Friend Class ZWDatabase

    Private Function SQLReader_ZWData(ByRef ZW As clsZWaveDataV3dot0, ByRef SQLreader As SQLiteDataReader) As Boolean
        Try

            Dim SecurePro As System.Byte() = New System.Byte(3) {&HAA, &HBB, &HCC, &HDD}
            Dim dev As Scheduler.Classes.DeviceClass = Nothing
            Dim Extra As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing
            Dim inter As New clsZWaveRoot_3dot0(255, SecurePro)
            Dim dbstore As clsDBStore = Nothing
            Dim data As Byte() = Nothing

            ' ZW starts as a placeholder, and the failure paths handled here reset it to Nothing
            ' before returning False.
            ZW = New clsZWaveDataV3dot0(inter, 99999)

            ' The method returns as soon as it meets a column named object_data (matched
            ' case-insensitively), so any later columns are never examined.
            For idx As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(idx).ToLower
                    Case "object_data"

                        Database_Utils.ReadDB(data, SQLreader, idx)
                        If (data Is Nothing) Then
                            ZW = Nothing
                            Return False
                        End If
                        ' An empty byte array is rejected just like a missing one.
                        If (data.Length < 1) Then
                            ZW = Nothing
                            Return False
                        End If

                        Try
                            dbstore = New clsDBStore
                            ' A False result and a thrown exception both hand the same row to the
                            ' older-version reader, whose result becomes this method's result.
                            If (Not Util.DeSerializeObject(data, dbstore, "[Read Data(A)]", True)) Then
                                ' Is bad record, most likely not 'complete' 
                                ' Try that older version now
                                Return SQLReader_ZWData_OlderVersions(ZW, SQLreader)
                            End If
                        Catch ex As Exception
                            Return SQLReader_ZWData_OlderVersions(ZW, SQLreader)
                        End Try

                        ZW = Database_Utils.Convert_DBStorage_to_DATA(dbstore)
                        If (ZW Is Nothing) Then
                            Return False
                        End If

                        Return True

                End Select
            Next

            ' Reached only when the row has no object_data column.
            ZW = Nothing
            Return False

        Catch ex As Exception
            ' Exceptions are written to the log only when debug logging is on, and are always
            ' reported to the caller as False.
            If gDebugLog Then
                Util.LogDebugDB("Exception in SQLReader for ZW Data Record: " & ex.Message, Nothing, "")
            End If
            ZW = Nothing
            Return False
        End Try
    End Function


End Class
End Namespace
