Imports System.Net.Sockets
Imports System.Text
Imports Scheduler

Imports HomeSeerAPI
Imports System.Web


Partial Friend Class HSTServer


#Region "Music plugin support"
  
    ''' <summary>
    ''' Forwards a play request to the music API that GetMusicAPI resolves from the split fields.
    ''' The eight music values are read from fields 2 to 9, so at least ten fields are needed, and
    ''' fields 0 and 1 are not read here.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlay(ByVal Command_Args As Command_Data)

        ' command is PlayerPlay, 8 params
        'PlayerPlay(ByVal Artist As String, ByVal Album As String, ByVal Genre As String, _
        '    ByVal Title As String, ByVal Playlist As String, ByVal Track As String, _
        '    ByVal Other As String, ByVal CoverArt As String)


        Dim myAPI As clsMusicAPIHold = Nothing

        Try
            ' With a limit of -1, Split returns every field, and empty fields between adjacent
            ' pipes are kept.
            Command_Args.dataArray = Split(Command_Args.parms, _
                                       "|", -1, CompareMethod.Binary)
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        ' myAPI is read back after this call, and a bare ERROR reply goes out when it or its API
        ' is still Nothing.
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, _
                Command_Args.id, myAPI)
        If myAPI Is Nothing OrElse myAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & vbStx)
            Exit Sub
        End If

        ' For example, "a|b|Artist|Album|Genre|Title|List|Track|Other|Art" has ten fields and
        ' passes, while dropping the last value leaves nine and is rejected.
        If ((Command_Args.dataArray.Length < 10)) Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR - Need all 8 music parameters" & vbStx)
            Exit Sub
        End If

        ' Each value is trimmed before the call. Any exception from PlayMusic gives ERROR, and
        ' ReplySuccess runs only after PlayMusic returns.
        Try
            myAPI.API.PlayMusic(Command_Args.dataArray(2).Trim, _
                Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, _
                Command_Args.dataArray(5).Trim, Command_Args.dataArray(6).Trim, _
                Command_Args.dataArray(7).Trim, Command_Args.dataArray(8).Trim, _
                Command_Args.dataArray(9).Trim)
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & vbStx)
            Exit Sub
        End Try

        ReplySuccess(Command_Args)

    End Sub
    ''' <summary>
    ''' The three error codes tell failures apart: ERROR-1 means no music API, ERROR-2 means the
    ''' playlist is missing or empty, and ERROR-3 means an entry failed while it was formatted.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlayList(ByVal Command_Args As Command_Data)
        'returns delimited list of the current *playing* playlist: fields are delimited by vbEtx, entries by vbEot
        Try
            Dim myAPI As clsMusicAPIHold = Nothing
            Dim x As Object()
            Dim i As Integer

            Try
                Command_Args.dataArray = Split(Command_Args.parms, _
                                           "|", -1, CompareMethod.Binary)
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            GetMusicAPI(Command_Args.dataArray, Command_Args.sender, _
                    Command_Args.id, myAPI)
            If myAPI Is Nothing OrElse myAPI.API Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-1" & vbStx)
                Exit Sub
            End If

            Try
                ' The entries are untyped objects, so name, artist, album and length are reached
                ' by late binding at run time.
                x = myAPI.API.GetCurrentPlaylist

            Catch ex As Exception
                x = Nothing
            End Try
            ' A playlist that throws and a playlist that returns Nothing both end up here as
            ' ERROR-2.
            If x Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & vbStx)
                Exit Sub
            End If

            If x.Length < 1 Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & vbStx)
                Exit Sub
            End If

            Dim sb As New StringBuilder

            Command_Args.sRet = ""
            ' Each entry always yields four fields, with an ETX after each of the first three and
            ' an EOT at the end.
            For i = 0 To x.Length - 1
                Try
                    ' Each field has its own Try, so a missing member leaves that field empty but
                    ' keeps its separator. For example, an entry with name "Song", no artist,
                    ' album "A" and length 180 gives "Song", ETX, ETX, "A", ETX, "180", EOT.
                    Try
                        sb.Append(x(i).name.ToString)
                    Catch ex As Exception

                    End Try
                    sb.Append(vbEtx)
                    Try
                        sb.Append(x(i).artist.ToString)
                    Catch ex As Exception

                    End Try
                    sb.Append(vbEtx)
                    Try
                        sb.Append(x(i).album.ToString)
                    Catch ex As Exception

                    End Try
                    sb.Append(vbEtx)
                    Try
                        sb.Append(x(i).length.ToString)
                    Catch ex As Exception

                    End Try
                    sb.Append(vbEot)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & vbStx)
                    Exit Sub
                End Try
            Next
            Command_Args.sRet = sb.ToString

            ' Removes the final EOT, so EOT only separates entries. TrimEnd also drops any further
            ' trailing EOT characters.
            Command_Args.sRet = Command_Args.sRet.TrimEnd(vbEot)


            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        Catch ex As Exception
            hs.WriteLog("HSTouch Server ERROR", "Exception in MusicCommand_PlayerPlayList line  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & vbStx)
        End Try

    End Sub

    ''' <summary>
    ''' Replies with nineteen pipe-separated fields in a fixed order: state, volume, position,
    ''' track, album, artist, art path, mute, shuffle, repeat, duration, year, rating, played date,
    ''' play count, sample rate, bit rate, comment and lyrics. A failed read puts in -1, an empty
    ''' string, "False" or Date.MinValue, so every field keeps its position for the client.
    ''' </summary>
    Protected Sub MusicCommand_PlayerStatus(ByVal Command_Args As Command_Data)
        Dim myAPI As clsMusicAPIHold = Nothing
        Dim myDataString As String

        Try
            Command_Args.dataArray = Split(Command_Args.parms, _
                                       "|", -1, CompareMethod.Binary)
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, _
                Command_Args.id, myAPI)
        If myAPI Is Nothing OrElse myAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & vbStx)
            Exit Sub
        End If

        Command_Args.sRet = ""
        Try
            ' From here on, each value is read in its own Try, so one failing property does not
            ' stop the rest of the reply.
            Command_Args.sRet = Command_Args.sRet & myAPI.API.PlayerState.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & myAPI.API.Volume.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & myAPI.API.PlayerPosition.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"

        myDataString = ""
        Try
            myDataString = myAPI.API.CurrentTrack
        Catch ex As Exception
            myDataString = ""
        End Try
        ' CurrentTrack may return Nothing, which is made empty before the blank test below so that
        ' Trim does not fail.
        If myDataString Is Nothing Then myDataString = ""
        ' When there is no track title, the stream title is sent in the same field.
        If myDataString.Trim = "" Then
            Try
                myDataString = myAPI.API.CurrentStreamTitle
            Catch ex As Exception
                myDataString = ""
            End Try
            If myDataString Is Nothing Then myDataString = ""
        End If
        Command_Args.sRet = Command_Args.sRet & myDataString

        Command_Args.sRet = Command_Args.sRet & "|"

        myDataString = ""
        Try
            myDataString = myAPI.API.CurrentAlbum
        Catch ex As Exception
            myDataString = ""
        End Try
        If myDataString Is Nothing Then myDataString = ""
        Command_Args.sRet = Command_Args.sRet & myDataString

        Command_Args.sRet = Command_Args.sRet & "|"
        myDataString = ""
        Try
            myDataString = myAPI.API.CurrentArtist
        Catch ex As Exception
            myDataString = ""
        End Try
        If myDataString Is Nothing Then myDataString = ""
        Command_Args.sRet = Command_Args.sRet & myDataString

        Command_Args.sRet = Command_Args.sRet & "|"
        myDataString = ""
        Try
            myDataString = myAPI.API.CurrentAlbumArtPath
            WriteDebug("In PlayerStatus, Artworkfile as returned from music plugin: " & myDataString)
        Catch ex As Exception
            myDataString = ""
        End Try
        If myDataString Is Nothing Then myDataString = ""
        Command_Args.sRet = Command_Args.sRet & myDataString

        Command_Args.sRet = Command_Args.sRet & "|"
        myDataString = ""
        Try
            myDataString = myAPI.API.PlayerMute.ToString
        Catch ex As Exception
            myDataString = "False"
        End Try
        If myDataString Is Nothing Then myDataString = "False"
        Command_Args.sRet = Command_Args.sRet & myDataString

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            ' CInt sends shuffle and repeat as numbers, and -1 marks a failed read.
            Command_Args.sRet = Command_Args.sRet & CInt(myAPI.API.Shuffle).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & CInt(myAPI.API.Repeat).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        ' Going through an Object makes the CT members late-bound, so an API without one of them
        ' throws and that field gets its placeholder.
        Dim o As Object
        o = myAPI.API
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTDuration.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTYear.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTRating.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTPLayedDate.ToString
        Catch ex As Exception
            ' The placeholder date is formatted with ToString, so its text depends on the server's
            ' culture settings.
            Command_Args.sRet = Command_Args.sRet & Date.MinValue.ToString
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTPlayedCount.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTSampleRate.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & o.CTBitRate.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        myDataString = ""
        Try
            myDataString = o.CTComment.ToString
        Catch ex As Exception
            myDataString = ""
        End Try
        If myDataString Is Nothing Then myDataString = ""
        ' Pipes in free text would shift the later fields for a client that splits on "|", so they
        ' become "/". For example, "Live|Remix" is sent as "Live/Remix".
        If myDataString.Trim <> "" Then
            myDataString = Replace(myDataString, "|", "/", , , CompareMethod.Binary)
        End If
        ' The separator is added here, after the comment, rather than on a line of its own as for
        ' the other fields.
        Command_Args.sRet = Command_Args.sRet & myDataString & "|"

        myDataString = ""
        Try
            myDataString = o.CTLyrics.ToString
        Catch ex As Exception
            myDataString = ""
        End Try
        If myDataString Is Nothing Then myDataString = ""
        If myDataString.Trim <> "" Then
            myDataString = Replace(myDataString, "|", "/", , , CompareMethod.Binary)
        End If
        ' Lyrics are the last field, so no pipe follows them.
        Command_Args.sRet = Command_Args.sRet & myDataString

        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
    End Sub

    ''' <summary>
    ''' Sends only three fields, duration|comment|lyrics, using the same late-bound reads and
    ''' placeholders as the end of PlayerStatus.
    ''' </summary>
    Protected Sub MusicCommand_PlayerDurationCommentLyrics(ByVal Command_Args As Command_Data)
        Dim x As Object
        Dim myAPI As clsMusicAPIHold = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, _
                        "|", -1, CompareMethod.Binary)
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, _
                Command_Args.id, myAPI)
        If myAPI Is Nothing OrElse myAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & vbStx)
            Exit Sub
        End If

        Command_Args.sRet = ""

        Dim z As String

        x = myAPI.API

        z = ""
        Try
            Command_Args.sRet = Command_Args.sRet & x.CTDuration.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try


        Command_Args.sRet = Command_Args.sRet & "|"
        z = ""
        Try
            z = x.CTComment.ToString
        Catch ex As Exception
            z = ""
        End Try
        If z Is Nothing Then z = ""
        If z.Trim <> "" Then
            z = Replace(z, "|", "/", , , CompareMethod.Binary)
        End If
        Command_Args.sRet = Command_Args.sRet & z & "|"

        z = ""
        Try
            z = x.CTLyrics.ToString
        Catch ex As Exception
            z = ""
        End Try
        If z Is Nothing Then z = ""
        If z.Trim <> "" Then
            z = Replace(z, "|", "/", , , CompareMethod.Binary)
        End If
        Command_Args.sRet = Command_Args.sRet & z


        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
    End Sub

#End Region

#Region "Other commands"

    ''' <summary>
    ''' Reads dataArray as it already stands and does not split parms itself. Field 3 goes as the
    ''' first argument of hs.GetINISetting, field 4 as the second, and field 5 names the file. Any
    ''' exception is only written to debug, and the requester gets no reply.
    ''' </summary>
    Protected Sub OtherCommand_GetINISetting(ByVal Command_Args As Command_Data)
        Try
            Dim myResult As String
            Dim myFile As String
            Dim mySection As String

            WriteDebug("Got GetINISetting request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            WriteDebug("array 0:" & Command_Args.dataArray(3) & "->" & Command_Args.dataArray(4) & "->" & Command_Args.dataArray(5))

            ' An empty file field falls back to settings.ini. GetFileName keeps only the last path
            ' part, so "..\dir\x.ini" is read as "x.ini".
            If Command_Args.dataArray(5) = "" Then
                myFile = "settings.ini"
            Else
                myFile = IO.Path.GetFileName(Command_Args.dataArray(5))
            End If

            mySection = Command_Args.dataArray(4)
            ' The client's "longitude" and "latitude" names are mapped to the gLongitude and
            ' gLatitude entries before the lookup.
            If mySection = "longitude" Then mySection = "gLongitude"
            If mySection = "latitude" Then mySection = "gLatitude"

            ' The empty third argument is passed as the default for the lookup.
            myResult = hs.GetINISetting(Command_Args.dataArray(3), mySection, "", myFile)

            Command_Args.sender.SendData(Command_Args.id & "|" & myResult & vbStx)
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Relays the request to the first live, connected client whose name equals field 3 exactly,
    ''' with case counted. The requester gets "ok" or "error", each followed by its own id again.
    ''' </summary>
    Protected Sub OtherCommand_LoadConfig(ByVal Command_Args As Command_Data)
        Try
            WriteDebug("Got LoadConfig request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Dim myFound As Boolean
            Dim i As DictionaryEntry
            Dim sender As ClientConnection
            Dim myString As String

            ' The lock stops the client table from changing while it is walked, and the relay send
            ' also runs under this lock.
            SyncLock ClientTable.SyncRoot
                For Each i In ClientTable
                    sender = i.Value

                    If sender.ReadyToRemove = False _
                                And sender.Connected = True _
                                And sender.Name = Command_Args.dataArray(3) Then

                        myFound = True
                        ' Blanking fields 0 and 1 makes the joined string start with "||", which
                        ' Substring(2) then removes. For example, "x|y|Panel|cfg" is relayed as
                        ' "Panel|cfg".
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        myString = Join(Command_Args.dataArray, "|")

                        sender.SendData(myString.Substring(2) & vbStx)
                        ' The ok reply is sent whatever the relay send returned.
                        Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
                        Exit For
                    End If
                Next
            End SyncLock
            ' myFound starts as False, so a name that matches no live client gives the error
            ' reply.
            If myFound = False Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
            End If
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Relays the request to the named client in the same way as LoadConfig. Here, the requester
    ''' gets "error" when the relay send returns False, and "ok" only after it succeeds. Exceptions
    ''' end the method with no reply at all.
    ''' </summary>
    Protected Sub OtherCommand_RestartClient(ByVal Command_Args As Command_Data)
        Try
            Dim myFound As Boolean
            Dim i As DictionaryEntry
            Dim sender As ClientConnection
            Dim myString As String

            SyncLock ClientTable.SyncRoot
                For Each i In ClientTable
                    sender = i.Value

                    If sender.ReadyToRemove = False _
                                And sender.Connected = True _
                                And sender.Name = Command_Args.dataArray(3) Then

                        myFound = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        myString = Join(Command_Args.dataArray, "|")
                        WriteDebug("Restarting client " & sender.Name)
                        ' Only the first matching client is tried. A failed send ends the search
                        ' instead of moving on to another client with the same name.
                        If sender.SendData(myString.Substring(2) & vbStx) = False Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
                            Exit For
                        End If
                        WriteDebug("Sending ok to client.")
                        Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
                        Exit For
                    End If
                Next
            End SyncLock
            If myFound = False Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
            End If
        Catch ex As Exception
        End Try
    End Sub



#End Region

End Class
