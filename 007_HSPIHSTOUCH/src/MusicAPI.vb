' Wraps a remote HomeSeer media player interface so callers can drive playback, volume, shuffle
' and repeat, and browse the music library. The constructor connects the service client, takes its
' proxy into MusicClient and selects a plugin. Every other member then forwards to that proxy, so
' none of them works unless construction succeeded. The library listing methods first try a
' generic GetMatch query built by AddQueryData and GetBasicMatch, and use the older LibGet calls
' when that returns Nothing. Listings come back as strings holding a title, a ChrW(31) character
' and a key.
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

Public Class MusicAPI
    Private bPlayerMute As Boolean
    Private bShuffle As Boolean
    Private bRepeat As Boolean
    Private iVolume As Integer
    Private iPlayerPosition As Integer
    Private iPlayerState As Integer
    ''' <summary>
    ''' Each Current* getter stores its freshly fetched value here before returning it, so these
    ''' hold the last value read and are never reused as a cache.
    ''' </summary>
    Private sCurrentTrack As String
    Private sCurrentStreamTitle As String
    Private sCurrentAlbum As String
    Private sCurrentArtist As String
    Private sCurrentAlbumArtPath As String

    ''' <summary>
    ''' Proxy taken from clientMediaCallback once Connect succeeds. Every player call goes through
    ''' it, and the plugin chosen with SetPlugin decides which player it reaches.
    ''' </summary>
    Private MusicClient As HomeSeerAPI.IMediaAPI_HS
    ''' <summary>
    ''' Service client that owns the TCP connection; the constructor creates and connects it.
    ''' </summary>
    Private WithEvents clientMediaCallback As IScsServiceClient(Of IMediaAPI_HS)

    Public Function GetMatch(ByVal QData As Query_Object) As Response_Object
        Return MusicClient.GetMatch(QData)
    End Function

    Public Sub SetPlugin(ByVal PluginName As String, Optional ByVal PluginInstance As String = "")
        ' Can be called again later to send all following calls to another plugin or instance. An
        ' empty instance is the default.
        MusicClient.SetPlugin(PluginName, PluginInstance)
    End Sub

    Public Sub Play()
        Try
            MusicClient.Play()
        Catch ex As Exception
            Dim s As String = ex.Message
            ' Throw on its own rethrows the same exception with its original stack trace; copying
            ' the message does not change what the caller receives.
            Throw
        End Try
    End Sub

    Public Sub Pause()
        MusicClient.Pause()
    End Sub

    Public Sub PlayIfPaused()
        ' PlayerState queries the player on each read, so the check and the Play are two separate
        ' round trips.
        If PlayerState = 2 Then 'Paused
            Play()
        End If
    End Sub

    Public Sub PauseIfPlaying()
        If PlayerState = 1 Then 'Playing
            Pause()
        End If
    End Sub

    Public Sub StopPlay()
        MusicClient.Halt()
    End Sub

    Public Sub TrackNext()
        MusicClient.SkipTracks(1)
    End Sub

    Public Sub TrackPrev()
        MusicClient.SkipTracks(-1)
    End Sub

    ''' <summary>
    ''' Passes a newly created, empty Lib_Entry_Key rather than using the parameterless Play that
    ''' Play() calls.
    ''' </summary>
    Public Sub StartPlay()
        MusicClient.Play(New Lib_Entry_Key)
    End Sub

    Public Sub VolumeUp()
        ' Relative change of 10 per call. The Volume setter instead sends the given value with
        ' SET_REL.
        MusicClient.AdjustVolume(10, eVolumeDirection.UP_REL)
    End Sub

    Public Sub VolumeDown()
        MusicClient.AdjustVolume(10, eVolumeDirection.DOWN_REL)
    End Sub

    Public Sub Mute()
        MusicClient.Mute(mute_modes.MUTE_ON)
    End Sub

    Public Sub UnMute()
        MusicClient.Mute(mute_modes.MUTE_OFF)
    End Sub

    Public Sub ShuffleToggle()
        ' Reads the current mode from the player, then sends the opposite; any mode other than
        ' SHUFFLE_ON turns shuffle on.
        If (MusicClient.Shuffled = shuffle_modes.SHUFFLE_ON) Then
            MusicClient.Shuffle(shuffle_modes.SHUFFLE_OFF)
        Else
            MusicClient.Shuffle(shuffle_modes.SHUFFLE_ON)
        End If
    End Sub

    Public Sub SkipToTrack(ByVal TrackName As String)
        MusicClient.SkipToTrack(TrackName)
    End Sub

    Public Sub AddTrackToCurrentPlaylist(ByVal artist As String, ByVal album As String, ByVal genre As String)
        Dim m As New Play_Match_Info
        Dim l As New Playlist_Entry
        m.L2_Artist = artist
        m.L3_Album = album
        m.L1_Genre = genre
        ' Matched tracks go to the playlist with key 0. Fields left unset on the match info keep
        ' their defaults.
        l.Playlist_Key = 0
        MusicClient.Playlist_Add_Matched_Tracks(l, m)
    End Sub

    Public Sub ClearCurrentPlaylist()
        MusicClient.Halt()
    End Sub

    Public Sub PlayMusic(ByVal Parm1 As String, ByVal Parm2 As String, ByVal Parm3 As String, ByVal Parm4 As String, ByVal Parm5 As String, ByVal Parm6 As String, ByVal Parm7 As String, ByVal Parm8 As String)
        Dim m As New Play_Match_Info
        m.L2_Artist = Parm1
        m.L3_Album = Parm2
        m.Playlist = Parm3
        m.L1_Genre = Parm4
        ' The title comes from Parm5 when it is non-empty and from Parm8 otherwise; for example,
        ' Parm5 "" and Parm8 "Intro" give the title "Intro".
        If (Parm5 <> "") Then
            m.L4_Title = Parm5
        Else
            m.L4_Title = Parm8
        End If
        ' Limits the match to music tracks before the player is asked to play it.
        m.Lib_Media_Type = eLib_Media_Type.MUSIC_TRACK
        MusicClient.PlayMatch(m)
    End Sub

    Public Function LibGetTracks(ByVal Artist As String, ByVal Album As String, ByVal Genre As String) As String()

        Dim i As Integer
        Dim current_tracks() As Lib_Entry_Key = MusicClient.LibGetTracks(Artist, Album, Genre, 0)
        Dim ret() As String

        Dim ub As Integer = current_tracks.GetUpperBound(0)
        ReDim ret(ub)
        For i = 0 To ub
            ' The string key wins when non-empty, otherwise the integer key is used; for example,
            ' Title "Song", sKey "" and iKey 42 give "Song" + ChrW(31) + "42". An empty result
            ' gives ub -1 and a zero-length array.
            If (current_tracks(i).sKey <> "") Then
                ret(i) = current_tracks(i).Title & ChrW(31) & current_tracks(i).sKey
            Else
                ret(i) = current_tracks(i).Title & ChrW(31) & current_tracks(i).iKey.ToString
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Appends one Query_Data entry holding a single value and grows QueryData by one. When
    ''' QueryData is Nothing, dl stays 0 and ReDim Preserve creates a one-element array. With two
    ''' existing entries, dl is 2, the array grows to three and the new entry goes to index 2.
    ''' </summary>
    Public Sub AddQueryData(ByRef QObject As Query_Object, ByVal Value As String, ByVal DataType As Integer)
        Dim dl As Integer
        Dim Q As New Query_Data
        If (Not QObject.QueryData Is Nothing) Then
            dl = QObject.QueryData.Length
        End If
        ReDim Q.Data(0)
        Q.Data(0) = Value
        Q.DataType = DataType
        ReDim Preserve QObject.QueryData(dl)
        QObject.QueryData(dl) = Q
    End Sub

    ''' <summary>
    ''' Builds a query from up to four filter values, requests one response type and formats each
    ''' returned item as Title, ChrW(31) and Key. Filters with empty data are skipped, so
    ''' GetBasicMatch(eQRDataType.Genre) sends no filters at all. Returns Nothing when the response
    ''' has no data, and the Lib* methods take that as the signal to use their fallback call.
    ''' </summary>
    Public Function GetBasicMatch(ByVal ResponseType As eQRDataType, Optional ByVal Data1 As String = "", Optional ByVal DataType1 As eQRDataType = 0, Optional ByVal Data2 As String = "", Optional ByVal Datatype2 As eQRDataType = 0, Optional ByVal Data3 As String = "", Optional ByVal Datatype3 As eQRDataType = 0, Optional ByVal Data4 As String = "", Optional ByVal Datatype4 As eQRDataType = 0) As String()
        Dim QData As Query_Object
        Dim R As Response_Object
        Dim result As Response_Data()
        Dim t() As eQRDataType
        Dim i As Integer
        Dim S As String
        Dim RET() As String = Nothing

        QData = Nothing
        ReDim t(0)
        QData = New Query_Object
        If (Data1 <> "") Then
            AddQueryData(QData, Data1, DataType1)
        End If
        If (Data2 <> "") Then
            AddQueryData(QData, Data2, Datatype2)
        End If
        If (Data3 <> "") Then
            AddQueryData(QData, Data3, Datatype3)
        End If
        If (Data4 <> "") Then
            AddQueryData(QData, Data4, Datatype4)
        End If
        ' Each query requests exactly one response type.
        t(0) = ResponseType
        QData.ResponseData = t
        R = MusicClient.GetMatch(QData)
        If (Not IsDBNull(R)) Then
            result = R.Data
            ' An empty Data array leaves RET as Nothing rather than a zero-length array.
            If ((Not result Is Nothing) AndAlso (result.Length > 0)) Then
                Dim ub As Integer = result.GetUpperBound(0)
                ReDim RET(ub)
                For i = 0 To ub
                    S = result(i).Title & ChrW(31) & CStr(result(i).Key)
                    RET(i) = S
                Next
            End If
        End If
        Return RET
    End Function

    Public Function LibGetAlbums(ByVal Artist As String, ByVal Genre As String) As String()
        Dim i As Integer
        Dim ret() As String = Nothing

        ' Artist is sent as the Artist filter and Genre as the Genre filter; an empty string drops
        ' that filter.
        ret = GetBasicMatch(eQRDataType.Album, Artist, eQRDataType.Artist, Genre, eQRDataType.Genre)

        ' The fallback returns bare album names, so each one gets ChrW(31) and "0" appended to
        ' match the title-key shape; for example, "Blue" becomes "Blue" + ChrW(31) + "0".
        If (ret Is Nothing) Then
            ret = MusicClient.LibGetAlbums(Artist, Genre, 0)
            If ((Not ret Is Nothing) AndAlso (ret.Length > 0)) Then
                Dim ub As Integer = ret.GetUpperBound(0)
                For i = 0 To ub
                    ret(i) = ret(i) & ChrW(31) & "0"
                Next
            End If
        End If
        Return ret
    End Function

    Public Function LibGetArtists(ByVal Album As String, ByVal Genre As String) As String()
        Dim i As Integer
        Dim ret() As String = GetBasicMatch(eQRDataType.Artist, Album, eQRDataType.Album, Genre, eQRDataType.Genre)

        ' The fallback uses the same shape as LibGetAlbums: bare names get a key of "0".
        If (ret Is Nothing) Then
            ret = MusicClient.LibGetArtists(Album, Genre, 0)
            If ((Not ret Is Nothing) AndAlso (ret.Length > 0)) Then
                Dim ub As Integer = ret.GetUpperBound(0)
                For i = 0 To ub
                    ret(i) = ret(i) & ChrW(31) & "0"
                Next
            End If
        End If
        Return ret
    End Function

    Public Function LibGetGenres() As String()
        Dim i As Integer
        ' With no filters, the query asks for every genre.
        Dim ret() As String = GetBasicMatch(eQRDataType.Genre)

        If (ret Is Nothing) Then
            ret = MusicClient.LibGetGenres(0)
            If ((Not ret Is Nothing) AndAlso (ret.Length > 0)) Then
                Dim ub As Integer = ret.GetUpperBound(0)
                For i = 0 To ub
                    ret(i) = ret(i) & ChrW(31) & "0"
                Next
            End If
        End If
        Return ret
    End Function

    Public Function LibGetPlaylistTracks(ByVal Playlist_Name As String) As String()
        Dim i As Integer
        ' The playlist name is sent as a Playlist filter, and media tracks are the requested
        ' response.
        Dim ret() As String = GetBasicMatch(eQRDataType.Media_Track, Playlist_Name, eQRDataType.Playlist)

        If (ret Is Nothing) Then
            Dim sp As New Playlist_Entry
            Dim res() As Lib_Entry
            sp.Playlist_Name = Playlist_Name
            res = MusicClient.LibGetPlaylistTracks(sp)

            If ((Not res Is Nothing) AndAlso (res.Length > 0)) Then
                Dim ub As Integer = res.GetUpperBound(0)
                ReDim ret(ub)
                For i = 0 To ub
                    ' The fallback uses only the entry's integer key.
                    ret(i) = res(i).Title & ChrW(31) & res(i).Key.iKey.ToString
                Next
            End If
        End If
        Return ret
    End Function

    Public Function LibGetPlaylists() As String()
        Dim i As Integer
        Dim ret() As String = GetBasicMatch(eQRDataType.Playlist)

        If (ret Is Nothing) Then
            Dim res() As Playlist_Entry = MusicClient.LibGetPlaylists(0)
            If ((Not res Is Nothing) AndAlso (res.Length > 0)) Then
                Dim ub As Integer = res.GetUpperBound(0)
                ReDim ret(ub)
                For i = 0 To ub
                    ' Fallback playlists get key "0", like the other name-only results.
                    ret(i) = res(i).Playlist_Name & ChrW(31) & "0"
                Next
            End If
        End If
        Return ret
    End Function

    Friend Function GetCurrentPlaylist() As Module1.track_desc()
        Dim i As Integer
        Dim e As Lib_Entry
        ' Each queued key is resolved with its own LibGetEntry call, so a playlist of N tracks
        ' costs N+1 remote calls.
        Dim res() As Lib_Entry_Key = MusicClient.CurrentPlayList()
        Dim rets() As Module1.track_desc

        Dim ub As Integer = res.GetUpperBound(0)
        ReDim rets(ub)
        For i = 0 To ub
            e = MusicClient.LibGetEntry(res(i))
            rets(i).album = e.Album
            rets(i).artist = e.Artist
            ' Length is given in whole seconds as text; for example, 215 becomes "215".
            rets(i).length = CStr(e.LengthSeconds)
            rets(i).name = e.Title
            rets(i).key = e.Key.iKey.ToString
        Next
        Return rets

    End Function

    Public Property PlayerMute As mute_modes
        Get
            ' Each property here reads from or writes to the player on every access; no value is
            ' kept locally.
            Return MusicClient.Muted
        End Get
        Set(value As mute_modes)
            MusicClient.Mute(value)
        End Set
    End Property

    Public Property Shuffle As shuffle_modes
        Get
            Return MusicClient.Shuffled
        End Get
        Set(value As shuffle_modes)
            MusicClient.Shuffle(value)
        End Set
    End Property

    Public Property Repeat As repeat_modes
        Get
            Return MusicClient.Repeating
        End Get
        Set(value As repeat_modes)
            MusicClient.Repeat(value)
        End Set
    End Property

    Public Property Volume As Integer
        Get
            Return MusicClient.Volume

        End Get
        Set(value As Integer)
            ' Sends the value with SET_REL, unlike VolumeUp and VolumeDown, which step by 10.
            MusicClient.AdjustVolume(value, eVolumeDirection.SET_REL)
        End Set
    End Property

    Public Property PlayerPosition As Integer
        Get
            Return MusicClient.PlayerPosition
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public ReadOnly Property PlayerState As Integer
        Get
            ' Raw state number from the player; PlayIfPaused and PauseIfPlaying compare it with 2
            ' and 1.
            Return MusicClient.State
        End Get
    End Property

    Public ReadOnly Property CurrentTrack As String
        Get
            ' Asks the player for the current entry and returns its title.
            sCurrentTrack = MusicClient.CurrentlyPlaying().Title
            Return sCurrentTrack
        End Get
    End Property

    Public ReadOnly Property CurrentStreamTitle As String
        Get
            ' Same value as CurrentTrack, fetched again from the player.
            Return CurrentTrack
        End Get
    End Property

    Public ReadOnly Property CurrentAlbum As String
        Get
            Dim e As Lib_Entry
            ' Two remote calls: one for the current entry key and one to resolve that key to a
            ' full library entry. CurrentArtist and CurrentAlbumArtPath repeat the same pair.
            e = MusicClient.LibGetEntry(MusicClient.CurrentlyPlaying())
            sCurrentAlbum = e.Album
            Return sCurrentAlbum
        End Get
    End Property

    Public ReadOnly Property CurrentArtist As String
        Get
            Dim e As Lib_Entry
            e = MusicClient.LibGetEntry(MusicClient.CurrentlyPlaying())
            sCurrentArtist = e.Artist
            Return sCurrentArtist
        End Get
    End Property

    Public ReadOnly Property CurrentAlbumArtPath As String
        Get
            Dim e As Lib_Entry
            e = MusicClient.LibGetEntry(MusicClient.CurrentlyPlaying())
            sCurrentAlbumArtPath = e.Cover_path
            Return sCurrentAlbumArtPath
        End Get
    End Property

    ''' <summary>
    ''' Connects to port 10400 on Main.sIp, with Main.plugin as the callback object. The proxy
    ''' is taken only after Connect succeeds, and SetPlugin then selects which plugin's player
    ''' later calls reach. Any exception is passed on to the caller, which then keeps no player.
    ''' </summary>
    Public Sub New(ByVal PluginName As String, Optional ByVal PluginInstance As String = "")
        Try
            clientMediaCallback = ScsServiceClientBuilder.CreateClient(Of IMediaAPI_HS)(
                New ScsTcpEndPoint(Main.sIp, 10400), Main.plugin)
            clientMediaCallback.Connect()
            MusicClient = clientMediaCallback.ServiceProxy
            SetPlugin(PluginName, PluginInstance)
        Catch ex As Exception
            Dim s As String = ex.Message
            Throw
        End Try
    End Sub
End Class
