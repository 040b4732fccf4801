' Persists Z-Wave data to the SQLite database while holding the shared Util.DBLock. An array of
' per-device data objects becomes ZWData rows, each written by UPDATE or INSERT inside one
' transaction, and a network object becomes one ZWNetwork row. ZWNetworkAddUpdate is the entry
' point for networks: it asks ZWNetworkExistsInDB whether the home ID is stored, then calls
' ZWNetworkAdd or ZWNetworkUpdate. Objects are serialized with Util.SerializeObject and sent as
' binary SQL parameters, while numeric fields are written straight into the SQL text. Both writers
' shown here open their own read-write connection and close it before returning.
Imports System.Data.SQLite
Imports System.Text
Imports HomeSeerAPI

Namespace HSPI_ZWave

Partial Friend Class ZWDatabase

   ''' <summary>
   ''' Writes each usable element of ZWD to ZWData, choosing UPDATE or INSERT by whether its dvRef
   ''' is among the references already stored. It returns False for a Nothing array and True at once
   ''' for an empty one. Otherwise it returns True only if no attempted write threw and the commit
   ''' succeeded; skipped elements do not change the result.
   ''' </summary>
   Private Function ZWDataUpdateArray(ByRef ZWD() As clsZWaveDataV3dot0) As Boolean

      If (ZWD Is Nothing) Then Return False
      If ZWD.Count < 1 Then Return True

      Dim DVRefs As List(Of Integer) = Nothing

      ' A failure to read the existing references is swallowed and treated as an empty list, so
      ' every element then goes down the INSERT path.
      Try
         DVRefs = GetZWDatasRefs()
      Catch ex As Exception
         DVRefs = Nothing
      End Try

      If (DVRefs Is Nothing) Then DVRefs = New List(Of Integer)

      Dim retval As Boolean = True

      Dim connection As SQLiteConnection = Nothing
      Dim command As SQLiteCommand = Nothing
      Dim z As clsZWaveDataV3dot0 = Nothing
      Dim zs As Database_Storage.clsDBStore = Nothing
      Dim p As SQLiteParameter
      Dim hp As SQLiteParameter

      ' The connection is opened and used entirely inside Util.DBLock, so other code that takes
      ' the same lock cannot interleave with this transaction.
      SyncLock Util.DBLock
         connection = GetConnectionADODB(DBOpenMode.ReadWrite)
         ' Returning from inside SyncLock releases the lock; no command or transaction exists yet
         ' at this point.
         If connection Is Nothing Then Return False

         Dim transaction As SQLiteTransaction = Nothing

         ' One command object is reused for every element, and its Parameters collection is never
         ' cleared, so parameters from earlier iterations stay attached; this is why each
         ' parameter name carries a numeric suffix.
         command = connection.CreateCommand()
         transaction = connection.BeginTransaction()

         Dim SQLbytes() As Byte = Nothing
         Dim ParameterCount As Integer = 0
         Dim sb As New StringBuilder

         ' Elements are skipped without affecting the return value when they are Nothing, have a
         ' missing or blank HomeID, or have a dvRef below 1.
         For Each z In ZWD
            If (z Is Nothing) Then Continue For
            If (z.HomeID Is Nothing) OrElse (String.IsNullOrEmpty(z.HomeID.Trim)) Then Continue For
            If (z.dvRef < 1) Then Continue For

            Try
               ' A conversion that throws or yields Nothing also skips the element silently.
               zs = Database_Utils.Convert_DATA_to_DBStore(z)
               If zs Is Nothing Then Continue For
            Catch ex As Exception
               Continue For
            End Try

            ' ParameterCount advances only for elements that passed every check. For example, the
            ' third accepted element uses @ByteArray3 and @HomeID3, which keeps names unique
            ' within the growing parameter collection.
            ParameterCount += 1

            'determine if this device already exists in the database
            If DVRefs.Contains(z.dvRef) Then
               'this device already exists, so update it
               Try
                  ' If serialization returns False, the element is skipped and retval stays
                  ' unchanged; only an exception marks the batch as failed.
                  If Util.SerializeObject(zs, SQLbytes) Then
                     p = New SQLiteParameter("@ByteArray" & ParameterCount.ToString)
                     p.DbType = Data.DbType.Binary
                     p.Value = SQLbytes
                     hp = New SQLiteParameter("@HomeID" & ParameterCount.ToString)
                     hp.DbType = Data.DbType.String
                     ' The home ID is trimmed and upper-cased before storage, so " 1a2b " is
                     ' written as "1A2B".
                     hp.Value = z.HomeID.Trim.ToUpper
                     sb.Length = 0
                     sb.Append("UPDATE [ZWData] SET ")
                     ' dvRef and Version are formatted into the SQL text with Database_Utils.P,
                     ' while HomeID and the serialized object go in as parameters.
                     sb.Append("[dvRef]=" & z.dvRef.ToString(Database_Utils.P) & ",")
                     sb.Append("[HomeID]=@HomeID" & ParameterCount.ToString & ",")
                     sb.Append("[object_version]=" & z.Version.ToString(Database_Utils.P) & ",")
                     sb.Append("[object_data]=@ByteArray" & ParameterCount.ToString)
                     ' The row is matched on dvRef alone, so its stored HomeID is overwritten with
                     ' this element's HomeID.
                     sb.Append(" WHERE [dvRef]=" & z.dvRef.ToString(Database_Utils.P))
                     sb.Append(";")
                     command.CommandText = sb.ToString
                     command.Parameters.Add(p)
                     command.Parameters.Add(hp)
                     command.ExecuteNonQuery()

                  End If

               Catch ex As Exception
                  ' The loop continues after a failed statement, and statements that already ran
                  ' stay in the transaction, which is still committed below.
                  Util.LogError("SQL Exception updating (array) Z-Wave data record in the database: " & ex.Message)
                  retval = False
               End Try
            Else
               'this device does not exist, create it
               Try
                  If Util.SerializeObject(zs, SQLbytes) Then

                     p = New SQLiteParameter("@ByteArray" & ParameterCount.ToString)
                     p.DbType = Data.DbType.Binary
                     p.Value = SQLbytes
                     hp = New SQLiteParameter("@HomeID" & ParameterCount.ToString)
                     hp.DbType = Data.DbType.String
                     hp.Value = z.HomeID.Trim.ToUpper
                     sb.Length = 0
                     sb.Append("INSERT INTO [ZWData] (")
                     sb.Append("[dvRef],")
                     sb.Append("[HomeID],")
                     sb.Append("[object_version],")
                     sb.Append("[object_data]")
                     sb.Append(") VALUES (")
                     sb.Append(z.dvRef.ToString(Database_Utils.P) & ",")
                     sb.Append("@HomeID" & ParameterCount.ToString & ",")
                     sb.Append(z.Version.ToString(Database_Utils.P) & ",")
                     sb.Append("@ByteArray" & ParameterCount.ToString)
                     sb.Append(");")
                     command.CommandText = sb.ToString
                     command.Parameters.Add(p)
                     command.Parameters.Add(hp)
                     command.ExecuteNonQuery()

                  End If

               Catch ex As Exception
                  Util.LogError("SQL Exception adding (array) Z-Wave data record in the database: " & ex.Message)
                  retval = False
               End Try
            End If
         Next


         ' Commit runs even when some elements failed, so successful rows persist while the method
         ' returns False.
         Try
            transaction.Commit()
            Return retval
         Catch ex As SQLiteException
            Util.LogError("SQL Exception updating Z-Wave data record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink)
            Return False
         Catch ex As Exception
            Util.LogError("Exception updating Z-Wave data record in the database: " & ex.Message)
            Return False
         Finally
            ' The Finally block runs after the return value is decided, so the transaction,
            ' command and connection are released on every path out of the commit.
            transaction.Dispose()
            command.Dispose()
            connection.Close()
            connection.Dispose()
         End Try

      End SyncLock

   End Function
   ''' <summary>
   ''' Tests for existance of this unique Z-Wave Network record, and then conditionally either adds it, or updates it.
   ''' </summary>
   Friend Function ZWNetworkAddUpdate(ByRef Net As clsZWNetwork_V3dot0) As Boolean

      ' A network without a non-blank HomeID cannot be stored or looked up, so it is rejected
      ' before any logging or database access.
      If Net Is Nothing Then Return False
      If Net.HomeID Is Nothing Then Return False
      If String.IsNullOrEmpty(Net.HomeID.Trim) Then Return False

      If Globals.gDebugLog Then Util.LogDebugDB("ZWNetworkAddUpdate(Home=" & Net.HomeID & ")")

      ' A home ID of exactly "00000000" is refused without touching the database; the comparison
      ' uses the untrimmed value.
      If Net.HomeID = "00000000" Then Return False

      Dim i As enumExistsDB

      ' An exception from the existence check is mapped to Error_Occurred, so it ends in the final
      ' branch and returns False rather than guessing between add and update.
      Try
         i = ZWNetworkExistsInDB(Net.HomeID)
      Catch ex As Exception
         i = enumExistsDB.Error_Occurred
      End Try

      If i = enumExistsDB.No Then
         If Globals.gDebugLog Then Util.LogDebugDB("ZWNetworkAddUpdate(Home=" & Net.HomeID & ") CALLING ADD")
         Return ZWNetworkAdd(Net)
      ElseIf i = enumExistsDB.Yes Then
         If Globals.gDebugLog Then Util.LogDebugDB("ZWNetworkAddUpdate(Home=" & Net.HomeID & ") CALLING UPDATE")
         Return ZWNetworkUpdate(Net)
      Else
         If Globals.gDebugLog Then Util.LogDebugDB("ZWNetworkAddUpdate(Home=" & Net.HomeID & ") ERROR GETTING ZWROOT IN THE DATABASE")
         Return False
      End If

   End Function

   ''' <summary>
   ''' Attempts to add the supplied Z-Wave Network class object to the database.
   ''' </summary>
   Private Function ZWNetworkAdd(ByRef Net As clsZWNetwork_V3dot0) As Boolean
      ' Builds eleven binary parameters, one per per-node table of the network, plus a HomeID
      ' parameter, and inserts them as one ZWNetwork row in its own transaction. Any serialization
      ' failure returns False before the INSERT runs, so nothing is committed.
      If Net Is Nothing Then Return False

      If Globals.gDebugLog Then Util.LogDebugDB("ZWNetworkAdd(Home=" & Net.HomeID & ")")

      Dim connection As SQLiteConnection = Nothing
      Dim command As SQLiteCommand = Nothing


      SyncLock Util.DBLock
         connection = GetConnectionADODB(DBOpenMode.ReadWrite)
         If connection Is Nothing Then Return False

         Dim transaction As SQLiteTransaction = Nothing
         Try
            command = connection.CreateCommand()
            transaction = connection.BeginTransaction()

            ' P(10) holds eleven entries, 0 to 10. Entry i feeds the i-th column after
            ' object_version: 0 is RID, 1 is MC, 2 is MCE, and so on up to 10, which is ZWRoot.
            Dim P(10) As SQLiteParameter
            Dim SQLbytes() As Byte = Nothing

            For i As Integer = 0 To 10

               P(i) = New SQLiteParameter("@ByteArray" & i.ToString)
               ' SQLbytes is reset each pass so a case that serializes nothing cannot reuse the
               ' previous case's bytes.
               SQLbytes = Nothing

               'serialize each of the Net Arrays.
               Select Case i
                  Case 0
                     ' a(233) has 234 slots, 0 to 233, but only node IDs 1 to 232 are filled, so
                     ' the stored array is indexed directly by node ID and slots 0 and 233 keep
                     ' default values.
                     Dim a(233) As Byte
                     For x As Byte = 1 To 232
                        ' A node with no ZWRoot entry, or whose Exists is False, is stored as 0,
                        ' so each slot from 1 to 232 is always written.
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           a(x) = Net(x)
                        Else : a(x) = 0
                        End If
                     Next
                     Try
                        ' Returning here still runs the outer Finally, which disposes the
                        ' uncommitted transaction, so no partial row is written.
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 1
                     Dim a(233) As Byte
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           ' Convert.ToByte runs outside the inner Try, so a value that cannot
                           ' become a byte throws to the outer Catch, which logs it and returns
                           ' False.
                           a(x) = Convert.ToByte(Net.Multi_Channel(x))
                        Else : a(x) = Convert.ToByte(0)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 2
                     Dim a(233) As Byte
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           a(x) = Net.Multi_Channel_Endpoints(x)
                        Else : a(x) = Convert.ToByte(0)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 3
                     ' Cases 3 and 4 store Boolean arrays with the same node-ID indexing, and
                     ' missing nodes are stored as False.
                     Dim a(233) As Boolean
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           a(x) = Net.Classes_Present(x)
                        Else : a(x) = False
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 4
                     Dim a(233) As Boolean
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           a(x) = Net.Secure_Classes_Present(x)
                        Else : a(x) = False
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 5
                     ' Cases 5 to 8 store one List(Of Byte) per node. Missing nodes and nodes with
                     ' no classes get an empty list, so slots 1 to 232 are never Nothing; slots 0
                     ' and 233 stay Nothing.
                     Dim a(233) As List(Of Byte)
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           If (Net.Classes_Supported(x) Is Nothing) OrElse (Net.Classes_Supported(x).Length < 1) Then
                              a(x) = New List(Of Byte)
                           Else
                              a(x) = New List(Of Byte)
                              For n As Integer = 0 To Net.Classes_Supported(x).Length - 1
                                 ' Each class value is converted to a byte one at a time, so a
                                 ' single value out of byte range aborts the whole add through the
                                 ' outer Catch.
                                 a(x).Add(Convert.ToByte(Net.Classes_Supported(x)(n)))
                              Next
                           End If
                        Else : a(x) = New List(Of Byte)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 6
                     Dim a(233) As List(Of Byte)
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           If (Net.Classes_Controlled(x) Is Nothing) OrElse (Net.Classes_Controlled(x).Length < 1) Then
                              a(x) = New List(Of Byte)
                           Else
                              a(x) = New List(Of Byte)
                              For n As Integer = 0 To Net.Classes_Controlled(x).Length - 1
                                 a(x).Add(Convert.ToByte(Net.Classes_Controlled(x)(n)))
                              Next
                           End If
                        Else : a(x) = New List(Of Byte)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 7
                     Dim a(233) As List(Of Byte)
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           If (Net.Classes_Supported_Secure(x) Is Nothing) OrElse (Net.Classes_Supported_Secure(x).Length < 1) Then
                              a(x) = New List(Of Byte)
                           Else
                              a(x) = New List(Of Byte)
                              For n As Integer = 0 To Net.Classes_Supported_Secure(x).Length - 1
                                 a(x).Add(Convert.ToByte(Net.Classes_Supported_Secure(x)(n)))
                              Next
                           End If
                        Else : a(x) = New List(Of Byte)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 8
                     Dim a(233) As List(Of Byte)
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) AndAlso (Net.ZWRoot(x).Exists) Then
                           If (Net.Classes_Controlled_Secure(x) Is Nothing) OrElse (Net.Classes_Controlled_Secure(x).Length < 1) Then
                              a(x) = New List(Of Byte)
                           Else
                              a(x) = New List(Of Byte)
                              For n As Integer = 0 To Net.Classes_Controlled_Secure(x).Length - 1
                                 a(x).Add(Convert.ToByte(Net.Classes_Controlled_Secure(x)(n)))
                              Next
                           End If
                        Else : a(x) = New List(Of Byte)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 9
                     ' Case 9 takes its size from Net.mvarCCVer rather than 233 and ignores
                     ' ZWRoot. Slot 0 stays Nothing, and existing lists are placed in the array as
                     ' they are, without copying.
                     Dim a(Net.mvarCCVer.Length - 1) As List(Of Class_NoObfuscation.strCCVer)
                     For x As Integer = 1 To Net.mvarCCVer.Length - 1
                        If Net.mvarCCVer(x) Is Nothing Then
                           a(x) = New List(Of Class_NoObfuscation.strCCVer)
                        Else
                           a(x) = Net.mvarCCVer(x)
                        End If
                     Next
                     Try
                        If Not Util.SerializeObject(a, SQLbytes) Then Return False
                     Catch ex As Exception
                        Return False
                     End Try
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
                  Case 10
                     ' Case 10 converts every non-Nothing root, even those whose Exists is False,
                     ' unlike the earlier cases. Roots that convert to Nothing are dropped, so
                     ' this list is compact and not indexed by node ID.
                     Dim z As New List(Of Database_Storage.clsDBStore)
                     Dim zs As Database_Storage.clsDBStore = Nothing
                     For x As Byte = 1 To 232
                        If Not (Net.ZWRoot(x) Is Nothing) Then
                           zs = Database_Utils.Convert_ROOT_to_DBStorage(Net.ZWRoot(x))
                           If zs IsNot Nothing Then z.Add(zs)
                        End If
                     Next
                     ' When no root converts, serialization is skipped and SQLbytes stays Nothing,
                     ' so the ZWRoot column receives a null parameter value.
                     If (z IsNot Nothing) AndAlso (z.Count > 0) Then
                        Try
                           If Not Util.SerializeObject(z, SQLbytes) Then Return False
                        Catch ex As Exception
                           Return False
                        End Try
                     End If
                     P(i).DbType = Data.DbType.Binary
                     P(i).Value = SQLbytes
               End Select

            Next

            Dim hp As New SQLiteParameter("@HomeID")
            hp.DbType = Data.DbType.String
            ' The home ID is stored exactly as supplied, whereas the ZWData path trims and
            ' upper-cases it.
            hp.Value = Net.HomeID

            Dim sb As New StringBuilder
            sb.Append("INSERT INTO [ZWNetwork] (")
            sb.Append("[HomeID],")
            sb.Append("[object_version],")
            sb.Append("[RID],")
            sb.Append("[MC],")
            sb.Append("[MCE],")
            sb.Append("[CP],")
            sb.Append("[SCP],")
            sb.Append("[CS],")
            sb.Append("[CC],")
            sb.Append("[CSS],")
            sb.Append("[CCS],")
            sb.Append("[CCVer],")
            sb.Append("[ZWRoot]")
            sb.Append(") VALUES (")
            sb.Append("@HomeID,")
            sb.Append(Net.Version.ToString(Database_Utils.P) & ",")
            ' This loop writes @ByteArray0 through @ByteArray9, each followed by a comma;
            ' @ByteArray10 is appended separately so the list ends without a trailing comma,
            ' giving eleven placeholders for the eleven columns from RID to ZWRoot.
            For i As Integer = 0 To 9
               sb.Append("@ByteArray" & i.ToString & ",")
            Next
            sb.Append("@ByteArray10")
            sb.Append(");")
            command.CommandText = sb.ToString
            For i As Integer = 0 To 10
               command.Parameters.Add(P(i))
            Next
            command.Parameters.Add(hp)
            command.ExecuteNonQuery()
            ' The commit happens only after the single INSERT succeeds. Any SQLite error goes to
            ' the SQLiteException handler, and the transaction is disposed without being
            ' committed.
            transaction.Commit()
            Return True
         Catch ex As SQLiteException
            Util.LogError("SQL Exception adding Z-Wave Network record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink)
            Return False
         Catch ex As Exception
            Util.LogError("Exception adding Z-Wave Network record to the database: " & ex.Message)
            Return False
         Finally
            ' The transaction may still be Nothing if an exception was raised before
            ' BeginTransaction returned, hence the guard.
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Close()
            connection.Dispose()
         End Try

      End SyncLock

   End Function

End Class

End Namespace
