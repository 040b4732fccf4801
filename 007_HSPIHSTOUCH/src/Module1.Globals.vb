#Region "Imports"
Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Threading
Imports HomeSeerAPI
Imports System.Net.Sockets
Imports System.Web.HttpUtility
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Math

#End Region

Module Module1
#Region "Declarations"

    ''' <summary>
    ''' ProductVersion returns the Windows Forms product version, or an empty string when that call
    ''' throws, so callers never have to handle an exception from it. Inside this module an
    ''' unqualified Application refers to this nested class, not the framework type.
    ''' </summary>
    Public Class Application  'This is to get around weirdness with the application object 
        Shared Function ProductVersion() As String
            Try
                Return System.Windows.Forms.Application.ProductVersion
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Chooses the separator direction in FixPath and whether GetRSSFilePath compares paths
    ''' case-sensitively. It defaults to False, which gives the Windows behaviour.
    ''' </summary>
    Public Linux As Boolean

    <System.SerializableAttribute()> Public Enum player_status_change As Integer
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
    End Enum

    ''' <summary>
    ''' Same values as player_status_change plus Volume = 5. clsMusicAPIHold.SomethingChanged sends
    ''' the numeric value as the last field of a MUSICCHANGE message, and sends nothing for Library
    ''' (4).
    ''' </summary>
    Public Enum MediaUncommon_player_status_change As Integer
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
        Volume = 5
    End Enum

    ''' <summary>
    ''' Unknown_Nothing is 0, so a default or unset Integer maps to it rather than to Track.
    ''' </summary>
    <System.SerializableAttribute()> Public Enum player_selections As Integer
        Track = 1
        Album = 2
        Artist = 3
        Album_Track = 4
        Artist_Track = 5
        Artist_Album = 6
        Artist_Album_Track = 7
        Playlist = 8
        Playlist_Track = 9
        Genre = 10
        All_Tracks = 11
        URL = 12
        Unknown_Nothing = 0
    End Enum

    <System.SerializableAttribute()> Public Enum player_control_values As Integer
        player_play = 1
        player_stop = 2
        player_pause = 3
        player_unpause = 4
        player_volume_up = 5
        player_volume_down = 6
        player_next = 7
        player_prev = 8
        player_mute = 9
        player_unmute = 10
        player_enable_visuals = 11
        player_hide_video = 12
        player_enable_fullscreen_visuals = 13
        player_disable_fullscreen_visuals = 14
        player_disable_visuals = 15
    End Enum

    ''' <summary>
    ''' No member has the value 0. Do_Info_Check depends on this, because a failed state read leaves
    ''' it holding 0.
    ''' </summary>
    <System.SerializableAttribute()> Public Enum player_state_values As Integer
        playing = 1
        stopped = 2
        paused = 3
        forwarding = 4
        rewinding = 5
    End Enum

    ''' <summary>
    ''' Converts separators for the running platform: with Linux False, Logs/HSTouch_Server.log
    ''' becomes Logs\HSTouch_Server.log, and with Linux True backslashes become forward slashes
    ''' instead.
    ''' </summary>
    Public Function FixPath(ByVal path As String) As String
        'if on windows, replace all instances of / with \
        If (Linux = False) Then
            Return path.Replace("/", "\")
        End If

        '      if on nix, replace \ with /
        Return path.Replace("\", "/")
    End Function

    <Serializable()> Public Structure lib_cache_entry
        Dim artist As String
        Dim album As String
        Dim track_name As String
        Dim genre As String
        Dim index As Integer
        Dim kind As String
        Dim playlist_tracks As Collection
        Dim URL As String
        Dim length As String
        Dim key As String
        Dim track_number As Integer
        Dim source As Integer
    End Structure

    ''' <summary>
    ''' Get_CurrentPlaylist joins name, artist, album and length of these with Chr(5); key is kept
    ''' but not sent there.
    ''' </summary>
    <Serializable()> Public Class track_desc
        Public name As String
        Public key As String
        Public artist As String
        Public album As String
        Public length As String

    End Class

    <Serializable()> Public Class LastMusic
        Public Album As String = ""
        Public Artist As String = ""
        Public Track As String = ""
        Public Genre As String = ""
        Public Playlist As String = ""
        Public iMode As Integer
        Public WasPlaying As Boolean = False
    End Class

    Public Structure ThermostatSubscriptionItem
        Public KeyValue As String
        ''' <summary>
        ''' Typed as an IPEndPoint, so the field holds a network address rather than a connection
        ''' object.
        ''' </summary>
        Public ConnectionID As IPEndPoint 'this will be a pointer to the client connection object. 
        Public PluginName As String
        Public ThermostatNumber As Integer
        Public SensorNumber As Integer
    End Structure

    Public Structure ThermostatInfo
        Public KeyValue As String
        Public PluginName As String
        Public ThermostatNumber As Integer
        Public SensorNumber As Integer
        Public CurrentTemp As Double
        Public HeatSet As Double
        Public CoolSet As Double
        Public ModeSet As Integer
        Public FanMode As Integer
        Public HoldMode As Integer
        Public CurrentMode As Integer
        Public CurrentFan As Integer
        Public IsOperating As Boolean 'Used to replace current tate and fan state? 
    End Structure

    ''' <summary>
    ''' Used as the log category and as the prefix of the debug and error categories, for example
    ''' IFACE_NAME &amp; " Debug" in WriteDebug.
    ''' </summary>
    Public Const IFACE_NAME As String = "HSTouch Server"

    Public HST_Server As HSTServer
    Public gX10Enabled As Boolean
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean
    Public gShutDown As Boolean = False
    Public InterfaceVersion As Short
    Public gDebug As Boolean = False
    Public gDebugToFile As Boolean = False
    Public gFoscamDiscover As Boolean = True
    ''' <summary>
    ''' Each of these lists is wrapped by SortedList.Synchronized, which locks single calls but not
    ''' a For Each over the list. ThermostatUpdateTimer_Elapsed retries when its enumeration fails.
    ''' </summary>
    Public DeviceChangeCheck As SortedList = Collections.SortedList.Synchronized(New SortedList)
    ''' <summary>
    ''' MusicPlugs maps "K1", "K2" and so on to MusicPlug structures. MusicAPIs maps
    ''' "K&lt;plugin&gt;_&lt;instance&gt;" to clsMusicAPIHold. Get_Music_Plugs clears and rebuilds
    ''' both together.
    ''' </summary>
    Public MusicPlugs As SortedList = Collections.SortedList.Synchronized(New SortedList)
    Public ThermPlugs As SortedList = Collections.SortedList.Synchronized(New SortedList)
    Public MusicAPIs As SortedList = Collections.SortedList.Synchronized(New SortedList)

    Public ThermostatSubscriptions As SortedList = Collections.SortedList.Synchronized(New SortedList)
    ''' <summary>
    ''' Values are ThermostatInfo structures. The two-minute refresh reads PluginName,
    ''' ThermostatNumber and SensorNumber from each one.
    ''' </summary>
    Public ThermostatData As SortedList = Collections.SortedList.Synchronized(New SortedList)
    ''' <summary>
    ''' Not started in this module's code shown here. Once its handler has run, it re-arms itself
    ''' with a two-minute interval.
    ''' </summary>
    Friend WithEvents ThermostatUpdateTimer As Timers.Timer = New Timers.Timer

    Public ConnectionKeyNum As Integer = 1

    Friend WithEvents TimeTimer As New Timers.Timer
    ''' <summary>
    ''' Time of the last minute change seen by TimeTimer_Elapsed. It starts at load time.
    ''' </summary>
    Private last_time As Date = Now

    ''' <summary>
    ''' Only the writer side is used. It serializes appends to the debug log file across threads.
    ''' </summary>
    Dim rwl As New ReaderWriterLock()
    ''' <summary>
    ''' Keyed like MusicAPIs. Get_Music_Plugs never clears it, so polling timers survive a
    ''' re-enumeration and are restarted, not duplicated.
    ''' </summary>
    Public MusicTimers As SortedList = Collections.SortedList.Synchronized(New SortedList)

#End Region

    ''' <summary>
    ''' Refreshes every known thermostat through HST_Server and then schedules the next run two
    ''' minutes later. The timer is stopped for the whole pass, so passes never overlap.
    ''' </summary>
    Private Sub ThermostatUpdateTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ThermostatUpdateTimer.Elapsed

        ' Stopping first keeps a slow refresh pass from running while the next tick fires.
        ThermostatUpdateTimer.Stop()

        Dim n As Integer = 0
        Do
            Try
                Dim x As DictionaryEntry
                Dim nextinfo As ThermostatInfo

                ' Enumerating a synchronized SortedList is not locked. If ThermostatData changes
                ' during the pass, the loop can throw, and the Catch below then restarts the whole
                ' pass from the first entry.
                For Each x In ThermostatData
                    nextinfo = x.Value
                    HST_Server.ThermCommand_RefreshThermostatInfo(nextinfo.PluginName, nextinfo.ThermostatNumber, nextinfo.SensorNumber, False)
                Next

                n = 0
            Catch ex As Exception
                ' Retries are capped at the current entry count. With 3 entries, a pass that keeps
                ' failing is tried 4 times in all before giving up until the next tick.
                If n < ThermostatData.Count Then
                    n += 1
                    Continue Do
                End If
            End Try
            Exit Do
        Loop

        ' 120000 ms is two minutes. It is reassigned after every pass, so only the first tick
        ' depends on the interval the timer had when started.
        ThermostatUpdateTimer.Interval = 120000
        ThermostatUpdateTimer.Start()
    End Sub

    ''' <summary>
    ''' Acts only when the minute field of the clock differs from last_time, so clients get at most
    ''' one TIMECHANGE per minute however often the timer ticks. Because only the minute field is
    ''' compared, two ticks exactly 60 minutes apart would look unchanged.
    ''' </summary>
    Private Sub TimeTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimeTimer.Elapsed

        If DateAndTime.DatePart(DateInterval.Minute, last_time) <> DateAndTime.DatePart(DateInterval.Minute, Now) Then
            last_time = Now
            ' The message is the TIMECHANGE command plus the current time in the default string
            ' format. Like the other client messages in this module, it ends with vbStx.
            HST_Server.SendToWindowsWindowsCEClients("TIMECHANGE|" & Now.ToString & vbStx)

            If HST_Server.DevicesDirty = True Then 'We've had a device added, changed, or removed. Update the device enumeration object. 
                ' Done under gDELock so that, for any code taking the same lock, clearing
                ' DevicesDirty and replacing gDE happen as one step.
                SyncLock (HST_Server.gDELock)
                    HST_Server.DevicesDirty = False
                    WriteDebug("Updating device enumerator")
                    HST_Server.gDE = hs.GetDeviceEnumerator()
                End SyncLock
            End If
        End If

    End Sub

#Region "Debug"


    ''' <summary>
    ''' Formats one timestamped line and sends it to up to two sinks. It goes to hs.WriteLog when
    ''' gDebug is set, and is appended to HSTouch_Server.log under gEXEPath when gDebugToFile is
    ''' set.
    ''' </summary>
    Public Sub WriteDebug(ByVal txt As String)
        Dim out As String

        ' A Nothing message becomes an empty string, so the line below always builds a complete
        ' entry.
        If String.IsNullOrEmpty(txt) Then txt = ""

        ' hh is the 12-hour clock field, so a line written at 13:02 starts with 01:02. A line
        ' looks like 01:02:03:4567 ~ text, followed by CRLF.
        out = Format(Now, "hh:mm:ss:ffff") & " ~ " & txt & vbCrLf

        Try
            If gDebug Then
                hs.WriteLog(IFACE_NAME & " Debug", out)
            End If
        Catch ex As Exception

        End Try

        If gDebugToFile = False Then Exit Sub
        Dim lname As String = ""
        ' The writer lock keeps appends from the timer and worker threads from interleaving.
        ' Finally releases it even when the write throws.
        rwl.AcquireWriterLock(Timeout.Infinite)
        Try
            lname = gEXEPath & "\Logs\HSTouch_Server.log"
            My.Computer.FileSystem.WriteAllText(lname, out, True)
        Catch ex As Exception
            ' One write failure turns file logging off until gDebugToFile is set again, so the
            ' error is reported once instead of on every call.
            gDebugToFile = False
            hs.WriteLog(IFACE_NAME & " Error", "Unable to write to log file " & lname & ", disabling file logging. " & ex.Message)
        Finally
            rwl.ReleaseWriterLock()
        End Try

    End Sub
#End Region

    Sub New()

    End Sub

    ''' <summary>
    ''' Returns an empty string on success and an error message otherwise. If gX10Enabled,
    ''' gIREnabled or gIOEnabled is set, it returns "" at once without checking the version or
    ''' creating HST_Server.
    ''' </summary>
    Public Function InitHW(ByRef port As String) As String

        ' Initialize any hardware you may write for the plug-in. Or do nothing. 

        If gX10Enabled Or gIREnabled Or gIOEnabled Then Return ""
        Dim hsVersion As Short = hs.InterfaceVersion

        ' InterfaceVersion below 2 is refused with a message instead of starting the server.
        If hsVersion < 2 Then 'We can't run homeseer 1.x's API
            Return "Newer version of HomeSeer required to run HSTouch Server"
        End If

        Try
            ' The timer handlers, the RSS watcher and the music classes below use HST_Server
            ' without null checks, so it must be created here before they run.
            HST_Server = New HSTServer

        Catch ex As Exception
            hs.WriteLog(IFACE_NAME & " Error", "Exception starting Client Server: " & ex.Message & ex.StackTrace)
            Return "Exception starting Client Server: " & ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns -1 for Nothing, blank or non-numeric text, so -1 is also the error value and a real
    ''' "-1" cannot be told apart. Val's result is rounded to Integer: " 42 " gives 42 and "3.9"
    ''' gives 4. "99999999999" overflows Integer, is caught, and gives -1.
    ''' </summary>
    Friend Function GetStringNumber(ByVal sIn As String) As Integer
        If sIn Is Nothing Then Return -1
        If sIn.Trim = "" Then Return -1
        If IsNumeric(sIn) = False Then Return -1

        Dim iRetVal As Integer = -1
        Try
            iRetVal = Val(sIn.Trim)
        Catch ex As Exception
            iRetVal = -1
        End Try
        Return iRetVal
    End Function

    ''' <summary>
    ''' Same checks as GetStringNumber, but the fraction is kept: "3.9" gives 3.9, and -1 again
    ''' signals bad input.
    ''' </summary>
    Friend Function GetStringDouble(ByVal sIn As String) As Double
        If sIn Is Nothing Then Return -1
        If sIn.Trim = "" Then Return -1
        If IsNumeric(sIn) = False Then Return -1

        Dim iRetVal As Double = -1
        Try
            iRetVal = Val(sIn.Trim)
        Catch ex As Exception
            iRetVal = -1
        End Try
        Return iRetVal
    End Function


    ''' <summary>
    ''' Lists the names, without folders, of .vb, .vbs, .txt and .js files directly inside the
    ''' scripts folder under gEXEPath, joined with Chr(3). a.vb and b.js give "a.vb" &amp; Chr(3)
    ''' &amp; "b.js". The result is "" when the folder is missing, unreadable or empty.
    ''' </summary>
    Friend Function GetScripts() As String
        ' This gets all the *.vb files in/scripts. They'd be  
        ' used with exec.vb.

        Dim filez As ReadOnlyCollection(Of String) = Nothing
        Dim list As List(Of String)

        Dim ext(3) As String
        ext(0) = "*.vb"
        ext(1) = "*.vbs"
        ext(2) = "*.txt"
        ext(3) = "*.js"

        Try
            Try
                ' A failure here leaves filez as Nothing, which the check below turns into an
                ' empty result.
                filez = My.Computer.FileSystem.GetFiles(gEXEPath & "\scripts\", FileIO.SearchOption.SearchTopLevelOnly, ext)
            Catch ex As Exception

            End Try

            list = New List(Of String)

            If filez IsNot Nothing AndAlso filez.Count > 0 Then
                For Each f As String In filez
                    If f Is Nothing OrElse f.Trim = "" Then Continue For
                    Try
                        f = Path.GetFileName(f)
                        list.Add(f)
                    Catch ex As Exception

                    End Try
                Next
            End If

            If list.Count = 0 Then Return ""
            Return Join(list.ToArray, Chr(3))
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Scans every plugin name and keeps those whose capability mask has bit value 32. Each one is
    ''' stored in MusicPlugs, one clsMusicAPIHold per instance goes into MusicAPIs, and each
    ''' instance gets a clsMusicTimers poller.
    ''' </summary>
    Friend Sub Get_Music_Plugs()

        'Iterates the plugin list, tests for music player capability. On find, adds to music players

        Dim plugs As String()
        Dim capabilties As Integer
        Dim pinum As Integer = 0  'This is an index to a music plugin
        'MusicPlugs Is the sortedlist where the found plugs are stored, hashed by plugin:API instance

        Dim tmzone As Object 'As MultiZone
        Dim pi As PluginObject
        Dim zoneinst As Integer

        ' Both tables are emptied before rescanning, so plugin numbers are reassigned from 1 in
        ' the order the names come back.
        If MusicPlugs Is Nothing Then MusicPlugs = New SortedList
        If MusicAPIs Is Nothing Then MusicAPIs = New SortedList
        MusicAPIs.Clear()
        MusicPlugs.Clear()
        Dim MAPI As clsMusicAPIHold
        Try 'This routine had lots of unexpected error
            'we were seeing 
            Try
                plugs = hs.GetPluginsList
            Catch ex As Exception
                plugs = Nothing
            End Try

            ' With no plugin list both tables stay empty, so GetMusicAPI sees a count of 0 and
            ' calls this routine again on its next request.
            If plugs Is Nothing Then Exit Sub
            If plugs.Length = 0 Then Exit Sub

            pinum = 0
            Dim pname_handle As String = ""
            tmzone = Nothing

            For n As Integer = 0 To plugs.GetUpperBound(0)
                pi = New PluginObject(plugs(n))
                If pi Is Nothing Then Continue For
                Try
                    capabilties = pi.Capabilities
                Catch ex As Exception
                    capabilties = 0
                    hs.WriteLog(IFACE_NAME & "Error", "HSTouch had an Error retrieving the capabilities with Error =  " & ex.Message)
                End Try

                ' A capability mask that cannot be read counts as 0, so that plugin is skipped.
                If (capabilties And 32) = 32 Then  'Has Music Interface flag
                    ' pinum counts only music plugins. If the second and fifth names in the list
                    ' qualify, they become K1 and K2.
                    pinum = pinum + 1
                    Dim mp = New MusicPlug
                    Try
                        pname_handle = pi.Name
                    Catch ex As Exception
                        pname_handle = ""
                    End Try
                    hs.WriteLog(IFACE_NAME, "Found music plugin: " & pname_handle)
                    mp.Name = pname_handle
                    mp.PI = pi
                    Try
                        tmzone = pi.GetMultiZoneAPI
                    Catch ex As Exception
                        tmzone = Nothing
                    End Try
                    mp.MZone = tmzone
                    mp.PINum = pinum

                    ' The tables were cleared above and pinum only grows, so this Add never meets
                    ' an existing key within one scan.
                    MusicPlugs.Add("K" + pinum.ToString, mp)

                    'Now get each instance of music API when 
                    Dim nextMusicAPI As MusicAPI = Nothing
                    zoneinst = 0
                    Dim iname As String = ""
                    Dim zi As Integer
                    Try
                        ' An unreadable instance count is treated as 0. The plugin is then listed
                        ' in MusicPlugs but gets no MusicAPIs entries.
                        zi = pi.NumInstances

                    Catch ex As Exception
                        zi = 0
                    End Try
                    If zi > 0 Then
                        For zoneinst = 1 To zi
                            MAPI = New clsMusicAPIHold
                            Try
                                ' Each instance gets its own MusicAPI built from the plugin name
                                ' alone. The instance number is stored on the holder below.
                                nextMusicAPI = New MusicAPI(mp.Name, "")
                            Catch ex As Exception
                                nextMusicAPI = Nothing
                            End Try
                            If nextMusicAPI IsNot Nothing Then
                                Try
                                    MAPI.API = nextMusicAPI
                                Catch ex As Exception
                                    hs.WriteLog("HSTouch Server Error", "Exception loading music plug-in: " & ex.Message)
                                    Continue For
                                End Try
                                Try
                                    iname = pi.GetInstanceName(zoneinst)
                                Catch ex As Exception
                                    iname = ""
                                End Try

                                ' Key format: the third instance of the second music plugin
                                ' becomes K2_3, which GetMusicAPI rebuilds from the client's two
                                ' numbers.
                                Dim zname As String = "K" & pinum.ToString & "_" & zoneinst.ToString()
                                MAPI.APINum = zoneinst
                                MAPI.APIName = iname
                                MAPI.PINum = pinum
                                MAPI.PIName = pname_handle
                                MusicAPIs.Add(zname, MAPI)

                                WriteDebug("Adding music API: " & zname)
                                Try
                                    ' A timer for this key can remain from an earlier scan,
                                    ' because MusicTimers is never cleared. It is restarted, and
                                    ' Continue For skips creating a second one.
                                    If MusicTimers.ContainsKey(zname) Then
                                        'One already exists, check for update to API
                                        Dim TDupdate As clsMusicTimers = MusicTimers(zname)
                                        ' A key stored with a Nothing value is replaced by a new
                                        ' timer for this holder.
                                        If TDupdate Is Nothing Then
                                            TDupdate = New clsMusicTimers(MAPI)
                                            Try
                                                MusicTimers.Remove(zname)
                                            Catch ex As Exception

                                            End Try
                                            Try
                                                MusicTimers.Add(zname, TDupdate)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        TDupdate.MTimer.Interval = 1500
                                        TDupdate.MTimer.Enabled = True
                                        TDupdate.MTimer.Start()
                                        Continue For

                                    End If

                                    'Add new item
                                    Dim UseNotify As Boolean = False
                                    Try
                                        ' Plugins that raise their own callbacks get
                                        ' SupportsNotify, so their timer ticks without polling.
                                        UseNotify = pi.RaisesGenericCallbacks

                                    Catch ex As Exception
                                        UseNotify = False
                                    End Try
                                    Dim ntimer As New clsMusicTimers(MAPI)
                                    ntimer.SupportsNotify = UseNotify
                                    Try
                                        MusicTimers.Add(zname, ntimer)
                                    Catch ex As Exception

                                    End Try

                                    ' The constructor turns AutoReset off. Starting the timer here
                                    ' begins the 1.5 second cycle that MTimer_Elapsed keeps
                                    ' re-arming.
                                    ntimer.MTimer.Interval = 1500
                                    ntimer.MTimer.Enabled = True
                                    ntimer.MTimer.Start()

                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    End If

                End If
            Next

        Catch ex As Exception
            hs.WriteLog("HSTouch Server Warning", "Could not enumerate Music API instances: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Searches MusicAPIs in key order for the first holder whose instance number equals APINum and
    ''' whose instance name matches APIName, ignoring case and outer spaces. APINum 1 with " Kitchen
    ''' " matches a holder with APINum 1 and APIName "kitchen". The plugin number is not part of the
    ''' match, and the result is Nothing when nothing matches.
    ''' </summary>
    Friend Function GetMusicAPIFromPlug(ByVal APINum As Integer, ByVal APIName As String) As clsMusicAPIHold
        Dim nMAPI As clsMusicAPIHold = Nothing
        For n As Integer = 0 To MusicAPIs.Count - 1
            nMAPI = MusicAPIs.GetByIndex(n)
            If nMAPI IsNot Nothing Then
                If nMAPI.APINum = APINum And nMAPI.APIName.Trim.ToLower = APIName.Trim.ToLower Then
                    Return nMAPI
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a client's plugin and instance numbers, parts(0) and parts(1), to a clsMusicAPIHold
    ''' returned through MMAPI. Parts {"2","1"} look up K2 and then K2_1. On a bad number it sends
    ''' ID|-999|ERROR to the sender and leaves MMAPI Nothing, so callers must test MMAPI before use.
    ''' </summary>
    Friend Sub GetMusicAPI(ByRef parts() As String, ByRef sender As ClientConnection, ByVal ID As Integer, ByRef MMAPI As clsMusicAPIHold)
        MMAPI = Nothing
        If parts Is Nothing Then Exit Sub
        If parts.Length < 2 Then Exit Sub

        ' An empty MusicAPIs triggers a full rescan, so the first request after start-up, or after
        ' a failed scan, does the enumeration.
        If MusicAPIs.Count = 0 Then
            Get_Music_Plugs()  ' Requested Music Plugin isn't found.
        End If

        Try
            Dim plugnum As Integer = GetStringNumber(parts(0)) 'Major index
            Dim zonenum As Integer 'Minor index

            If plugnum < 0 Then
                sender.SendData(CStr(ID) & "|-999|ERROR" & vbStx)
                hs.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Plug ID: " & plugnum.ToString)
                Exit Sub
            End If

            Dim plg As MusicPlug
            ' MusicPlug is a structure, so a missing key gives a default value whose PI is
            ' Nothing. That field is the found or not-found test below.
            plg.PI = Nothing

            Try
                plg = MusicPlugs("K" & plugnum.ToString)
            Catch ex As Exception
                plg = Nothing
            End Try
            ' An unknown plugin number is not an error while any API exists. A parts(0) of "0"
            ' never matches, because numbering starts at K1, so it falls back to the first
            ' MusicAPIs entry in sorted key order and never reads parts(1).
            If plg.PI Is Nothing Then
                If MusicAPIs.Count > 0 Then
                    'Single player not found, return first player found. 
                    MMAPI = MusicAPIs.GetByIndex(0)
                    Exit Sub
                Else
                    sender.SendData(CStr(ID) & "|-999|ERROR" & vbStx)
                    hs.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Plug ID " & plugnum.ToString & ", which did not match a Plug-In instance.")
                    Exit Sub
                End If
            End If

            'Find the interface
            zonenum = GetStringNumber(parts(1)) 'Minor index
            ' Instance numbers start at 1, like the loop in Get_Music_Plugs, so 0 or a non-number
            ' (which gives -1) is rejected.
            If zonenum < 1 Then
                sender.SendData(CStr(ID) & "|-999|ERROR" & vbStx)
                hs.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Player ID: " & zonenum.ToString)
                Exit Sub
            End If

            MMAPI = Nothing
            Try
                MMAPI = MusicAPIs("K" & plugnum.ToString & "_" & zonenum.ToString)
            Catch ex As Exception
                MMAPI = Nothing
            End Try
            If MMAPI Is Nothing OrElse MMAPI.API Is Nothing Then
                sender.SendData(CStr(ID) & "|-999|ERROR" & vbStx)
                hs.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Player ID " & plugnum.ToString & ", which did not match a MusicAPI instance.")
                Exit Sub
            End If

        Catch ex As Exception
            hs.WriteLog("HSTouch Server Error", "Exception in GetMusicAPI:" & ex.Message)
            MMAPI = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Joins the four file version parts of sFile with dots. FileVersionInfo.GetVersionInfo runs
    ''' outside the Try, so a missing file throws to the caller; only failures while formatting fall
    ''' back to N/A.
    ''' </summary>
    Public Function GetVersionInfo(ByVal sFile As String) As String
        Dim m_sRet As String = "N/A"
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sFile)
        Try
            m_sRet = fvi.FileMajorPart.ToString & "." & _
                    fvi.FileMinorPart.ToString & "." & _
                    fvi.FileBuildPart.ToString & "." & _
                    fvi.FilePrivatePart.ToString
        Catch ex As Exception
            hs.WriteLog(IFACE_NAME, "Error in GetVersionInfo, " & ex.Message)
        End Try

        Return m_sRet
    End Function

    ''' <summary>
    ''' Replaces only the first match of SearchFor at or after StartAt. The match ignores case, but
    ''' the untouched text is copied from the original. Example: "abcXYdef" with "xy" and "_" finds
    ''' position 4, keeps "abc", adds "_", then appends the last 8-4-2+1 = 3 characters, "def".
    ''' Nothing is appended when the match ends at the last character, and without a match the input
    ''' is returned unchanged.
    ''' </summary>
    Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String
        Dim ps As Integer
        Dim ss As String
        ss = "" ' assume null return
        ps = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper) ' returns 0 if not found, otherwise 1 or more

        ss = SearchLine

        If ps <> 0 Then
            ' first char at 1
            ss = ""
            If ps > 1 Then
                ss = Left(SearchLine, ps - 1)
            End If
            ss = ss & ReplaceWith
            If ps + Len(SearchFor) - 1 < Len(SearchLine) Then
                ss = ss & Right(SearchLine, Len(SearchLine) - ps - Len(SearchFor) + 1)
            End If
        End If

        FindReplace = ss

    End Function

    ''' <summary>
    ''' Returns the distinct strings of ar in SortedList order, and because ar is ByRef, the
    ''' caller's array is replaced too. {"b","a","b","c"} has UBound 3; Add rejects the second "b",
    ''' and the result is {"a","b","c"}. An array whose UBound is below 2 is returned untouched.
    ''' </summary>
    Function SortArray(ByRef ar() As String) As String()

        Dim sl As New SortedList
        Dim n As Integer
        Dim m As Integer

        If ar Is Nothing Then Return Nothing
        Try
            m = UBound(ar)
            If m < 2 Then
                Return ar
            End If

            For n = 0 To m
                Try
                    sl.Add(ar(n), ar(n))
                Catch ex As Exception

                End Try
            Next

            ReDim ar(sl.Count - 1)

            For n = 0 To sl.Count - 1
                ar(n) = sl.GetByIndex(n)
            Next
        Catch ex As Exception

        End Try

        Return ar

    End Function

    ''' <summary>
    ''' Drops every watched URL and its items, so later GetRSSData calls download again and the
    ''' watcher thread has nothing to refresh. It also re-arms the one-time missing-key warning in
    ''' FixURLPath. RSSDataCache and the watcher thread are left as they are.
    ''' </summary>
    Public Sub ClearAllRSSWatches()
        If RSSItems IsNot Nothing Then
            Try : RSSItems.Clear() : Catch ex As Exception : End Try
        End If
        APIKeyWarningDisplayed = False
    End Sub

    ''' <summary>
    ''' Maps a feed URL to its RSSItem. GetRSSData adds entries, and RSSWatchThreadProc walks them
    ''' by index.
    ''' </summary>
    Private RSSItems As SortedList = Collections.SortedList.Synchronized(New SortedList)

    ''' <summary>
    ''' Created and started by the first GetRSSData call, and never stopped in this module.
    ''' </summary>
    Private RSSWatchThread As Thread = Nothing
    ''' <summary>
    ''' One watched value. Value is the last text found for Table and Item, and the watcher compares
    ''' fresh data against it.
    ''' </summary>
    Private Class RSSWatchItem
        Public Table As String
        Public Item As String
        Public Value As String
    End Class

    Private Class RSSItem
        Public use_toolkit As Boolean = False
        Public use_rssparser As Boolean = False
        Public url As String = ""
        Public user As String = ""
        Public pass As String = ""

        ''' <summary>
        ''' Keyed by table and item joined with one space, for example "channel title".
        ''' </summary>
        Public RSSWatchItems As SortedList = Collections.SortedList.Synchronized(New SortedList)
    End Class

    ''' <summary>
    ''' Raw response text per URL. The watcher clears it at the start of each refresh pass, so a
    ''' download is only reused until the next pass, and responses starting with &lt;nodata&gt; are
    ''' never stored.
    ''' </summary>
    Private RSSDataCache As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Time of the last refresh pass. It starts at load time, so the first pass comes one full
    ''' interval after start-up.
    ''' </summary>
    Private LastGet As Date = Date.Now

    ''' <summary>
    ''' Set once the missing API key warning has been logged, so it is not repeated on every URL
    ''' rewrite.
    ''' </summary>
    Private APIKeyWarningDisplayed As Boolean = False

    Private Function GetRSSFilePath(url As String) As String
        Dim appPath As String = hs.GetAppPath
        Dim basePath As String = Path.GetFullPath(appPath & "/")
        ' The trailing separator makes the prefix test match whole folder names. Without it, a
        ' sibling such as /opt/app2 would pass the test for /opt/app.
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString) Then basePath &= Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(appPath & "/" & url.Replace("file://", ""))
        ' Case is ignored on Windows and respected on Linux, following the Linux flag.
        Dim cmp As StringComparison = If(Linux, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        If Not fullPath.StartsWith(basePath, cmp) Then
            Throw New UnauthorizedAccessException("File is outside the application folder: " & url)
        End If
        Return fullPath
    End Function

    Private Function FixURLPath(url As String) As String
        If url IsNot Nothing AndAlso url.StartsWith("file://") Then
            Return GetRSSFilePath(url)
        End If

        Try

            Dim apikey As String = hs.GetINISetting("Settings", "weatherapikey", "", "hspi_HSTouch.ini")

            ' With no key configured, the warning is logged once until ClearAllRSSWatches resets
            ' the flag. The placeholder is still replaced below, by an empty string.
            If apikey = "" And (url.Contains("a_WEATHERBUG_APP_ID") Or url.Contains("A_WEATHERBUG_APP_ID")) And APIKeyWarningDisplayed = False Then
                hs.WriteLog(IFACE_NAME, "Weatherbug access requires an API key, please enter your key in the HSTouch plugin settings. Get a free key from weatherbug.com.")
                APIKeyWarningDisplayed = True
            End If

            ' Both spellings are first turned into [WEATHERAPIKEY], so one replacement inserts the
            ' key; URLs that already use that token are covered too.
            url = url.Replace("a_WEATHERBUG_APP_ID", "[WEATHERAPIKEY]")
            url = url.Replace("A_WEATHERBUG_APP_ID", "[WEATHERAPIKEY]")
            url = url.Replace("[WEATHERAPIKEY]", apikey)

            Return url
        Catch

        End Try
        Return url
    End Function

    ''' <summary>
    ''' Background loop started by GetRSSData; it never returns. Every 10 seconds it checks whether
    ''' updatetime minutes have passed since LastGet. If so, it refetches each watched URL, re-reads
    ''' every watched item, and sends RSSDATACHANGE to clients for each value that differs from the
    ''' stored one.
    ''' </summary>
    Private Sub RSSWatchThreadProc()
        Dim ds As DataSet
        Dim n As Integer
        Dim rss As RSSItem

        Dim updatetime As Integer = 9

        Dim item As RSSWatchItem
        Dim data As String = ""
        ' Interval in minutes, default 30. Text that Val cannot read gives 0, which makes every
        ' 10-second wake-up a refresh pass.
        updatetime = Val(Trim(hs.GetINISetting("Settings", "RSSUpdateInterval", "30", "hspi_HSTouch.ini")))
        hs.WriteLog(IFACE_NAME, "RSS watch thread started. Update interval is " & updatetime.ToString & " Minute(s).")

lb1:

        Do While True

            ' DateDiff in minutes counts minute boundaries crossed, so with a 30-minute setting a
            ' pass can start a little under 30 elapsed minutes after the previous one.
            If DateDiff(DateInterval.Minute, LastGet, Date.Now) >= updatetime Then
                LastGet = Date.Now
                ' Clearing here makes this pass download fresh data instead of reusing responses
                ' that GetRSSData cached since the last pass.
                RSSDataCache.Clear()

                If RSSItems.Count > 0 Then
                    For n = 0 To RSSItems.Count - 1
                        Try
                            rss = RSSItems.GetByIndex(n)
                        Catch ex As Exception
                            ' If RSSItems shrinks while being walked, for example through
                            ' ClearAllRSSWatches, GetByIndex throws and the jump abandons the
                            ' pass. LastGet is already updated, so the next attempt waits a full
                            ' interval.
                            GoTo lb1
                        End Try
                        If Not RSSDataCache.ContainsKey(rss.url) Then
                            Try
                                ' With no connected clients there is nobody to notify, so the item
                                ' is skipped entirely, including its change check.
                                If HST_Server.ClientTable.Count = 0 Then Continue For
                                WriteDebug("RSS WATCH: Getting new data from URL: " & rss.url)
                                If rss.url.StartsWith("file://") Then
                                    data = File.ReadAllText(FixURLPath(rss.url))
                                Else


                                    Dim wc As New WebClient
                                    wc.Credentials = New NetworkCredential(rss.user, rss.pass)
                                    Try
                                        data = wc.DownloadString(FixURLPath(rss.url))
                                    Catch ex As Exception
                                        WriteDebug("RSS URL not responding: " & rss.url)
                                        Continue For
                                    End Try
                                    wc.Dispose()
                                End If

                                ' Responses starting with <nodata> are still parsed below, but
                                ' they are not cached.
                                If data.StartsWith("<nodata>") = False Then
                                    RSSDataCache.TryAdd(rss.url, data)
                                End If

                            Catch ex As Exception
                            End Try
                        Else
                            ' Within a pass, a cache hit can only come from a GetRSSData download
                            ' made after the Clear above.
                            data = RSSDataCache(rss.url)
                        End If

                        Try
                            Dim tr As New XmlTextReader(New StringReader(data))
                            ' Setting XmlResolver to Nothing stops the reader from fetching
                            ' external DTDs or entities named in the feed.
                            tr.XmlResolver = Nothing

                            ' use_toolkit selects no parser here. GetRSSData never sets either
                            ' flag, so the entries it creates always take the DataSet.ReadXml
                            ' path.
                            If rss.use_toolkit = True Then

                            ElseIf rss.use_rssparser = True Then
                                ds = New clsRSSParser().ProcessData(data)
                            Else
                                ' ds is set to Nothing at the end of each item, so this normally
                                ' creates a new DataSet for every item.
                                If ds Is Nothing Then ds = New DataSet
                                ds.Clear()
                                ds.ReadXml(tr)
                            End If

                            If rss.RSSWatchItems.Count > 0 Then
                                For m As Integer = 0 To rss.RSSWatchItems.Count - 1
                                    item = rss.RSSWatchItems.GetByIndex(m)
                                    Dim zval As String = FindRSSItem(ds, item.Table, item.Item)
                                    ' Only changed values are sent. Value is updated after
                                    ' sending, so each change is reported once.
                                    If zval <> item.Value Then
                                        Dim itemname As String = item.Item

                                        ' worldweatheronline.com: when the global temperature scale is not Fahrenheit,
                                        ' report a Celsius item under the Fahrenheit name the client asked for
                                        If rss.url.Contains("worldweatheronline.com") = True Then
                                            ' GetRSSData stored the Celsius name, so this maps it
                                            ' back: a watch requested as temp_F is held as temp_C
                                            ' and reported here as temp_F, with the Celsius value.
                                            If CBool(hs.GetINISetting("Settings", "GlobalTempScaleF", "True", "settings.ini")) = False Then
                                                Select Case itemname
                                                    Case "temp_C"
                                                        itemname = "temp_F"
                                                    Case "tempMaxC"
                                                        itemname = "tempMaxF"
                                                    Case "tempMinC"
                                                        itemname = "tempMinF"
                                                End Select
                                            End If
                                        End If

                                        WriteDebug("RSS WATCH: Item changed, OLD: " & item.Value & " New: " & zval)

                                        ' Fields are URL, table, item name and value, each
                                        ' followed by Chr(3), and vbStx ends the whole message.
                                        Dim msg As String = "RSSDATACHANGE|"
                                        msg = msg & rss.url & Chr(3)
                                        msg = msg & item.Table & Chr(3)
                                        msg = msg & itemname & Chr(3)
                                        msg = msg & zval & Chr(3)

                                        HST_Server.SendToClients(msg & vbStx)
                                        item.Value = zval
                                    End If
                                Next
                            End If
                            tr = Nothing
                            If ds IsNot Nothing Then
                                ds.Dispose()
                                ds = Nothing
                            End If
                            WriteDebug("RSS WATCH: Done getting new data...")
                        Catch ex As Exception
                            hs.WriteLog(IFACE_NAME, "Warning, could not update RSS data for URL: " & rss.url & " More info: " & ex.Message)
                        End Try
                    Next
                End If
            End If
            ' The 10-second sleep sets the timing grain, so a due pass starts within about 10
            ' seconds.
            Thread.Sleep(10000)
        Loop

    End Sub

    ''' <summary>
    ''' Returns the text of one item from a feed or local file and registers it for watching. A
    ''' known table and item pair is answered from its RSSWatchItem with no download, since the
    ''' watcher keeps that value current. A new pair is fetched or taken from RSSDataCache, parsed
    ''' into a DataSet, looked up with FindRSSItem and stored. Any failure returns an empty string.
    ''' </summary>
    Public Function GetRSSData(ByVal url As String, ByVal table As String, ByVal item As String, ByVal user As String, ByVal pass As String) As String
        Try
            ' The first call starts the watcher thread; later calls find it already set.
            If RSSWatchThread Is Nothing Then
                RSSWatchThread = New Thread(AddressOf RSSWatchThreadProc)
                RSSWatchThread.Start()
            End If

            ' worldweatheronline.com: when the global temperature scale is not Fahrenheit,
            ' read the Celsius version of a Fahrenheit item
            If url.Contains("worldweatheronline.com") = True Then
                If CBool(hs.GetINISetting("Settings", "GlobalTempScaleF", "True", "settings.ini")) = False Then
                    ' Fahrenheit item names are swapped for Celsius names before lookup and
                    ' storage, so the watch entry is keyed by the Celsius name.
                    Select Case item
                        Case "temp_F"
                            item = "temp_C"
                        Case "tempMaxF"
                            item = "tempMaxC"
                        Case "tempMinF"
                            item = "tempMinC"
                    End Select
                End If
            End If

            Dim ret As String = ""
            Dim ds As DataSet = Nothing

            Dim rss As RSSItem = Nothing
            Dim use_toolkit As Boolean = False
            Dim use_rssparser As Boolean = False
            Dim data As String = ""

            ' Looks under the URL as given, then under its rewritten newer-endpoint form, because
            ' a successful fallback download below stores the entry under the rewritten URL.
            If RSSItems.Contains(url) Then 'Already been queried
                Try
                    rss = RSSItems.Item(url)
                    WriteDebug("Found saved RSS DB entry for URL: " & url)
                Catch ex As Exception

                End Try
            ElseIf RSSItems.Contains(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")) Then 'Already been queried
                Try
                    rss = RSSItems.Item(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                    WriteDebug("Found saved RSS DB entry for URL: " & url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                Catch ex As Exception

                End Try
            End If

            ' An existing watch answers at once with its stored value, even when that value is
            ' empty.
            If rss IsNot Nothing AndAlso rss.RSSWatchItems.Contains(table & " " & item) Then
                Dim rx As RSSWatchItem = rss.RSSWatchItems.Item(table & " " & item)
                Return rx.Value
            End If

            ' A URL downloaded since the watcher's last pass is reused from RSSDataCache instead
            ' of being fetched again.
            If RSSDataCache.ContainsKey(url) Then
                data = RSSDataCache(url)
            Else

                Try
                    If url.StartsWith("file://") Then
                        data = File.ReadAllText(FixURLPath(url))
                        WriteDebug("Adding new RSS DB entry for FILE: " & url)
                    Else

                        Dim wc As New WebClient
                        wc.Credentials = New NetworkCredential(user, pass)
                        Try
                            data = wc.DownloadString(FixURLPath(url))
                            ' If the older feed host answers with an <error> document, the request
                            ' is retried on the newer endpoint. url changes only when the retry
                            ' has no <error>, so caching and registration below use whichever URL
                            ' worked.
                            If url.ToLower.Contains("free.worldweatheronline.com") AndAlso data.Contains("<error>") Then
                                data = wc.DownloadString(FixURLPath(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")))
                                If Not data.Contains("<error>") Then
                                    url = url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")
                                End If
                            End If
                            WriteDebug("Adding new RSS DB entry for URL: " & url)
                        Catch ex As Exception
                            WriteDebug("RSS URL not responding: " & url)
                            ' A failed download returns "" without registering anything, so the
                            ' next call tries again.
                            Return ""
                        End Try
                    End If

                    If data.StartsWith("<nodata>") = False Then
                        RSSDataCache.TryAdd(url, data)
                    End If

                Catch ex As Exception
                End Try
            End If

            Try
                Dim tr As New XmlTextReader(New StringReader(data))
                tr.XmlResolver = Nothing
                ' Parse errors also return "" and leave the pair unregistered.
                ds = New DataSet
                Try
                    ds.ReadXml(tr)
                Catch ex As Exception
                    WriteDebug("Error getting RSS data(4): " & ex.Message & " URL: " & url)
                    Return ""
                End Try
            Catch ex As Exception
                WriteDebug("Error getting RSS data(3): " & ex.Message & " URL: " & url)
                Return ""
            End Try

            If ds IsNot Nothing Then
                ret = FindRSSItem(ds, table, item)
                ' A new RSSItem is created only for an unknown URL; an existing one just gains
                ' another watch item.
                If rss Is Nothing Then
                    rss = New RSSItem
                    rss.use_toolkit = use_toolkit
                    rss.use_rssparser = use_rssparser
                    rss.url = url
                    rss.user = user
                    rss.pass = pass
                    RSSItems.Add(url, rss)
                End If
                Dim rsswatch As New RSSWatchItem
                With rsswatch
                    .Table = table
                    .Item = item
                    .Value = ret
                    ' Added under "table item", the same key tested near the top, so later calls
                    ' for this pair return the stored Value.
                    rss.RSSWatchItems.Add(table & " " & item, rsswatch)
                End With
            End If

            WriteDebug("Done adding new RSS DB entry")
            Return ret
        Catch ex As Exception
            WriteDebug("Error getting RSS data(1): " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Finds the table whose name equals table, ignoring case. From every row it takes the value of
    ''' each column whose caption equals item, ignoring case, and joins them with Chr(4). Three rows
    ''' with a day column give "Mon" &amp; Chr(4) &amp; "Tue" &amp; Chr(4) &amp; "Wed". The result
    ''' is "" when nothing matches, and exceptions are logged and also give "".
    ''' </summary>
    Private Function FindRSSItem(ByVal ds As DataSet, ByVal table As String, ByVal item As String) As String
        Try
            Dim itemgrp As String = ""  'collects all instances 
            Dim nTables As Integer
            Dim dRows As DataRowCollection
            Dim dColumns As DataColumnCollection
            Dim r As Integer
            Dim c As Integer
            Dim found_one As Boolean
            Dim dr As DataRow

            For nTables = 0 To ds.Tables.Count - 1
                If ds.Tables(nTables).TableName.ToLower = table.ToLower Then
                    dRows = ds.Tables(nTables).Rows 'this should return all rows from the database? 
                    dColumns = ds.Tables(nTables).Columns
                    For r = 0 To dRows.Count - 1
                        dr = dRows(r)
                        For c = 0 To dr.ItemArray.Length - 1
                            If dColumns(c).Caption.ToLower = item.ToLower Then
                                found_one = True
                                If itemgrp = "" Then itemgrp = dr(c).ToString Else itemgrp &= Chr(4) & dr(c).ToString
                            End If
                        Next
                    Next
                    ' A table with the right name but no matching column does not end the search;
                    ' the loop moves on to the next table.
                    If found_one = True Then
                        Return itemgrp
                    End If
                End If
            Next
            Return ""

        Catch ex As Exception
            hs.WriteLog(IFACE_NAME, "Error getting RSS data(2): " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' UTF-8 bytes of the text, so "é" becomes two bytes. Nothing or "" gives Nothing rather than
    ''' an empty array.
    ''' </summary>
    Public Function StringToBytes(ByVal inString As String) As Byte()
        If String.IsNullOrEmpty(inString) Then Return Nothing
        Dim inBytes As Byte()
        inBytes = Nothing
        inBytes = System.Text.Encoding.UTF8.GetBytes(inString)
        Return inBytes
    End Function


    ''--------------------------------------------------------------------------------
    ''Summary:     Gets the Substring based on an index and a separator
    ''Inputs:      _ 
    ''             ByVal str As String ==> The string containing the substring 
    ''             ByVal Index As Integer ==> The index to determine which substring to get 
    ''             ByVal strSeperator As String ==> The delimiter that seperates values  
    ''Returns:     String 
    ''Example:     MidString("20|30", 2, "|") the return will be "30"
    ''Version:     1
    ''ModDate:     9.6.2004
    ''--------------------------------------------------------------------------------

    Public Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String

        Dim ps As Integer
        Dim out As String = ""

        ' Any runtime error below moves on to the next statement instead of throwing, so the
        ' function falls through with whatever value it has.
        On Error Resume Next

        Dim st2 As Integer = 1
        Dim zi As Integer = 1


        ' Walks the separators left to right, counting fields from 1. For "a||c" with index 3, the
        ' separators at positions 2 and 3 raise the count to 3, and the tail "c" is returned;
        ' index 2 returns the empty field between them. Index 0, or an index past the last field,
        ' returns "".
        Do
            ps = InStr(st2, st, sep)
            If ps <> 0 Then
                If zi = index Then
                    MidString = Mid(st, st2, ps - st2)
                    Exit Function
                Else
                    zi = zi + 1
                    st2 = ps + Len(sep)
                End If
            Else
                If zi = index Then
                    out = Mid(st, st2)
                Else
                    out = ""
                End If
                MidString = out
                Exit Function
            End If
        Loop
    End Function

    ''' <summary>
    ''' Runs ./speak_to_file.sh from the current working directory with the output file and the text
    ''' as two single-quoted arguments. It waits for the script to finish and echoes its standard
    ''' output to the console. Each ' inside a value becomes '\'' so the quoting stays balanced:
    ''' it's becomes 'it'\''s'.
    ''' </summary>
    Public Sub SpeakToFileLocal(ByVal txt As String, ByVal fname As String, ByVal format As Integer, Optional ByVal voice As String = "")
        Dim result As String

        txt = txt.Replace("'", "'\''")
        If fname IsNot Nothing Then fname = fname.Replace("'", "'\''")

        Dim si As New ProcessStartInfo("./speak_to_file.sh", "'" & fname & "' '" & txt & "'")
        si.UseShellExecute = False
        si.RedirectStandardOutput = True
        ' Reading all output before WaitForExit keeps the script from blocking on a full output
        ' pipe.
        Using x As Process = Process.Start(si)
            result = x.StandardOutput.ReadToEnd()
            x.WaitForExit()
            Console.WriteLine(result)
        End Using

    End Sub

    Friend Class MyDateObject
        Public MyDate As DateTime
    End Class


    ''' <summary>
    ''' Holder created by Get_Music_Plugs for one instance: APINum is the 1-based instance and PINum
    ''' the plugin's K number, so the holder under K2_3 has PINum 2 and APINum 3. It also caches the
    ''' lists a client pages through, each with an index setter that ignores out-of-range values.
    ''' </summary>
    Public Class clsMusicAPIHold 'This class holds an instance of a music API, and the parent MusicPlug hash's key
        Public APIName As String = ""
        Public API As MusicAPI = Nothing
        Public PIName As String = ""
        Public PINum As Integer
        Public APINum As Integer 'This will be the instance number of the music plug

        ''' <summary>
        ''' Page size for Get_CurrentPlaylist, default 50. Set_Jumps ignores values below 10.
        ''' </summary>
        Private mvarIndex_Jumps As Integer = 50
        Public WriteOnly Property Set_Jumps As Integer
            Set(ByVal value As Integer)
                If value < 10 Then Exit Property
                mvarIndex_Jumps = value
            End Set
        End Property

        ReadOnly Property Jump As Integer
            Get
                Return mvarIndex_Jumps
            End Get
        End Property

        Private mvarList_CurrentPlaylist() As track_desc

        Private mvarIndex_CurrentPlaylist As Integer
        ''' <summary>
        ''' Out-of-range values are ignored, not clamped. UBound needs the list to be set first, so
        ''' setting the index before the list throws; the other Set_Index properties follow the same
        ''' rule.
        ''' </summary>
        Public WriteOnly Property Set_Index_CurrentPlaylist As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_CurrentPlaylist) Then Exit Property
                mvarIndex_CurrentPlaylist = value
            End Set
        End Property

        Public WriteOnly Property Set_CurrentPlaylist() As track_desc()
            Set(value() As track_desc)
                mvarList_CurrentPlaylist = value
            End Set
        End Property

        ''' <summary>
        ''' Returns one page of the stored playlist. Each row joins name, artist, album, length and
        ''' track position with Chr(5). Direction below 0 pages backwards from index, otherwise
        ''' forwards; index -1 uses the stored index, and larger values clamp to the last track.
        ''' Forward with 200 tracks, Jump 50 and index 100: a = 150, rows 100 to 150 fill 51 slots,
        ''' d = 51, and ReDim makes 52 slots, so the last stays Nothing. Backward from 30, a clamps
        ''' to 0 and rows 0 to 30 return.
        ''' </summary>
        Public Function Get_CurrentPlaylist(ByVal Direction As Integer, Optional index As Integer = -1) As String()
            Dim maxindex As Integer = mvarList_CurrentPlaylist.Length - 1
            ' A playlist of zero or one track returns Nothing.
            If maxindex < 1 Then Return Nothing
            If index < 0 Then
                index = mvarIndex_CurrentPlaylist
            Else
                If index > maxindex Then index = maxindex
            End If
            Dim a As Integer = 0
            Dim b, d As Integer

            Dim retarr As String() = Nothing
            If Direction < 0 Then
                a = index - mvarIndex_Jumps
                If a < 0 Then a = 0
                b = a
                maxindex = index
            Else
                a = index + mvarIndex_Jumps
                If a > maxindex Then a = maxindex
                b = index
                maxindex = a
            End If

            d = Math.Abs(index - a) + 1

            ReDim retarr(d)
            Dim e As Integer = 0
            Dim track As track_desc
            For c = b To maxindex
                Try
                    track = mvarList_CurrentPlaylist(c)
                    retarr(e) = track.name & Chr(5) & track.artist & Chr(5) & track.album & Chr(5) & track.length & Chr(5) & c.ToString
                Catch ex As Exception
                    retarr(e) = ""
                End Try
                e += 1 'this is a separate index, since playlists have been sorted by then
            Next
            Return retarr
        End Function

        ''' <summary>
        ''' Do_Info_Check compares this count with the plugin's list to detect a playlist change.
        ''' </summary>
        ReadOnly Property SizeOf_CurrentPlaylist As Integer
            Get
                Return mvarList_CurrentPlaylist.Length
            End Get
        End Property

        Private mvarList_Playlists() As String
        Private mvarIndex_Playlists As Integer
        Public WriteOnly Property Set_Index_Playlists As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Playlists) Then Exit Property
                mvarIndex_Playlists = value
            End Set
        End Property

        Public WriteOnly Property Set_Playlists() As String()
            Set(value() As String)
                mvarList_Playlists = value
            End Set
        End Property

        Public Function Get_Playlists() As String()
            Return mvarList_Playlists
        End Function

        ReadOnly Property SizeOf_Playlists As Integer
            Get
                Return mvarList_Playlists.Length
            End Get
        End Property

        Private mvarList_Artists() As String
        Private mvarIndex_Artists As Integer
        Public WriteOnly Property Set_Index_Artists As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Artists) Then Exit Property
                mvarIndex_Artists = value
            End Set
        End Property

        Public WriteOnly Property Set_Artists() As String()
            Set(value() As String)
                mvarList_Artists = value
            End Set
        End Property

        Public Function Get_Artists() As String()
            Return mvarList_Artists
        End Function

        ReadOnly Property SizeOf_Artists As Integer
            Get
                Return mvarList_Artists.Length
            End Get
        End Property

        Private mvarList_Albums() As String
        Private mvarIndex_Albums As Integer
        Public WriteOnly Property Set_Index_Albums As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Albums) Then Exit Property
                mvarIndex_Albums = value
            End Set
        End Property

        Public WriteOnly Property Set_Albums() As String()
            Set(value() As String)
                mvarList_Albums = value
            End Set
        End Property

        Public Function Get_Albums() As String()
            Return mvarList_Albums
        End Function

        ReadOnly Property SizeOf_Albums As Integer
            Get
                Return mvarList_Albums.Length
            End Get
        End Property

        Private mvarList_Tracks() As String
        Private mvarIndex_Tracks As Integer
        Public WriteOnly Property Set_Index_Tracks As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Tracks) Then Exit Property
                mvarIndex_Tracks = value
            End Set
        End Property

        Public WriteOnly Property Set_Tracks() As String()
            Set(value() As String)
                mvarList_Tracks = value
            End Set
        End Property

        Public Function Get_Tracks() As String()
            Return mvarList_Tracks
        End Function

        ReadOnly Property SizeOf_Tracks As Integer
            Get
                Return mvarList_Tracks.Length
            End Get
        End Property

        Private mvarList_Genres() As String
        Private mvarIndex_Genres As Integer
        Public WriteOnly Property Set_Index_Genre As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Genres) Then Exit Property
                mvarIndex_Genres = value
            End Set
        End Property

        Public WriteOnly Property Set_Genre() As String()
            Set(value() As String)
                mvarList_Genres = value
            End Set
        End Property

        Public Function Get_Genre() As String()
            Return mvarList_Genres
        End Function

        ReadOnly Property SizeOf_Genres As Integer
            Get
                Return mvarList_Genres.Length
            End Get
        End Property

        Private mvarLibraryUpdate As Date = Nothing

        ''' <summary>
        ''' Sends MUSICCHANGE|plugin name|instance number|code to all clients, where code is the
        ''' enum value: a song change on instance 2 ends with |2|1. Library changes send nothing,
        ''' and send failures are ignored.
        ''' </summary>
        Public Sub SomethingChanged(ByVal ChangeType As MediaUncommon_player_status_change)
            If ChangeType = MediaUncommon_player_status_change.PlayStatusChanged Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|2" & vbStx)
                Catch ex As Exception

                End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.SongChanged Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|1" & vbStx)
                Catch ex As Exception

                End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.PlayList Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|3" & vbStx)
                Catch ex As Exception

                End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.Volume Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|5" & vbStx)
                Catch ex As Exception

                End Try
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Stored in MusicPlugs under "K" &amp; PINum. MZone holds whatever GetMultiZoneAPI returned,
    ''' or Nothing when that call threw.
    ''' </summary>
    Public Structure MusicPlug
        Dim Name As String
        Dim PI As Object
        Dim MZone As Object
        Dim PINum As Integer
    End Structure

    ''' <summary>
    ''' Polls one clsMusicAPIHold every 1.5 seconds and turns differences from the last-seen values
    ''' into MUSICCHANGE notices through SomethingChanged. The timer is one-shot and re-armed by its
    ''' own handler, so checks never overlap.
    ''' </summary>
    Friend Class clsMusicTimers
        Public MusicAPIHold As clsMusicAPIHold
        Public WithEvents MTimer As Timers.Timer
        Public SupportsNotify As Boolean
        Public Sub New(ByRef WhichMusic As clsMusicAPIHold)
            ' With no holder or no API the constructor returns early, and MTimer stays Nothing.
            If WhichMusic Is Nothing Then Exit Sub
            If WhichMusic.API Is Nothing Then Exit Sub

            MTimer = New Timers.Timer
            MTimer.Enabled = False
            MTimer.Interval = 1500
            MTimer.AutoReset = False
            MusicAPIHold = WhichMusic
        End Sub

        Private Sub PlayChanged_Local(ByVal Change_Type As MediaUncommon_player_status_change)
            If MusicAPIHold Is Nothing Then Exit Sub
            If MusicAPIHold.API Is Nothing Then Exit Sub

            MusicAPIHold.SomethingChanged(Change_Type)
        End Sub

        Private _CurrentState As player_state_values
        Private _CurrentArtist As String
        Private _CurrentAlbum As String
        Private _CurrentTrack As String
        Private _CurrentVolume As Integer

        ''' <summary>
        ''' The timer is stopped during the check and restarted afterwards, so the next tick comes
        ''' 1.5 seconds after this check ends, however long the plugin calls take. Plugins with
        ''' SupportsNotify keep ticking but are never polled.
        ''' </summary>
        Private Sub MTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles MTimer.Elapsed
            MTimer.Stop()
            MTimer.Enabled = False
            Try
                If SupportsNotify = False Then Do_Info_Check()
            Catch ex As Exception
            End Try
            MTimer.Enabled = True
            MTimer.Start()
        End Sub


        Dim track_index_timer As Integer
        Dim last_player_position As Integer

        ''' <summary>
        ''' Reads state, track, playlist size, artist, album and volume from the plugin and stores
        ''' each new value. PlayStatusChanged is sent on its own; of the others, only the first
        ''' change found in that order is sent per check, and the rest are stored silently. If track
        ''' and volume change in the same check, only SongChanged goes out, and that volume change
        ''' is never reported.
        ''' </summary>
        Public Sub Do_Info_Check()

            If MusicAPIHold Is Nothing Or MusicAPIHold.API Is Nothing Then
                _CurrentArtist = ""
                _CurrentAlbum = ""
                _CurrentTrack = ""
                _CurrentState = player_state_values.stopped
                Exit Sub
            End If

            Dim somethingchanged As Boolean = False
            Dim pstate As player_state_values = Nothing
            Dim ValueHolderInteger As Integer '
            Dim ValueHolderInteger2 As Integer
            Dim vol As Integer
            Dim newvalue As String = "" 'this holds a text value for compare
            Dim newvalue2 As String = "" 'this holds a text value for compare
            Dim newtrackdesc As track_desc() = Nothing

            Dim ValueHolderString As String = ""

            Try
                pstate = MusicAPIHold.API.PlayerState()
            Catch ex As Exception
                ' Nothing here is 0, which no player_state_values member uses, so a failed read
                ' always counts as a state change. The cached state also starts at 0, so the first
                ' successful read notifies.
                pstate = Nothing
            End Try
            If pstate <> _CurrentState Then
                _CurrentState = pstate
                Try
                    PlayChanged_Local(MediaUncommon_player_status_change.PlayStatusChanged)
                Catch ex As Exception

                End Try
            End If

            Try
                ValueHolderString = MusicAPIHold.API.CurrentTrack()
            Catch ex As Exception
                ValueHolderString = ""
            End Try
            ' On the first check an empty track is compared with an unset _CurrentTrack. VB string
            ' comparison treats Nothing as "", so no change is reported.
            If ValueHolderString Is Nothing Then ValueHolderString = ""

            ' An empty track name falls back to the stream title, so streams still report song
            ' changes.
            If ValueHolderString.Trim = "" Then
                Try
                    ValueHolderString = MusicAPIHold.API.CurrentStreamTitle()
                Catch ex As Exception
                    ValueHolderString = ""
                End Try
            End If

            somethingchanged = False

            If ValueHolderString <> _CurrentTrack Then
                _CurrentTrack = ValueHolderString
                Try
                    PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                    somethingchanged = True
                Catch ex As Exception

                End Try
            End If

            Try
                newtrackdesc = MusicAPIHold.API.GetCurrentPlaylist()
            Catch ex As Exception
                newtrackdesc = Nothing
            End Try

            Try
                ' A missing list makes UBound throw, giving -1. SizeOf_CurrentPlaylist also ends
                ' up -1 when nothing is stored, so two missing lists compare equal.
                ValueHolderInteger = UBound(newtrackdesc) + 1
            Catch ex As Exception
                ValueHolderInteger = -1
            End Try

            Try
                ValueHolderInteger2 = MusicAPIHold.SizeOf_CurrentPlaylist
            Catch ex As Exception
                ValueHolderInteger2 = -1
            End Try

            ' Only a change in track count stores the new list and can notify; a list of the same
            ' length is neither stored nor reported.
            If ValueHolderInteger <> ValueHolderInteger2 Then
                MusicAPIHold.Set_CurrentPlaylist = newtrackdesc
                If somethingchanged = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.PlayList)
                        somethingchanged = True
                    Catch ex As Exception

                    End Try
                End If

            End If


            Try
                newvalue = MusicAPIHold.API.CurrentArtist()
            Catch ex As Exception
                newvalue = ""
            End Try
            If newvalue <> _CurrentArtist Then
                _CurrentArtist = newvalue
                If somethingchanged = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                        somethingchanged = True
                    Catch ex As Exception

                    End Try
                End If

            End If
            Try
                newvalue2 = MusicAPIHold.API.CurrentAlbum()
            Catch ex As Exception
                newvalue2 = ""
            End Try
            If newvalue2 <> _CurrentAlbum Then
                _CurrentAlbum = newvalue2
                If somethingchanged = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                        somethingchanged = True
                    Catch ex As Exception

                    End Try
                End If
            End If

            Try
                vol = MusicAPIHold.API.Volume
            Catch ex As Exception
                ' A failed volume read counts as 0, the same value the cache starts with.
                vol = 0
            End Try

            If vol <> _CurrentVolume Then
                _CurrentVolume = vol
                If somethingchanged = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.Volume)
                        somethingchanged = True
                    Catch ex As Exception

                    End Try
                End If

            End If

        End Sub
    End Class

End Module
