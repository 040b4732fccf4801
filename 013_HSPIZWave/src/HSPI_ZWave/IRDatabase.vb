' Stores and reads an infrared code catalog kept in one SQLite file. Each IRCodes row points by ID
' at one row in each of five lookup tables: ZWCompany, Manufacturer, Region, ZWProduct and Device.
' CreateDB or SetDB fixes the path held in mDBFileName, and each query method then opens its own
' connection through GetConnectionADODB, runs its statement inside SyncLock Util.DBLock and closes
' the connection before returning. Readers map columns onto Classes_Infrared objects by
' lower-cased column name, and Get_All_IR_Data joins each code row to its five lookups in code.
' Failures are logged and mostly reported as Nothing, False, -1 or enumExistsDB.Error_Occurred
' rather than thrown.
Imports System.Data.SQLite
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI

Namespace HSPI_ZWave
''' <summary>
''' Holds no open connection and caches no rows between calls; the only state that carries over is
''' the database path and the flags that limit how often the open is logged.
''' </summary>
Friend Class IRDatabase


    ''' <summary>
    ''' Tells GetConnectionADODB how to open the file. Only Read produces a read-only connection;
    ''' ReadWrite, Exclusive and Unknown all open read/write, because the code tests for Read alone.
    ''' </summary>
    Friend Enum DBOpenMode
        Unknown = 0
        Read = 1
        ReadWrite = 2
        Exclusive = 3
    End Enum

    ''' <summary>
    ''' Three-way answer from the *_ExistsInDB checks, so a caller such as ZWCompany_AddUpdate can
    ''' tell "no such row" apart from "the lookup itself failed" and decline to write in the second
    ''' case.
    ''' </summary>
    Friend Enum enumExistsDB
        Yes
        No
        Error_Occurred
    End Enum

    ''' <summary>
    ''' Set once GetConnectionADODB has logged the open, so the info line is written on the first
    ''' connection rather than before every query.
    ''' </summary>
    Private bWroteDBName As Boolean = False
    ''' <summary>
    ''' Schema version that CreateDB writes into Control row 1 and that GetDBVersion later returns,
    ''' so callers can compare a file's version against this value.
    ''' </summary>
    Private Const DB_VERSION As Integer = 20150826

    ''' <summary>
    ''' Compared with mDBFileName when deciding whether to log an open; a non-empty value that
    ''' differs from the current path causes the open to be logged again even after bWroteDBName is
    ''' set.
    ''' </summary>
    Private gDBFileNamePrev As String = ""

    ''' <summary>
    ''' Path of the SQLite file used by every connection. It is stored exactly as given by CreateDB
    ''' or SetDB, and FixPath is applied each time it is used rather than at the moment it is
    ''' stored.
    ''' </summary>
    Private mDBFileName As String = ""

    Friend ToDelete As List(Of Integer)

    ''' <summary>
    ''' Builds a new database at dbname. It creates the folder and an empty file when the file is
    ''' missing, then writes the Control table with its single version row and the six catalog
    ''' tables with their indexes. It returns True only if every statement ran. No CREATE statement
    ''' uses IF NOT EXISTS, so calling it on a file that already holds these tables throws a
    ''' SQLiteException at the first CREATE and returns False. This method does not take
    ''' Util.DBLock.
    ''' </summary>
    Friend Function CreateDB(ByVal dbname As String) As Boolean
        Dim SQL As String = ""
        Dim conn As New SQLiteConnection
        Dim command As SQLiteCommand = Nothing

        Try

            ' The path is stored before anything can fail, so even a failed create leaves later
            ' connections aimed at this file.
            mDBFileName = dbname

            ' Opens read/write because the schema is written through this connection.
            conn.ConnectionString = GetConnectString(FixPath(dbname), False)

            ' Only a missing file triggers creation. The parent folder is created first so
            ' CreateFile has somewhere to write; for example, on Linux "Data\ir.db" becomes
            ' "Data/ir.db" and GetDirectoryName gives "Data".
            If (Not FileExists(dbname)) Then
                Dim path As String = System.IO.Path.GetDirectoryName(FixPath(dbname))
                If Not System.IO.Directory.Exists(path) Then
                    System.IO.Directory.CreateDirectory(path)
                End If
                SQLiteConnection.CreateFile(FixPath(dbname))
            End If

            conn.Open()

            Dim version As Integer = DB_VERSION

            ' Control is written with one row, ID 1, whose Database_Version is what GetDBVersion
            ' reads back. Both columns are UNIQUE, so a second row with ID 1 would be rejected.
            SQL = "CREATE TABLE [Control]("
            SQL &= "[ID] integer NOT NULL UNIQUE,"
            SQL &= "[Database_Version] integer NOT NULL UNIQUE"
            SQL &= ");"


            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            SQL = "INSERT INTO [Control] ("
            SQL &= "[ID],[Database_Version]"
            SQL &= ") VALUES ("
            SQL &= "1, " & DB_VERSION.ToString
            SQL &= ");"


            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            ' Each lookup table gets an integer primary key, so SQLite assigns the ID when an
            ' insert leaves it out, which is how ZWCompany_Add works. Company_MFG_ID is UNIQUE, so
            ' two companies with the same ID text cannot both be stored. The CREATE TABLE and
            ' CREATE INDEX statements share one CommandText and run in order.
            SQL = "CREATE TABLE [ZWCompany] ("
            SQL &= "[ID] integer PRIMARY KEY NOT NULL UNIQUE,"
            SQL &= "Company_MFG_ID text NOT NULL UNIQUE,"
            SQL &= "Company_Name text NOT NULL"
            SQL &= ");"
            SQL &= "CREATE INDEX [IX_ID] ON [ZWCompany] ([ID]);"

            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            ' Region_Name is UNIQUE, so the same region name cannot appear on two rows.
            SQL = "CREATE TABLE [Region] ("
            SQL &= "[ID] integer PRIMARY KEY NOT NULL UNIQUE,"
            SQL &= "Region_Name text NOT NULL UNIQUE"
            SQL &= ");"
            SQL &= "CREATE INDEX [IX_Region] ON [Region] ([ID]);"

            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()


            ' MFG_Name is UNIQUE, so each manufacturer name can appear on only one row.
            SQL = "CREATE TABLE [Manufacturer] ("
            SQL &= "[ID] integer PRIMARY KEY NOT NULL UNIQUE,"
            SQL &= "MFG_Name text NOT NULL UNIQUE"
            SQL &= ");"
            SQL &= "CREATE INDEX [IX_Manufacturer] ON [Manufacturer] ([ID]);"

            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            ' ZWProduct links to a company through Company_ID, which is indexed as IX_MFG_Key so
            ' Get_ZWProductsByCompanyID can filter on it. Company_Prod_ID and Company_Prod_Type
            ' may be NULL.
            SQL = "CREATE TABLE [ZWProduct] ("
            SQL &= "[ID] integer PRIMARY KEY NOT NULL UNIQUE,"
            SQL &= "Company_ID integer KEY NOT NULL,"
            SQL &= "Company_Prod_ID text,"
            SQL &= "Company_Prod_Type text"
            SQL &= ");"
            SQL &= "CREATE INDEX [IX_ZWProduct] ON [ZWProduct] ([ID]);"
            SQL &= "CREATE INDEX [IX_MFG_Key] ON [ZWProduct] ([Company_ID]);"

            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            ' Device_Name is UNIQUE, so each device name occurs once.
            SQL = "CREATE TABLE [Device] ("
            SQL &= "[ID] integer PRIMARY KEY NOT NULL UNIQUE,"
            SQL &= "Device_Name text NOT NULL UNIQUE"
            SQL &= ");"
            SQL &= "CREATE INDEX [IX_Device] ON [Device] ([ID]);"

            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            ' IRCodes is the hub table: each row carries one ID into each lookup table plus the
            ' Codes text. Each of the five foreign ID columns has its own index. No foreign key
            ' constraints are declared, so a code row can name a lookup ID that does not exist;
            ' Get_All_IR_Data handles that case by skipping the row.
            SQL = "CREATE TABLE [IRCodes] ("
            SQL &= "[ID] integer PRIMARY KEY NOT NULL UNIQUE,"
            SQL &= "[ZWCompany_ID] integer KEY NOT NULL,"
            SQL &= "[Manufacturer_ID] integer KEY NOT NULL,"
            SQL &= "[Region_ID] integer KEY NOT NULL,"
            SQL &= "[ZWProduct_ID] integer KEY NOT NULL,"
            SQL &= "[Device_ID] integer KEY NOT NULL,"
            SQL &= "[Codes] text NOT NULL"
            SQL &= ");"
            SQL &= "CREATE INDEX [IX_IRCodes] ON [IRCodes] ([ID]);"
            SQL &= "CREATE INDEX [IX_ZWCompany_ID] ON [IRCodes] ([ZWCompany_ID]);"
            SQL &= "CREATE INDEX [IX_Manufacturer_ID] ON [IRCodes] ([Manufacturer_ID]);"
            SQL &= "CREATE INDEX [IX_Region_ID] ON [IRCodes] ([Region_ID]);"
            SQL &= "CREATE INDEX [IX_ZWProduct_ID] ON [IRCodes] ([ZWProduct_ID]);"
            SQL &= "CREATE INDEX [IX_Device_ID] ON [IRCodes] ([Device_ID]);"

            command = conn.CreateCommand()
            command.CommandText = SQL
            command.ExecuteNonQuery()

            command.Dispose()
            conn.Close()
            conn.Dispose()


        Catch ex As SQLiteException
            Dim msg As String
            msg = "Infrared DB: SQL Error creating database on , = " & ex.Message
            Util.LogError(msg)
            ' SQL still holds the last statement assigned, so appending it to the debug output
            ' shows which step failed.
            Debug.Print(msg & SQL)
            Return False
        Catch ex As Exception
            Dim msg As String
            msg = "Infrared DB: General Exception Error creating database on , = " & ex.Message
            Util.LogError(msg)
            Debug.Print(msg & SQL)
            Return False
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            conn.Dispose()
        End Try

        ' Reached only when no exception occurred, because both Catch blocks return False first.
        Return True

    End Function

    ''' <summary>
    ''' Reads Database_Version from Control row 1. It returns -1 when the file cannot be opened, the
    ''' row is missing or any error occurs. InvalidDatabase is cleared only when a database_version
    ''' column was actually read, so a caller gets True together with -1 for a file that lacks the
    ''' row. A file made by CreateDB returns DB_VERSION with InvalidDatabase False.
    ''' </summary>
    Friend Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer

        Const COL_VERSION As String = "database_version"

        Dim Version As Integer = (-1)

        ' Pessimistic default: every path below leaves this True unless the version column was
        ' found.
        InvalidDatabase = True

        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing
        Dim sqlConn As SQLiteConnection = Nothing

        ' Serializes the whole connection lifetime with the other database methods here; a Return
        ' inside the Try still releases the lock as the SyncLock block is left.
        SyncLock Util.DBLock

        Try

            sqlConn = GetConnectionADODB(DBOpenMode.Read)
            If sqlConn Is Nothing Then
                Return -1
            End If

            comm = sqlConn.CreateCommand()
            comm.CommandText = "select * from Control WHERE ID = 1"

            reader = comm.ExecuteReader()

            ' Columns are matched by lower-cased name rather than by position, so column order
            ' does not matter. Exit For stops scanning at the version column, but the While would
            ' still move on to any further rows, and the last one read wins.
            If reader.HasRows Then
                While reader.Read()
                    For i As Integer = 0 To reader.FieldCount - 1
                        Select Case reader.GetName(i).ToLower
                            Case COL_VERSION
                                ReadDB(Version, reader, i)
                                InvalidDatabase = False
                                Exit For
                        End Select
                    Next
                End While
                reader.Close()
                ' If no database_version column was present, Version is still -1 here and
                ' InvalidDatabase is still True.
                Return Version
            End If
            reader.Close()
            Return -1

        Catch ex As Exception
            Dim msg As String = "Exception in Infrared DB GetDBVersion: " & ex.Message
            Util.LogError(msg)
            InvalidDatabase = True
            Return -1
        Finally
            ' Disposal uses ?. because the failure may have happened before the connection or
            ' command existed.
            comm?.Dispose()
            sqlConn?.Close()
            sqlConn?.Dispose()
        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Opens a connection to mDBFileName, or returns Nothing. A missing file returns Nothing before
    ''' any connection is attempted, and a failed Open is logged and also returns Nothing. The
    ''' caller owns the returned connection and must close and dispose it, as every caller's Finally
    ''' does.
    ''' </summary>
    Private Function GetConnectionADODB(ByVal Mode As DBOpenMode) As SQLiteConnection

        Dim strDBFile As String = ""

        Dim CSToggle As TimeSpan = New TimeSpan()

        Dim bReadOnly As Boolean

        Dim sqlConnection As SQLiteConnection = Nothing

        ' This choice can still be overridden below when a rollback journal sits beside the file.
        If (Mode = DBOpenMode.Read) Then
            bReadOnly = True
        Else
            bReadOnly = False
        End If

        ' FixPath changes backslashes to slashes only on Linux; on other platforms the stored path
        ' is used unchanged.
        strDBFile = FixPath(mDBFileName)

        If gDebugLog Then
            Util.LogDebugDB("IR DB GetADOConnection: " & strDBFile)
        End If

        Try
            sqlConnection = New SQLiteConnection

            If FileExists(FixPath(mDBFileName)) Then


                ' A leftover rollback journal is left in place for SQLite to roll back, which a
                ' read-only connection cannot do, so that open is made read/write.
                If FileExists(FixPath(mDBFileName & "-journal")) Then bReadOnly = False

                If Not bWroteDBName Or (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then
                    ' Util.IIf reports bReadOnly after the journal check, so the log shows the
                    ' mode actually used for this open.
                    Util.LogInfo("Infrared DB: Opening (Mode=" & Util.IIf(bReadOnly, "Read Only", "Read/Write") & ") up Infrared database " & strDBFile)
                    bWroteDBName = True
                End If

                Try
                    ' strDBFile has already been through FixPath; applying it again changes
                    ' nothing, because no backslashes remain on Linux.
                    sqlConnection.ConnectionString = GetConnectString(FixPath(strDBFile), bReadOnly)
                    sqlConnection.Open()

                Catch ex As Exception
                    Dim msg As String = "Infrared DB failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message
                    Util.LogError(msg)
                    Return Nothing
                End Try

                Return sqlConnection
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Dim msg As String = "IR DB GetConnection error " & ex.Message
            Util.LogError(msg)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the provider connection string; the two branches differ only in the read only flag.
    ''' For example, DBFile "Data/ir.db" with bReadOnly True gives "data
    ''' source=Data/ir.db;useutf16encoding=True;synchronous=Full;read only=True". synchronous=Full
    ''' makes SQLite wait for writes to reach disk at each commit point. A null or empty name is
    ''' logged and yields "".
    ''' </summary>
    Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String

        If String.IsNullOrEmpty(DBFile) Then
            Dim msg As String
            msg = "IR DB Connection string cannot be generated with a null file name."
            Util.LogError(msg)
            Return ""
        Else

            If bReadOnly Then
                Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=True"
            Else
                Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=False"
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns the path as stored, without FixPath applied.
    ''' </summary>
    Friend Function GetDB() As String
        Return mDBFileName
    End Function

    ''' <summary>
    ''' Points later connections at another file without opening or checking it. A missing file only
    ''' shows up later, when GetConnectionADODB returns Nothing.
    ''' </summary>
    Friend Sub SetDB(ByVal sDatapath As String)
        If gDebugLog Then
            Util.LogDebugDB("IR SetDB(" & sDatapath & ")")
        End If
        mDBFileName = sDatapath
    End Sub

    ''' <summary>
    ''' On Linux every backslash becomes a slash, so "Data\ir.db" becomes "Data/ir.db"; elsewhere
    ''' the string comes back unchanged. Applying it twice gives the same result as applying it
    ''' once.
    ''' </summary>
    Friend Function FixPath(ByVal fpath As String) As String
        If IsLinux = True Then
            Return fpath.Replace("\", "/")
        Else
            Return fpath
        End If
    End Function

    ''' <summary>
    ''' Applies FixPath itself, so callers may pass either separator style.
    ''' </summary>
    Friend Function FileExists(ByVal fpath As String) As Boolean
        If System.IO.File.Exists(FixPath(fpath)) Then Return True Else Return False
    End Function

#Region "IR_Database_ReadTables"

    ''' <summary>
    ''' Returns every ZWCompany row with a positive ID and a non-blank Company_MFG_ID. Nothing means
    ''' the file could not be opened or the query failed, while an empty list means no row
    ''' qualified. The company_mfg_id column is loaded into the Company_ID field.
    ''' </summary>
    Friend Function Get_All_ZWCompanies() As List(Of Classes_Infrared.IR_ZWCompany)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_ZWCompanies")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Dim col_ID As String = "id"
        Dim col_Company_ID As String = "company_mfg_id"
        Dim col_Company_Name As String = "company_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)
            If sqlConnection Is Nothing Then
                Return Nothing
            End If

            Dim rowdata As Classes_Infrared.IR_ZWCompany = Nothing
            Dim rowlist As New List(Of Classes_Infrared.IR_ZWCompany)
            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from ZWCompany"
            reader = comm.ExecuteReader()
            If reader.HasRows Then
                While reader.Read()
                    ' A new object is made for each row; reusing one would leave every list entry
                    ' pointing at the same instance, holding the last row's values.
                    rowdata = New Classes_Infrared.IR_ZWCompany
                    For i As Integer = 0 To reader.FieldCount - 1
                        Select Case reader.GetName(i).ToLower
                            Case col_ID
                                ReadDB(rowdata.ID, reader, i)
                            Case col_Company_ID
                                ReadDB(rowdata.Company_ID, reader, i)
                            Case col_Company_Name
                                ReadDB(rowdata.Company_Name, reader, i)
                        End Select
                    Next
                    ' For example, a row with ID 3 and Company_MFG_ID "  " is dropped, as is any
                    ' row whose ID is 0 or negative.
                    If (rowdata.ID > 0) AndAlso (Not String.IsNullOrEmpty(rowdata.Company_ID.Trim)) Then
                        rowlist.Add(rowdata)
                    End If
                End While
            End If
            reader.Close()

            Return rowlist

        Catch ex As Exception
            Dim msg As String = "Error, Exception in IR DB Get_All_ZWCompanies: " & ex.Message
            Util.LogError(msg)
            Return Nothing
        Finally
            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()
        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Same pattern as Get_All_ZWCompanies, applied to Manufacturer. The mfg_name column fills
    ''' MFG_Name even though the constant matching it is named col_Company_ID.
    ''' </summary>
    Friend Function Get_All_Manufacturers() As List(Of Classes_Infrared.IR_Manufacturer)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_Manufacturers")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "mfg_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)
            If sqlConnection Is Nothing Then
                Return Nothing
            End If

            Dim rowdata As Classes_Infrared.IR_Manufacturer = Nothing
            Dim rowlist As New List(Of Classes_Infrared.IR_Manufacturer)
            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from Manufacturer"
            reader = comm.ExecuteReader()
            If reader.HasRows Then
                While reader.Read()
                    rowdata = New Classes_Infrared.IR_Manufacturer
                    For i As Integer = 0 To reader.FieldCount - 1
                        Select Case reader.GetName(i).ToLower
                            Case col_ID
                                ReadDB(rowdata.ID, reader, i)
                            Case col_Company_ID
                                ReadDB(rowdata.MFG_Name, reader, i)
                        End Select
                    Next
                    ' Keeps only rows with a positive ID and a name that is not empty after Trim.
                    If (rowdata.ID > 0) AndAlso (Not String.IsNullOrEmpty(rowdata.MFG_Name.Trim)) Then
                        rowlist.Add(rowdata)
                    End If
                End While
            End If
            reader.Close()

            Return rowlist

        Catch ex As Exception
            Dim msg As String = "Error, Exception in IR DB Get_All_Manufacturers: " & ex.Message
            Util.LogError(msg)
            Return Nothing
        Finally
            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()
        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Returns every Region row with a positive ID and a non-blank Region_Name; Nothing on open or
    ''' query failure, and an empty list when nothing qualifies.
    ''' </summary>
    Friend Function Get_All_Regions() As List(Of Classes_Infrared.IR_Region)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_Regions")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Region_ID As String = "region_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)
            If sqlConnection Is Nothing Then
                Return Nothing
            End If

            Dim rowdata As Classes_Infrared.IR_Region = Nothing
            Dim rowlist As New List(Of Classes_Infrared.IR_Region)
            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from Region"
            reader = comm.ExecuteReader()
            If reader.HasRows Then
                While reader.Read()
                    rowdata = New Classes_Infrared.IR_Region
                    For i As Integer = 0 To reader.FieldCount - 1
                        Select Case reader.GetName(i).ToLower
                            Case col_ID
                                ReadDB(rowdata.ID, reader, i)
                            Case col_Region_ID
                                ReadDB(rowdata.Region_Name, reader, i)
                        End Select
                    Next
                    If (rowdata.ID > 0) AndAlso (Not String.IsNullOrEmpty(rowdata.Region_Name.Trim)) Then
                        rowlist.Add(rowdata)
                    End If
                End While
            End If
            reader.Close()

            Return rowlist

        Catch ex As Exception
            Dim msg As String = "Error, Exception in IR DB Get_All_Regions: " & ex.Message
            Util.LogError(msg)
            Return Nothing
        Finally
            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()
        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Returns every ZWProduct row with a positive ID. The product ID and type columns are not
    ''' checked, since the schema allows them to be NULL.
    ''' </summary>
    Friend Function Get_All_ZWProducts() As List(Of Classes_Infrared.IR_ZWProduct)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_ZWProducts")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "company_id"
        Const col_Company_Prod_ID As String = "company_prod_id"
        Const col_Company_Prod_Type As String = "company_prod_type"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_ZWProduct = Nothing
            Dim rowlist As New List(Of Classes_Infrared.IR_ZWProduct)
            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from ZWProduct"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_ZWProduct

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Company_ID

                                ReadDB(rowdata.Company_ID, reader, i)

                            Case col_Company_Prod_ID

                                ReadDB(rowdata.Company_Prod_ID, reader, i)

                            Case col_Company_Prod_Type

                                ReadDB(rowdata.Company_Prod_Type, reader, i)

                        End Select

                    Next

                    ' Only the ID is tested here; Company_ID is not checked against ZWCompany.
                    If (rowdata.ID > 0) Then

                        rowlist.Add(rowdata)

                    End If

                End While

            End If

            reader.Close()

            Return rowlist

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_All_ZWProducts: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Returns every Device row with a positive ID and a non-blank Device_Name; Nothing on open or
    ''' query failure.
    ''' </summary>
    Friend Function Get_All_Devices() As List(Of Classes_Infrared.IR_Device)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_Devices")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Device_Name As String = "device_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_Device = Nothing
            Dim rowlist As New List(Of Classes_Infrared.IR_Device)
            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from Device"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_Device

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Device_Name

                                ReadDB(rowdata.Device_Name, reader, i)

                        End Select

                    Next

                    If (rowdata.ID > 0) AndAlso (Not String.IsNullOrEmpty(rowdata.Device_Name.Trim)) Then

                        rowlist.Add(rowdata)

                    End If

                End While

            End If

            reader.Close()

            Return rowlist

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_All_Devices: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Loads the whole IRCodes table into memory in one pass, keeping rows with a positive ID. The
    ''' five lookup IDs are not resolved or checked here; Get_All_IR_Data does that.
    ''' </summary>
    Friend Function Get_All_Codes() As List(Of Classes_Infrared.IR_Codes)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_Codes")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock
        Const col_ID As String = "id"
        Const col_ZWCompany_ID As String = "zwcompany_id"
        Const col_Manufacturer_ID As String = "manufacturer_id"
        Const col_Region_ID As String = "region_id"

        Const col_ZWProduct_ID As String = "zwproduct_id"
        Const col_Device_ID As String = "device_id"
        Const col_Codes As String = "codes"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)
            If sqlConnection Is Nothing Then
                Return Nothing
            End If

            Dim rowdata As Classes_Infrared.IR_Codes = Nothing
            Dim rowlist As New List(Of Classes_Infrared.IR_Codes)
            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from IRCodes"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_Codes

                    For i As Integer = 0 To reader.FieldCount - 1
                        Select Case reader.GetName(i).ToLower
                            Case col_ID
                                ReadDB(rowdata.ID, reader, i)
                            Case col_ZWCompany_ID
                                ReadDB(rowdata.ZWCompany_ID, reader, i)
                            Case col_Manufacturer_ID
                                ReadDB(rowdata.Manufacturer_ID, reader, i)
                            Case col_Region_ID
                                ReadDB(rowdata.Region_ID, reader, i)
                            Case col_ZWProduct_ID
                                ReadDB(rowdata.ZWProduct_ID, reader, i)
                            Case col_Device_ID
                                ReadDB(rowdata.Device_ID, reader, i)
                            Case col_Codes
                                ReadDB(rowdata.Codes, reader, i)
                        End Select
                    Next

                    If (rowdata.ID > 0) Then
                        rowlist.Add(rowdata)
                    End If

                End While

            End If

            reader.Close()

            Return rowlist

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_All_Codes: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Fetches one company by primary key. An ID below 1 returns Nothing without opening the file,
    ''' and a missing row also returns Nothing because rowdata is created only inside the read loop.
    ''' Unlike Get_All_ZWCompanies, no blank-name filter is applied.
    ''' </summary>
    Friend Function Get_ZWCompany(ByVal ID As Integer) As Classes_Infrared.IR_ZWCompany

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_ZWCompany")
        End If

        If ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "company_mfg_id"
        Const col_Company_Name As String = "company_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_ZWCompany = Nothing

            comm = sqlConnection.CreateCommand()
            ' [ID] is the integer primary key, so at most one row can match.
            comm.CommandText = "select * from ZWCompany where [ID] = " & ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                ' Each Read would replace rowdata, so if several rows came back the last would be
                ' returned; the primary key keeps this to one.
                While reader.Read()

                    rowdata = New Classes_Infrared.IR_ZWCompany

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Company_ID

                                ReadDB(rowdata.Company_ID, reader, i)

                            Case col_Company_Name

                                ReadDB(rowdata.Company_Name, reader, i)

                        End Select

                    Next

                End While

            End If

            reader.Close()

            Return rowdata

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_ZWCompany: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Fetches one Manufacturer by ID with the same rules as Get_ZWCompany: Nothing for an ID below
    ''' 1, a missing row or any error.
    ''' </summary>
    Friend Function Get_Manufacturer(ByVal ID As Integer) As Classes_Infrared.IR_Manufacturer

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_Manufacturer")
        End If

        If ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "mfg_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_Manufacturer = Nothing

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from Manufacturer where ID = " & ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_Manufacturer

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Company_ID

                                ReadDB(rowdata.MFG_Name, reader, i)

                        End Select

                    Next

                End While

            End If

            reader.Close()

            Return rowdata

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_Manufacturer: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Fetches one Region by ID; returns Nothing for an ID below 1, when no row matches, or on
    ''' failure. Get_All_IR_Data relies on that Nothing to drop codes whose region is missing.
    ''' </summary>
    Friend Function Get_Region(ByVal ID As Integer) As Classes_Infrared.IR_Region

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_Region")
        End If

        If ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "region_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_Region = Nothing

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from Region where ID = " & ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_Region

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Company_ID

                                ReadDB(rowdata.Region_Name, reader, i)

                        End Select

                    Next

                End While

            End If

            reader.Close()

            Return rowdata

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_Region: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Fetches one ZWProduct by ID; returns Nothing for an ID below 1, a missing row or an error.
    ''' The product row is returned without checking that its Company_ID exists.
    ''' </summary>
    Friend Function Get_ZWProduct(ByVal ID As Integer) As Classes_Infrared.IR_ZWProduct

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_ZWProduct")
        End If

        If ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "company_id"
        Const col_Company_Prod_ID As String = "company_prod_id"
        Const col_Company_Prod_Type As String = "company_prod_type"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_ZWProduct = Nothing

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from ZWProduct where ID = " & ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_ZWProduct

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Company_ID

                                ReadDB(rowdata.Company_ID, reader, i)

                            Case col_Company_Prod_ID

                                ReadDB(rowdata.Company_Prod_ID, reader, i)

                            Case col_Company_Prod_Type

                                ReadDB(rowdata.Company_Prod_Type, reader, i)

                        End Select

                    Next

                End While

            End If

            reader.Close()

            Return rowdata

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_ZWProduct: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Lists the products whose Company_ID equals the given ZWCompany row ID. It returns Nothing
    ''' for a Company_ID below 1 or on failure, but an empty list when the company simply has no
    ''' products, so callers must handle both results.
    ''' </summary>
    Friend Function Get_ZWProductsByCompanyID(ByVal Company_ID As Integer) As List(Of Classes_Infrared.IR_ZWProduct)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_ZWProductsByCompanyID")
        End If

        If Company_ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing
        ' The list is created before the query, so the no-match path returns it empty rather than
        ' Nothing.
        Dim items As New List(Of Classes_Infrared.IR_ZWProduct)

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Company_ID As String = "company_id"
        Const col_Company_Prod_ID As String = "company_prod_id"
        Const col_Company_Prod_Type As String = "company_prod_type"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_ZWProduct = Nothing

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from ZWProduct where [Company_ID] = " & Company_ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_ZWProduct

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Company_ID

                                ReadDB(rowdata.Company_ID, reader, i)

                            Case col_Company_Prod_ID

                                ReadDB(rowdata.Company_Prod_ID, reader, i)

                            Case col_Company_Prod_Type

                                ReadDB(rowdata.Company_Prod_Type, reader, i)

                        End Select

                    Next

                    ' Repeats the WHERE filter in code, and also drops rows whose ID is not
                    ' positive.
                    If (rowdata.ID > 0) AndAlso (rowdata.Company_ID = Company_ID) Then

                        items.Add(rowdata)

                    End If

                End While

            End If

            reader.Close()

            Return items

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_ZWProductsByCompanyID: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Fetches one Device by ID; returns Nothing for an ID below 1, a missing row or any failure.
    ''' </summary>
    Friend Function Get_Device(ByVal ID As Integer) As Classes_Infrared.IR_Device

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_Device")
        End If

        If ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_Device_Name As String = "device_name"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_Device = Nothing

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from Device where ID = " & ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_Device

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_Device_Name

                                ReadDB(rowdata.Device_Name, reader, i)

                        End Select

                    Next

                End While

            End If

            reader.Close()

            Return rowdata

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_Device: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Fetches one IRCodes row by ID, with all five lookup IDs and the Codes text; returns Nothing
    ''' for an ID below 1, a missing row or any failure.
    ''' </summary>
    Friend Function Get_Code(ByVal ID As Integer) As Classes_Infrared.IR_Codes

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_Code")
        End If

        If ID < 1 Then
            Return Nothing
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Const col_ID As String = "id"
        Const col_ZWCompany_ID As String = "zwcompany_id"
        Const col_Manufacturer_ID As String = "manufacturer_id"
        Const col_Region_ID As String = "region_id"
        Const col_ZWProduct_ID As String = "zwproduct_id"
        Const col_Device_ID As String = "device_id"
        Const col_Codes As String = "codes"

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return Nothing

            End If

            Dim rowdata As Classes_Infrared.IR_Codes = Nothing

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "select * from IRCodes where ID = " & ID.ToString(P)
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()

                    rowdata = New Classes_Infrared.IR_Codes

                    For i As Integer = 0 To reader.FieldCount - 1

                        Select Case reader.GetName(i).ToLower

                            Case col_ID

                                ReadDB(rowdata.ID, reader, i)

                            Case col_ZWCompany_ID

                                ReadDB(rowdata.ZWCompany_ID, reader, i)

                            Case col_Manufacturer_ID

                                ReadDB(rowdata.Manufacturer_ID, reader, i)

                            Case col_Region_ID

                                ReadDB(rowdata.Region_ID, reader, i)

                            Case col_ZWProduct_ID

                                ReadDB(rowdata.ZWProduct_ID, reader, i)

                            Case col_Device_ID

                                ReadDB(rowdata.Device_ID, reader, i)

                            Case col_Codes

                                ReadDB(rowdata.Codes, reader, i)

                        End Select

                    Next

                End While

            End If

            reader.Close()

            Return rowdata

        Catch ex As Exception

            Dim msg As String = "Error, Exception in IR DB Get_Code: " & ex.Message

            Util.LogError(msg)

            Return Nothing

        Finally

            comm?.Dispose()

            sqlConnection?.Close()

            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Joins each code row with its company, manufacturer, region, product and device, and returns
    ''' only codes for which all five were found. It returns Nothing when Get_All_Codes fails or
    ''' finds no codes, and an empty list when every code is skipped. The lock is not held across
    ''' the loop: Get_All_Codes and each lookup take Util.DBLock separately, so each code costs up
    ''' to five more connection opens.
    ''' </summary>
    Friend Function Get_All_IR_Data() As List(Of Classes_Infrared.IR_Data)

        If gDebugLog Then
            Util.LogDebugDB("IR DB Get_All_IR_Data")
        End If

        Dim IR_List As New List(Of Classes_Infrared.IR_Data)

        Dim IR As Classes_Infrared.IR_Data = Nothing
        Dim ZWC As Classes_Infrared.IR_ZWCompany = Nothing
        Dim Manu As Classes_Infrared.IR_Manufacturer = Nothing
        Dim Reg As Classes_Infrared.IR_Region = Nothing
        Dim ZWP As Classes_Infrared.IR_ZWProduct = Nothing
        Dim Dev As Classes_Infrared.IR_Device = Nothing
        Dim IRC As Classes_Infrared.IR_Codes = Nothing

        Dim allcodes As List(Of Classes_Infrared.IR_Codes) = Nothing

        Try

            allcodes = Get_All_Codes()

            If IsNothing(allcodes) Then

                Return Nothing

            ElseIf allcodes.Count < 1 Then

                Return Nothing

            End If

            ' For example, take a code with ZWCompany_ID 2, Manufacturer_ID 5 and Region_ID 0. The
            ' company and manufacturer are found, Get_Region(0) returns Nothing without a query,
            ' and Continue For drops the code, discarding the partly filled IR object.
            For Each IRC In allcodes

                ' A Nothing entry is skipped without adding anything to the list.
                If IsNothing(IRC) Then
                    'Do Nothing
                Else

                    'Clear/Create new main objects
                    IR = New Classes_Infrared.IR_Data

                    'Capture IRC object first and Add to IR object
                    IR.IRCodes = IRC

                    'Get ZWCompany and add to object
                    Try
                        ' The lookup methods already catch their own exceptions and return
                        ' Nothing; this Try also turns anything they throw into Nothing, so both
                        ' routes lead to skipping the code.
                        ZWC = Get_ZWCompany(IRC.ZWCompany_ID)
                    Catch ex As Exception
                        ZWC = Nothing
                    End Try

                    If IsNothing(ZWC) Then
                        Continue For
                    Else

                        'ZWC Exists...add to main obj
                        IR.ZWCompany = ZWC

                    End If

                    'Get Manufacturer and add to object
                    Try
                        ' Lookups run in a fixed order, and the first missing one ends the work
                        ' for this code, so later tables are not queried for it.
                        Manu = Get_Manufacturer(IRC.Manufacturer_ID)
                    Catch ex As Exception
                        Manu = Nothing
                    End Try

                    If IsNothing(Manu) Then
                        Continue For
                    Else

                        'Manu Exists...add to main obj
                        IR.Manufacturer = Manu

                    End If

                    'Get Region and add to object
                    Try
                        ' A Region_ID below 1 returns Nothing here without a query, just like a
                        ' region that is not found.
                        Reg = Get_Region(IRC.Region_ID)
                    Catch ex As Exception
                        Reg = Nothing
                    End Try

                    If IsNothing(Reg) Then
                        Continue For
                    Else

                        'Region Exists...add to main obj
                        IR.Region = Reg

                    End If

                    'Get ZWProduct and add to object
                    Try
                        ' Only the product's own ID is checked; whether its Company_ID matches
                        ' this code's ZWCompany_ID is not compared.
                        ZWP = Get_ZWProduct(IRC.ZWProduct_ID)
                    Catch ex As Exception
                        ZWP = Nothing
                    End Try

                    If IsNothing(ZWP) Then
                        Continue For
                    Else

                        'ZWP Exists...add to main obj
                        IR.ZWProduct = ZWP

                    End If

                    'Get Device and add to object
                    Try
                        ' This is the last lookup; passing it means every part was found, and the
                        ' code is added to the list.
                        Dev = Get_Device(IRC.Device_ID)
                    Catch ex As Exception
                        Dev = Nothing
                    End Try

                    If IsNothing(Dev) Then
                        Continue For
                    Else

                        'Dev Exists...add to main obj
                        IR.IRDevice = Dev

                    End If

                    'All data found...Adding to List
                    IR_List.Add(IR)

                End If

            Next

            Return IR_List

        Catch ex As Exception

            ' Errors in this method are logged only when gDebugLog is set; the caller sees just
            ' the Nothing return.
            If gDebugLog Then
                Dim msg As String = "Exception in Get_All_IR_Data: " & ex.Message
                Util.LogDebugDB(msg)
            End If

            Return Nothing

        End Try

    End Function

