' Stores the plugin's persistent data in a SQLite database reached through the connection string
' HueDatabase, and each routine opens its own connection through ConnectDB and closes it when
' finished. At startup InitDatabase switches the journal to write-ahead logging and creates any
' missing table. It also fills the shared in-memory tables UsageTable, LampTypesTable,
' SensorTypesTable, MyPresetsTable and RecoverLightTable, then loads scenes and animations. Edits
' later made to those in-memory tables reach the database through data adapters with command
' builders, as in UpdatePresets, UpdateUsage and the recover-light routines. Scenes and animations
' are stored as serialized byte blobs keyed by name with an update-then-insert pattern, while
' settings, bridge users and sensor corrections are read and written with parameterized commands.
Imports System.Data.SQLite
Imports HomeSeerAPI
Module SQLiteFunctions


    ''' <summary>
    ''' Connect to database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ConnectDB() As SQLiteConnection
        ' The caller owns the returned open connection and must close it. InitDatabase keeps its
        ' connection open while InitScenes, GetAnimations and UpdatePresets open further
        ' connections to the same file.
        Dim cn As New SQLiteConnection(HueDatabase)
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Looks the name up in sqlite_master and reports True when a table entry matches. Any of these
    ''' gives False, and InitDatabase then treats the table as missing and creates it: a Nothing or
    ''' empty name, a Nothing connection, a connection that is not open, or a query that raises
    ''' SQLiteException.
    ''' </summary>
    Friend Function TableExist(ByVal Connection As SQLiteConnection, ByVal tableName As String) As Boolean
        ' Comparing a String with "" is also True for Nothing in Visual Basic, so a Nothing name
        ' takes this branch too.
        If Connection Is Nothing OrElse tableName = "" Then
            Log("Table checking but connection is empty ", Normal)
            Return False
        End If
        ' A connection that exists but is not open gives False without any log entry.
        If Connection.State <> ConnectionState.Open Then Return False
        Dim count As Int16

        ' The name is bound as a parameter and compared under SQLite's default binary collation,
        ' so it must match the CREATE TABLE spelling case for case: "LampTypes" finds the table,
        ' "lamptypes" does not.
        Dim CheckTableSQL As String = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table'  AND name = @tableName"

        Using command As New SQLiteCommand(Connection)
            With command
                .Connection = Connection
                .CommandText = CheckTableSQL
                .CommandType = CommandType.Text
                .Parameters.AddWithValue("@tableName", tableName)
            End With
            Try
                ' COUNT(*) yields 0 or 1 here because table names are unique in sqlite_master; if
                ' the query throws, count keeps its default of 0.
                count = Convert.ToInt16(command.ExecuteScalar())
            Catch ex As SQLite.SQLiteException
                'table does not exist
            End Try
        End Using
        Return count > 0
    End Function

    ''' <summary>
    ''' Initialize the database (create or update tables if necessary)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub InitDatabase()
        ' The startup order is fixed: first the journal mode, then each table in turn, then scenes
        ' and animations. One command object is reused for every CREATE TABLE. _table and sql are
        ' updated before each step so the outer Catch can report which table and statement failed.
        ' An exception in the table block skips every later table as well as scenes and
        ' animations, but the connection is still closed at the end.
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim command As New SQLiteCommand(Connection)
        Dim sql As String = ""
        Dim _table As String = ""
        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
        Dim strResult As String = ""
        'First check the journal mode
        Try
            _table = "pragma"

            Using pragmaCommand As New SQLiteCommand

                With pragmaCommand
                    .Connection = Connection
                    .CommandText = "PRAGMA journal_mode"
                End With
                strResult = pragmaCommand.ExecuteScalar()
            End Using
            
            ' Write-ahead mode is recorded in the database file itself, so after the first switch
            ' this branch is skipped on later starts. BackupDB forces a checkpoint of this log
            ' before copying the file.
            If strResult.ToLower <> "wal" Then
                Using pragmaCommand As New SQLiteCommand
                    With pragmaCommand
                        .Connection = Connection
                        .CommandText = "PRAGMA journal_mode=wal"
                    End With
                    ' strResult receives the affected-row count as text; it is only used in the
                    ' failure log below.
                    strResult = pragmaCommand.ExecuteNonQuery()
                End Using
            End If

        Catch ex As Exception
            Log("Pragma command failed:" & strResult & " error:" & ex.Message, Normal)
        End Try

        Try

            _table = "Usage"

            ' An existing table is loaded into the shared UsageTable; a missing one is created
            ' empty and the in-memory table is left as it was.
            If TableExist(Connection, "Usage") = True Then
                sql = "select * from Usage"
                Using da As New SQLiteDataAdapter(sql, Connection)
                    da.Fill(UsageTable)
                End Using
                ' Marks all loaded rows as unchanged so that UpdateUsage later sends only edits
                ' made after loading.
                UsageTable.AcceptChanges()
                If TrSwitchAll.TraceVerbose Then Log("Usage table contains " & UsageTable.Rows.Count & " rows", Verbose)
            Else
                Log("****** Creating table " & _table, Normal)
                sql = "CREATE TABLE Usage (uniqueid VARCHAR(30),  laston VARCHAR(20), lastoff VARCHAR(20), totaltimeon VARCHAR(20), totalswitches INTEGER, purchasedate VARCHAR(20) , currentstate VARCHAR(2), PRIMARY KEY(uniqueid ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            _table = "LampTypes"

            If TableExist(Connection, "LampTypes") = True Then
                ' Brings older LampTypes tables up to the current schema. The first time, the
                ' ALTER adds BrightEnabled and every existing row is set to 1. On later starts the
                ' ALTER raises because the column exists, the Catch swallows it and the UPDATE is
                ' skipped, so values edited since then are kept.
                Try
                    sql = "ALTER TABLE LampTypes ADD COLUMN BrightEnabled INTEGER"
                    command.CommandText = sql
                    command.ExecuteNonQuery()
                    sql = "Update Lamptypes set BrightEnabled = 1"
                    command.CommandText = sql
                    command.ExecuteNonQuery()
                    Log("Updated table lamptypes", Normal)
                Catch ex As Exception
                    '' assume the column already exists
                End Try
                sql = "select * from LampTypes"
                Using da As New SQLiteDataAdapter(sql, Connection)
                    da.Fill(LampTypesTable)
                End Using
                UsageTable.AcceptChanges()
                If TrSwitchAll.TraceVerbose Then Log("Lamptypes table contains " & LampTypesTable.Rows.Count & " rows", Verbose)
            Else
                Log("****** Creating table " & _table, Normal)
                ' New LampTypes tables already include BrightEnabled, matching what the ALTER
                ' above adds to older ones.
                sql = "CREATE TABLE LampTypes (ModelID VarCHAR(20), StandbyPower VARCHAR(8), MaxUsage Integer, MaxPower VARCHAR(8), IconType VARCHAR(15), GamutType VARCHAR(3), HueEnabled INTEGER, ctEnabled INTEGER, xyEnabled INTEGER, BrightEnabled INTEGER, OffNoTransition INTEGER, PRIMARY KEY(ModelID ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            _table = "SensorTypes"

            If TableExist(Connection, "SensorTypes") = True Then
                sql = "select * from SensorTypes"
                Using da As New SQLiteDataAdapter(sql, Connection)
                    da.Fill(SensorTypesTable)
                End Using
                UsageTable.AcceptChanges()
                If TrSwitchAll.TraceVerbose Then Log("SensorTypes table contains " & SensorTypesTable.Rows.Count & " rows", Verbose)
            Else
                Log("****** Creating table " & _table, Normal)
                sql = "CREATE TABLE SensorTypes (Type VarCHAR(20), commonname VARCHAR(30), ButtoneventEnabled INTEGER, PresenceEnabled INTEGER, TemperatureEnabled INTEGER, LightlevelEnabled INTEGER, OpenEnabled INTEGER, HumidityEnabled INTEGER, DaylightEnabled INTEGER, FlagEnabled INTEGER, StatusEnabled INTEGER, DeviceCreationDefault INTEGER, PRIMARY KEY(Type ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            _table = "Presets"

            ' A Presets table that exists but cannot be loaded is rebuilt by CorrectionPresets,
            ' which also drops and recreates RecoverLight and Usage.
            If TableExist(Connection, "Presets") = True Then
                sql = "select * from Presets"
                Try
                    Using da As New SQLiteDataAdapter(sql, Connection)
                        da.Fill(MyPresetsTable)
                    End Using
                Catch ex As Exception
                    CorrectionPresets(Connection)
                End Try
            Else
                Log("****** Creating table " & _table, Normal)
                sql = "CREATE TABLE Presets (name VARCHAR(30),  bri INTEGER , hue INTEGER, sat INTEGER, ct INTEGER, x REAL, y REAL, colormode VARCHAR(2), presetgroup VARCHAR(25), PRIMARY KEY(name ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
                ' A freshly created Presets table is filled with the default presets right away.
                InitTablePresets(Connection)
            End If

            _table = "Bridges"

            ' Bridges is not loaded into memory; Getbridgeuser and AddOrUpdatebridgeuser query it
            ' directly each time.
            If TableExist(Connection, "Bridges") = True Then
            Else
                Log("****** Creating table " & _table, Normal)
                sql = "CREATE TABLE Bridges (bridgeserial VARCHAR(20), userid VARCHAR(50), PRIMARY KEY(bridgeserial ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            _table = "RecoverLight"

            If TableExist(Connection, "RecoverLight") = True Then
                sql = "select * from RecoverLight"
                Using da As New SQLiteDataAdapter(sql, Connection)
                    da.Fill(RecoverLightTable)
                End Using
            Else
                Log("****** Creating table " & _table, Normal)
                ' The key is bridge serial plus light id, so at most one saved state exists per
                ' light on each bridge. bri cannot be NULL, so every row written by
                ' StoreUnreachable needs a brightness.
                sql = "CREATE TABLE RecoverLight (bridgeserial VARCHAR(20), id VARCHAR(3), _on INTEGER,  bri INTEGER NOT NULL, hue INTEGER, sat INTEGER, ct INTEGER, timestamp VARCHAR(50), PRIMARY KEY(bridgeserial ASC, id ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            _table = "SensorCorrection"

            ' SensorCorrection is read one row at a time through GetSensorCorrection rather than
            ' loaded here.
            If TableExist(Connection, "SensorCorrection") = True Then
            Else
                Log("****** Creating table " & _table, Normal)
                sql = "CREATE TABLE SensorCorrection (uniqueid VARCHAR(20), correction NUMERIC, PRIMARY KEY(uniqueid ASC))"
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            _table = "Scenes"

            ' InitScenes and GetAnimations each open and close their own connection while this one
            ' stays open.
            InitScenes()

            _table = "Anaimations"

            GetAnimations()

            ' Only when GetOSType returns eOSType.Linux, either a missing "Blue" preset after
            ' loading or an exception from the lookup rebuilds Presets, RecoverLight and Usage
            ' through CorrectionPresets.
            If hs.GetOSType = HomeSeerAPI.eOSType.Linux Then
                Try
                    _table = "presets correction"
                    If MyPresetsTable.FindByName("Blue") Is Nothing Then CorrectionPresets(Connection)
                Catch ex As Exception
                    _table = "presets correction"
                    CorrectionPresets(Connection)
                End Try
            End If

        Catch ex As Exception
            ' Both the table being handled and the last SQL text are logged, since the exception
            ' message alone does not say which step failed.
            Log("error occured at table:  " & _table & " with statement " & sql, _Error)
            Log(ex.Message, _Error)
        End Try
        ' Reached whether or not the table block failed, because the Catch above does not rethrow.
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Drops and recreates Presets, RecoverLight and Usage with the same column layout as
    ''' InitDatabase, clears each matching in-memory table and refills Presets with the defaults.
    ''' Stored usage figures and saved light states are lost. The steps run in order, and the first
    ''' exception ends the sequence and is logged; tables already handled keep their new, empty
    ''' state.
    ''' </summary>
    Sub CorrectionPresets(Connection As SQLiteConnection)
        Dim command As New SQLiteCommand(Connection)
        Dim sql As String = ""
        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
        Try

            sql = "DROP TABLE Presets"
            command.CommandText = sql
            command.ExecuteNonQuery()
            ' Must run before InitTablePresets. CreatePreset skips names already in
            ' MyPresetsTable, so stale rows would stop the defaults from being added to the new,
            ' empty table.
            MyPresetsTable.Clear()
            Log("****** Correcting table Presets", Normal)
            sql = "CREATE TABLE Presets (name VARCHAR(30),  bri INTEGER , hue INTEGER, sat INTEGER, ct INTEGER, x REAL, y REAL, colormode VARCHAR(2), presetgroup VARCHAR(25), PRIMARY KEY(name ASC))"
            command.CommandText = sql
            command.ExecuteNonQuery()
            ' InitTablePresets does not use the connection it receives; it saves through
            ' UpdatePresets, which opens its own.
            InitTablePresets(Connection)

            Log("****** Correcting table RecoverLight", Normal)
            sql = "DROP TABLE RecoverLight"
            command.CommandText = sql
            command.ExecuteNonQuery()
            ' Clears the cached rows so the in-memory table matches the now empty RecoverLight
            ' table.
            RecoverLightTable.Clear()
            sql = "CREATE TABLE RecoverLight (bridgeserial VARCHAR(20), id VARCHAR(3), _on INTEGER,  bri INTEGER NOT NULL, hue INTEGER, sat INTEGER, ct INTEGER, timestamp VARCHAR(50), PRIMARY KEY(bridgeserial ASC, id ASC))"
            command.CommandText = sql
            command.ExecuteNonQuery()
            sql = "DROP TABLE Usage"
            command.CommandText = sql
            command.ExecuteNonQuery()
            UsageTable.Clear()
            Log("****** Correcting table Usage", Normal)
            sql = "CREATE TABLE Usage (uniqueid VARCHAR(30),  laston VARCHAR(20), lastoff VARCHAR(20), totaltimeon VARCHAR(20), totalswitches INTEGER, purchasedate VARCHAR(20) , currentstate VARCHAR(2), PRIMARY KEY(uniqueid ASC))"
            command.CommandText = sql
            command.ExecuteNonQuery()
            command.Dispose()
        Catch ex As Exception
            Log("error correcting tables on linux: " & ex.Message, _Error)
        End Try
    End Sub

    ''' <summary>
    ''' Upgrade an existing database
    ''' </summary>
    ''' <param name="version">of database</param>
    ''' <remarks></remarks>
    Friend Sub UpgradeDBVersion(ByVal version As String)

        ' Whatever version string is passed, the stored Version setting is rewritten to '4' below.
        Log("Upgrading database to version 4", Normal)

        Dim Connection As SQLiteConnection = ConnectDB()

        Try

            If version < "3" Then

            End If

            If version < DatabaseVersion Then

            End If

            Using command2 As New SQLiteCommand
                With command2
                    .Connection = Connection
                    ' The new version goes as the text '4' into the name/value settings table that
                    ' LoadSettings reads at the next start.
                    .CommandText = "Update LanvalinHueSettings SET Value ='4' WHERE name='Version'"
                End With
                command2.ExecuteNonQuery()
            End Using

            Connection.Close()
        Catch ex As Exception
            Log(ex.Message, _Error)
        End Try

    End Sub

    ''' <summary>
    ''' Builds demonstration content from light keys in "bridgeserial,id" form. It adds the default
    ''' presets and four "Demo Roll Scene" scenes that rotate four presets across four light groups,
    ''' plus the "Demo Color Roll" animation that plays them. It also adds two "Demo Alert step"
    ''' scenes and the looping "Demo Alert" animation. Scenes that already exist are kept, while
    ''' both animations are rebuilt. Errors are not caught here, and the result is True whenever the
    ''' method completes.
    ''' </summary>
    Friend Function GenerateDemo(LightKeys As List(Of String)) As Boolean
        'The idea of this procedure is to create a Demonstration of presets, scenes and animations.
        'If it already exists, we do not change it.
        'We use the first four presets and generate a roll animation and an alert animation

        Dim Connection As SQLiteConnection = ConnectDB()
        Dim idset As New List(Of ArrayList)

        'delete old animations if they exist
        If Animations.ContainsKey("Demo Alert") Then
            ' Deleting through UpdateAnimationDB removes both the database row and the Animations
            ' entry. The Animations.Add calls further down need that, because Dictionary.Add
            ' throws on an existing key.
            UpdateAnimationDB(Animations("Demo Alert"), "", True)
        End If
        If Animations.ContainsKey("Demo Color Roll") Then
            UpdateAnimationDB(Animations("Demo Color Roll"), "", True)
        End If
        'delete old scenes
        For i = 0 To 3
            If GetScene("Demo Roll Scene " & CType(i, String)) IsNot Nothing Then
                ' With Delete set, UpdateSceneDB removes both the Scenes row and the matching
                ' in-memory scene row.
                UpdateSceneDB(RowtoScene("Demo Roll Scene " & CType(i, String)), "", True)
            End If
            If i < 2 Then
                If GetScene("Demo Alert step " & CType(i, String)) IsNot Nothing Then
                    UpdateSceneDB(RowtoScene("Demo Alert step " & CType(i, String)), "", True)
                End If
            End If
        Next
        ' Adds only the default presets missing from MyPresetsTable, so user-edited presets keep
        ' their values while the preset names used by the demo scenes are present.
        InitTablePresets(Connection)
        Connection.Close()


        'create idsets for four scenes
        For i = 0 To 3
            ' idset(i) is light group i, made of every fourth light key starting at index i. With
            ' 6 keys, group 0 holds indexes 0 and 4 and group 1 holds 1 and 5.
            idset.Add(GetIDsetDemo(LightKeys, i))
        Next
        'create 4 scenes
        Dim MyScene As New Scene
        Dim Scenedetail As SceneDetail

        ' The four roll scenes use the same light groups and presets, shifted by one group per
        ' scene. Group 0 shows Blue, Green, Gold and Red in scenes 1 to 4, and Blue moves from
        ' group 0 in scene 1 to group 1 in scene 2.
        If GetScene("Demo Roll Scene 1") Is Nothing Then
            MyScene = New Scene
            MyScene.Name = "Demo Roll Scene 1"
            MyScene.Group = "Demo"
            MyScene.Version = 3
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            ' Each detail pairs one light group with one preset; the SceneSet keys "1" to "4" hold
            ' one detail per group.
            Scenedetail.IDSet = idset(0)
            Scenedetail.PresetName = "Blue"
            MyScene.SceneSet.Add(Scenedetail, "1")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(1)
            Scenedetail.PresetName = "Red"
            MyScene.SceneSet.Add(Scenedetail, "2")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(2)
            Scenedetail.PresetName = "Gold"
            MyScene.SceneSet.Add(Scenedetail, "3")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(3)
            Scenedetail.PresetName = "Green"
            MyScene.SceneSet.Add(Scenedetail, "4")
            ' AddScene registers the scene in memory first. UpdateSceneDB then writes it to the
            ' database and, when GetScene finds that row, updates it instead of adding it a second
            ' time.
            AddScene(MyScene)
            UpdateSceneDB(MyScene)
        Else
            Log("Demo Roll 1 already exists, not changed", Normal)
        End If

        ' Scene 2 moves every preset one group further than scene 1, so group 0 takes Green, which
        ' scene 1 gave to group 3.
        If GetScene("Demo Roll Scene 2") Is Nothing Then
            MyScene = New Scene
            MyScene.Name = "Demo Roll Scene 2"
            MyScene.Group = "Demo"
            MyScene.Version = 3
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(0)
            Scenedetail.PresetName = "Green"
            MyScene.SceneSet.Add(Scenedetail, "1")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(1)
            Scenedetail.PresetName = "Blue"
            MyScene.SceneSet.Add(Scenedetail, "2")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(2)
            Scenedetail.PresetName = "Red"
            MyScene.SceneSet.Add(Scenedetail, "3")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(3)
            Scenedetail.PresetName = "Gold"
            MyScene.SceneSet.Add(Scenedetail, "4")
            AddScene(MyScene)
            UpdateSceneDB(MyScene)
        Else
            Log("Demo Roll Scene 2 already exists, not changed", Normal)
        End If

        If GetScene("Demo Roll Scene 3") Is Nothing Then
            MyScene = New Scene
            MyScene.Name = "Demo Roll Scene 3"
            MyScene.Group = "Demo"
            MyScene.Version = 3
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(0)
            Scenedetail.PresetName = "Gold"
            MyScene.SceneSet.Add(Scenedetail, "1")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(1)
            Scenedetail.PresetName = "Green"
            MyScene.SceneSet.Add(Scenedetail, "2")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(2)
            Scenedetail.PresetName = "Blue"
            MyScene.SceneSet.Add(Scenedetail, "3")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(3)
            Scenedetail.PresetName = "Red"
            MyScene.SceneSet.Add(Scenedetail, "4")
            AddScene(MyScene)
            UpdateSceneDB(MyScene)
        Else
            Log("Demo Roll Scene 3 already exists, not changed", Normal)
        End If

        If GetScene("Demo Roll Scene 4") Is Nothing Then
            MyScene = New Scene
            MyScene.Name = "Demo Roll Scene 4"
            MyScene.Group = "Demo"
            MyScene.Version = 3
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(0)
            Scenedetail.PresetName = "Red"
            MyScene.SceneSet.Add(Scenedetail, "1")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(1)
            Scenedetail.PresetName = "Gold"
            MyScene.SceneSet.Add(Scenedetail, "2")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(2)
            Scenedetail.PresetName = "Green"
            MyScene.SceneSet.Add(Scenedetail, "3")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(3)
            Scenedetail.PresetName = "Blue"
            MyScene.SceneSet.Add(Scenedetail, "4")
            AddScene(MyScene)
            UpdateSceneDB(MyScene)
        Else
            Log("Demo Roll Scene 4 already exists, not changed", Normal)
        End If

        'create animation
        Dim MyAnimation As New Animation
        Dim SeqItem As New SequenceItem
        Dim waittime As Integer
        ' Both operands are Integer, but / divides as Double and the assignment rounds the sum to
        ' the nearest Integer. Six lights give 6 + 2 = 8, and five lights give 5 + 1.67 = 6.67,
        ' stored as 7, so more lights get longer waits.
        waittime = LightKeys.Count + LightKeys.Count / 3

        With MyAnimation
            .Name = "Demo Color Roll"
            .ReturnToOldSettingAfterRun = True
            SeqItem.SceneName = "Demo Roll Scene 1"
            SeqItem.TransitionTime = 4
            SeqItem.Waittime = waittime
            ' Item 1 is placed directly under key 1 of Sequence; every further item is handed to
            ' NewSequence.
            .Sequence(1) = SeqItem
            SeqItem = New SequenceItem
            SeqItem.SceneName = "Demo Roll Scene 2"
            SeqItem.TransitionTime = 4
            SeqItem.Waittime = waittime
            .NewSequence(SeqItem)
            SeqItem = New SequenceItem
            SeqItem.SceneName = "Demo Roll Scene 3"
            SeqItem.TransitionTime = 4
            SeqItem.Waittime = waittime
            .NewSequence(SeqItem)
            SeqItem = New SequenceItem
            SeqItem.SceneName = "Demo Roll Scene 4"
            SeqItem.TransitionTime = 4
            SeqItem.Waittime = waittime
            .NewSequence(SeqItem)
        End With
        ' The second round replays scenes 1 to 4 with transition times of 20 and 40 instead of 4,
        ' and waits ten times as long, e.g. 80 for a base wait of 8.
        Dim longwait As Integer = waittime * 10
        SeqItem = New SequenceItem
        SeqItem.SceneName = "Demo Roll Scene 1"
        SeqItem.TransitionTime = 20
        SeqItem.Waittime = longwait
        MyAnimation.NewSequence(SeqItem)
        SeqItem = New SequenceItem
        SeqItem.SceneName = "Demo Roll Scene 2"
        SeqItem.TransitionTime = 40
        SeqItem.Waittime = longwait
        MyAnimation.NewSequence(SeqItem)
        SeqItem = New SequenceItem
        SeqItem.SceneName = "Demo Roll Scene 3"
        SeqItem.TransitionTime = 40
        SeqItem.Waittime = longwait
        MyAnimation.NewSequence(SeqItem)
        SeqItem = New SequenceItem
        SeqItem.SceneName = "Demo Roll Scene 4"
        SeqItem.TransitionTime = 40
        SeqItem.Waittime = longwait
        MyAnimation.NewSequence(SeqItem)


        ' The deletion at the start has removed any earlier "Demo Color Roll" entry, so Add does
        ' not meet an existing key.
        Animations.Add(MyAnimation.Name, MyAnimation)
        ' With no stored row left, the UPDATE inside UpdateAnimationDB changes nothing and the
        ' animation is inserted.
        UpdateAnimationDB(MyAnimation)

        'create scenes for Alerts
        idset = New List(Of ArrayList)
        For i As Integer = 0 To 1
            ' In alert mode the groups alternate: group 0 takes the even indexes and group 1 the
            ' odd ones, e.g. 0, 2, 4 and 1, 3, 5 for six lights.
            idset.Add(GetIDsetDemo(LightKeys, i, True))
        Next
        ' The two alert steps swap Red and Gold between the two groups, so each group changes
        ' colour from one step to the next.
        If GetScene("Demo Alert step 1") Is Nothing Then
            MyScene = New Scene
            MyScene.Name = "Demo Alert step 1"
            MyScene.Group = "Demo"
            MyScene.Version = 3
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(0)
            Scenedetail.PresetName = "Red"
            MyScene.SceneSet.Add(Scenedetail, "1")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(1)
            Scenedetail.PresetName = "Gold"
            MyScene.SceneSet.Add(Scenedetail, "2")
            AddScene(MyScene)
            UpdateSceneDB(MyScene)
        Else
            Log("Demo Alert step 1 already exists, not changed", Normal)
        End If

        If GetScene("Demo Alert step 2") Is Nothing Then
            MyScene = New Scene
            MyScene.Name = "Demo Alert step 2"
            MyScene.Group = "Demo"
            MyScene.Version = 3
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(0)
            Scenedetail.PresetName = "gold"
            MyScene.SceneSet.Add(Scenedetail, "1")
            Scenedetail = New SceneDetail
            Scenedetail.ColourMethod = ColorMethod.HueSat
            Scenedetail.LightAction = True
            Scenedetail.IDSet = idset(1)
            Scenedetail.PresetName = "red"
            MyScene.SceneSet.Add(Scenedetail, "2")
            AddScene(MyScene)
            UpdateSceneDB(MyScene)
        Else
            Log("Demo Alert step 2 already exists, not changed", Normal)
        End If

        'create animation
        MyAnimation = New Animation
        SeqItem = New SequenceItem

        waittime = LightKeys.Count + LightKeys.Count / 3

        With MyAnimation
            .Name = "Demo Alert"
            .ReturnToOldSettingAfterRun = True
            SeqItem.SceneName = "Demo Alert step 1"
            SeqItem.TransitionTime = 0
            ' Both steps switch without transition time and wait slightly different lengths: for a
            ' base of 8, step 1 waits 7 and step 2 waits 10.
            SeqItem.Waittime = waittime - 1
            .Sequence(1) = SeqItem
            SeqItem = New SequenceItem
            SeqItem.SceneName = "Demo Alert step 2"
            SeqItem.TransitionTime = 0
            SeqItem.Waittime = waittime + 2
            .NewSequence(SeqItem)
            Dim Loops As New AnimationLoop
            ' Adds loop 1 spanning sequence items 1 to 2, with NumberOfLoops set to 10.
            Loops.NumberOfLoops = 10
            Loops.StartSequenceItem = 1
            Loops.EndSequenceItem = 2
            .AnimationLoop.Add(1, Loops)

        End With
        Animations.Add(MyAnimation.Name, MyAnimation)
        UpdateAnimationDB(MyAnimation)

        Log("Demo creativity items (Presets, Scenes and Animations) has been generated", Normal)
        Return True

    End Function

    ''' <summary>
    ''' Selects the lights of one demo group from keys in "bridgeserial,id" form. Normal mode takes
    ''' every fourth index from startindex on, and alert mode every second. With 6 keys and
    ''' startindex 1, normal mode yields indexes 1 and 5, alert mode 1, 3 and 5. Nothing is returned
    ''' only in normal mode, for startindex 2 with fewer than 3 keys or startindex 3 with fewer than
    ''' 4; any other start past the last index gives an empty list.
    ''' </summary>
    Function GetIDsetDemo(LightKeys As List(Of String), startindex As Integer, Optional Alert As Boolean = False) As ArrayList
        Dim idset As HueTools.IDKey
        Dim Result As New ArrayList
        Dim highestindex As Integer = LightKeys.Count - 1

        If Not Alert Then
            ' Only these two starts are checked. A startindex of 0 or 1 beyond the last index
            ' simply makes the loop below run zero times.
            If highestindex < 2 And startindex = 2 Then
                Return Nothing
            ElseIf highestindex < 3 And startindex = 3 Then
                Return Nothing
            End If
            For i As Integer = startindex To highestindex Step 4
                ' The text before the comma is the bridge serial and the text after it the light
                ' id. A key without a comma raises IndexOutOfRangeException, which reaches the
                ' caller.
                idset.BridgeSerial = LightKeys(i).Split(",")(0)
                idset.ID = LightKeys(i).Split(",")(1)
                Result.Add(idset)
            Next
        Else
            For i As Integer = startindex To highestindex Step 2
                idset.BridgeSerial = LightKeys(i).Split(",")(0)
                idset.ID = LightKeys(i).Split(",")(1)
                Result.Add(idset)
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Reads every name/value pair of LanvalinHueSettings into a dictionary and closes the connection
    ''' before parsing. The obsolete-key deletions below reopen that same connection. A duplicate
    ''' name makes Add throw, and so does a value that does not convert to Integer or Boolean.
    ''' Neither is caught here, so the remaining keys are then not applied.
    ''' </summary>
    Friend Sub LoadSettings()

        'this connection is to the stardard memory DB. The settings for the PlugIn are now stored there without using HS functions
        'since they did not work reliably - race conditions 
        Dim SettingsCollection As New Dictionary(Of String, String)
        Dim item As String
        Dim Value As String
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim command As SQLiteCommand
        Dim reader As SQLiteDataReader
        Dim sql As String

        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
        sql = "Select Name,Value From LanvalinHueSettings"
        command = New SQLiteCommand(Connection)
        command.CommandText = sql
        reader = command.ExecuteReader
        While reader.Read
            item = reader("name").ToString
            Value = reader("value").ToString
            SettingsCollection.Add(item, Value)
        End While
        reader.Close()
        Connection.Close()

        If TrSwitchAll.TraceVerbose Then Log("Plugin settings:", Verbose)

        ' parse values
        For Each key As String In SettingsCollection.Keys
            Select Case key
                Case "Version"
                    ' A stored Version that differs from DatabaseVersion triggers
                    ' UpgradeDBVersion, which writes '4' back as the stored version.
                    If SettingsCollection(key) <> DatabaseVersion Then UpgradeDBVersion(SettingsCollection(key))
                Case "Debug"
                    ' Integer settings are converted from the stored text, so "3" becomes 3.
                    ' Boolean settings further down accept "True" or "False" in any case as well
                    ' as numeric text, where "0" is False and any other number is True.
                    DebugTrace = CType(SettingsCollection(key), Integer)
                    If TrSwitchAll.TraceVerbose() Then Log("DebugTrace=" & DebugTrace, Verbose)
                Case "TransitionOn_Off"
                    TransitionOn_Off = CType(SettingsCollection(key).ToString, Integer)
                    If TrSwitchAll.TraceVerbose() Then Log("TransitionOn_Off=" & TransitionOn_Off, Verbose)
                Case "RefreshRate"
                    RefreshRate = CType(SettingsCollection(key), Integer)
                    If TrSwitchAll.TraceVerbose() Then Log("RefreshRate=" & RefreshRate, Verbose)
                Case "StandardDim"
                    StandardDim = CType(SettingsCollection(key), Integer)
                    If TrSwitchAll.TraceVerbose() Then Log("StandardDim=" & StandardDim, Verbose)
                Case "StandardHue"
                    StandardHue = CType(SettingsCollection(key), Integer)
                    If TrSwitchAll.TraceVerbose() Then Log("StandardHue=" & StandardHue, Verbose)
                Case "StandardSat"
                    StandardSat = CType(SettingsCollection(key), Integer)
                    If TrSwitchAll.TraceVerbose() Then Log("StandardSat=" & StandardSat, Verbose)
                Case "StandardColorLoopSpeed"
                    StandardColorLoopSpeed = CType(SettingsCollection(key), Integer)
                    If TrSwitchAll.TraceVerbose Then Log("StandardColorLoopSpeed=" & StandardColorLoopSpeed, Verbose)
                Case "UpdateDevice"
                    UpdateDevice = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("UpdateDevice=" & UpdateDevice, Verbose)
                Case "DisableUpdateBridge"
                    DisableUpdateBridge = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("DisableUpdateBridge=" & DisableUpdateBridge, Verbose)
                ' This key differs from "RefreshRate" only in case. The dictionary compares keys
                ' case-sensitively, so both can be present; this one is deleted while the
                ' correctly spelled key is applied above.
                Case "Refreshrate" 'obsolete
                    sql = "Delete From LanvalinHueSettings where name='Refreshrate'"
                    command = New SQLiteCommand(Connection)
                    command.CommandText = sql
                    ' The connection was closed after reading, so each deletion reopens it for
                    ' this one statement and closes it again.
                    Connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()
                    Connection.Close()
                Case "BatterySensorDevices" 'obsolete
                    sql = "Delete From LanvalinHueSettings where name='BatterySensorDevices'"
                    command = New SQLiteCommand(Connection)
                    command.CommandText = sql
                    Connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()
                    Connection.Close()
                    If TrSwitchAll.TraceVerbose() Then Log("BatterySensorDevices is obsolete, removed", Verbose)
                Case "LastHSVersion" 'obsolete
                    sql = "Delete From LanvalinHueSettings where name='LastHSVersion'"
                    command = New SQLiteCommand(Connection)
                    command.CommandText = sql
                    Connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()
                    Connection.Close()
                    If TrSwitchAll.TraceVerbose() Then Log("LastHSVersion is obsolete, removed", Verbose)
                Case "LightLevelLux"
                    LightLevelLux = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("LightLevelLux=" & LightLevelLux, Verbose)
                Case "ColorPicker"
                    ColorPicker = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("ColorPicker=" & ColorPicker, Verbose)
                Case "LimitLuminairs"
                    LimitLuminairs = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("LimitLuminairs=" & LimitLuminairs, Verbose)
                Case "NotOnForHueSatCT"
                    ' The stored value is never read; this setting is always forced to False.
                    NotOnForHueSatCT = False
                    If TrSwitchAll.TraceVerbose() Then Log("NotOnForHueSatCT=" & NotOnForHueSatCT, Verbose)
                Case "MotionSensorDevices" 'obsolete
                    sql = "Delete From LanvalinHueSettings where name='MotionSensorDevices'"
                    command = New SQLiteCommand(Connection)
                    command.CommandText = sql
                    Connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()
                    Connection.Close()
                Case "LogToConsole"
                    LogToConsole = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose Then Log("LogToConsole=" & LogToConsole, Verbose)
                Case "LogToFile"
                    LogToFile = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose Then Log("LogToFile=" & LogToFile, Verbose)
                Case "SimpleDimmer"
                    SimpleDimmer = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("SimpleDimmer=" & SimpleDimmer, Verbose)
                Case "Can_DimDevices"
                    Can_DimDevices = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("Can_DimDevices=" & Can_DimDevices, Verbose)
                Case "ShowKelvin"
                    ShowKelvin = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("ShowKelvin=" & ShowKelvin, Verbose)
                Case "DimPercentage"
                    DimPercentage = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("DimPercentage=" & DimPercentage, Verbose)
                Case "HideSensorGroups"
                    HideSensorGroups = CType(SettingsCollection(key), Boolean)
                    If TrSwitchAll.TraceVerbose() Then Log("HideSensorGroups=" & HideSensorGroups, Verbose)
                Case Else
                    ' Unrecognized keys are logged as errors but left in the table, so they are
                    ' reported again at every load.
                    Log("Unknown setting:" & key & " Value:" & SettingsCollection(key), _Error)

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Tries an update first and inserts the pair when no row has this name. The insert lists no
    ''' columns, so LanvalinHueSettings must have exactly the columns name and value, in that order. A
    ''' Nothing name or value is stored as an empty string. Errors are logged, not raised.
    ''' </summary>
    Friend Sub UpdateSettings(ByVal name As String, Value As String)

        Try
            Dim cn As SQLiteConnection = ConnectDB()
            If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
            Dim sql As String = "Update LanvalinHuesettings set Value = @value  where name = @name"
            Dim command As New SQLiteCommand(cn)
            command.Parameters.AddWithValue("@name", If(name, ""))
            command.Parameters.AddWithValue("@value", If(Value, ""))
            command.CommandText = sql
            ' ExecuteNonQuery returns the number of rows changed. A result of 0 means no row with
            ' this name exists yet, so the same parameters are reused for the insert.
            Dim Retval As Integer = command.ExecuteNonQuery
            If Retval = 0 Then
                sql = "Insert into LanvalinHuesettings values(@name, @value ) "
                command.CommandText = sql
                Retval = command.ExecuteNonQuery
            End If
            command.Dispose()
            cn.Close()

        Catch ex As Exception
            Log(ex.Message, _Error)
        End Try


    End Sub

