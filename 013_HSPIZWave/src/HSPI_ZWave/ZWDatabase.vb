' Keeps Z-Wave network, per-device and scene records in a SQLite file, plus a Control row holding
' the schema version. CreateDB builds the file and its four tables; GetDBVersion reads the version
' back. Every other access opens a fresh connection through GetConnectionADODB, which uses the
' path in mDBFileName (set by CreateDB or SetDB), inside a SyncLock on DBLock, and closes it
' before leaving. SaveZWData sends single records to ZWDataAddUpdate, which checks
' ZWDataExistsInDB by dvRef and then calls ZWDataAdd or ZWDataUpdate. Those methods convert the
' record, serialize it into a blob and write it in a transaction.
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Data.SQLite

Imports HSPI_ZWave.ZWDatabase

Imports System.Runtime.CompilerServices

Namespace HSPI_ZWave
Partial Friend Class ZWDatabase

    ''' <summary>
    ''' Set once the opening message has been logged, so GetConnectionADODB writes the database name
    ''' to the log on the first successful file check rather than on every connection.
    ''' </summary>
    Dim bWroteDBName As Boolean = False

    ''' <summary>
    ''' Compared with mDBFileName before logging; while it is empty it adds no further log lines.
    ''' </summary>
    Dim gDBFileNamePrev As String = ""

    ''' <summary>
    ''' Path of the SQLite file that every connection opens, stored as given; FixPath is applied
    ''' where it is used.
    ''' </summary>
    Dim mDBFileName As String = ""

    ''' <summary>
    ''' Declared without New, so it is Nothing until something assigns a list.
    ''' </summary>
    Friend ToDelete As List(Of Integer)

    Dim InProcess As Boolean = False

    ''' <summary>
    ''' Pending scene entries, created empty with the instance, as is ToSave_Scene below.
    ''' </summary>
    Dim ToDelete_Scene As New List(Of str_ToProcess_Scene)

    Dim ToSave_Scene As New List(Of str_ToProcess_Scene)

#Region " Making database then adding tables. "

    ''' <summary>
    ''' Creates the file if it is missing, then runs the CREATE statements for Control, ZWNetwork,
    ''' ZWData and ZWScenes, and writes the version row. Returns True only if every statement ran.
    ''' Because the statements use plain CREATE TABLE, running this on a file that already has these
    ''' tables throws, and the method returns False.
    ''' </summary>
    Friend Function CreateDB(ByVal dbname As String) As Boolean

        Dim sSQL As String = ""

        Dim DBConn As New SQLite.SQLiteConnection
        Dim cmdDB As SQLiteCommand = Nothing

        Try
            ' Stored first, so later GetConnectionADODB calls point at this file even when
            ' creation fails part way.
            mDBFileName = dbname

            ' The second argument, False, gives a read/write connection string; schema creation
            ' cannot run on a read-only connection.
            DBConn.ConnectionString = GetConnectString(FixPath(dbname), False)

            ' The directory and an empty SQLite file are made only when the file is missing; an
            ' existing file is opened as it is.
            If FileExists(dbname) = False Then
                'Create the new SQLlite file.
                Dim DBDir As String = IO.Path.GetDirectoryName(FixPath(dbname))
                If Not IO.Directory.Exists(DBDir) Then IO.Directory.CreateDirectory(DBDir)
                SQLiteConnection.CreateFile(FixPath(dbname))
            End If

            DBConn.Open()

            ' Written into the Control row with ID 1, which is the row GetDBVersion reads back.
            Dim newdbversion As Integer = 20140824

            'Define Control table.
            sSQL = "CREATE TABLE [Control]("
            sSQL &= "[ID] integer NOT NULL UNIQUE,"
            sSQL &= "[Database_Version] integer NOT NULL UNIQUE"
            sSQL &= ");"

            ' Each statement gets a fresh command, and the previous command is disposed before it
            ' is replaced.
            cmdDB = DBConn.CreateCommand
            cmdDB.CommandText = sSQL
            cmdDB.ExecuteNonQuery()

            sSQL = "INSERT INTO [Control] ("
            sSQL &= "[ID],[Database_Version]"
            sSQL &= ") VALUES ("
            sSQL &= "1, " & newdbversion.ToString
            sSQL &= ");"

            cmdDB.Dispose()
            cmdDB = DBConn.CreateCommand
            cmdDB.CommandText = sSQL
            cmdDB.ExecuteNonQuery()

            'Define ZWNetwork table.
            sSQL = "CREATE TABLE [ZWNetwork] ("
            sSQL &= "[HomeID] text PRIMARY KEY NOT NULL UNIQUE,"
            sSQL &= "[object_version] real,"
            sSQL &= "[RID] blob,"
            sSQL &= "[MC] blob,"
            sSQL &= "[MCE] blob,"
            sSQL &= "[CP] blob,"
            sSQL &= "[SCP] blob,"
            sSQL &= "[CS] blob,"
            sSQL &= "[CC] blob,"
            sSQL &= "[CSS] blob,"
            sSQL &= "[CCS] blob,"
            sSQL &= "[CCVer] blob,"
            sSQL &= "[ZWRoot] blob"
            sSQL &= ");"
            ' The table and its index go out as one command text containing two statements.
            sSQL &= "CREATE INDEX [IX_HomeID] ON [ZWNetwork] ([HomeID]);"

            cmdDB.Dispose()
            cmdDB = DBConn.CreateCommand
            cmdDB.CommandText = sSQL
            cmdDB.ExecuteNonQuery()

            'Define ZWData table.
            sSQL = "CREATE TABLE [ZWData] ("
            ' The primary key allows one row per device reference, so an insert with an existing
            ' dvRef fails; ZWDataAddUpdate checks for the row before choosing between add and
            ' update.
            sSQL &= "[dvRef] integer PRIMARY KEY NOT NULL UNIQUE,"
            sSQL &= "[HomeID] text NOT NULL,"
            sSQL &= "[object_version] real,"
            sSQL &= "[object_data] blob"
            sSQL &= ");"
            sSQL &= "CREATE INDEX [IX_HomeID_Data] ON [ZWData] ([HomeID]);"

            cmdDB.Dispose()
            cmdDB = DBConn.CreateCommand
            cmdDB.CommandText = sSQL
            cmdDB.ExecuteNonQuery()

            'Define ZWScenes table.
            sSQL = "CREATE TABLE [ZWScenes] ("
            ' The table has no key. Duplicate scenes are kept out only by callers checking
            ' ZWSceneExistsInDB, which matches on SceneNameUCASE and HomeID.
            sSQL &= "[SceneName] text NOT NULL,"
            sSQL &= "[SceneNameUCASE] text NOT NULL,"
            sSQL &= "[HomeID] text NOT NULL,"
            sSQL &= "[object_version] real,"
            sSQL &= "[object_data] blob"
            sSQL &= ");"
            sSQL &= "CREATE INDEX [IX_SceneName] ON [ZWScenes] ([SceneName]);"
            sSQL &= "CREATE INDEX [IX_SceneNameUCASE] ON [ZWScenes] ([SceneNameUCASE]);"
            sSQL &= "CREATE INDEX [IX_HomeID_Scene] ON [ZWScenes] ([HomeID]);"

            cmdDB.Dispose()
            cmdDB = DBConn.CreateCommand
            cmdDB.CommandText = sSQL
            cmdDB.ExecuteNonQuery()

            cmdDB.Dispose()

            ' Closed here on success; the Finally block disposes the command and the connection
            ' again on every path, error exits included.
            DBConn.Close()
            DBConn.Dispose()
        Catch e As SQLiteException
            ' No transaction wraps the statements, so tables created before a failure stay in the
            ' file.
            Util.LogError("Database: SQL Error creating database on , = " & e.Message)
            Return False
        Catch ex As Exception
            Util.LogError("Database: General Exception Error creating database on , = " & ex.Message)
            Return False
        Finally
            If cmdDB IsNot Nothing Then cmdDB.Dispose()
            If DBConn IsNot Nothing Then DBConn.Dispose()
        End Try

        Return True

    End Function
#End Region

#Region " Getting the database version. "
    ''' <summary>
    ''' Reads Database_Version from the Control row with ID 1. InvalidDatabase is cleared only when
    ''' that column is actually found. The method returns -1 when the file cannot be opened, the row
    ''' is missing, or an exception occurs.
    ''' </summary>
    Friend Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer

        Dim DBVersion As Integer = -1

        ' Assume the file is invalid until the version column has been read.
        InvalidDatabase = True

        Dim cmd As SQLiteCommand = Nothing

        Dim r As SQLiteDataReader = Nothing
        Dim cn As SQLiteConnection = Nothing

        ' DBLock serializes database access across the methods here; each one opens its own
        ' connection inside the lock and closes it before releasing the lock.
        SyncLock DBLock
            Try

                cn = GetConnectionADODB(DBOpenMode.Read)
                If cn Is Nothing Then
                    Return -1
                End If

                cmd = cn.CreateCommand
                cmd.CommandText = "select * from Control WHERE ID = 1"

                r = cmd.ExecuteReader()

                If r.HasRows = True Then
                    While r.Read()
                        Dim iFieldCount As Integer
                        For iFieldCount = 0 To r.FieldCount - 1
                            ' Column names are lower-cased before comparing, so "Database_Version"
                            ' matches whatever its stored case.
                            Dim sFieldName As String = r.GetName(iFieldCount).ToLower()
                            If sFieldName = "database_version" Then
                                ReadDB(DBVersion, r, iFieldCount)
                                InvalidDatabase = False
                                Exit For
                            End If
                        Next
                    End While

                    r.Close()

                    ' For example, a row holding 20140824 returns that number. If the row exists
                    ' but has no database_version column, DBVersion keeps -1 and InvalidDatabase
                    ' stays True.
                    Return DBVersion
                End If

                r.Close()

                ' No Control row with ID 1 means -1, with InvalidDatabase still True.
                Return -1

            Catch ex As Exception
                Util.LogError("Exception in GetDBVersion: " & ex.Message)
                InvalidDatabase = True
                Return -1
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()

                ' A Return inside Try still runs this Finally block, so the connection is closed
                ' on every exit.
                If cn IsNot Nothing Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
        End SyncLock
    End Function

