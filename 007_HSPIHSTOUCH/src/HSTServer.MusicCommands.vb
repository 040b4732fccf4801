' Answers remote commands from HSTouch clients: it triggers a HomeSeer event, reports the music
' plugins and their player APIs, reports a plugin's zones, sends player control commands, and
' returns library lists. Each handler takes a Command_Data, reads its arguments either by
' splitting parms on "|" or from parts, and answers through Command_Args.sender as the request id,
' a "|", a payload and the stx terminator. Failures are mostly caught and answered with error
' text, so exceptions from the player APIs do not escape the handlers. MusicCount calls
' Get_Music_Plugs before it reads the shared MusicPlugs and MusicAPIs collections, but
' MusicZoneCount indexes MusicPlugs without that call, so it depends on the collection being
' loaded beforehand. PlayerCommand and PlayerGetList pass the same split fields to GetMusicAPI to
' pick the target API.
Imports System.Net.Sockets
Imports HomeSeerAPI

Partial Friend Class HSTServer

    ''' <summary>
    ''' Takes the event reference from the first "|" field of parms and triggers that event. Each
    ''' numbered failure is logged and also sent back as text; success is answered through
    ''' ReplySuccess.
    ''' </summary>
    Protected Sub EventCommand_TriggerEvent(ByVal Command_Args As Command_Data)

        Dim hsv As Integer
        Dim evr As Integer

        'Validate the required parameters
        Try
            ' Any exception from the split leaves dataArray as Nothing, and that case gets error
            ' (2) below.
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray IsNot Nothing Then
            If UBound(Command_Args.dataArray) < 0 Then
                hs.WriteLog("HSTouch Server Error", "(1) TriggerEvent was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|" & "(1) TriggerEvent was not provided with a complete set of parameters." & stx)
                Exit Sub
            End If
        Else
            hs.WriteLog("HSTouch Server Error", "(2) TriggerEvent was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|" & "(2) TriggerEvent was not provided with a complete set of parameters." & stx)
            Exit Sub
        End If

        Try
            ' Val reads only the leading numeric part, so "12abc" gives 12 and "abc" gives 0. An
            ' overflow in CInt is caught and also gives 0, and the check below rejects any result
            ' under 1.
            evr = CInt(Val(Command_Args.dataArray(0).Trim))
        Catch ex As Exception
            evr = 0
        End Try

        If evr < 1 Then
            hs.WriteLog("HSTouch Server Error", "(3) TriggerEvent was passed an invalid event reference.")
            Command_Args.sender.SendData(Command_Args.id & "|" & "(3) TriggerEvent was passed an invalid event reference." & stx)
            Exit Sub
        End If

        Try
            ' Any exception from the trigger call is treated as 0, which is a failure.
            hsv = CInt(hs.TriggerEventByRef(evr))
        Catch ex As Exception
            hsv = 0
        End Try
        ' With an Integer compared to True, this passes only when hsv is -1, which is the value
        ' CInt gives for a Boolean True.
        If hsv <> True Then
            hs.WriteLog("HSTouch Server Error", "(6) TriggerEvent failed.")
            Command_Args.sender.SendData(Command_Args.id & "|" & "(6) TriggerEvent failed." & stx)
            Exit Sub
        End If

        ReplySuccess(Command_Args)

    End Sub

    ''' <summary>
    ''' Replies id|pluginCount|apiCount|entries, where each entry is APIName/PINum/APINum/PIName and
    ''' entries are separated by "|". For example, one plugin with two APIs gives
    ''' "7|1|2|Zone/0/1/Plug|Room/0/2/Plug".
    ''' </summary>
    Protected Sub MusicCommand_MusicCount(ByVal Command_Args As Command_Data)
        Dim i As Integer

        Get_Music_Plugs()

        ' If either collection is Nothing, no reply is sent at all.
        If (MusicPlugs Is Nothing) Or (MusicAPIs Is Nothing) Then Exit Sub

        ' When there are no APIs, the reply is "0|0", whatever the plugin count is.
        If MusicAPIs.Count = 0 Then Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "|" & "0" & stx) : Exit Sub

        Dim tmp As clsMusicAPIHold = Nothing

        Try
            If (MusicAPIs.Count < 1) Then
                Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & stx)
                Exit Sub
            End If

            Dim tmp2 As String = ""

            ' Entries are read by index, from 0 to Count-1. Entries that are Nothing are skipped
            ' but are still included in the reported API count.
            For i = 0 To MusicAPIs.Count - 1
                tmp = CType(MusicAPIs.GetByIndex(i), clsMusicAPIHold)
                If tmp IsNot Nothing Then
                    ' The first entry has no leading "|"; each later entry is prefixed with one.
                    If (tmp2.Trim = "") Then
                        tmp2 = tmp.APIName & "/" & tmp.PINum.ToString & "/" & tmp.APINum & "/" & tmp.PIName
                    Else
                        tmp2 = tmp2 & "|" & tmp.APIName & "/" & tmp.PINum.ToString & "/" & tmp.APINum & "/" & tmp.PIName
                    End If
                End If
            Next

            Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & "|" & tmp2 & stx)

        Catch ex As Exception
            ' Any failure while building the list is answered as zero plugins and zero APIs, and
            ' it is logged as a warning.
            Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "|" & "0" & stx)
            hs.WriteLog("HSTouch Server Warning", "Could not execute remote command MusicCount: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses parts(1) as a plugin index into MusicPlugs. Replies id|zoneCount|names, with the names
    ''' joined by "//". For example, two zones "Kitchen" and "Den" give "5|2|Kitchen//Den". When
    ''' names are unavailable, the reply ends in "| ".
    ''' </summary>
    Protected Sub MusicCommand_MusicZoneCount(ByVal Command_Args As Command_Data)

        Dim id As Integer

        Try
            ' A missing parts(1) throws here and becomes -1, which gets the zero reply.
            id = CInt((Val(Command_Args.parts(1).Trim)))
        Catch ex As Exception
            id = -1
        End Try

        If id < 0 Then Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "| " & stx) : Exit Sub

        ' The new instance keeps tmp non-null on the catch path, so the catch can clear MZone and
        ' the request ends with the zero reply.
        Dim tmp As New MusicPlug

        Try
            tmp = CType(MusicPlugs.GetByIndex(id), MusicPlug)
        Catch ex As Exception
            tmp.MZone = Nothing
        End Try

        If tmp.MZone Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "| " & stx)
            Exit Sub
        End If

        Try
            ' id is reused from here on to hold the zone count. An exception here becomes 0.
            id = tmp.MZone.GetZoneCount()
        Catch ex As Exception
            id = 0
        End Try

        ' A count below 1 is sent as it is, and zone names are not requested.
        If id < 1 Then
            Command_Args.sender.SendData(Command_Args.id & "|" & id.ToString & "| " & stx)
            Exit Sub
        End If

        Dim tmp2() As String

        Try
            tmp2 = tmp.MZone.GetZoneNames()
        Catch ex As Exception
            tmp2 = Nothing
        End Try

        ' If the names cannot be fetched, the count is still reported, with a blank name list.
        If tmp2 Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|" & id.ToString & "| " & stx)
            Exit Sub
        End If

        Dim tmp3 As String = Join(tmp2, "//")

        Command_Args.sender.SendData(Command_Args.id & "|" & id.ToString & "|" & tmp3 & stx)

    End Sub

    ''' <summary>
    ''' Runs one player command on the API chosen by GetMusicAPI. Field 2 is the command code, field
    ''' 3 is an optional numeric or text value, and fields 4 and 5 are extra text used only for
    ''' adding a queue item. Success is answered through ReplySuccess; every failure is answered
    ''' with ERROR text.
    ''' </summary>
    Protected Sub MusicCommand_PlayerCommand(ByVal Command_Args As Command_Data)
        Dim tmpM As clsMusicAPIHold = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        ' tmpM is only checked after this call, so GetMusicAPI is the only place where it can be
        ' set here.
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, CInt(Command_Args.id), tmpM)

        If (tmpM Is Nothing) OrElse (tmpM.API Is Nothing) Then Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx) : Exit Sub

        ' At least three fields are needed because the command code is at index 2.
        If Command_Args.dataArray.Length < 3 Then Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx) : Exit Sub

        Dim cmd As Integer = GetStringNumber(Command_Args.dataArray(2))

        ' -1 means that no numeric value was given; the commands that need a number reject any
        ' negative value.
        Dim cmd_val As Integer = -1
        Dim cmd_str As String = ""
        Dim cmd_str2 As String = ""
        Dim cmd_str3 As String = ""

        ' With four or five fields, only cmd_val and cmd_str are filled; cmd_str2 and cmd_str3
        ' stay empty unless there are at least six fields.
        If UBound(Command_Args.dataArray) >= 3 Then
            cmd_val = GetStringNumber(Command_Args.dataArray(3))
            cmd_str = Command_Args.dataArray(3)
            If UBound(Command_Args.dataArray) >= 5 Then
                cmd_str2 = Command_Args.dataArray(4)
                cmd_str3 = Command_Args.dataArray(5)
            End If
        End If

        ' CType does not check that the number is a defined member, so an unmatched code reaches
        ' Case Else.
        Dim c As music_commands = CType(cmd, music_commands)

        ' Each branch catches an exception from the API, answers ERROR and exits. Only a branch
        ' that completes falls through to ReplySuccess.
        Select Case c

            Case music_commands.music_cmd_play
                Try
                    tmpM.API.Play()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_pause
                Try
                    tmpM.API.Pause()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_playifpaused
                Try
                    tmpM.API.PlayIfPaused()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_stopplay
                Try
                    tmpM.API.StopPlay()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_tracknext
                Try
                    tmpM.API.TrackNext()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_trackprev
                Try
                    tmpM.API.TrackPrev()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_startplay
                Try
                    tmpM.API.StartPlay()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_volumeup
                Try
                    tmpM.API.VolumeUp()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_volumedown
                Try
                    tmpM.API.VolumeDown()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_mute
                Try
                    tmpM.API.Mute()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_unmute
                Try
                    tmpM.API.UnMute()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_shuffletoggle
                Try
                    tmpM.API.ShuffleToggle()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_shuffle
                ' A missing field 3 or a negative value gets a specific error message before the
                ' API is touched.
                If cmd_val < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - Additional Parameter (Shuffle) Missing " & stx)
                    Exit Sub
                End If
                Try
                    ' The number is cast to shuffle_modes as given, without a range check here.
                    tmpM.API.Shuffle = CType(cmd_val, shuffle_modes)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_repeat
                If cmd_val < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - Additional Parameter (Repeat) Missing " & stx)
                    Exit Sub
                End If
                Try
                    ' The number is cast to repeat_modes as given, without a range check here.
                    tmpM.API.Repeat = CType(cmd_val, repeat_modes)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_volume
                If cmd_val < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - Additional Parameter (Volume) Missing " & stx)
                    Exit Sub
                End If
                Try
                    ' Any non-negative number is passed straight to the API as the volume.
                    tmpM.API.Volume = cmd_val
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_skiptotrack
                If cmd_str Is Nothing Then cmd_str = ""
                ' A value that is only whitespace counts as missing.
                If cmd_str.Trim.Length = 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - Additional Parameter (Track Name) Missing " & stx)
                    Exit Sub
                End If
                Try
                    tmpM.API.SkipToTrack(cmd_str)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_GotoPosition
                If cmd_str Is Nothing Then cmd_str = ""
                If cmd_str.Trim.Length = 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - Additional Parameter (position) Missing " & stx)
                    Exit Sub
                End If
                Try
                    ' This uses CInt on the raw text rather than cmd_val. "12.6" becomes 13, and
                    ' non-numeric text throws and is answered ERROR.
                    tmpM.API.PlayerPosition = CInt(cmd_str)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            Case music_commands.music_cmd_queadd
                Try
                    ' The three strings may be empty when the fields are absent; they are passed
                    ' on without checks.
                    tmpM.API.AddTrackToCurrentPlaylist(cmd_str, cmd_str2, cmd_str3)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try

            ' Code 21 is matched by its number rather than by an enum member.
            Case 21 'music_cmd_que_clear
                Try
                    tmpM.API.ClearCurrentPlaylist()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
                    Exit Sub
                End Try


            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - Unknown Command " & stx)
                Exit Sub
        End Select


        ReplySuccess(Command_Args)

    End Sub

    ''' <summary>
    ''' Returns a library list chosen by the mode in field 2, with the items joined by Chr(3). For
    ''' example, the items "A" and "B" give id|A, Chr(3), B, then stx. Mode 1 is tracks, 2 albums, 3
    ''' artists, 4 playlist tracks, 5 genres and 6 playlists.
    ''' </summary>
    Protected Sub MusicCommand_PlayerGetList(ByVal Command_Args As Command_Data)

        Dim Rep() As String
        Dim Req As Integer
        Dim tmpM As clsMusicAPIHold = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, CInt(Command_Args.id), tmpM)

        ' OrElse stops at the first true test, so dataArray is tested for Nothing before its
        ' Length is read.
        If (tmpM Is Nothing) OrElse (Command_Args.dataArray Is Nothing) OrElse (Command_Args.dataArray.Length < 3) OrElse (tmpM.API Is Nothing) Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & stx)
            Exit Sub
        End If

        Req = GetStringNumber(Command_Args.dataArray(2).Trim)

        Select Case Req
            Case 1
                ' Six fields make sure that indexes 3, 4 and 5 exist for the three track filters.
                If Command_Args.dataArray.Length < 6 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - low params for mode 1" & stx)
                    Exit Sub
                End If

                Try
                    Rep = tmpM.API.LibGetTracks(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, Command_Args.dataArray(5).Trim)
                Catch ex As Exception
                    Rep = Nothing
                End Try

                ' A thrown exception and an empty result both get the same "call failed" reply.
                If (Rep Is Nothing) OrElse (Rep.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - call failed" & stx)
                    Exit Sub
                End If

                ' The track list goes through SortArray only when both of the first two filters
                ' are blank; otherwise it keeps the order the API returned.
                If (Command_Args.dataArray(3).Trim = "") And (Command_Args.dataArray(4).Trim = "") Then
                    Rep = SortArray(Rep)
                End If

                Command_Args.sender.SendData(Command_Args.id & "|" & Join(Rep, Chr(3)) & stx)

            Case 2
                ' Albums use two filters, so five fields are enough.
                If Command_Args.dataArray.Length < 5 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - low params for mode 2" & stx)
                    Exit Sub
                End If

                Try
                    Rep = tmpM.API.LibGetAlbums(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)
                Catch ex As Exception
                    Rep = Nothing
                End Try

                If (Rep Is Nothing) OrElse (Rep.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - call failed" & stx)
                    Exit Sub
                End If

                Command_Args.sender.SendData(Command_Args.id & "|" & Join(Rep, Chr(3)) & stx)

            Case 3
                ' Artists also use two filters, in fields 3 and 4.
                If Command_Args.dataArray.Length < 5 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - low params for mode 3" & stx)
                    Exit Sub
                End If

                Try
                    Rep = tmpM.API.LibGetArtists(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)
                Catch ex As Exception
                    Rep = Nothing
                End Try

                If (Rep Is Nothing) OrElse (Rep.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - call failed" & stx)
                    Exit Sub
                End If

                Command_Args.sender.SendData(Command_Args.id & "|" & Join(Rep, Chr(3)) & stx)

            Case 4
                If Command_Args.dataArray.Length < 4 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - low params for mode 4" & stx)
                    Exit Sub
                End If

                Try
                    Rep = tmpM.API.LibGetPlaylistTracks(Command_Args.dataArray(3).Trim)
                Catch ex As Exception
                    Rep = Nothing
                End Try

                ' Unlike the other modes, mode 4 answers "No Data" both when the call throws and
                ' when the result is empty.
                If Rep Is Nothing Then Command_Args.sender.SendData(Command_Args.id & "|" & "No Data" & stx) : Exit Sub
                If Rep.Length < 1 Then Command_Args.sender.SendData(Command_Args.id & "|" & "No Data" & stx) : Exit Sub

                Command_Args.sender.SendData(Command_Args.id & "|" & Join(Rep, Chr(3)) & stx)

            ' Genres and playlists need no fields beyond the three already checked.
            Case 5
                Try
                    Rep = tmpM.API.LibGetGenres()
                Catch ex As Exception
                    Rep = Nothing
                End Try

                If (Rep Is Nothing) OrElse (Rep.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - call failed" & stx)
                    Exit Sub
                End If

                Command_Args.sender.SendData(Command_Args.id & "|" & Join(Rep, Chr(3)) & stx)

            Case 6
                Try
                    Rep = tmpM.API.LibGetPlaylists()
                Catch ex As Exception
                    Rep = Nothing
                End Try

                If (Rep Is Nothing) OrElse (Rep.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - call failed" & stx)
                    Exit Sub
                End If

                Command_Args.sender.SendData(Command_Args.id & "|" & Join(Rep, Chr(3)) & stx)

            ' Any mode outside 1 to 6 is rejected without calling the API.
            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR - bad mode" & stx)
                Exit Sub
        End Select

    End Sub


End Class