#Region "Bridgeinfo"
    ''' <summary>
    ''' Returns the userid stored for a bridge serial, or an empty string when no row matches; a
    ''' Nothing serial is looked up as "". bridgeserial is the primary key, so at most one row is
    ''' read.
    ''' </summary>
    Friend Function Getbridgeuser(bridgeserial As String) As String
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim reader As SQLiteDataReader = Nothing
        Dim userid As String = ""
        Dim sql As String = "Select userid From Bridges where bridgeserial = @bridgeserial"
        Dim command As SQLiteCommand = New SQLiteCommand(Connection)
        command.CommandText = sql
        command.Parameters.AddWithValue("@bridgeserial", If(bridgeserial, ""))
        reader = command.ExecuteReader
        While reader.Read
            userid = reader("userid").ToString
        End While
        reader.Close()
        Connection.Close()
        Return userid
    End Function

    ''' <summary>
    ''' Handles three cases with one command. With DeleteIt the bridge row is removed, with
    ''' Newserial the row's serial is replaced, and otherwise its userid is set. When an update
    ''' touches no row, a row is inserted from bridgeserial and userid. Returns True on success and
    ''' False after logging an error.
    ''' </summary>
    Friend Function AddOrUpdatebridgeuser(ByVal bridgeserial As String, Optional userid As String = Nothing, Optional DeleteIt As Boolean = False, Optional ByVal Newserial As String = Nothing) As Boolean
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim sql As String = ""
        Dim command As New SQLiteCommand(Connection)
        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
        Try
            If Not DeleteIt Then
                If Newserial IsNot Nothing Then
                    sql = "Update bridges set bridgeserial= @newserial where bridgeserial=@bridgeserial"
                Else
                    sql = "Update bridges set userid= @userid where bridgeserial=@bridgeserial"
                End If
            Else
                sql = "Delete from bridges where bridgeserial=@bridgeserial"
            End If
            ' All three parameters are bound every time, although each statement uses only some of
            ' them; Nothing values go in as empty strings.
            command.Parameters.AddWithValue("@bridgeserial", If(bridgeserial, ""))
            command.Parameters.AddWithValue("@newserial", If(Newserial, ""))
            command.Parameters.AddWithValue("@userid", If(userid, ""))
            command.CommandText = sql
            Dim retval As Integer = command.ExecuteNonQuery
            If retval = 0 And Not DeleteIt Then
                ' The insert lists no columns, so Bridges must keep the column order bridgeserial,
                ' userid.
                sql = "Insert into bridges values(@bridgeserial, @userid ) "
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If

            command.Dispose()
            Connection.Close()
            Return True
        Catch ex As Exception
            Log(ex.Message, _Error)
            Connection.Close()
            Return False
        End Try
    End Function
#End Region

#Region "Presets"
    ''' <summary>
    ''' Adds the built-in presets to MyPresetsTable and saves them in one go with UpdatePresets.
    ''' CreatePreset skips names already present, so calling this again adds only the missing
    ''' defaults. The Connection argument is not used.
    ''' </summary>
    Sub InitTablePresets(ByVal Connection As SQLiteConnection)

        Try
            Log("creating initial presets", Normal)
            ' The arguments are colormode, name, group and brightness, followed by up to two
            ' values whose meaning depends on the mode. "ct" uses value1 only, "hs" uses value1
            ' and value2 as hue and saturation, and "xy" uses them as the x and y coordinates.
            CreatePreset("ct", "Concentrate", "Whites", 219, 231)
            CreatePreset("ct", "Cook", "Whites", 254, 411)
            CreatePreset("ct", "Reading", "Whites", 240, 343)
            CreatePreset("ct", "Relax", "Whites", 144, 467)
            CreatePreset("ct", "Warm White", "Whites", 254, 500)
            CreatePreset("ct", "Cold White", "Whites", 254, 153)

            CreatePreset("hs", "Blue", "Colorful", 254, 47000, 254)
            CreatePreset("hs", "Green", "Colorful", 254, 25000, 254)
            CreatePreset("hs", "Orange", "Colorful", 254, 4000, 254)
            CreatePreset("xy", "Purple", "Colorful", 254, 0.371, 0.1532)
            CreatePreset("hs", "Red", "Colorful", 254, 64000, 254)
            CreatePreset("hs", "Gold", "Colorful", 220, 12500, 254)
            CreatePreset("xy", "Deep Pink", "Colorful", 254, 0.6, 0.3)

            CreatePreset("hs", "Lemon Grass", "Soft colors", 254, 26500, 254)
            CreatePreset("hs", "Corn Yellow", "Soft colors", 254, 16000, 254)
            CreatePreset("hs", "Light Green", "Soft colors", 254, 26000, 215)
            CreatePreset("hs", "Light Red", "Soft colors", 254, 65535, 168)
            CreatePreset("hs", "Medium Yellow", "Soft colors", 128, 10000, 254)
            CreatePreset("hs", "Soft Magenta", "Soft colors", 84, 8677, 254)
            CreatePreset("hs", "Yellow Candle", "Soft colors", 254, 14000, 210)
            CreatePreset("hs", "Yellow White", "Soft colors", 254, 15000, 180)
            CreatePreset("xy", "Pink", "Soft colors", 254, 0.4, 0.25)

            ' Every row added above is still pending insertion until this single save writes them
            ' all.
            UpdatePresets()
            Log("initial presets creted", Normal)
        Catch ex As Exception
            Log(ex.Message, _Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one preset row to MyPresetsTable without touching the database; the row stays pending
    ''' until UpdatePresets runs. Returns False when the name already exists or the row cannot be
    ''' built or added, and True otherwise.
    ''' </summary>
    Public Function CreatePreset(ByVal colormode As String, name As String, GroupName As String, bri As Integer, Optional value1 As Double = 0, Optional value2 As Double = 0) As Boolean
        Try
            ' Name is the primary key, so FindByName finds at most one row; an existing preset is
            ' left exactly as it is.
            If MyPresetsTable.FindByName(name) IsNot Nothing Then Return False
            Dim NewRow As HueDataSet.MyPresetsTableRow
            NewRow = MyPresetsTable.NewMyPresetsTableRow
            NewRow.Name = name
            NewRow.presetgroup = GroupName
            NewRow.bri = bri
            NewRow.colormode = colormode
            Select Case colormode
                Case "hs"
                    ' CType rounds the Double to the nearest Integer, so 47000.0 stays 47000 and
                    ' 12500.6 would become 12501.
                    NewRow.hue = CType(value1, Integer)
                    NewRow.sat = CType(value2, Integer)
                Case "ct"
                    ' ct is stored as Short; a value above 32767 throws OverflowException, which
                    ' the Catch logs and turns into False.
                    NewRow.ct = CType(value1, Short)
                Case "xy"
                    ' x and y keep their Double values; for any other colormode only name, group,
                    ' brightness and mode are set.
                    NewRow.x = value1
                    NewRow.y = value2
            End Select
            MyPresetsTable.AddMyPresetsTableRow(NewRow)
            Return True
        Catch ex As Exception
            Log("error adding row to presets:" & ex.Message, Normal)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes every pending insert, update and delete in MyPresetsTable to the Presets table. The
    ''' command builder derives the INSERT, UPDATE and DELETE statements from the SELECT and the
    ''' table's primary key, and the adapter picks one statement per row by its RowState. On failure
    ''' the error is logged, the rows stay pending and False is returned.
    ''' </summary>
    Public Function UpdatePresets() As Boolean
        Dim Connection As SQLiteConnection = ConnectDB()

        Try
            Using da As New SQLiteDataAdapter("Select * from Presets", Connection)
                Using scb As New SQLiteCommandBuilder(da)
                    Dim RowsUpdated As Integer = da.Update(MyPresetsTable)
                    If TrSwitchAll.TraceVerbose Then Log("Preset rows updated: " & RowsUpdated, Verbose)
                End Using
            End Using
            ' Marks all rows as unchanged so the next save sends only newer edits.
            MyPresetsTable.AcceptChanges()

        Catch ex As Exception
            Log(ex.Message, _Error)
            Connection.Close()
            Return False
        End Try
        Connection.Close()
        Return True

    End Function
#End Region

#Region "Usage"
    Friend Sub BackupDB()
        ' No backup is made while a debugger is attached.
        If Debugger.IsAttached Then Return
        ' The backup folder sits next to the database file. Example: "Data
        ' Source=C:\Data\LanvalinHue.db;..." gives C:\Data\Backup. This relies on the data source
        ' being the first ";"-separated part of HueDatabase and on the file being named
        ' LanvalinHue.db.
        Dim BackupDir As String = HueDatabase.Split(";")(0).Replace("LanvalinHue.db", "").Replace("Data Source=", "") & "Backup"
        Try
            ' Creates the Backup folder on first use.
            If Not IO.Directory.Exists(BackupDir) Then IO.Directory.CreateDirectory(BackupDir)
            Dim di As New IO.DirectoryInfo(BackupDir)
            Dim aryFi() As IO.FileInfo
            Dim NewestDate As Date
            Dim NewestName As String = ""
            Dim NewestFile As String = "LanvalinHue"
            If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
            ' Only .db files directly in the Backup folder count toward the limit.
            aryFi = di.GetFiles("*.db", IO.SearchOption.TopDirectoryOnly)
            ' Up to 11 backups are kept. With fewer than 11 .db files, the copy gets a number one
            ' above the highest found: LanvalinHue_1 to LanvalinHue_4 lead to LanvalinHue_5.db. From 11
            ' files on, the file with the oldest write time is overwritten.
            If aryFi.Count < 11 Then
                Dim Filenum As Integer = 1
                For i = 1 To aryFi.Count
                    ' Each name must have the form "name_number.db", with the number between "_"
                    ' and the first ".". A .db file without "_" in its name raises an exception,
                    ' which the outer Catch logs, and no backup is taken.
                    If CDbl(aryFi(i - 1).Name.Split(".")(0).Split("_")(1)) >= Filenum Then Filenum = aryFi(i - 1).Name.Split(".")(0).Split("_")(1) + 1
                Next
                NewestFile = "LanvalinHue_" & CType(Filenum, String) & ".db"
            Else
                ' Starts from the current time so that any file written earlier replaces it; among
                ' equal write times, the first file listed is kept as the choice.
                NewestDate = Now
                For Each fi As IO.FileInfo In aryFi
                    If fi.LastWriteTime < NewestDate Then
                        NewestDate = fi.LastWriteTime
                        NewestFile = fi.Name
                    End If
                Next
            End If
            ' Overwriting is allowed because the rotation reuses the oldest file name once 11
            ' backups exist.
            ' Commits still held in the write-ahead log are moved into the main file before it is
            ' copied.
            Using cn As SQLiteConnection = ConnectDB()
                Using cmd As New SQLiteCommand("PRAGMA wal_checkpoint(FULL)", cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' "/" works as a path separator in the .NET file APIs on both Windows and Linux.
            IO.File.Copy(HueDatabase.Split(";")(0).Replace("Data Source=", ""), BackupDir & "/" & NewestFile, True)
        Catch ex As Exception
            Log(ex.Message, _Error)
        End Try
    End Sub

    ''' <summary>
    ''' Saves pending changes in UsageTable to the Usage table through a command builder, as
    ''' UpdatePresets does for presets. On success all rows are marked unchanged. On failure
    ''' RejectChanges returns the in-memory table to its last accepted state, so the unsaved edits
    ''' are dropped rather than retried, and False is returned.
    ''' </summary>
    Friend Function UpdateUsage() As Boolean
        Dim Connection As SQLiteConnection = ConnectDB()


        Try
            Using da As New SQLiteDataAdapter("Select * from Usage", Connection)
                Using scb As New SQLiteCommandBuilder(da)
                    Dim RowsUpdated As Integer = da.Update(UsageTable)
                    If TrSwitchAll.TraceVerbose Then Log("Usage rows updated: " & RowsUpdated, Verbose)
                End Using
            End Using
            Connection.Close()
            UsageTable.AcceptChanges()

        Catch ex As Exception
            Log(ex.Message, _Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), Verbose)
            UsageTable.RejectChanges()
            Connection.Close()
            Return False

        End Try
        Return True
    End Function

#End Region

#Region "Tables"
    ''' <summary>
    ''' Same save pattern for LampTypesTable: pending rows are written by RowState, and a failure
    ''' discards the unsaved edits in memory and returns False.
    ''' </summary>
    Friend Function UpdateLampTypes() As Boolean
        Dim Connection As SQLiteConnection = ConnectDB()


        Try
            Using da As New SQLiteDataAdapter("Select * from LampTypes", Connection)
                Using scb As New SQLiteCommandBuilder(da)
                    Dim RowsUpdated As Integer = da.Update(LampTypesTable)
                    If TrSwitchAll.TraceVerbose Then Log("LampType rows updated: " & RowsUpdated, Verbose)
                End Using
            End Using
            Connection.Close()
            LampTypesTable.AcceptChanges()

        Catch ex As Exception
            Log(ex.Message, _Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), Verbose)
            LampTypesTable.RejectChanges()
            Connection.Close()
            Return False

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same save pattern for SensorTypesTable, with the same rollback of in-memory edits on
    ''' failure.
    ''' </summary>
    Friend Function UpdateSensorTypes() As Boolean
        Dim Connection As SQLiteConnection = ConnectDB()


        Try
            Using da As New SQLiteDataAdapter("Select * from SensorTypes", Connection)
                Using scb As New SQLiteCommandBuilder(da)
                    Dim RowsUpdated As Integer = da.Update(SensorTypesTable)
                    If TrSwitchAll.TraceVerbose Then Log("SensorType rows updated: " & RowsUpdated, Verbose)
                End Using
            End Using
            Connection.Close()
            SensorTypesTable.AcceptChanges()

        Catch ex As Exception
            Log(ex.Message, _Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), Verbose)
            SensorTypesTable.RejectChanges()
            Connection.Close()
            Return False

        End Try
        Return True
    End Function
#End Region

#Region "Animations"
    ''' <summary>
    ''' Rebuilds the shared Animations dictionary from the Animation table in name order. Each blob
    ''' is deserialized into an Animation, and rows that fail to deserialize are skipped. The
    ''' dictionary key is the row's name column, not the deserialized Name. Other errors end the
    ''' load and are logged only when verbose tracing is on; entries loaded up to that point stay in
    ''' the dictionary.
    ''' </summary>
    Friend Sub GetAnimations()
        Dim AnimationObject As New Dictionary(Of String, Byte())

        'load the animations from the database

        Dim name As String
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim NewAnimation As New Animation
        Dim ByteObject As Byte() = Nothing
        Dim retval As Boolean = False

        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)

        ' Cleared first, so a reload does not keep entries whose rows have been deleted.
        Animations.Clear()
        Try
            Dim sql = "Select Name, AnimationObject From Animation order by Name"
            Dim command As New SQLiteCommand(Connection)
            command.CommandText = sql
            Dim reader As SQLiteDataReader = command.ExecuteReader
            While reader.Read

                name = reader("name").ToString
                ByteObject = reader("AnimationObject")
                Try
                    retval = DeSerializeObject(ByteObject, NewAnimation)
                    ' A False result from DeSerializeObject skips the row without logging.
                    If Not retval Then Continue While
                Catch ex As InvalidCastException
                    Continue While
                Catch ex As Exception
                    Log("Error reading Animations from database", _Error)
                    Continue While
                End Try
                ' UpdateAnimationDB waits while Running is set, so a flag saved while the
                ' animation was running must not survive loading.
                If NewAnimation.Running Then NewAnimation.Running = False
                If NewAnimation.Sequence.Count > 0 Then
                    If TrSwitchAll.TraceVerbose Then Log("Animation " & NewAnimation.Name & " got " & NewAnimation.Sequence.Count & " sequences ", Verbose)
                Else
                    If TrSwitchAll.TraceVerbose Then Log("Animation " & NewAnimation.Name & " got no sequences!! ", Verbose)
                End If

                For Each key In NewAnimation.Sequence.Keys
                    If TrSwitchAll.TraceVerbose Then Log("  -----    uses scene " & NewAnimation.Sequence(key).SceneName, Verbose)
                Next
                ' Add throws on a repeated name, which ends the loop through the outer Catch.
                Animations.Add(name, NewAnimation)
            End While
            reader.Close()
            Connection.Close()
            Log("GetAnimations finished normal", LogLevel.Debug)

        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log(ex.Message, Verbose)
        End Try

    End Sub

    ''' <summary>
    ''' Saves, renames or deletes one animation as a serialized blob. Without oldname, the row named
    ''' Animation.Name gets the new blob; with oldname, that row is renamed and its blob replaced.
    ''' Delete removes the row named Animation.Name and its Animations entry. When an update changes
    ''' no row, the animation is inserted, and any error is logged and gives False.
    ''' </summary>
    Friend Function UpdateAnimationDB(ByVal Animation As Animation, Optional ByVal oldname As String = "", Optional Delete As Boolean = False) As Boolean
        Dim cn As SQLiteConnection = ConnectDB()
        Dim ObjectByteArray As Byte() = Nothing

        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
        Try
            ' A running animation is asked to stop, and the thread polls every 1000 ms until
            ' Running clears, so this call blocks until the run has stopped.
            While Animation.Running 'wait until animation is stopped
                Animation.StopRun = True
                Threading.Thread.Sleep(1000)
            End While
            Log("Animation " & IIf(oldname = "", Animation.Name, oldname) & " updating ", LogLevel.Debug)
            If TrSwitchAll.TraceVerbose Then
                If Animation.Sequence.Count > 0 Then
                    Log("Animation " & Animation.Name & " got " & Animation.Sequence.Count & " sequences ", Verbose)
                Else
                    Log("Animation " & Animation.Name & " got no sequence (yet) ", Verbose)
                End If
                For Each key In Animation.Sequence.Keys
                    Log("   --- uses scene " & Animation.Sequence(key).SceneName, Verbose)
                Next
            End If
            ' The animation is serialized even for a delete; the blob parameter is then simply not
            ' used by the statement.
            SerializeObject(Animation, ObjectByteArray)
            Dim sql As String
            If oldname = "" Then
                sql = "Update Animation set AnimationObject = @ByteObject where name = @name"
            Else
                sql = "Update Animation set name = @name , Animationobject = @ByteObject where name = @oldname"
            End If
            ' Delete replaces whichever update statement was chosen above.
            If Delete Then
                sql = "delete from Animation where name = @name "
                Animations.Remove(Animation.Name)
            End If
            Dim command As New SQLiteCommand(cn)
            command.Parameters.Add("@ByteObject", DbType.Object).Value = ObjectByteArray
            command.Parameters.AddWithValue("@name", If(Animation.Name, ""))
            command.Parameters.AddWithValue("@oldname", If(oldname, ""))
            command.CommandText = sql
            Dim Retval As Integer = command.ExecuteNonQuery
            ' When no row matched, the insert lists no columns, so the Animation table must have
            ' exactly the name and blob columns in that order.
            If Retval = 0 And Not Delete Then
                sql = "Insert into Animation values(@name, @ByteObject ) "
                command.Parameters.Add("@ByteObject", DbType.Object).Value = ObjectByteArray
                command.CommandText = sql
                Retval = command.ExecuteNonQuery
            End If

            command.Dispose()
            cn.Close()
        Catch ex As Exception
            Log(ex.Message, _Error)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Scenes"
    ''' <summary>
    ''' Reloads MyScenesTable from the Scenes table in name order. Each blob is deserialized into a
    ''' Scene and copied field by field into a new row, and rows that cannot be deserialized are
    ''' skipped. After loading, CheckSceneVersion runs, and MyBridgeScenes.CheckScenes runs only
    ''' when MyBridgeSceneTable holds rows. Errors are logged and end the load.
    ''' </summary>
    Friend Sub InitScenes()
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim NewScene As New Scene
        Dim Scenelevel As String
        Dim ByteObject As Byte() = Nothing
        Dim MyscenesRow As HueDataSet.MyScenesTableRow

        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)

        ' Clear followed by AcceptChanges leaves an empty table with no pending changes before the
        ' reload.
        MyScenesTable.Rows.Clear()
        MyScenesTable.AcceptChanges()

        Try
            If TrSwitchAll.TraceVerbose Then Log("ScenesInit: Connected to database:" & Connection.ConnectionString, Verbose)

            Dim sql = "Select Name,ActionObject From Scenes order by name"

            Dim command As New SQLiteCommand(Connection)
            command.CommandText = sql
            Dim reader As SQLiteDataReader = command.ExecuteReader
            While reader.Read
                Scenelevel = reader("name").ToString

                ByteObject = reader("actionobject")
                Try
                    If Not DeSerializeObject(ByteObject, NewScene) Then Continue While
                Catch ex As InvalidCastException
                    Continue While
                Catch ex As Exception
                    If TrSwitchAll.TraceVerbose Then Log("wait", Verbose)
                    Continue While
                End Try
                MyscenesRow = MyScenesTable.NewMyScenesTableRow
                ' The row takes its name from the deserialized scene; the name column value read
                ' into Scenelevel is not used for it.
                MyscenesRow.Name = NewScene.Name
                MyscenesRow.Group = NewScene.Group
                MyscenesRow.Version = NewScene.Version
                MyscenesRow.SceneSet = NewScene.SceneSet
                MyScenesTable.AddMyScenesTableRow(MyscenesRow)
                ' Accepting after each row keeps loaded scenes from counting as new edits.
                MyScenesTable.AcceptChanges()
                If TrSwitchAll.TraceVerbose Then Log("Read scene from database: " & vbCrLf & DisplayObjectInfo(MyscenesRow), Verbose)
            End While
            reader.Close()
            Connection.Close()
            CheckSceneVersion()
            Log("GetScenes finished normally", LogLevel.Debug)

            If MyBridgeSceneTable.Rows.Count > 0 Then MyBridgeScenes.CheckScenes()
        Catch ex As Exception
            Log(ex.Message, _Error)
            If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), Verbose)
        End Try

    End Sub

    ''' <summary>
    ''' Saves, renames or deletes one scene in the Scenes table, then mirrors the change in
    ''' MyScenesTable. The database step follows the same update, rename, delete and insert rules as
    ''' UpdateAnimationDB. The in-memory step finds the row by oldname when renaming and by
    ''' Scene.Name otherwise, calls AddScene when no row is found, and otherwise deletes or updates
    ''' that row. False is returned if either step raises.
    ''' </summary>
    Friend Function UpdateSceneDB(ByVal Scene As Scene, Optional ByVal oldname As String = "", Optional Delete As Boolean = False) As Boolean
        Dim cn As SQLiteConnection = ConnectDB()
        Dim ObjectByteArray As Byte() = Nothing

        If TrSwitchAll.TraceVerbose Then
            Log("UpdateSceneDB: Connected to database:" & cn.ConnectionString, Verbose)
            Log("Scene: " & IIf(oldname <> "", oldname, Scene.Name) & " is updating. ", Verbose)
        End If
        Try
            SerializeObject(Scene, ObjectByteArray)
            Dim sql As String
            If oldname = "" Then
                sql = "Update Scenes set Actionobject = @ByteObject where name = @name"
            Else
                sql = "Update Scenes set name = @name , Actionobject = @ByteObject where name = @oldname"
            End If
            If Delete Then sql = "delete from scenes where name = @name "
            Dim command As New SQLiteCommand(cn)

            command.Parameters.Add("@ByteObject", DbType.Object).Value = ObjectByteArray
            command.Parameters.AddWithValue("@name", If(Scene.Name, ""))
            command.Parameters.AddWithValue("@oldname", If(oldname, ""))
            command.CommandText = sql
            Dim Retval As Integer = command.ExecuteNonQuery
            ' The insert lists no columns, so Scenes must have the name and blob columns in that
            ' order.
            If Retval = 0 And Not Delete Then
                sql = "Insert into Scenes values(@name, @ByteObject ) "
                command.Parameters.Add("@ByteObject", DbType.Object).Value = ObjectByteArray
                command.CommandText = sql
                Retval = command.ExecuteNonQuery
            End If

            command.Dispose()
            cn.Close()
            
        Catch ex As Exception
            Log(ex.Message, _Error)
            Return False
        End Try
        'update the scenes and bridgescenes
        Try
            Dim scenerow As HueDataSet.MyScenesTableRow
            ' A rename must look up the old name, because the in-memory row has not been renamed
            ' yet.
            If oldname = "" Then
                scenerow = GetScene(Scene.Name)
            Else
                scenerow = GetScene(oldname)
            End If
            If scenerow Is Nothing Then
                AddScene(Scene)
            Else
                If Delete Then
                    scenerow.Delete()
                Else
                    ' The edit opened here is ended and committed by MyScenesTable.AcceptChanges
                    ' below.
                    scenerow.BeginEdit()
                    ' The name changes only for a rename; for a plain save it already matches.
                    If oldname <> "" Then scenerow("Name") = Scene.Name
                    scenerow.Group = Scene.Group
                    scenerow.Version = Scene.Version
                    scenerow.SceneSet = Scene.SceneSet
                End If
            End If
            ' Also removes a row deleted above from the table for good.
            MyScenesTable.AcceptChanges()
        Catch ex As Exception
            If TrSwitchAll.TraceVerbose Then Log("writing to virtual database " & ex.Message, Verbose)
            Return False
        End Try

        Return True
    End Function
#End Region

#Region "Lights"
    ''' <summary>
    ''' Applies the state saved by StoreUnreachable to this light row, sends it through
    ''' BridgeApi.SetLights and then removes the saved record from memory and from the database.
    ''' Does nothing when no record exists for the light. Errors are logged, and the connection is
    ''' closed in every case.
    ''' </summary>
    Public Sub RecoverUnreachable(ByRef lightrow As HueDataSet.MyLightsTableRow)
        'job of this routine is to find the previous setting of an unreachable light
        'for this purpose we are using the light old state object

        Dim bri, ct As Integer?
        Dim hue As Integer?
        Dim sat As Integer?
        Dim _on As Boolean
        Dim id As New HueTools.IDKey
        Dim myrow As HueDataSet.RecoverLightTableRow = RecoverLightTable.FindByBridgeSerialID(lightrow.BridgeSerial, lightrow.ID)
        Dim Connection As SQLiteConnection = ConnectDB()

        Try
            If myrow IsNot Nothing Then
                If TrSwitchAll.TraceVerbose Then Log("Recovering settings for " & lightrow.Name, Verbose)
                id = GetIDKey(lightrow)
                ' The on state is stored as 1 or 0; any value other than 1 counts as off.
                _on = If(myrow._On = 1, True, False)
                lightrow.state.on = _on
                bri = CType(myrow.Bri.ToString, Integer) 'remove zerolength issue
                lightrow.state.bri = bri
                ' Hue, saturation and colour temperature are restored only when the light is not
                ' of type "Dimmable light" and its lamp type has BrightEnabled set. Otherwise only
                ' the on state and brightness are sent, and hue, sat and ct stay Nothing.
                If lightrow.Type <> "Dimmable light" AndAlso lightrow.LampTypesTableRow.BrightEnabled Then
                    hue = CType(myrow.Hue.ToString, Integer)
                    sat = CType(myrow.Sat.ToString, Integer)
                    ct = CType(myrow.ct.ToString, Integer)
                    lightrow.state.hue = hue
                    lightrow.state.sat = sat
                    lightrow.state.ct = ct

                End If
                ' Marks the restored values as the current state of the light row.
                lightrow.AcceptChanges()

                If TrSwitchAll.TraceVerbose Then Log("will recover light with command " & ApiSubTypes.Light.ToString & " " & id.ToString & " " & _on & " " & 0 & " " & bri & " " & hue & " " & sat & " " & ct, Verbose)
                BridgeApi.SetLights(ApiSubTypes.Light, id, _on, 0, bri, hue, sat, ct, Nothing, Nothing, Nothing)
                Log("Recovering light " & MyLightsTable.FindByBridgeSerialID(id.BridgeSerial, id.ID).Name, Normal)
                ' Only marks the row as deleted; the adapter update below removes it from
                ' RecoverLight.
                myrow.Delete()

                Try
                    Using da As New SQLiteDataAdapter("Select * from RecoverLight", Connection)
                        Using scb As New SQLiteCommandBuilder(da)
                            Dim RowsUpdated As Integer = da.Update(RecoverLightTable)
                            If TrSwitchAll.TraceVerbose Then Log("RecoverLight rows updated: " & RowsUpdated, Verbose)
                        End Using
                    End Using
                    RecoverLightTable.AcceptChanges()
                Catch ex As DBConcurrencyException
                    ' If the database row is already gone, the adapter raises
                    ' DBConcurrencyException, and RejectChanges brings the in-memory row back
                    ' instead of leaving a pending delete.
                    RecoverLightTable.RejectChanges()

                Catch ex As Exception
                    Log(ex.Message, _Error)
                End Try

                RecoverLightTable.AcceptChanges()
            End If
        Catch ex As Exception
            Log(ex.Message, _Error)
        Finally
            Connection.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Saves the light's on state, brightness, hue, saturation, colour temperature and the current
    ''' time for RecoverUnreachable. Only the first call for a light writes a record. While a record
    ''' exists, later calls change nothing, so the state saved first is the one restored.
    ''' </summary>
    Public Sub StoreUnreachable(ByRef lightrow As HueDataSet.MyLightsTableRow)
        'job of this routine is to store the previous setting of a just turned unreachable light
        'for this purpose we are using the light old state object
        'the idea is that the device or another process has control to return a device to the previous light setting
        'The state changes, if ref=unreachable

        If TrSwitchAll.TraceVerbose Then Log("storing recover information for " & lightrow.Name, Verbose)
        Dim myrow As HueDataSet.RecoverLightTableRow = RecoverLightTable.FindByBridgeSerialID(lightrow.BridgeSerial, lightrow.ID)
        Dim Connection As SQLiteConnection = ConnectDB()
        Try
            If myrow Is Nothing Then
                myrow = RecoverLightTable.NewRecoverLightTableRow
                myrow.BridgeSerial = lightrow.BridgeSerial
                myrow.ID = lightrow.ID
                ' Stored as 1 or 0, matching the check made in RecoverUnreachable.
                myrow._On = IIf(lightrow.state.on, 1, 0)
                myrow.Bri = lightrow.state.bri
                myrow.Hue = lightrow.state.hue
                myrow.Sat = lightrow.state.sat
                myrow.ct = lightrow.state.ct
                myrow.TimeStamp = Now
                RecoverLightTable.AddRecoverLightTableRow(myrow)
                Try
                    Using da As New SQLiteDataAdapter("Select * from RecoverLight", Connection)
                        Using scb As New SQLiteCommandBuilder(da)
                            Dim RowsUpdated As Integer = da.Update(RecoverLightTable)
                            If TrSwitchAll.TraceVerbose Then Log("RecoverLight rows updated: " & RowsUpdated, Verbose)
                        End Using
                    End Using
                    RecoverLightTable.AcceptChanges()
                Catch ex As DBConcurrencyException
                    ' On a concurrency error RejectChanges drops the newly added row from memory
                    ' again.
                    RecoverLightTable.RejectChanges()

                Catch ex As Exception
                    ' The new row stays pending, so the next save of the table writes it.
                    Log(ex.Message, _Error)
                End Try
            End If
        Catch ex As Exception
            Log(ex.Message, _Error)
        Finally
            Connection.Close()
        End Try


    End Sub
