' clsDBStore is a serializable object store keyed by case-insensitive names and backed by a
' SortedList that is created on first use. Every key is trimmed and lowercased on add, lookup and
' remove, so " Foo" and "foo" name the same entry. Entries stay sorted by that normalized key, and
' the index-based getters walk that order. Failures are reported by returning False, Nothing or ""
' rather than by throwing, and most access takes a SyncLock on the list's SyncRoot.
Namespace HSPI_ZWave
Module Database_Storage

    <Serializable()>
    Public Class clsDBStore

        ''' <summary>
        ''' Stays Nothing until a method calls CheckNamed; NamedCount and GetNamedKeys test for
        ''' Nothing themselves instead of creating it.
        ''' </summary>
        Private Ncol As SortedList = Nothing


        Public ReadOnly Property Version As Single
            Get
                Return 1.0
            End Get
        End Property

        Private Sub CheckNamed()
            If Ncol Is Nothing Then
                ' CompareExchange stores the new list only if Ncol is still Nothing, so threads
                ' racing here all end up using the same instance.
                System.Threading.Interlocked.CompareExchange(Ncol, New SortedList, Nothing)
            End If
        End Sub

        Public Function NamedCount() As Integer
            If Ncol Is Nothing Then Return 0
            Return Ncol.Count
        End Function
        ''' <summary>
        ''' Returns False for a Nothing or blank key, a Nothing object or a key that already exists,
        ''' and never overwrites: after AddNamed("Node", a), AddNamed(" NODE ", b) returns False and
        ''' "node" still maps to a.
        ''' </summary>
        Public Function AddNamed(ByVal Key As String, ByVal Obj As Object) As Boolean

            Try

                If Key Is Nothing Then Return False
                If String.IsNullOrEmpty(Key.Trim) = True Then Return False
                If Obj Is Nothing Then Return False

                CheckNamed()

                SyncLock Ncol.SyncRoot
                    Try

                        If Ncol.ContainsKey(Key.Trim.ToLower) = True Then Return False
                        ' Monitor locks are reentrant for the thread that holds them, so locking
                        ' the same SyncRoot again here does not block.
                        SyncLock Ncol.SyncRoot
                            Ncol.Add(Key.Trim.ToLower, Obj)
                        End SyncLock
                        Return True

                    Catch ex As Exception
                        Return False
                    End Try
                End SyncLock


            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns True only when an entry existed under the normalized key and was removed.
        ''' </summary>
        Public Function RemoveNamed(ByVal Key As String) As Boolean

            '--------------------------------------------------------------------------------------------------
            'Name:		RemoveNamed
            'Inputs:	Key
            'Returns:	True or False
            '--------------------------------------------------------------------------------------------------
            Try


                If Key Is Nothing Then Return False
                If String.IsNullOrEmpty(Key.Trim) = True Then Return False

                CheckNamed()
                Try

                    SyncLock Ncol.SyncRoot

                        If Ncol.ContainsKey(Key.Trim.ToLower) = False Then Return False
                        Ncol.Remove(Key.Trim.ToLower)

                    End SyncLock

                    Return True

                Catch ex As Exception
                    Return False
                End Try

            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' AddNamed rejects Nothing objects, so a Nothing result from this lookup means the key was
        ''' not found.
        ''' </summary>
        Public Function GetNamed(Key As String) As Object

            Try

                If Key Is Nothing Then Return Nothing
                If String.IsNullOrEmpty(Key.Trim) = True Then Return Nothing

                CheckNamed()
                SyncLock Ncol.SyncRoot
                    If Ncol.ContainsKey(Key.Trim.ToLower) = False Then Return Nothing
                    Return Ncol.Item(Key.Trim.ToLower)
                End SyncLock

            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Index counts in sorted key order, not insertion order: after adding "b" and then "a",
        ''' index 0 returns the object stored under "a". Indexes outside 0 to Count-1 return
        ''' Nothing.
        ''' </summary>
        Public Function GetNamed(ByVal Index As Integer) As Object

            '------------------------------------------------------------------------------------------
            '
            'Name:		GetNamed
            'Inputs:	Index
            'Returns:	Retrieved object
            '------------------------------------------------------------------------------------------
            Try

                If Index < 0 Then Return Nothing

                CheckNamed()
                If Index > Ncol.Count - 1 Then Return Nothing
                Return Ncol.GetByIndex(Index)

            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Pairs with GetNamed(Index) and returns the stored key in its trimmed, lowercased form,
        ''' or "" when the index is out of range.
        ''' </summary>
        Public Function GetNamedKey(ByVal Index As Integer) As String

            '------------------------------------------------------------------------------------------
            '
            'Name:		GetNamedKey
            'Inputs:	Index
            'Returns:	Retrieved key
            '------------------------------------------------------------------------------------------

            Try

                If Index < 0 Then Return ""
                CheckNamed()
                SyncLock Ncol.SyncRoot
                    If Index > Ncol.Count - 1 Then Return ""
                    Return Ncol.GetKey(Index).ToString
                End SyncLock

            Catch ex As Exception
                Return ""
            End Try

        End Function

        Public Function GetNamedKeys() As String()

            '--------------------------------------------------------------------------------------------------
            'Name:		GetNamedKeys
            'Inputs:	Nothing
            'Returns:	String array of keys
            '--------------------------------------------------------------------------------------------------
            Try


                ' Returns Nothing only while the list has never been created; once it exists, an
                ' empty store gives an empty array.
                If Ncol Is Nothing Then Return Nothing

                Dim L As IList

                Dim col As New List(Of String)

                SyncLock Ncol.SyncRoot
                    ' GetKeyList is a live view of the list, so the keys are copied under the lock
                    ' and the caller gets a snapshot unaffected by later changes.
                    L = Ncol.GetKeyList

                    For n As Integer = 0 To L.Count - 1
                        col.Add(L.Item(n).ToString)
                    Next
                End SyncLock

                Return col.ToArray

            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Does nothing unless Confirm is True, and any exception during the clear is swallowed.
        ''' </summary>
        Public Sub ClearAllNamed(ByVal Confirm As Boolean)

            '--------------------------------------------------------------------------------------------------
            'Name:		ClearAllNamed
            'Inputs:	Confirm (boolean)
            'Returns:	Nothing
            '--------------------------------------------------------------------------------------------------
            If Confirm = False Then Exit Sub

            Try

                CheckNamed()
                SyncLock Ncol.SyncRoot
                    Ncol.Clear()
                End SyncLock

            Catch ex As Exception
            End Try

        End Sub

    End Class


End Module
End Namespace