#End Region

#Region "DatabaseOperations"

    ''' <summary>
    ''' Reports Yes if a ZWCompany row has this ID and No if none does. Error_Occurred covers a
    ''' missing or unopenable file and any query exception. There is no ID-below-1 shortcut as in
    ''' Get_ZWCompany, so 0 or a negative ID is queried and normally answers No.
    ''' </summary>
    Friend Function ZWCompany_ExistsInDB(ByVal ID As Integer) As enumExistsDB

        If gDebugLog Then
            Util.LogDebugDB("ZWCompany_ExistsInDB (ID=" & ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return enumExistsDB.Error_Occurred

            End If

            comm = sqlConnection.CreateCommand()
            ' Only row existence matters: LIMIT 1 stops after the first match, and the returned
            ' columns are never read.
            comm.CommandText = "SELECT * from ZWCompany WHERE ID = " & ID.ToString(P) & " LIMIT 1"
            reader = comm.ExecuteReader()

            ' HasRows alone decides the answer; no Read call is needed.
            If reader.HasRows Then

                reader.Close()

                Return enumExistsDB.Yes

            End If

            reader.Close()

            Return enumExistsDB.No

        Catch ex As Exception

            Dim msg As String = "Exception in IR DB ZWCompany_ExistsInDB (ID=" & ID.ToString & "): " & ex.Message

            Util.LogError(msg)

            Return enumExistsDB.Error_Occurred

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Same three-way check as ZWCompany_ExistsInDB, applied to Manufacturer by primary key.
    ''' </summary>
    Friend Function Manufacturer_ExistsInDB(ByVal ID As Integer) As enumExistsDB

        If gDebugLog Then
            Util.LogDebugDB("Manufacturer_ExistsInDB (ID=" & ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return enumExistsDB.Error_Occurred

            End If

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "SELECT * from Manufacturer WHERE ID = " & ID.ToString(P) & " LIMIT 1"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                reader.Close()

                Return enumExistsDB.Yes

            End If

            reader.Close()

            Return enumExistsDB.No

        Catch ex As Exception

            Dim msg As String = "Exception in IR DB Manufacturer_ExistsInDB (ID=" & ID.ToString & "): " & ex.Message

            Util.LogError(msg)

            Return enumExistsDB.Error_Occurred

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Same three-way check applied to Region; a file that cannot be opened yields Error_Occurred,
    ''' not No.
    ''' </summary>
    Friend Function Region_ExistsInDB(ByVal ID As Integer) As enumExistsDB

        If gDebugLog Then
            Util.LogDebugDB("Region_ExistsInDB (ID=" & ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return enumExistsDB.Error_Occurred

            End If

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "SELECT * from Region WHERE ID = " & ID.ToString(P) & " LIMIT 1"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                reader.Close()

                Return enumExistsDB.Yes

            End If

            reader.Close()

            Return enumExistsDB.No

        Catch ex As Exception

            Dim msg As String = "Exception in IR DB Region_ExistsInDB (ID=" & ID.ToString & "): " & ex.Message

            Util.LogError(msg)

            Return enumExistsDB.Error_Occurred

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Same three-way check applied to ZWProduct by its ID.
    ''' </summary>
    Friend Function ZWProduct_ExistsInDB(ByVal ID As Integer) As enumExistsDB

        If gDebugLog Then
            Util.LogDebugDB("ZWProduct_ExistsInDB (ID=" & ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return enumExistsDB.Error_Occurred

            End If

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "SELECT * from ZWProduct WHERE ID = " & ID.ToString(P) & " LIMIT 1"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                reader.Close()

                Return enumExistsDB.Yes

            End If

            reader.Close()

            Return enumExistsDB.No

        Catch ex As Exception

            Dim msg As String = "Exception in IR DB ZWProduct_ExistsInDB (ID=" & ID.ToString & "): " & ex.Message

            Util.LogError(msg)

            Return enumExistsDB.Error_Occurred

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Same three-way check applied to the Device table by ID.
    ''' </summary>
    Friend Function Device_ExistsInDB(ByVal ID As Integer) As enumExistsDB

        If gDebugLog Then
            Util.LogDebugDB("Device_ExistsInDB (ID=" & ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return enumExistsDB.Error_Occurred

            End If

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "SELECT * from [Device] WHERE ID = " & ID.ToString(P) & " LIMIT 1"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                reader.Close()

                Return enumExistsDB.Yes

            End If

            reader.Close()

            Return enumExistsDB.No

        Catch ex As Exception

            Dim msg As String = "Exception in IR DB Device_ExistsInDB (ID=" & ID.ToString & "): " & ex.Message

            Util.LogError(msg)

            Return enumExistsDB.Error_Occurred

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Same three-way check applied to IRCodes by ID.
    ''' </summary>
    Friend Function IRCodes_ExistsInDB(ByVal ID As Integer) As enumExistsDB

        If gDebugLog Then
            Util.LogDebugDB("IRCodes_ExistsInDB (ID=" & ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing

        SyncLock Util.DBLock

        Try

            sqlConnection = GetConnectionADODB(DBOpenMode.Read)

            If sqlConnection Is Nothing Then

                Return enumExistsDB.Error_Occurred

            End If

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "SELECT * from IRCodes WHERE ID = " & ID.ToString(P) & " LIMIT 1"
            reader = comm.ExecuteReader()

            If reader.HasRows Then

                reader.Close()

                Return enumExistsDB.Yes

            End If

            reader.Close()

            Return enumExistsDB.No

        Catch ex As Exception

            Dim msg As String = "Exception in IRCodes_ExistsInDB (ID=" & ID.ToString & "): " & ex.Message

            Util.LogError(msg)

            Return enumExistsDB.Error_Occurred

        Finally

            comm?.Dispose()
            sqlConnection?.Close()
            sqlConnection?.Dispose()

        End Try

        End SyncLock

    End Function

#End Region

#Region "IRDeviceData zwData"

#Region "ZWCompany Database"

    ''' <summary>
    ''' Decides between insert and update for a company. ID 0 inserts without a lookup. A nonzero ID
    ''' that exists is updated in place. A nonzero ID that is not found is inserted as a new row
    ''' whose ID SQLite assigns, so ZWC.ID 7 may be stored under another number. If the existence
    ''' check fails, False is returned and nothing is written.
    ''' </summary>
    Friend Function ZWCompany_AddUpdate(ByRef ZWC As Classes_Infrared.IR_ZWCompany) As Boolean

        If IsNothing(ZWC) Then
            Return False
        End If

        If gDebugLog Then
            Util.LogDebugDB("ZWCompany_AddUpdate(Ref=" & ZWC.ID.ToString & ")")
        End If

        Dim existState As enumExistsDB

        Try

            ' ID 0 is treated as a record not yet stored, so no query is made for it.
            If ZWC.ID = 0 Then

                existState = enumExistsDB.No

            Else

                existState = ZWCompany_ExistsInDB(ZWC.ID)

            End If
        Catch ex As Exception
            ' An exception maps to Error_Occurred, which falls through to the final branch and
            ' returns False.
            existState = enumExistsDB.Error_Occurred
        End Try

        If existState = enumExistsDB.No Then

            If gDebugLog Then
                Util.LogDebugDB("ZWCompany_AddUpdate(Ref=" & ZWC.ID.ToString & ") CALLING ADD")
            End If

            'Call Add Entry into DB
            Return ZWCompany_Add(ZWC)

        ElseIf existState = enumExistsDB.Yes Then

            If gDebugLog Then
                Util.LogDebugDB("ZWCompany_AddUpdate(Ref=" & ZWC.ID.ToString & ") CALLING UPDATE")
            End If

            'Call Update Entry in DB
            Return ZWCompany_Update(ZWC)

        Else

            If gDebugLog Then
                Util.LogDebugDB("ZWCompany_AddUpdate(Ref=" & ZWC.ID.ToString & ") ERROR GETTING RECORD IN THE DATABASE")
            End If

            ' A failed existence check never leads to an insert or update, so an uncertain answer
            ' cannot create a duplicate row.
            Return False

        End If

    End Function

    ''' <summary>
    ''' Inserts Company_MFG_ID and Company_Name only. The ID column is left out, so SQLite's integer
    ''' primary key assigns it and ZWC.ID is not used. Values are written untrimmed, unlike
    ''' ZWCompany_Update. A Company_MFG_ID already present violates the UNIQUE constraint, which
    ''' raises a SQLiteException that is logged and returns False.
    ''' </summary>
    Private Function ZWCompany_Add(ByRef ZWC As Classes_Infrared.IR_ZWCompany) As Boolean

        If IsNothing(ZWC) Then
            Return False
        End If

        ' A Company_MFG_ID that is empty or whitespace is refused before any connection is opened.
        If String.IsNullOrEmpty(ZWC.Company_ID.Trim) Then
            Return False
        End If

        If gDebugLog Then
            Util.LogDebugDB("ZWCompany_Add (ID=" & ZWC.ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing

        SyncLock Util.DBLock

        ' The connection is opened inside the lock but before the Try, so when it comes back
        ' Nothing the method returns False and the lock is released on exit.
        sqlConnection = GetConnectionADODB(DBOpenMode.ReadWrite)

        If sqlConnection Is Nothing Then
            Return False
        End If

        Dim trans As SQLiteTransaction = Nothing

        Try

            comm = sqlConnection.CreateCommand()
            ' The single insert runs inside a transaction. If ExecuteNonQuery throws, Commit is
            ' skipped, and disposing the uncommitted transaction in Finally rolls it back.
            trans = sqlConnection.BeginTransaction()

            Dim sb As New StringBuilder

            sb.Append("INSERT INTO [ZWCompany] (")
            sb.Append("[Company_MFG_ID],")
            sb.Append("[Company_Name]")
            sb.Append(") VALUES (")
            sb.Append(DBTextQ(ZWC.Company_ID) & ",")
            sb.Append(DBTextQ(ZWC.Company_Name))
            sb.Append(");")

            comm.CommandText = sb.ToString()
            comm.ExecuteNonQuery()

            trans.Commit()

            Return True

        Catch ex As SQLiteException

            Dim msg As String
            ' The error code and help link are logged so constraint failures, such as a duplicate
            ' Company_MFG_ID, can be told apart from other SQL errors.
            msg = "SQL Exception in IR DB ZWCompany_Add: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink
            Util.LogError(msg)
            Return False

        Catch ex As Exception

            Dim msg As String
            msg = "Exception adding IR DB ZWCompany_Add record to the database: " & ex.Message
            Util.LogError(msg)
            Return False

        Finally

            comm.Dispose()
            trans?.Dispose()
            sqlConnection.Close()
            sqlConnection.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Overwrites both text columns of the row whose ID equals ZWC.ID with trimmed values. The
    ''' affected-row count is not checked, so True means the statement ran, not that a row changed;
    ''' ZWCompany_AddUpdate calls this only after finding the ID. Setting Company_MFG_ID to a value
    ''' another row already holds fails the UNIQUE constraint and returns False.
    ''' </summary>
    Private Function ZWCompany_Update(ByRef ZWC As Classes_Infrared.IR_ZWCompany) As Boolean

        If IsNothing(ZWC) Then
            Return False
        End If

        If String.IsNullOrEmpty(ZWC.Company_ID.Trim) Then
            Return False
        End If

        Dim bReturn As Boolean = False

        If gDebugLog Then
            Util.LogDebugDB("ZWCompany_Update (ID=" & ZWC.ID.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing

        SyncLock Util.DBLock

        sqlConnection = GetConnectionADODB(DBOpenMode.ReadWrite)

        If sqlConnection Is Nothing Then
            Return False
        End If

        Dim trans As SQLiteTransaction = Nothing

        Try
            comm = sqlConnection.CreateCommand()
            trans = sqlConnection.BeginTransaction()

            Dim sb As New StringBuilder

            sb.Append("UPDATE [ZWCompany] SET ")
            sb.Append("[Company_MFG_ID]=")
            ' Values are trimmed before storing, so "ABC " is saved as "ABC".
            sb.Append(DBTextQ(ZWC.Company_ID.Trim) & ",")
            sb.Append("[Company_Name]=")
            sb.Append(DBTextQ(ZWC.Company_Name.Trim))

            ' The WHERE clause on the primary key is what limits the update to a single row.
            sb.Append(" WHERE [ID]=" & ZWC.ID.ToString(P))

            sb.Append(";")

            comm.CommandText = sb.ToString()
            comm.ExecuteNonQuery()

            trans.Commit()

            Return True

        Catch ex As SQLiteException

            Dim msg As String
            msg = "SQL Exception updating IR DB ZWCompany_Update record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink
            Util.LogError(msg)
            Return False

        Catch ex As Exception

            Dim msg As String = "Exception updating IR DB ZWCompany_Update record in the database: " & ex.Message
            Util.LogError(msg)
            Return False

        Finally

            trans?.Dispose()
            comm.Dispose()
            sqlConnection.Close()
            sqlConnection.Dispose()

        End Try

        End SyncLock

    End Function

#End Region

#End Region

#Region "Obsolete"

    ''' <summary>
    ''' Deletes every ZWNetwork row whose HomeID equals the given text. A null or whitespace-only
    ''' HomeID returns False before opening the file. Any successful DELETE returns True, even one
    ''' that matched no rows; NumRows goes only to the debug log.
    ''' </summary>
    Friend Function DeleteZWNetwork(ByVal HomeID As String) As Boolean

        If HomeID Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(HomeID.Trim) Then
            Return False
        End If

        If gDebugLog Then
            Util.LogDebugDB("DeleteZWNetwork(Home=" & HomeID & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing

        SyncLock Util.DBLock

        sqlConnection = GetConnectionADODB(DBOpenMode.ReadWrite)

        If sqlConnection Is Nothing Then
            Return False
        End If

        Try

            comm = sqlConnection.CreateCommand()
            ' HomeID is used untrimmed here, so " 1A" would not match a stored "1A", even though
            ' whitespace was checked above.
            comm.CommandText = "DELETE from ZWNetwork where HomeID = " & DBTextQ(HomeID)
            Dim NumRows As Integer = comm.ExecuteNonQuery()

            If gDebugLog Then
                Util.LogDebugDB("Result of Delete ZW Network for " & HomeID & " is " & NumRows.ToString)
            End If

            Return True

        Catch ex As Exception

            Dim msg As String

            msg = "Delete (ZWNetwork) Error: " & ex.Message
            Util.LogError(msg)
            Return False

        Finally

            comm.Dispose()
            sqlConnection.Close()
            sqlConnection.Dispose()

        End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Forwards to DeleteZWData with the same reference and returns its result.
    ''' </summary>
    Friend Function DeleteZWDevice(ByVal dvRef As Integer) As Boolean
        Return DeleteZWData(dvRef)
    End Function

    ''' <summary>
    ''' Deletes every ZWData row with this dvRef as a single statement without a transaction. It
    ''' returns True whenever the statement ran, whatever the count, and False when the file could
    ''' not be opened or the DELETE threw.
    ''' </summary>
    Friend Function DeleteZWData(ByVal dvRef As Integer) As Boolean

        If gDebugLog Then
            Util.LogDebugDB("DeleteZWData(Ref=" & dvRef.ToString & ")")
        End If

        Dim sqlConnection As SQLiteConnection = Nothing
        Dim comm As SQLiteCommand = Nothing

        SyncLock Util.DBLock

        sqlConnection = GetConnectionADODB(DBOpenMode.ReadWrite)

        If sqlConnection Is Nothing Then
            Return False
        End If

        Try

            comm = sqlConnection.CreateCommand()
            comm.CommandText = "DELETE from ZWData where dvRef = " & dvRef.ToString(P)
            Dim NumRows As Integer = comm.ExecuteNonQuery()

        Catch ex As Exception

            Dim msg As String

            msg = "Delete (ZWData) Error: " & ex.Message
            Util.LogError(msg)
            Return False

        Finally

            comm.Dispose()
            sqlConnection.Close()
            sqlConnection.Dispose()

        End Try

        End SyncLock

        ' Reached after the lock is released; the Catch path has already returned False before
        ' this line.
        Return True

    End Function

#End Region

End Class
End Namespace