#End Region

#Region "Sensors"
    ''' <summary>
    ''' Returns the stored correction for a sensor's unique id, or 0 when none is stored; a Nothing
    ''' id is looked up as "".
    ''' </summary>
    Friend Function GetSensorCorrection(ByVal uniqueid As String) As Double
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim reader As SQLiteDataReader = Nothing
        Dim correction As Double = 0
        Dim sql As String = "Select correction From SensorCorrection where uniqueid = @uniqueid"
        Dim command As SQLiteCommand = New SQLiteCommand(Connection)
        command.CommandText = sql
        command.Parameters.AddWithValue("@uniqueid", If(uniqueid, ""))
        reader = command.ExecuteReader
        While reader.Read
            ' The NUMERIC column yields an integer or real value, which CType turns into a Double.
            correction = CType(reader("correction"), Double)
        End While
        reader.Close()
        Connection.Close()
        Return correction
    End Function

    ''' <summary>
    ''' Stores a correction for one sensor by updating first and inserting when no row matched.
    ''' Returns True on success and False after logging an error.
    ''' </summary>
    Friend Function AddOrUpdateSensorCorrection(ByVal uniqueid As String, ByVal Value As Double) As Boolean
        Dim Connection As SQLiteConnection = ConnectDB()
        Dim sql As String = ""
        Dim command As New SQLiteCommand(Connection)
        If TrSwitchAll.TraceVerbose Then Log("starting", Verbose)
        Try
            sql = "Update SensorCorrection set correction= @correction where uniqueid=@uniqueid"

            ' The value is passed as invariant-culture text, so 1.5 is sent as "1.5" even where
            ' the local decimal separator is a comma. The column's NUMERIC affinity then stores it
            ' as a number.
            command.Parameters.AddWithValue("@correction", Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
            command.Parameters.AddWithValue("@uniqueid", If(uniqueid, ""))
            command.CommandText = sql
            Dim retval As Integer = command.ExecuteNonQuery
            If retval = 0 Then
                ' A fresh command carries the insert. The insert lists no columns, so
                ' SensorCorrection must keep the column order uniqueid, correction.
                command = New SQLiteCommand(Connection)
                sql = "Insert into SensorCorrection values(@uniqueid, @correction )"
                command.Parameters.AddWithValue("@correction", Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
                command.Parameters.AddWithValue("@uniqueid", If(uniqueid, ""))
                command.CommandText = sql
                command.ExecuteNonQuery()
                Log("added new row for" & uniqueid, Normal)
            Else
                Log("update row for " & uniqueid, Normal)
            End If
            command.Dispose()
            Connection.Close()
            Return True
        Catch ex As Exception
            Log(ex.Message, _Error)
            Return False
        End Try
    End Function

#End Region
End Module
