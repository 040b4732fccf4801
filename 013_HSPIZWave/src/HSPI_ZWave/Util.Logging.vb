' Routes the plugin's log messages by severity to the HomeSeer log, to a caller's
' ControllerFunction status list and, when gDebugLog is on, to per-category files under "Debug
' Logs". Messages that arrive while hs is Nothing are queued in LogHold and written out by the
' next Log_Real call that finds hs set. Device names and no-log flags come from a synchronized
' per-reference cache filled on first use, and a cached HomeSeer version decides whether device
' messages carry HTML colour. Helpers cover backing up the "Interfaces" INI section, generating an
' unused 48-bit hex id, and byte, string and temperature conversions.
Imports System.IO
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace HSPI_ZWave
Partial Module Util
    ''' <summary>
    ''' Queue of strLogHold records filled by Log_Real while hs is Nothing. It is created on the
    ''' first queued message and emptied at the start of the next Log_Real call that finds hs set.
    ''' </summary>
    Private LogHold As Queue
    ''' <summary>
    ''' Parsed HomeSeer version, set by the first successful HSVerCheck. A failed parse leaves it
    ''' Nothing, so later calls parse again.
    ''' </summary>
    Private vCache As Version

    ''' <summary>
    ''' Copies every key=value entry of the "Interfaces" section into a freshly cleared
    ''' "BACKUP_Interfaces" section and only then clears "Interfaces". If the read fails or the
    ''' section is blank, nothing is backed up or cleared.
    ''' </summary>
    Friend Sub EraseOldSettings()
        Dim sBuff As String = ""
        Dim sLine() As String = Nothing
        Dim sLeft As String = ""
        Dim sRight As String = ""
        Dim sPos() As String = Nothing

        Try
            sBuff = GetINISection("Interfaces")
        Catch ex As Exception
            sBuff = ""
        End Try

        Try
            If sBuff Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(sBuff.Trim) Then Exit Sub

            Try
                ClearINISection("BACKUP_Interfaces")
            Catch ex As Exception

            End Try

            ' The whole section comes back as one string with its entries separated by Chr(0).
            sLine = Split(sBuff, Chr(0)) 'null delmited
            If Not (sLine Is Nothing) AndAlso sLine.Length > 0 Then
                For Each sL As String In sLine
                    If sL Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sL.Trim) Then Continue For

                    ' Only the first two pieces are used, so "Port=COM3" saves key Port with value
                    ' COM3. Any text after a second "=" is not copied.
                    sPos = Split(sL.Trim, "=")

                    If sPos Is Nothing Then Continue For
                    ' Entries with no "=" are not copied to the backup.
                    If sPos.Length < 2 Then Continue For

                    sLeft = sPos(0)
                    sRight = sPos(1)

                    SaveINISetting("BACKUP_Interfaces", sLeft, sRight, "")
                Next
            End If

            ' This runs only after the copy loop finishes. If an exception escapes the loop, the
            ' outer Catch skips this step and "Interfaces" is left as it was.
            Try
                ClearINISection("Interfaces")
            Catch ex As Exception

            End Try

        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Exception in EraseOldSettings: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills a 6-byte frame from a Random seeded by the shared MyRandom, discarding a random number
    ''' of earlier fills. It repeats until no interface record uses the id, then returns it as 12
    ''' uppercase hex characters.
    ''' </summary>
    Friend Function GenGUID() As String
        Dim MyRandom2 As New Random(MyRandom.Next)
        Dim Rounds As Random
        Dim Rounds2 As Integer
        Dim Frame() As Byte = New Byte() {0, 0, 0, 0, 0, 0} '48 bit node id

        ' Convert.ToInt32 rounds the OLE date to a whole day number, so this seed, and therefore
        ' the sequence of round counts, changes only once per day.
        Rounds = New Random(Convert.ToInt32((Date.Now.ToOADate)))

