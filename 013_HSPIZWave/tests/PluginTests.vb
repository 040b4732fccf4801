Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Starts the Z-Wave controller stand-in, writes Config/Z-Wave.ini with an Ethernet interface at
''' its port, and runs the plug-in (HSPI_ZWave.exe, Main from its start) under Mono in a folder of
''' its own; the tests type the HS3 stand-in host's commands and read what it prints.
''' </summary>
Partial Public Class PluginFixture
    Implements IDisposable
    ''' <summary>
    ''' Goes into Z-Wave.ini as IFace_0_Unique, and the Controllers page builds its OpSelect_ and
    ''' GO_ field names from it, so the posts in Import and the tests reach this interface by it.
    ''' </summary>
    Public Const Unique As String = "0123456789AB"
    ''' <summary>
    ''' Started in New before the ini is written, because the ini needs its Port.
    ''' </summary>
    Public ReadOnly Controller As New ZWaveController.Controller(0)
    ''' <summary>
    ''' A new folder for each fixture, used as the plug-in's working directory and deleted in
    ''' Dispose; the "N" format gives the Guid's 32 hex digits with no hyphens.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zwave-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The plug-in's Data folder sits beside this executable, not in Folder, so the tests look for
    ''' the database and the lock codes file there.
    ''' </summary>
    Public ReadOnly Exe As String = Path.Combine(Path.GetDirectoryName(GetType(PluginFixture).Assembly.Location), "HSPI_ZWave.exe")
    ''' <summary>
    ''' The output and error handlers both write here from their own threads, so every write and
    ''' every read takes the lock. Output only grows, even across restarts, so a position taken from
    ''' Log stays valid.
    ''' </summary>
    Private ReadOnly Output As New Text.StringBuilder
    Private Plugin As Process
    ''' <summary>
    ''' Never cleared by Restart: the imported devices stay in the database and are loaded again.
    ''' </summary>
    Private Imported As Boolean

    Public Sub New()
        Dim data As String = Path.Combine(Path.GetDirectoryName(Exe), "Data")
        ' Removing Data makes each run start with no database, so the start test sees Z-Wave2.db
        ' made by this run.
        If Directory.Exists(data) Then Directory.Delete(data, True)
        Controller.Start()
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        File.WriteAllLines(Path.Combine(Folder, "Config", "Z-Wave.ini"), {"[Interfaces]", "IFace_0_Model=3", "IFace_0_Name=StandIn",
            "IFace_0_Unique=" & Unique, "IFace_0_EthernetIP=127.0.0.1", "IFace_0_EthernetPort=" & Controller.Port})
        ' Blocks until the plug-in prints STARTUP COMPLETE, for up to 90 seconds.
        StartPlugin()
    End Sub

    ''' <summary>
    ''' Quits the plug-in and starts it again on its database and the host's devices, doing what is
    ''' given while it is stopped; returns what it printed.
    ''' </summary>
    Public Function Restart(Optional ByVal whileStopped As Action = Nothing) As String
        ' whileStopped runs only after the process has exited or been killed, so it can change the
        ' database file while the plug-in is not using it.
        Plugin.StandardInput.WriteLine("quit")
        If Not Plugin.WaitForExit(15000) Then Plugin.Kill()
        If whileStopped IsNot Nothing Then whileStopped()
        Return StartPlugin()
    End Function

    Private Function StartPlugin() As String
        ' Taken before the process starts, so the returned text holds only this run's output.
        Dim from As Integer = Log.Length
        Dim start As New ProcessStartInfo("mono", "--debug """ & Exe & """") With {.WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Makes Mono's file access ignore path case and separator differences.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Plugin = Process.Start(start)
        ' Handlers are added to each new Process; each line arrives on its own, without its line
        ' ending.
        AddHandler Plugin.OutputDataReceived, Sub(s, e) Append(e.Data)
        AddHandler Plugin.ErrorDataReceived, Sub(s, e) Append(e.Data)
        Plugin.BeginOutputReadLine()
        Plugin.BeginErrorReadLine()
        Return WaitFor(from, "STARTUP COMPLETE", 90)
    End Function

    Private Sub Append(ByVal line As String)
        ' Nothing arrives once the stream has closed, and it is not logged.
        If line Is Nothing Then Return
        SyncLock Output
            Output.AppendLine(line)
        End SyncLock
    End Sub

    Public ReadOnly Property Log As String
        Get
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>What the plug-in printed from the position on, once it holds the text.</summary>
    Public Function WaitFor(ByVal from As Integer, ByVal text As String, ByVal seconds As Integer) As String
        ' Polls every 100 ms. The text is checked before the deadline, so text that is there on
        ' time is returned; on a timeout the exception carries everything printed since from.
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            Dim printed As String = Log.Substring(from)
            If printed.Contains(text) Then Return printed
            If Now > until Then Throw New TimeoutException("waiting for " & text & ":" & vbLf & printed)
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>Types a host command and returns what it printed, once that holds the text.</summary>
    Public Function Run(ByVal command As String, ByVal text As String, Optional ByVal seconds As Integer = 30) As String
        ' Read before the command is written, so a quick answer is not missed and text from
        ' earlier commands cannot match.
        Dim from As Integer = Log.Length
        Plugin.StandardInput.WriteLine(command)
        Return WaitFor(from, text, seconds)
    End Function

    ''' <summary>The nodes become HomeSeer devices through the Controllers page's Import function (its START button), once.</summary>
    Public Sub Import()
        ' A caller that arrives while another is importing waits, then returns without importing
        ' again.
        SyncLock Me
            If Imported Then Return
            ' For example "post ZWaveControllers OpSelect_0123456789AB=2&id=GO_0123456789AB-2";
            ' the synchronization can take up to 120 seconds.
            Run(String.Format("post ZWaveControllers OpSelect_{0}=2&id=GO_{0}-2", Unique), "Finished with Z-Wave device synchronization", 120)
            Imported = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Quits the same way Restart does. The Data folder beside the executable is left in place; New
    ''' removes it on the next run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.StandardInput.WriteLine("quit")
        If Not Plugin.WaitForExit(15000) Then Plugin.Kill()
        Controller.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class

Partial Public Class PluginTests
    <Fact>
    Public Sub StartCreatesDatabaseAndInitializesTheEthernetInterface()
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(f.Exe), "Data", "Z-Wave", "Z-Wave2.db")))
        Assert.Contains("Z-Wave interface node ID: 1, Home ID: C0DE0001", f.Log)
        Assert.Contains("Found 5 Z-Wave nodes", f.Log)
        ' The Simple-AV test may have added a sixth node by now.
        Assert.Matches("""NodeCount"":[56]\b", f.Run("function ZwaveFunction networks x", """NodeCount"":"))
    End Sub

    <Fact>
    Public Sub ControllersPageImportMakesNodesHomeSeerDevices()
        f.Run("page ZWaveControllers", "OpSelect_" & PluginFixture.Unique)
        f.Import()
        Dim names As String = f.Run("devices", "Temperature")
        Assert.Contains("GE-Jasco Switch-Sensor", names)
        Assert.Contains("GE-Jasco Dimmer Switch-Sensor", names)
    End Sub

    <Fact>
    Public Sub SetReachesTheSwitchAndTheDimmer()
        f.Import()
        f.Run("set 2 255", "device 2 GE-Jasco Switch-Sensor = 255")
        f.Run("set 3 40", "device 3 GE-Jasco Dimmer Switch-Sensor = 40")
        ' The host's line shows only the device value; this waits up to 10 seconds for the
        ' controller's nodes to hold the levels too.
        Dim until As Date = Now.AddSeconds(10)
        While (f.Controller.Node(2).Level <> 255 OrElse f.Controller.Node(3).Level <> 40) AndAlso Now < until
            Thread.Sleep(100)
        End While
        Assert.Equal(255, CInt(f.Controller.Node(2).Level))
        Assert.Equal(40, CInt(f.Controller.Node(3).Level))
    End Sub

    <Fact>
    Public Sub RestartLoadsTheNodesFromTheDatabase()
        f.Import()
        ' Restart returns only the new run's output; that warning missing means the devices were
        ' found again.
        Assert.DoesNotContain("no device exists in this plug-in", f.Restart())
        f.Run("set 3 60", "device 3 GE-Jasco Dimmer Switch-Sensor = 60")
    End Sub

    <Fact>
    Public Sub ScriptCallsByNameAnswerWithTheInterfaces()
        Dim interfaces As String = f.Run("function ZwaveFunction interfaces x", "}]}")
        Assert.Contains("""IPAddress"":""127.0.0.1""", interfaces)
        Assert.Contains("""Port"":" & f.Controller.Port, interfaces)
        Assert.Contains("""Unique"":""" & PluginFixture.Unique & """", interfaces)
        ' An interface added, not yet started, is listed as disabled.
        f.Run("function AddInterface 3 Second 127.0.0.1 1", """Result"":true")
        Assert.Contains("""Disabled"":true,""Port"":1,", f.Run("function ZwaveFunction interfaces x", "}]}"))
    End Sub

    <Fact>
    Public Sub ControllersPageInitializeOfAnUnselectedTabEnablesItsInterface()
        Dim added As String = f.Run("function AddInterface 3 Spare 127.0.0.1 1", """Result"":true")
        ' The new interface's Unique is read from the AddInterface answer; Finally deletes the
        ' interface so later tests see only the first one.
        Dim id As String = Text.RegularExpressions.Regex.Match(added, """Unique"":""(\w+)""").Groups(1).Value
        Try
            f.Run("post ZWaveControllers id=INITU_" & id, "REFRESH")
            f.Run("page ZWaveControllers", "Name: Spare (Initializing...)")
        Finally
            f.Run("post ZWaveControllers id=DELETE_" & id, "REFRESH")
        End Try
    End Sub

    <Fact>
    Public Sub ScenesAndLocksPagesShow()
        f.Run("page ZWaveScenes", "Create a New Scene")
        f.Run("page ZWaveLocks", "Network C0DE0001")
    End Sub

    <Fact>
    Public Sub ActionAndTriggerAreOffered()
        f.Run("actions", "Z-Wave Actions")
        f.Run("triggers", "Z-Wave Scene Activated")
        f.Run("trigger 1 Network=C0DE0001&TrigSceneID=5", "Scene ID 005 (5) is ACTIVATED")
    End Sub

    <Fact>
    Public Sub StartAfterDyingInAWriteRollsTheDatabaseBack()
        f.Import()
        ' The database as a process that died in a write leaves it: the devices' rows deleted in
        ' the file, the rollback journal beside it.
        Dim db As String = Path.Combine(Path.GetDirectoryName(f.Exe), "Data", "Z-Wave", "Z-Wave2.db")
        Dim started As String = f.Restart(
            Sub()
                Dim saved As String = Path.Combine(f.Folder, "died.db")
                ' Pooling=False lets the file be released when the connection closes, before the
                ' plug-in opens it again.
                Using cn As New System.Data.SQLite.SQLiteConnection("Data Source=" & db & ";Pooling=False")
                    cn.Open()
                    Dim cmd As System.Data.SQLite.SQLiteCommand = cn.CreateCommand()
                    ' With a one-page cache, SQLite must write changed pages into the file before
                    ' commit, saving the original pages in the -journal file.
                    cmd.CommandText = "PRAGMA cache_size=1"
                    cmd.ExecuteNonQuery()
                    Using tr As System.Data.SQLite.SQLiteTransaction = cn.BeginTransaction()
                        ' About 900 KB of random blobs (300 rows × 3000 bytes) overflow the cache,
                        ' so the deletions reach the file mid-transaction.
                        cmd.CommandText = "DELETE FROM ZWData; CREATE TABLE Junk (x); WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 300) INSERT INTO Junk SELECT randomblob(3000) FROM n;"
                        cmd.ExecuteNonQuery()
                        ' Copying the file and journal now captures the state a process leaves
                        ' when it dies in a write; Rollback then restores the live database.
                        File.Copy(db, saved)
                        File.Copy(db & "-journal", saved & "-journal")
                        tr.Rollback()
                    End Using
                End Using
                ' Puts back the pair, so the plug-in starts on a hot journal that SQLite must roll
                ' back on open.
                File.Copy(saved, db, True)
                File.Copy(saved & "-journal", db & "-journal", True)
            End Sub)
        Assert.DoesNotContain("no device exists in this plug-in", started)
        ' The dimmer still answers, so its device row survived the rollback.
        f.Run("set 3 50", "device 3 GE-Jasco Dimmer Switch-Sensor = 50")
    End Sub
End Class