#End Region

#Region " Connection and Opening. "
    ''' <summary>
    ''' The same modes and lookup results as IRDatabase's: only Read opens read-only.
    ''' </summary>
    Friend Enum DBOpenMode
        Unknown = 0
        Read = 1
        ReadWrite = 2
        Exclusive = 3
    End Enum

    ''' <summary>
    ''' A three-way result for existence checks. Error_Occurred keeps a failed lookup apart from No,
    ''' so callers do not insert after an error.
    ''' </summary>
    Friend Enum enumExistsDB
        Yes
        No
        Error_Occurred
    End Enum

    ''' <summary>
    ''' Returns a newly opened connection to mDBFileName, and the caller must close and dispose it.
    ''' Returns Nothing when the file does not exist or the open fails. It never creates the file,
    ''' so CreateDB or an existing file must come first. Every mode except Read opens read/write.
    ''' </summary>
    Private Function GetConnectionADODB(Mode As DBOpenMode) As SQLiteConnection
        Dim sFile As String = ""
        Dim ts As TimeSpan = New TimeSpan
        Dim bReadOnly As Boolean

        Dim cn_Read As SQLiteConnection = Nothing

        If Mode = DBOpenMode.Read Then
            bReadOnly = True
        Else
            bReadOnly = False
        End If

        sFile = FixPath(mDBFileName)

        If gDebugLog = True Then
            LogDebugDB("GetADOConnection: " & sFile)
        End If

        Try
            cn_Read = New SQLiteConnection

            ' When the file is missing, the method falls through and returns Nothing without
            ' logging an error.
            If FileExists(FixPath(mDBFileName)) Then
                ' A leftover rollback journal is left in place for SQLite to roll back, which a
                ' read-only connection cannot do, so that open is made read/write.
                If FileExists(FixPath(mDBFileName & "-journal")) Then bReadOnly = False

                ' And binds tighter than Or, so this logs when nothing has been logged yet, or
                ' when a non-empty previous name differs from the current one.
                If bWroteDBName = False Or gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "" Then

                    LogInfo("Database: Opening (Mode=" & IIf(bReadOnly, "Read Only", "Read/Write") & ") up HomeSeer database " & sFile)
                    bWroteDBName = True

                End If

                Try
                    cn_Read.ConnectionString = GetConnectString(FixPath(sFile), bReadOnly)
                    cn_Read.Open()
                Catch ex As Exception
                    ' Open errors are logged and turned into Nothing, which every caller here
                    ' treats as failure.
                    LogError("Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message)
                    Return Nothing
                End Try

                Return cn_Read

            End If

            Return Nothing

        Catch ex As Exception
            LogError("GetConnection error " & ex.Message)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the provider string. Both variants use UTF-16 text and synchronous=Full and differ
    ''' only in read only. For example, ("zw.db", False) gives "data
    ''' source=zw.db;useutf16encoding=True;synchronous=Full;read only=False". An empty name is
    ''' logged and gives an empty string.
    ''' </summary>
    Private Function GetConnectString(DBFile As String, Optional bReadOnly As Boolean = True) As String
        If String.IsNullOrEmpty(DBFile) Then
            LogError("DB Connection string cannot be generated with a null file name.")
            Return ""
        End If
        If bReadOnly = True Then
            Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=True"
        Else
            Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=False"
        End If
    End Function

    Friend Function GetDB() As String
        Return mDBFileName
    End Function

    ''' <summary>
    ''' Only records the path; the file is neither checked nor created until a connection is
    ''' requested.
    ''' </summary>
    Friend Sub SetDB(sDatapath As String)

        If gDebugLog = True Then
            LogDebugDB("SetDB(" & sDatapath & ")")
        End If

        mDBFileName = sDatapath
    End Sub

    ''' <summary>
    ''' On Linux, backslashes become forward slashes, so "Data\zw.db" becomes "Data/zw.db"; on other
    ''' systems the path is returned unchanged.
    ''' </summary>
    Friend Function FixPath(fpath As String) As String
        If IsLinux = True Then
            Return (fpath.Replace("\", "/"))
        Else
            Return (fpath)
        End If
    End Function

    ''' <summary>
    ''' FixPath is applied before the check, so Windows-style paths still resolve on Linux.
    ''' </summary>
    Friend Function FileExists(fpath As String) As Boolean
        If IO.File.Exists(FixPath(fpath)) = True Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Saving to Databases. "
    ''' <summary>
    ''' Nothing returns False and an empty array returns True. An array of more than one element
    ''' goes to ZWDataUpdateArray in a single call, and only a one-element array goes through the
    ''' loop below. For example, three records use the array path, while a single Nothing element is
    ''' skipped and the method returns True.
    ''' </summary>
    Friend Function SaveZWData(ByRef ZWD() As clsZWaveDataV3dot0) As Boolean

        If ZWD Is Nothing Then
            Return False
        End If

        If ZWD.Count < 1 Then
            Return True
        End If

        Dim bWorked As Boolean = True
        Dim thisZW As clsZWaveDataV3dot0 = Nothing

        ' Any exception from the bulk path is logged and reported as False.
        If ZWD.Count > 1 Then
            Try
                bWorked = ZWDataUpdateArray(ZWD)
                Return bWorked
            Catch ex As Exception
                LogError("ERROR, Exception in SaveZWData(Array): " & ex.Message)
                Return False
            End Try
        End If

        Try
            ' Reached only with exactly one element. A failed add or update sets the result to
            ' False but is logged rather than thrown.
            For i As Integer = 0 To ZWD.Length - 1
                thisZW = ZWD(i)

                If thisZW Is Nothing Then
                    Continue For
                End If

                If ZWDataAddUpdate(thisZW) = False Then
                    bWorked = False
                    LogError("ERROR, Z-Wave Data object " & i.ToString & " failed to be updated or added to the database.")
                End If

            Next
            Return bWorked
        Catch ex As Exception
            LogError("ERROR, Exception in SaveZWData: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rejects Nothing, and rejects a HomeID of "00000000" before any database call, returning
    ''' False with no error log. Otherwise the result of ZWNetworkAddUpdate is returned, and a
    ''' failure is logged both to the debug log and as an error.
    ''' </summary>
    Friend Function SaveZWNetwork(ByRef Net As clsZWNetwork_V3dot0) As Boolean

        If Net Is Nothing Then
            Return False
        End If

        Dim bWorked As Boolean = True

        Try

            If Net.HomeID = "00000000" Then
                Return False
            End If

            If ZWNetworkAddUpdate(Net) = False Then
                bWorked = False

                If gDebugLog = True Then
                    LogDebugDB("Updating Z-Wave Network " & Net.HomeID & " in the database FAILED.")
                End If

                LogError("ERROR, Z-Wave Network " & Net.HomeID & " failed to be updated or added to the database.")
            End If
            Return bWorked
        Catch ex As Exception
            If gDebugLog = True Then
                LogDebugDB("Exception in SaveZWNetwork: " & ex.Message)
            End If

            LogError("ERROR, Exception in SaveZWNetwork: " & ex.Message)
            Return False
        End Try

    End Function
#End Region

#Region " Making sure an ZWData record exists and gets the correct number. "
    ''' <summary>
    ''' Looks the record up by dvRef and inserts it when absent or updates it when present. A lookup
    ''' error returns False without writing, so a row that may already exist is never re-inserted.
    ''' Dirty is cleared before the write starts, so it is False afterwards even when the write
    ''' returns False.
    ''' </summary>
    Friend Function ZWDataAddUpdate(ByRef ZW As clsZWaveDataV3dot0) As Boolean

        If ZW Is Nothing Then
            Return False
        End If

        'First check to see if it exists.
        Dim iExists As enumExistsDB

        If gDebugLog = True Then
            LogDebugDB("ZWDataAddUpdate(Ref=" & ZW.dvRef.ToString & ")")
        End If

        Try
            ' Any exception from the lookup is turned into Error_Occurred, which takes the
            ' no-write branch.
            iExists = ZWDataExistsInDB(ZW.dvRef)
        Catch ex As Exception
            iExists = enumExistsDB.Error_Occurred
        End Try

        If iExists = enumExistsDB.No Then

            'add it
            If gDebugLog = True Then
                LogDebugDB("ZWDataAddUpdate(Ref=" & ZW.dvRef.ToString & ") CALLING ADD")
            End If

            ZW.Dirty = False
            Return ZWDataAdd(ZW)
        ElseIf iExists = enumExistsDB.Yes Then
            'update it.

            If gDebugLog = True Then
                LogDebugDB("ZWDataAddUpdate(Ref=" & ZW.dvRef.ToString & ") CALLING UPDATE")
            End If

            ZW.Dirty = False
            Return ZWDataUpdate(ZW)
        Else
            'problem
            If gDebugLog = True Then
                LogDebugDB("ZWDataAddUpdate(Ref=" & ZW.dvRef.ToString & ") ERROR GETTING ZWDATA IN THE DATABASE")
            End If
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns Yes when any ZWData row has this dvRef and No when none does. Returns Error_Occurred
    ''' when no connection could be opened or the query threw. The reference is written into the SQL
    ''' text directly, not passed as a parameter.
    ''' </summary>
    Friend Function ZWDataExistsInDB(dvRef As Integer) As enumExistsDB
        If gDebugLog = True Then
            LogDebugDB("ZWDataExistsInDB(Ref=" & dvRef.ToString & ")")
        End If

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim r As SQLiteDataReader = Nothing

        SyncLock DBLock
            Try

                cn = GetConnectionADODB(DBOpenMode.Read)
                If cn Is Nothing Then
                    Return enumExistsDB.Error_Occurred
                End If

                cmd = cn.CreateCommand
                cmd.CommandText = "SELECT * from ZWData WHERE dvRef = " & dvRef.ToString(P) & " LIMIT 1"

                r = cmd.ExecuteReader()

                If r.HasRows = True Then
                    r.Close()
                    Return enumExistsDB.Yes
                End If

                r.Close()
                Return enumExistsDB.No

            Catch ex As Exception
                LogError("Exception in ZWDataExistsInDB (Ref=" & dvRef.ToString & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()

                If cn IsNot Nothing Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
        End SyncLock
    End Function

#End Region

#Region " Making sure an ZWScene record exists and gets the correct number. "
    ''' <summary>
    ''' An empty or missing scene name or HomeID returns Error_Occurred without touching the
    ''' database. Both values are trimmed and upper-cased before matching, so " kitchen " with
    ''' "abcd1234" matches stored "KITCHEN" and "ABCD1234". Rows stored in any other case are not
    ''' found, and exceptions are logged only when debug logging is on.
    ''' </summary>
    Friend Function ZWSceneExistsInDB(ByVal SceneName As String, HomeID As String) As enumExistsDB
        If StringIsNullOrEmpty(SceneName) Then
            Return enumExistsDB.Error_Occurred
        End If

        If StringIsNullOrEmpty(HomeID) Then
            Return enumExistsDB.Error_Occurred
        End If

        If gDebugLog = True Then
            LogDebugDB("ZWSceneExistsInDB(Scene=" & SceneName & ", HID=" & HomeID & ")")
        End If

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim r As SQLiteDataReader = Nothing

        SyncLock DBLock
            Try

                cn = GetConnectionADODB(DBOpenMode.Read)
                If cn Is Nothing Then
                    Return enumExistsDB.Error_Occurred
                End If

                cmd = cn.CreateCommand
                cmd.CommandText = "SELECT * from ZWScenes WHERE [SceneNameUCASE] = @SceneNameUCASE AND [HomeID]=@HomeID LIMIT 1"
                cmd.Parameters.AddWithValue("@SceneNameUCASE", SceneName.Trim.ToUpper)
                cmd.Parameters.AddWithValue("@HomeID", HomeID.Trim.ToUpper)

                r = cmd.ExecuteReader()

                If r.HasRows = True Then
                    r.Close()
                    Return enumExistsDB.Yes
                End If

                r.Close()
                Return enumExistsDB.No

            Catch ex As Exception
                If gDebugLog = True Then
                    LogDebugDB("Error, Exception in ZWSceneExistsInDB(Scene=" & SceneName & ", HID=" & HomeID & "): " & ex.Message)
                End If
                Return enumExistsDB.Error_Occurred
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If cn IsNot Nothing Then
                    cn.Close()
                    cn.Dispose()
                End If
            End Try
        End SyncLock
    End Function
#End Region

#Region " Adding records to ZWData. "
    ''' <summary>
    ''' Converts the record with Convert_DATA_to_DBStore, serializes the result into a byte array
    ''' and inserts one ZWData row inside a transaction. A failed conversion or serialization
    ''' returns False before anything is committed. An existing dvRef breaks the primary key, which
    ''' surfaces as an SQLiteException and returns False.
    ''' </summary>
    Private Function ZWDataAdd(ByRef ZW As clsZWaveDataV3dot0) As Boolean

        If ZW Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(ZW.HomeID.Trim) Then
            Return False
        End If

        If gDebugLog = True Then
            LogDebugDB("ZWDataAdd(Node=" & ZW.dvRef.ToString & ")")
        End If

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim clsSave As Database_Storage.clsDBStore = Nothing

        SyncLock DBLock
            ' The connection is opened before Try, so a Nothing result returns here. After this
            ' point the Finally block closes it on every exit.
            cn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If cn Is Nothing Then
                Return False
            End If

            Dim transaction As SQLite.SQLiteTransaction = Nothing

            Try
                clsSave = Convert_DATA_to_DBStore(ZW)
                If clsSave Is Nothing Then
                    Return False
                End If

                cmd = cn.CreateCommand
                transaction = cn.BeginTransaction


                ' The serialized object goes in as a Binary parameter rather than as text in the
                ' SQL.
                Dim ByteArray As New SQLiteParameter("@ByteArray")
                Dim ba() As Byte = Nothing

                If SerializeObject(clsSave, ba) = False Then
                    Return False
                End If

                ByteArray.DbType = DbType.Binary
                ByteArray.Value = ba

                Dim sSQL As New StringBuilder

                sSQL.Append("INSERT INTO [ZWData] (")
                sSQL.Append("[dvRef],")
                sSQL.Append("[HomeID],")

                sSQL.Append("[object_version],")
                sSQL.Append("[object_data]")

                sSQL.Append(") VALUES (")
                ' dvRef and Version are formatted into the SQL text, while HomeID and the blob are
                ' passed as parameters.
                sSQL.Append(ZW.dvRef.ToString(P) & ",")
                sSQL.Append("@HomeID" & ",")

                sSQL.Append(ZW.Version.ToString(P) & ",")
                sSQL.Append("@ByteArray")
                sSQL.Append(");")

                cmd.CommandText = sSQL.ToString
                ' HomeID is stored trimmed and upper-cased, so " 1a2b3c4d" is saved as "1A2B3C4D",
                ' the same form the HomeID lookups here use.
                cmd.Parameters.AddWithValue("@HomeID", ZW.HomeID.Trim.ToUpper)
                cmd.Parameters.Add(ByteArray)

                cmd.ExecuteNonQuery()
                ' Only this commit makes the insert permanent. An early Return leaves the
                ' transaction uncommitted, and disposing it in Finally rolls it back.
                transaction.Commit()
                Return True
            Catch e As SQLiteException
                LogError("SQL Exception adding Z-Wave data record to the database: " & e.Message & ", Code=" & e.ErrorCode.ToString & ", Link=" & e.HelpLink)
                Return False
            Catch ex As Exception
                LogError("Exception adding Z-Wave data record to the database: " & ex.Message)
                Return False
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If transaction IsNot Nothing Then transaction.Dispose()

                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function
#End Region

#Region " Updating records to ZWData. "
    ''' <summary>
    ''' Rewrites the ZWData row for this dvRef with a freshly serialized blob, the version and the
    ''' upper-cased HomeID, inside a transaction. dvRef is set to the value it already has. The
    ''' affected-row count is not read, so an update that matches no row still returns True;
    ''' ZWDataAddUpdate calls this only after finding the row.
    ''' </summary>
    Private Function ZWDataUpdate(ByRef ZW As clsZWaveDataV3dot0) As Boolean

        If ZW Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(ZW.HomeID.Trim) Then
            Return False
        End If

        Dim bWorked As Boolean = False

        If gDebugLog = True Then
            LogDebugDB("ZWDataUpdate(Ref=" & ZW.dvRef.ToString & ")")
        End If

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim clsSave As Database_Storage.clsDBStore = Nothing

        SyncLock DBLock
            ' Opened outside Try for the same reason as in ZWDataAdd: a Nothing result returns
            ' early, and every later exit closes it in Finally.
            cn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If cn Is Nothing Then
                Return False
            End If

            Dim transaction As SQLite.SQLiteTransaction = Nothing

            Try
                clsSave = Convert_DATA_to_DBStore(ZW)
                If clsSave Is Nothing Then
                    Return False
                End If

                cmd = cn.CreateCommand
                transaction = cn.BeginTransaction

                Dim ByteArray As New SQLiteParameter("@ByteArray")

                Dim ba() As Byte = Nothing
                ' A serialization failure returns False after the transaction has started; the
                ' uncommitted transaction is disposed in Finally.
                If SerializeObject(clsSave, ba) = False Then
                    Return False
                End If

                ByteArray.DbType = DbType.Binary
                ByteArray.Value = ba

                Dim sSQL As New StringBuilder

                sSQL.Append("UPDATE [ZWData] SET ")
                sSQL.Append("[dvRef]=" & ZW.dvRef.ToString(P) & ",")
                sSQL.Append("[HomeID]=" & "@HomeID" & ",")

                sSQL.Append("[object_version]=" & ZW.Version.ToString(P) & ",")
                sSQL.Append("[object_data]=@ByteArray")

                'Pick which record to update.
                sSQL.Append(" WHERE [dvRef]=" & ZW.dvRef.ToString(P))

                sSQL.Append(";")

                cmd.CommandText = sSQL.ToString
                cmd.Parameters.AddWithValue("@HomeID", ZW.HomeID.Trim.ToUpper)
                cmd.Parameters.Add(ByteArray)

                cmd.ExecuteNonQuery()
                ' As with the insert, nothing is kept unless this commit is reached.
                transaction.Commit()
                Return True
            Catch e As SQLiteException
                LogError("SQL Exception updating Z-Wave data record in the database: " & e.Message & ", Code=" & e.ErrorCode.ToString & ", Link=" & e.HelpLink)
                Return False
            Catch ex As Exception
                LogError("Exception updating Z-Wave data record in the database: " & ex.Message)
                Return False
            Finally
                ' The transaction is disposed before its connection is closed, so an uncommitted
                ' update is rolled back while the connection is still open.
                If transaction IsNot Nothing Then transaction.Dispose()

                If cmd IsNot Nothing Then cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function
#End Region

End Class
End Namespace