GetANewGUID:
        Rounds2 = Rounds.Next(5, 50)

        ' Rounds2 is between 5 and 49 and the loop is inclusive, so together with the fill below
        ' the frame is filled Rounds2 + 2 times. Only the last fill is kept.
        For i = 0 To Rounds2
            MyRandom2.NextBytes(Frame)
        Next

        MyRandom2.NextBytes(Frame)

        If GUIDExists(Frame) Then GoTo GetANewGUID

        Return Code_Frame(Frame)
    End Function

    ''' <summary>
    ''' Returns True when the hex form of B matches the trimmed Unique value of any record in
    ''' gInterfaceSettings, ignoring case. An empty input or an empty collection gives False.
    ''' </summary>
    Friend Function GUIDExists(B() As Byte) As Boolean
        If B Is Nothing Then Return False
        If B.Length < 1 Then Return False
        If HSPI.gInterfaceSettings Is Nothing Then Return False
        If HSPI.gInterfaceSettings.Count < 1 Then Return False

        Dim ID As String
        Dim key As Integer
        Dim Rec As Interface_INI_Data = Nothing

        ID = Code_Frame(B).ToUpper

        ' The lock is held for the whole index scan, so other code that locks the same SyncRoot
        ' cannot change the collection during the walk.
        SyncLock HSPI.gInterfaceSettings.SyncRoot
            For key = 0 To HSPI.gInterfaceSettings.Count - 1
                Rec = HSPI.gInterfaceSettings.GetByIndex(key)

                If Rec Is Nothing Then Continue For
                If Rec.Unique.Trim.ToUpper = ID Then Return True
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte, so {&amp;H0A, &amp;HFF} gives "0AFF". Nothing or
    ''' an empty array gives "".
    ''' </summary>
    Friend Function Code_Frame(ByVal Frame() As Byte) As String
        If Frame Is Nothing Then Return ""
        If Frame.Length < 1 Then Return ""

        Dim ret As String = ""

        For i = 0 To Frame.Length - 1
            ret &= Frame(i).ToString("x2").ToUpper
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Whitespace-only strings also count as empty. The ByRef argument is only read.
    ''' </summary>
    Friend Function StringIsNullOrEmpty(ByRef s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return True
        Return String.IsNullOrEmpty(s.Trim)
    End Function

    ''' <summary>
    ''' Keeps only the printable ASCII range 32 to 126, so {"A"c, Chr(0), "B"c} gives "AB".
    ''' </summary>
    Friend Function CharArrayToString(ByVal arrIn() As Char) As String
        If arrIn Is Nothing Then Return ""
        If arrIn.Length < 1 Then Return ""

        Dim strOut As String = ""
        For i = 0 To arrIn.Length - 1
            If AscW(arrIn(i)) < 32 Then Continue For
            If AscW(arrIn(i)) > 126 Then Continue For
            strOut &= arrIn(i)
        Next
        Return strOut
    End Function

    ''' <summary>
    ''' This and the other debug wrappers below do nothing unless gDebugLog is set. Log_Real does
    ''' not send debug types to HomeSeer, so their messages reach only the debug files.
    ''' </summary>
    Friend Sub LogDebugSecure(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_SECURITY, Res, Color)
    End Sub

    Friend Sub LogDebugComm(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_COMM, Res, Color)
    End Sub

    Friend Sub LogDebug(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG, Res, Color)
    End Sub

    Friend Sub LogDebugSNL(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        ' Also active when only gDeviceDebug is set. LOG_SETNEWLEVEL is handled like info, so the
        ' message goes to the HomeSeer log.
        If gDebugLog Or gDeviceDebug Then
            Log_Real(msg, LogType.LOG_SETNEWLEVEL, Res, Color)
        End If
    End Sub

    Friend Sub LogDebugNC(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_NODECHANGE, Res, Color)
    End Sub

    Friend Sub LogDebugDB(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_DB, Res, Color)
    End Sub

    Friend Sub LogDebugExec(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If Not gDebugLog Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_EXEC, Res, Color)
    End Sub

    ''' <summary>
    ''' Red is the default colour. The error branch of Log_Real also copies msg into
    ''' Res.ErrorString.
    ''' </summary>
    Friend Sub LogError(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If msg Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Color) Then Color = "#FF0000"
        Log_Real(msg, LogType.LOG_ERROR, Res, Color)
    End Sub

    ''' <summary>
    ''' Orange is the default colour, but Log_Real writes warnings to HomeSeer with WriteLog and
    ''' wraps them in its own fixed orange for Res.
    ''' </summary>
    Friend Sub LogWarning(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If msg Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Color) Then Color = "#D58000"
        Log_Real(msg, LogType.LOG_WARNING, Res, Color)
    End Sub

    Friend Sub LogInfo(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If msg Is Nothing Then Exit Sub
        Log_Real(msg, LogType.LOG_INFO, Res, Color)
    End Sub

    ''' <summary>
    ''' LOG_DEBUG_HEALTH is not handled by the HomeSeer branch of Log_Real, so this message appears
    ''' only in the Health debug file, and only when gDebugLog is on.
    ''' </summary>
    Friend Sub LogHealth(ByVal msg As String)
        If msg Is Nothing Then Exit Sub
        Log_Real(msg, LogType.LOG_DEBUG_HEALTH)
    End Sub

    ''' <summary>
    ''' OKInfo chooses between a visible info entry and a debug-only entry. The debug case is
    ''' written only to files when gDebugLog is on.
    ''' </summary>
    Friend Sub LogInfoOK(ByVal msg As String, ByVal OKInfo As Boolean, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If msg Is Nothing Then Exit Sub

        If OKInfo Then
            Log_Real(msg, LogType.LOG_INFO, Res, Color)
        Else
            Log_Real(msg, LogType.LOG_DEBUG, Res, Color)
        End If
    End Sub

    ''' <summary>
    ''' Same choice as LogInfoOK, for warnings; the orange default is applied only on the warning
    ''' path.
    ''' </summary>
    Friend Sub LogWarningOK(ByVal msg As String, ByVal OKWarn As Boolean, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If msg Is Nothing Then Exit Sub

        If OKWarn Then
            If String.IsNullOrEmpty(Color) Then Color = "#D58000"
            Log_Real(msg, LogType.LOG_WARNING, Res, Color)
        Else
            Log_Real(msg, LogType.LOG_DEBUG, Res, Color)
        End If
    End Sub

    Friend Sub LogDevice(ByVal msg As String, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        If msg Is Nothing Then Exit Sub
        Log_Real(msg, LogType.LOG_INFO, Res, Color)
    End Sub

    Friend Function HSVerCheck() As Boolean
        'Check for HS+ 3.0.0.106 or higher or return false if not.


        If vCache Is Nothing Then
            Try
                ' TryParse leaves vCache as Nothing on failure. The Catch also covers an exception
                ' thrown while reading hs.Version.
                If Not Version.TryParse(hs.Version, vCache) Then vCache = Nothing
            Catch ex As Exception
                vCache = Nothing
            End Try

            If vCache Is Nothing Then Return False
            If vCache.Major > 3 Then Return True
            If vCache.Minor > 0 Then Return True
            If vCache.Build > 0 Then Return True
            If vCache.Revision >= 106 Then Return True

            'Must be version 3.0.0.105 or less
            Return False
        Else
            If vCache Is Nothing Then Return False
            If vCache.Major > 3 Then Return True
            If vCache.Minor > 0 Then Return True
            If vCache.Build > 0 Then Return True
            If vCache.Revision >= 106 Then Return True

            'Must be version 3.0.0.105 or less
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds "Device: &lt;name&gt; Set to &lt;value&gt;" with HTML font colours and logs it as
    ''' LOG_SETNEWLEVEL. Blank colours fall back to the navy and green defaults, and devices flagged
    ''' NO_LOG are skipped.
    ''' </summary>
    Friend Sub LogDevice(ByRef zd As clsZWaveDevice, ByVal SetTo As String, Optional ColorDev As String = "#000080", Optional ColorSet As String = "#008000")
        If SetTo Is Nothing Then Exit Sub
        If zd.MISC_Check(Enums.dvMISC.NO_LOG) Then Exit Sub
        If String.IsNullOrEmpty(ColorDev) Then ColorDev = "#000080"
        If String.IsNullOrEmpty(ColorSet) Then ColorSet = "#008000"

        ' Older HomeSeer versions get plain text, because both colours are emptied and the font
        ' tags are not added.
        If Not HSVerCheck() Then
            ColorDev = ""
            ColorSet = ""
        End If

        Dim msg As String = ""

        If String.IsNullOrEmpty(ColorDev.Trim) Then
            msg = "Device: " & DeviceName(zd)
        Else
            msg = "Device: " & HTML_StartFont(ColorDev) & DeviceName(zd) & "</font>"
        End If

        msg &= " Set to "

        If String.IsNullOrEmpty(ColorSet.Trim) Then
            msg &= SetTo
        Else
            msg &= HTML_StartFont(ColorSet) & SetTo & "</font>"
        End If

        ' No Color is passed, so HomeSeer gets WriteLog; the colours exist only as font tags
        ' inside msg.
        Log_Real(msg, LogType.LOG_SETNEWLEVEL)
    End Sub

    ''' <summary>
    ''' Builds "Device: &lt;name&gt; controlled by &lt;event&gt; &lt;action&gt;" the same way as
    ''' LogDevice. The event name uses the device colour, and a Nothing event name becomes
    ''' "(Unknown)".
    ''' </summary>
    Friend Sub LogEventAct(ByRef zd As clsZWaveDevice, ByVal EvName As String, ByVal Act As String, Optional ColorDev As String = "#000080", Optional ColorSet As String = "#008000")
        If Act Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(ColorDev) Then ColorDev = "#000080"
        If String.IsNullOrEmpty(ColorSet) Then ColorSet = "#008000"
        If EvName Is Nothing Then EvName = "(Unknown)"

        If Not HSVerCheck() Then
            ColorDev = ""
            ColorSet = ""
        End If

        Dim msg As String = ""

        If String.IsNullOrEmpty(ColorDev.Trim) Then
            msg = "Device: " & DeviceName(zd)
        Else
            msg = "Device: " & HTML_StartFont(ColorDev) & DeviceName(zd) & "</font>"
        End If

        msg &= " controlled by "

        If String.IsNullOrEmpty(ColorDev) Then
            msg &= EvName
        Else
            msg &= HTML_StartFont(ColorDev) & EvName & "</font>"
        End If

        msg &= " "

        If String.IsNullOrEmpty(ColorSet.Trim) Then
            msg &= Act
        Else
            msg &= HTML_StartFont(ColorSet) & Act & "</font>"
        End If

        Log_Real(msg, LogType.LOG_SETNEWLEVEL)
    End Sub

    ''' <summary>
    ''' Central writer for every wrapper in this module. It stops if the plugin object is missing or
    ''' shutting down, normalises Nothing arguments, flushes queued messages, routes the current
    ''' message by type, then appends to the debug files.
    ''' </summary>
    Private Sub Log_Real(ByVal msg As String, ByVal logType As LogType, Optional ByRef Res As ControllerFunction = Nothing, Optional Color As String = "")
        Try
            If MyHSPI Is Nothing Then Exit Sub
            If MyHSPI.bShutDown Then Exit Sub
            If Color Is Nothing Then Color = ""
            If msg Is Nothing Then msg = ""
            ' An integer value cast to LogType that has no named member is logged as an error.
            If Not [Enum].IsDefined(GetType(LogType), logType) Then logType = LogType.LOG_ERROR

            Dim Rec As strLogHold
            ' Held records are written before the current message, so HomeSeer sees them in their
            ' original order. Records carry no colour, so this call's Color decides between
            ' WriteLog and WriteLogEx for all of them.
            If LogHold Is Nothing = False AndAlso hs Is Nothing = False Then
                If LogHold.Count > 0 Then
                    Do While LogHold.Count > 0
                        Rec = LogHold.Dequeue
                        If String.IsNullOrEmpty(Color.Trim) Then
                            Try
                                hs.WriteLog(Rec.sType, Rec.sMessage)
                            Catch ex As Exception

                            End Try
                        Else
                            Try
                                hs.WriteLogEx(Rec.sType, Rec.sMessage, Color)
                            Catch ex As Exception

                            End Try
                        End If
                    Loop
                End If
            End If

            ' Only error, warning, info and set-new-level messages reach HomeSeer or Res. Every
            ' other type goes only to the debug files below.
            Select Case logType
                Case LogType.LOG_ERROR
                    ' Before hs exists, the message is queued with the type string HomeSeer would
                    ' have received.
                    If hs Is Nothing Then
                        If LogHold Is Nothing Then LogHold = New Queue
                        Rec = New strLogHold
                        Rec.sType = "Z-Wave Error"
                        Rec.sMessage = msg
                        LogHold.Enqueue(Rec)
                    Else
                        Console.WriteLine("Error: " & msg)
                        hs.WriteLog("Z-Wave Error", msg)
                    End If

                    ' Res gathers status lines for the caller. Each error overwrites ErrorString,
                    ' so the last error wins.
                    If Res Is Nothing = False Then
                        Res.Status.Add(HTML_StartFont("#FF0000") & "Error: " & msg & "</font>")
                        Res.ErrorString = msg
                    End If

                Case LogType.LOG_WARNING
                    If hs Is Nothing Then
                        If LogHold Is Nothing Then LogHold = New Queue
                        Rec = New strLogHold
                        Rec.sType = "Z-Wave Warning"
                        Rec.sMessage = msg
                        LogHold.Enqueue(Rec)
                    Else
                        ' Color is not used for the HomeSeer entry here.
                        hs.WriteLog("Z-Wave Warning", msg)
                    End If

                    If Res Is Nothing = False Then
                        Res.Status.Add(HTML_StartFont("#D58000") & "Warning: " & msg & "</font>")
                    End If

                Case LogType.LOG_INFO, LogType.LOG_SETNEWLEVEL
                    If hs Is Nothing Then
                        If LogHold Is Nothing Then LogHold = New Queue
                        Rec = New strLogHold
                        Rec.sType = "Z-Wave"
                        Rec.sMessage = msg
                        LogHold.Enqueue(Rec)
                    Else
                        If String.IsNullOrEmpty(Color.Trim) Then
                            hs.WriteLog("Z-Wave", msg)
                        Else
                            hs.WriteLogEx("Z-Wave", msg, Color)
                        End If
                    End If

                    If Res Is Nothing = False Then
                        If String.IsNullOrEmpty(Color.Trim) Then
                            Res.Status.Add(msg)
                        Else
                            Res.Status.Add(HTML_StartFont(Color) & msg & "</font>")
                        End If
                    End If
            End Select

            ' From here on, every type, including error, warning and info, goes to
            ' ZWave_Debug_All.log, and only while gDebugLog is set.
            If Not gDebugLog Then Exit Sub 'Following debug logs...

            If Not Directory.Exists(FixPath(gExePath & "\Debug Logs")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Debug Logs"))
            End If

            Try
                ' Appends a line prefixed with the short date and long time. Write failures are
                ' ignored so logging never throws into the caller.
                My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_All.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
            Catch ex As Exception
            End Try

            ' Each debug type also gets its own file. Error, warning and info appear only in the
            ' All file.
            If logType = LogType.LOG_DEBUG Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_DEBUG_COMM Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_Comm.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_DEBUG_DB Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_DB.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_NODECHANGE Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_NodeChange.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_SETNEWLEVEL Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_SetNewLevel.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_DEBUG_EXEC Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_Exec.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_DEBUG_SECURITY Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_Security.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            ElseIf logType = LogType.LOG_DEBUG_HEALTH Then
                Try
                    My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Debug Logs\ZWave_Debug_Health.log"), Date.Now.ToShortDateString & "_" & Date.Now.ToLongTimeString & " " & msg & vbCrLf, True)
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            ' Any other failure is swallowed and echoed to the console, so callers never see a
            ' logging exception.
            Console.WriteLine("Exception in LOG of Z-Wave: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first three bytes as a big-endian 24-bit value, so {&amp;H00, &amp;H0E, &amp;H10}
    ''' gives 3600 and the largest result is 16777215. Input shorter than three bytes returns
    ''' Nothing, which is 0 as an Integer; extra bytes are ignored.
    ''' </summary>
    Friend Function Convert_WakeUp_Bytes(ByVal bIn() As Byte) As Integer
        If bIn Is Nothing Then Return Nothing
        If bIn.Length < 3 Then Return Nothing

        Dim i1 As Integer = bIn(0)
        Dim SleepTime As Integer

        SleepTime = i1 << 16
        i1 = bIn(1)
        SleepTime = SleepTime Or (i1 << 8)
        SleepTime = SleepTime Or bIn(2)

        Return SleepTime
    End Function

    ''' <summary>
    ''' Formats bytes as dash-separated two-digit uppercase hex, so {1, &amp;HAB} gives "01-AB".
    ''' </summary>
    Friend Function BytesToDebugString(ByVal bte() As Byte) As String
        If bte Is Nothing Then Return ""

        Dim retS As String = ""
        Dim s As String = ""

        If bte.Length < 1 Then Return ""

        For k As Integer = 0 To bte.Length - 1
            ' Hex drops the leading zero, so PadLeft restores it for values below 16.
            s = Hex(bte(k))
            s = s.PadLeft(2, "0")

            ' An empty result so far marks the first byte, which gets no leading dash.
            If retS.Trim = "" Then
                retS = s
            Else
                retS &= "-" & s
            End If
        Next

        Return retS
    End Function

    ''' <summary>
    ''' Computes (F - 32) / 9 * 5 and sets ScaleText to "C". For example, 212 gives 180 / 9 = 20,
    ''' then 20 * 5 = 100. The Catch returns the input unchanged with "F".
    ''' </summary>
    Friend Function Convert_F_to_C(ByVal F As Double, ByRef ScaleText As String) As Double
        Dim G As Double

        Try
            G = F - 32 'Remove the freezing offset
            G = G / 9  '9 is a hard coded value, so is 5 bellow
            G = G * 5
            ScaleText = "C"
        Catch ex As Exception
            G = F
            ScaleText = "F"
        End Try

        Return G
    End Function

    ''' <summary>
    ''' Computes 1.8 * C + 32 and sets ScaleText to "F", so 100 gives 180 + 32 = 212. The Catch
    ''' returns the input unchanged with "C".
    ''' </summary>
    Friend Function Convert_C_to_F(ByVal C As Double, ByRef ScaleText As String) As Double
        Dim G As Double

        Try
            G = 1.8 * C
            G += 32
            ScaleText = "F"
        Catch ex As Exception
            G = C
            ScaleText = "C"
        End Try

        Return G
    End Function

    ''' <summary>
    ''' Returns the cached name and no-log flag for a HomeSeer reference, fetching them from hs on
    ''' the first request. Later calls return the stored record, so HomeSeer changes are not picked
    ''' up for references already cached. A reference below 1 returns Nothing.
    ''' </summary>
    Friend Function GetHash(ByVal dvRef As Integer) As clsHSDeviceState
        Dim Rec As clsHSDeviceState
        ' The synchronized wrapper and its backing table are created together on first use.
        If HSDevState_Sync Is Nothing Then
            HSDevState_Sync = New Hashtable
            HSDevState = Hashtable.Synchronized(HSDevState_Sync)
        End If

        If dvRef < 1 Then Return Nothing
        Rec = Nothing

        If Not HSDevState.ContainsKey(dvRef) Then
            Rec = New clsHSDeviceState

            Try
                ' A failed lookup stores a placeholder name, so the failure is cached for that
                ' reference as well.
                Rec.Name = hs.DeviceName(dvRef)
            Catch ex As Exception
                Rec.Name = "(Error getting device name, Ref=" & dvRef.ToString & ")"
            End Try

            ' If DeviceNoLog throws, OKToLog keeps the value a new clsHSDeviceState starts with.
            Try
                Rec.OKToLog = Not hs.DeviceNoLog(dvRef)
            Catch ex As Exception

            End Try

            SyncLock HSDevState.SyncRoot
                HSDevState(dvRef) = Rec
            End SyncLock

            Return Rec
        End If

        Return HSDevState(dvRef)
    End Function

    ''' <summary>
    ''' The overloads return readable placeholder text instead of throwing when the device or hs is
    ''' missing.
    ''' </summary>
    Friend Function DeviceName(ByRef zd As clsZWaveDevice) As String
        If zd Is Nothing Then Return "(ZW Device is NOTHING)"
        Return DeviceName(zd.dvRef)
    End Function

    Friend Function DeviceName(ByVal ref As Integer) As String
        If ref < 1 Then Return "(Invalid Ref)"
        If hs Is Nothing Then Return "(No HomeSeer, Ref=" & ref.ToString & ")"

        Try
            ' For a reference GetHash cannot resolve, .Name throws on Nothing and the Catch
            ' supplies the placeholder.
            Return GetHash(ref).Name
        Catch ex As Exception
            Return "(HomeSeer Error, Ref=" & ref.ToString & ")"
        End Try
    End Function

    ''' <summary>
    ''' Without hs, or when the lookup fails, the name comes from DeviceNameNoHomeSeer.
    ''' </summary>
    Friend Function DeviceName(ByRef dv As DeviceClass) As String
        If dv Is Nothing Then Return "(Invalid Ref)"
        If hs Is Nothing Then Return DeviceNameNoHomeSeer(dv)

        Try
            Return GetHash(dv.Ref(Nothing)).Name
        Catch ex As Exception
            Return DeviceNameNoHomeSeer(dv)
        End Try
    End Function

    ''' <summary>
    ''' Unknown devices and failed lookups give True, so messages are written when the flag cannot
    ''' be read. A dvRef below 1 makes GetHash return Nothing, and the Catch turns that into True.
    ''' </summary>
    Friend Function OKToLog(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return True

        Try
            Return GetHash(zd.dvRef).OKToLog
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' A reference below 1 returns True without touching the cache.
    ''' </summary>
    Friend Function OKToLog(ByRef zdRef As Integer) As Boolean
        If zdRef < 1 Then Return True

        Try
            Return GetHash(zdRef).OKToLog
        Catch ex As Exception
            Return True
        End Try
    End Function
End Module
End Namespace
