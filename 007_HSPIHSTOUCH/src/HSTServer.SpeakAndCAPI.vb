' Pushes broadcast text and synthesized speech to connected touch clients, and serves
' voice-recognition and device-control requests that clients send in. Broadcast and Speak walk the
' shared ClientTable under its SyncRoot lock, skip connections flagged ReadyToRemove, and send
' framed text ending in vbStx either to every client or to the one whose name matches. The command
' handlers split the pipe-separated parms of a Command_Data and check the fields in order. They
' answer the sender with ReplySuccess or with a numbered error prefixed by the request id.
' CAPIHandleStatus maps a textual or numeric command onto one of the device's CAPI controls, using
' the GetTheOneIWant overloads and the min/max helpers, and passes that control to
' hs.CAPIControlHandler.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Collections
Imports System.Text
Imports System.Web
Imports System.Net.Sockets

Imports HomeSeerAPI
Imports Scheduler
Imports System.Math

Partial Class HSTServer

    ''' <summary>
    ''' Sends "BROADCAST|message|duration" ending in vbStx. An empty or Nothing destination reaches
    ''' every live client; otherwise only clients whose trimmed name matches it, ignoring case,
    ''' receive it. Returns False for a missing message or duration, and also as soon as any send
    ''' throws, which leaves the rest of the table unsent. Returns True even when no client matched
    ''' the destination.
    ''' </summary>
    Friend Function Broadcast(ByVal strMessage As String, ByVal strDuration As String, ByVal strDestination As String) As Boolean

        If strDestination Is Nothing Then
            strDestination = ""
        End If

        If strMessage Is Nothing Then
            Return False
        End If

        If strMessage = "" Then
            Return False
        End If

        If strDuration Is Nothing Then
            Return False
        End If

        ' A blank duration is sent as "0", so a call with "  " yields "BROADCAST|Hello|0".
        If strDuration.Trim = "" Then
            strDuration = "0"
        End If

        ' Holding SyncRoot keeps other code that locks it from changing the table while it is
        ' enumerated; the Return inside the loop still releases the lock.
        SyncLock ClientTable.SyncRoot
            Dim c As ClientConnection
            Dim de As DictionaryEntry

            For Each de In ClientTable

                ' With Option Strict Off the Object value is cast implicitly to ClientConnection;
                ' a value of another type would throw here.
                c = de.Value

                If Not c Is Nothing Then

                    ' Connections flagged ReadyToRemove are skipped, so nothing is written to
                    ' clients that are being torn down.
                    If c.ReadyToRemove = False Then

                        Try
                            If strDestination.Trim() = "" Then
                                c.SendData("BROADCAST|" & strMessage & "|" & strDuration & Constants.vbStx)
                            Else
                                If strDestination.ToLower.Trim() = c.Name.ToLower().Trim Then
                                    c.SendData("BROADCAST|" & strMessage & "|" & strDuration & Constants.vbStx)
                                End If
                            End If
                        Catch e As Exception
                            hs.WriteLog("HSTouch Server Error", "Sending broadcast to " & strDestination & ", exception on " & c.Name & ", :" & e.Message)
                            Return False
                        End Try
                    End If


                End If
            Next
        End SyncLock

        Return True

    End Function

    ''' <summary>
    ''' Turns text into audio, or takes a ready file given as "FILE:path", and sends it
    ''' Base64-encoded in a "PLAYWAV|" message to every live client or to the one named by
    ''' strDestination. Reading the file and sending share the outer Try, so unexpected errors are
    ''' logged and the function still returns True; only a failed send inside the loop returns False
    ''' early.
    ''' </summary>
    Friend Function Speak(ByVal txt As String, ByVal strDestination As String)

        If strDestination Is Nothing Then
            strDestination = ""
        End If

        Try

            Dim c As ClientConnection
            Dim de As DictionaryEntry
            Dim file As String
            Dim pData() As Byte

            If txt.StartsWith("FILE:") Then
                ' Replace removes every "FILE:" occurrence, leaving the path after the prefix,
                ' e.g. "FILE:C:\a.wav" becomes "C:\a.wav".
                file = txt.Replace("FILE:", "")
            Else

                ' Generated speech goes into one of 40 rotating names built from the shared fnum
                ' counter, e.g. fnum 7 gives "7speak_temp.wav" in the wave_files folder.
                file = hs.GetAppPath & "\wave_files\speak_temp.wav"
                file = file.Replace("speak", fnum.ToString & "speak")

                file = FixPath(file)

                ' fnum is incremented after use, so names cycle 0 through 39; after 39 it wraps to
                ' 0 and a later call writes over the oldest temp file.
                fnum += 1
                If fnum = 40 Then
                    fnum = 0
                End If


                ' The file must be on disk before the existence checks below, because its bytes
                ' are read straight after.
                SpeakToFileLocal(txt, file, 0, "")
            End If

            ' An .mp3 with the same base name is preferred when it exists; otherwise the path goes
            ' back to the .wav. FILE: paths are treated the same way.
            file = file.Replace(".wav", ".mp3")

            If Not IO.File.Exists(file) Then
                file = file.Replace(".mp3", ".wav")
            End If

            If IO.File.Exists(file) Then
                pData = My.Computer.FileSystem.ReadAllBytes(file)

                ' An empty file sends nothing, and the function still returns True.
                If pData.Length > 0 Then

                    SyncLock ClientTable.SyncRoot

                        For Each de In ClientTable

                            c = de.Value

                            If Not c Is Nothing Then

                                If c.ReadyToRemove = False Then

                                    Dim m As String

                                    ' These clients get only the .wav, read again for each
                                    ' client, even when pData came from the .mp3.
                                    If (c.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Or c.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_PPC) Then
                                        ' When only the .mp3 exists, these clients receive nothing
                                        ' and the loop moves on to the next client.
                                        If Not IO.File.Exists(file.Replace(".mp3", ".wav")) Then Continue For
                                        '.NET compact framework sound player can not play .mp3 files, so we must
                                        'intercept the request here if the client is .net compact framework
                                        m = "PLAYWAV|" & System.Convert.ToBase64String(My.Computer.FileSystem.ReadAllBytes(file.Replace(".mp3", ".wav"))) & vbStx
                                    Else
                                        ' Other clients get pData as it was read, whether it came
                                        ' from the .mp3 or the .wav, still tagged PLAYWAV.
                                        m = "PLAYWAV|" & System.Convert.ToBase64String(pData) & vbStx
                                    End If

                                    Try
                                        If strDestination.Trim = "" Then
                                            ' The logged size is the length of the encoded message
                                            ' string, about four thirds of the file size plus the
                                            ' header, not the file's byte count.
                                            WriteDebug("Sending TTS to client " & c.Name & " Size=" & m.Length.ToString)
                                            c.SendData(m)
                                        Else
                                            ' Destination matching is the same trimmed,
                                            ' case-insensitive name comparison that Broadcast
                                            ' uses.
                                            If strDestination.ToLower.Trim() = c.Name.ToLower().Trim Then
                                                WriteDebug("Sending TTS to client " & c.Name & " Size=" & m.Length.ToString)
                                                c.SendData(m)
                                            End If
                                        End If

                                    Catch e As Exception

                                        hs.WriteLog("HSTouch Server Error", "Speaking to " & strDestination & ", exception on " & c.Name & ", :" & e.Message)
                                        Return False
                                    End Try

                                End If

                            End If

                        Next

                    End SyncLock

                End If
            End If

        Catch e As Exception

            ' The stack trace is appended so the failing step can be found from the log alone.
            hs.WriteLog("Error", "In Speak: " & e.Message & "->" & e.StackTrace)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds a SortedList of live client names keyed by the name plus the shared client_tag
    ''' counter. Two clients both named "Kitchen" with tags 5 and 6 get the keys "Kitchen5" and
    ''' "Kitchen6", so Add never meets a duplicate key. The list is ordered by these string keys.
    ''' </summary>
    Friend Function ClientList(ByVal ExcludeDesigner As Boolean) As SortedList

        Dim data As New SortedList

        SyncLock ClientTable.SyncRoot


            Dim c As ClientConnection
            Dim de As DictionaryEntry

            ' An empty table returns the empty list at once; a Return inside SyncLock still
            ' releases the lock.
            If ClientTable.Count = 0 Then Return data

            For Each de In ClientTable

                c = de.Value

                If c.ReadyToRemove = False Then
                    ' With ExcludeDesigner, designer clients and clients with an empty name are
                    ' left out; without it, every live client is listed, unnamed ones included.
                    If ExcludeDesigner Then
                        If (c.Client_Type <> ClientConnection.Client_Types.Client_Type_HST_Designer) Then
                            If c.Name <> "" Then
                                data.Add(c.Name & client_tag.ToString, c.Name)
                            End If
                        End If
                    Else
                        data.Add(c.Name & client_tag.ToString, c.Name)
                    End If
                    ' client_tag advances for every live client, excluded ones too, and keeps
                    ' growing across calls, so the same client gets a different key on each call.
                    client_tag += 1
                End If

            Next
        End SyncLock


        Return data

    End Function


    ''' <summary>
    ''' Handles a phrase recognized on the device. The first pipe field is the phrase, which goes to
    ''' the sender's Speaker object along with a location taken from the sender's name. Errors are
    ''' only written to the console, and the sender always gets ReplySuccess.
    ''' </summary>
    Protected Sub RecognitionPhrase(ByVal Command_Args As Command_Data)
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Not Command_Args.dataArray Is Nothing Then
            Try
                Console.WriteLine("Recognized phrase from device: " & Command_Args.dataArray(0))
                ' Without a Speaker object the phrase is ignored, yet success is still replied.
                If Not Command_Args.sender.Speaker Is Nothing Then
                    Dim location As String = ""
                    ' The location is the text after the first colon, e.g. a client named
                    ' "Tablet:Kitchen" yields "Kitchen"; a name without a colon gives an empty
                    ' location.
                    If Command_Args.sender.Name.Contains(":") Then
                        location = Command_Args.sender.Name.Substring(Command_Args.sender.Name.IndexOf(":") + 1)
                    End If
                    Command_Args.sender.Speaker.Recognize(Command_Args.dataArray(0), location)
                End If
            Catch ex As Exception
                Console.WriteLine("Error processing voice recognition phrase: " & ex.Message)
            End Try
        End If

        ReplySuccess(Command_Args)

    End Sub
    ''' <summary>
    ''' Checks a "ref|button|data" request and rejects it with a numbered error at the first failing
    ''' check. When all three fields pass, it only logs that the request is not supported and
    ''' replies with success.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleButton(ByVal Command_Args As Command_Data)
        Dim sCommand As String = ""
        Dim sRetVal As String = ""

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Not Command_Args.dataArray Is Nothing Then
            ' UBound below 2 means fewer than three pipe fields, so indexes 0 to 2 are certain to
            ' exist once this check passes.
            If UBound(Command_Args.dataArray) < 2 Then
                hs.WriteLog("HSTouch Server Error", "(1) CAPIHandleButton was not provided with a complete set of parameters.")
                ' Error replies take the form "id|(n) text" plus vbStx, so the client can match
                ' each error to its request.
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleButton was not provided with a complete set of parameters." & Constants.vbStx)
                Return
            End If
        Else
            hs.WriteLog("HSTouch Server Error", "(2) CAPIHandleButton was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleButton was not provided with a complete set of parameters." & Constants.vbStx)
            Return
        End If

        ' Val reads only the leading number: "12abc" gives 12, while "abc" or "" gives 0, which
        ' the check below rejects.
        Dim dvRef As Integer = Val(Command_Args.dataArray(0).Trim)
        If dvRef < 1 Then
            hs.WriteLog("HSTouch Server Error", "(3) CAPIHandleButton was passed an invalid device reference Command_Args.id.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleButton was passed an invalid device reference Command_Args.id." & Constants.vbStx)
            Return
        End If

        sCommand = Command_Args.dataArray(1)
        If sCommand Is Nothing Then sCommand = ""
        If sCommand.Trim = "" Then
            hs.WriteLog("HSTouch Server Error", "(4) CAPIHandleButton was passed an invalid button name.")
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleButton was passed an invalid button name." & Constants.vbStx)
            Return
        End If

        sRetVal = Command_Args.dataArray(2)
        If sRetVal Is Nothing Then sRetVal = ""
        If sRetVal.Trim = "" Then
            hs.WriteLog("HSTouch Server Error", "(5) CAPIHandleButton was passed invalid button data.")
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleButton was passed invalid button data." & Constants.vbStx)
            Return
        End If

        ' sError stays empty unless the logging call throws, so the (6) error path is reached only
        ' on such an exception.
        Dim sError As String = ""
        Try

            hs.WriteLog("HSTouch Server", "capihandlebutton requested, currently not supported.")

        Catch ex As Exception
            sError = ex.Message
        End Try
        If sError Is Nothing Then sError = ""
        If sError.Trim <> "" Then
            hs.WriteLog("HSTouch Server Error", "(6) CAPIHandleButton failed with reason: " & sError)
            Command_Args.sender.SendData(Command_Args.id & "|(6) CAPIHandleButton failed with reason: " & sError & Constants.vbStx)
            Return
        End If

        ReplySuccess(Command_Args)

    End Sub

    ''' <summary>
    ''' Handles "ref|command|value" requests that set a device through its CAPI controls. Named
    ''' commands ("9000", "dimab", "on", "off", "toggleonoff") pick a control by its use, label or
    ''' value. Any command left unhandled is read as a number and matched against control ranges and
    ''' values. An exception anywhere becomes error (5); otherwise success is replied unless the
    ''' request came as COMMAND_NOACK.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleStatus(ByVal Command_Args As Command_Data)
        Dim iValue As Integer = 0

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Not Command_Args.dataArray Is Nothing Then
            If UBound(Command_Args.dataArray) < 2 Then
                hs.WriteLog("HSTouch Server Error", "(1) CAPIHandleStatus was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleStatus was not provided with a complete set of parameters." & Constants.vbStx)
                Return
            End If
        Else
            hs.WriteLog("HSTouch Server Error", "(2) CAPIHandleStatus was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleStatus was not provided with a complete set of parameters." & Constants.vbStx)
            Return
        End If
        Dim dvRef As Integer = Val(Command_Args.dataArray(0).Trim)
        If dvRef < 1 Then
            hs.WriteLog("HSTouch Server Error", "(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id." & Constants.vbStx)
            Return
        End If
        ' The command is stored back into Command_Args.cmd, which the fallback after the Select
        ' converts to a number.
        Command_Args.cmd = Command_Args.dataArray(1)
        If Command_Args.cmd Is Nothing Then Command_Args.cmd = ""
        If Command_Args.cmd.Trim = "" Then
            hs.WriteLog("HSTouch Server Error", "(4) CAPIHandleStatus was passed an invalid command.")
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleStatus was passed an invalid command." & Constants.vbStx)
            Return
        End If

        Try
            ' Val returns a Double, which Option Strict Off rounds into the Integer, e.g. "42.6"
            ' becomes 43; a non-numeric value gives 0.
            iValue = Val(Command_Args.dataArray(2).Trim)
        Catch ex As Exception
            iValue = 0
        End Try

        Dim sError As String = ""
        Try
            Dim ccobject As HomeSeerAPI.CAPI.CAPIControl = Nothing
            Dim ccobjects() As HomeSeerAPI.CAPI.CAPIControl
            ' Every search below walks this array in the order CAPIGetControl returns it, and the
            ' first match wins.
            ccobjects = hs.CAPIGetControl(dvRef)
            WriteDebug("CAPIHandleStatus, command:" & Command_Args.cmd.ToLower)
            Dim controlDone As Boolean
            Select Case Command_Args.cmd.ToLower
                ' Finds the first control whose exact ControlValue equals the current device
                ' value; ranges are not checked here. If that control is On or Dim, the first Off
                ' control is fired; if it is Off, the first On control is fired.
                Case "9000" 'toggle
                    Dim val As Double = hs.DeviceValue(dvRef)


                    For Each ccobject In ccobjects
                        If ccobject Is Nothing Then Continue For
                        If ccobject.ControlValue = val Then
                            If (ccobject.ControlUse = ePairControlUse._On) Or (ccobject.ControlUse = ePairControlUse._Dim) Then
                                For Each oneccobject In ccobjects
                                    If oneccobject IsNot Nothing AndAlso oneccobject.ControlUse = ePairControlUse._Off Then
                                        Dim res As HomeSeerAPI.CAPI.CAPIControlResponse = hs.CAPIControlHandler(oneccobject)
                                        If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        controlDone = True
                                        Exit For
                                    End If
                                Next

                            ElseIf ccobject.ControlUse = ePairControlUse._Off Then

                                For Each oneccobject In ccobjects
                                    If oneccobject IsNot Nothing AndAlso oneccobject.ControlUse = ePairControlUse._On Then
                                        Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(oneccobject)
                                        If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        controlDone = True
                                        Exit For
                                    End If
                                Next

                            End If
                            ' If no control was fired by its use, the matched control's label
                            ' decides instead: "on" fires the first control labelled "off" and the
                            ' other way round, ignoring case. A fire by label leaves controlDone
                            ' False, so the numeric fallback after the Select still runs with the
                            ' value 9000.
                            If controlDone = True OrElse ccobject.Label Is Nothing Then Exit For
                            If ccobject.Label.ToLower = "on" Then
                                For Each oneccobject In ccobjects
                                    If oneccobject IsNot Nothing AndAlso oneccobject.Label IsNot Nothing AndAlso oneccobject.Label.ToLower = "off" Then
                                        Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(oneccobject)
                                        If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        Exit For
                                    End If
                                Next
                            ElseIf ccobject.Label.ToLower = "off" Then
                                For Each oneccobject In ccobjects
                                    If oneccobject IsNot Nothing AndAlso oneccobject.Label IsNot Nothing AndAlso oneccobject.Label.ToLower = "on" Then
                                        Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(oneccobject)
                                        If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then hs.WriteLog("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Only the first control matching the current value is considered; the
                            ' loop ends here whether or not anything was fired.
                            Exit For
                        End If
                    Next

                ' Sets a dim level. If the device has a Dim control, GetTheOneIWant returns it
                ' with ControlValue set to iValue. A level at or below the minimum switches to the
                ' Off control, and one at or above the maximum switches to the On control; with
                ' limits 0 and 99, a request of 99 sends On and 0 sends Off.
                Case "dimab"
                    Dim sMin As Integer = GetMinDimValue(dvRef)
                    Dim sMax As Integer = GetMaxDimValue(dvRef)
                    ccobject = GetTheOneIWant(dvRef, ePairControlUse._Dim, iValue)
                    ' Without a Dim control the level is clamped to [min, max], and the control
                    ' whose range or value covers it is used. For controls Off=0 and On=100, a
                    ' request of 150 becomes 100 and selects On.
                    If ccobject Is Nothing Then
                        If iValue > sMax Then iValue = sMax
                        If iValue < sMin Then iValue = sMin
                        ccobject = GetTheOneIWant(dvRef, iValue)
                        Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                        If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                        controlDone = True
                    Else
                        If ccobject.ControlValue <= sMin Then
                            ' they want off
                            ccobject = GetTheOneIWant(dvRef, ePairControlUse._Off, iValue)
                        ElseIf ccobject.ControlValue >= sMax Then
                            ' they want on
                            ccobject = GetTheOneIWant(dvRef, ePairControlUse._On, iValue)
                        End If
                        Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                        If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                        controlDone = True
                    End If


                ' Fires the first control whose use is On. If there is none, it uses the control
                ' matching the maximum value from GetMaxDimValue.
                Case "on"

                    If Not ccobjects Is Nothing Then
                        For Each ccobject In ccobjects
                            If Not ccobject Is Nothing Then
                                If ccobject.ControlUse = ePairControlUse._On Then
                                    controlDone = True
                                    Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                                    If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                    End If
                                    Exit For
                                End If
                            End If
                        Next
                        If controlDone = False Then
                            ' For an on/off device with values 0 and 100, GetMaxDimValue gives
                            ' 100, so the control with value 100 is fired.
                            Dim sMax As Integer = GetMaxDimValue(dvRef)
                            ccobject = GetTheOneIWant(dvRef, sMax)
                            If Not ccobject Is Nothing Then
                                controlDone = True
                                Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                                If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                    hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                            End If
                        End If
                    End If


                ' Mirrors "on": the first Off control, or else the control matching the minimum
                ' value from GetMinDimValue.
                Case "off"

                    If Not ccobjects Is Nothing Then
                        For Each ccobject In ccobjects
                            If Not ccobject Is Nothing Then
                                If ccobject.ControlUse = ePairControlUse._Off Then
                                    controlDone = True
                                    Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                                    If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                    End If
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If controlDone = False Then
                        Dim sMax As Integer = GetMinDimValue(dvRef)
                        ccobject = GetTheOneIWant(dvRef, sMax)
                        If Not ccobject Is Nothing Then
                            controlDone = True
                            Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                            If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                            End If
                        End If
                    End If
                ' Reads the current device value and finds the control covering it; unlike "9000",
                ' ranges count here. It then fires the opposite control: Off for an On or Dim
                ' match, On for an Off match.
                Case "toggleonoff"
                    iValue = hs.DeviceValue(dvRef)
                    WriteDebug("Current value & " & iValue.ToString)

                    ccobject = GetTheOneIWant(dvRef, iValue) 'returns whatever item has this dim value

                    If Not ccobject Is Nothing Then
                        WriteDebug("found ccobj for dimval, controluse:" & ccobject.ControlUse.ToString)

                        If ccobject.ControlUse = ePairControlUse._On Or ccobject.ControlUse = ePairControlUse._Dim Then
                            ccobject = GetTheOneIWant(dvRef, ePairControlUse._Off, iValue)
                            WriteDebug("got ccobj for _On or _Dim")
                        ElseIf ccobject.ControlUse = ePairControlUse._Off Then
                            ccobject = GetTheOneIWant(dvRef, ePairControlUse._On, iValue)
                            WriteDebug("got ccobj for _Off")
                        End If

                        If Not ccobject Is Nothing Then
                            Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                            If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                            End If
                        End If
                    End If
                    ' controlDone is set even when no control was found or fired, so the numeric
                    ' fallback never runs for this command.
                    controlDone = True

            End Select
            ' Fallback for commands no case handled, including plain numbers such as "50". It
            ' fires the first control whose inclusive range holds that number, or whose exact
            ' ControlValue equals it. A non-numeric command that reaches this loop with a non-null
            ' control makes Convert.ToInt32 throw, which is reported as error (5).
            If controlDone = False Then
                If ccobjects Is Nothing = False Then
                    For Each ccobject In ccobjects
                        If ccobject Is Nothing Then Continue For
                        Dim iCommand As Integer = Convert.ToInt32(Command_Args.cmd)
                        If ccobject.Range IsNot Nothing Then
                            ' The number matched here comes from the command text, not from the
                            ' value field held in iValue.
                            If (iCommand >= ccobject.Range.RangeStart And iCommand <= ccobject.Range.RangeEnd) Then
                                controlDone = True
                                Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                                If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                    hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                                Exit For
                            Else
                                Continue For
                            End If
                        Else
                            If ccobject.ControlValue = iCommand Then
                                controlDone = True
                                Dim res As CAPI.CAPIControlResponse = hs.CAPIControlHandler(ccobject)
                                If res <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                    hs.WriteLog("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                                Exit For
                            Else
                                Continue For
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            sError = ex.Message
        End Try
        If sError Is Nothing Then sError = ""
        ' Any exception caught above is reported to the sender with the request id, even for NOACK
        ' requests, and no success reply follows.
        If sError.Trim <> "" Then
            hs.WriteLog("HSTouch Server Error", "(5) CAPIHandleStatus failed with reason: " & sError)
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleStatus failed with reason: " & sError & Constants.vbStx)
            Return
        End If

        If Command_Args.cmd_type.Trim.ToUpper = "COMMAND_NOACK" Then
            'Do not reply to status updates in NOACK mode.
        Else

            ReplySuccess(Command_Args)
        End If

    End Sub

#Region "CAPI Handling"
    ''' <summary>
    ''' Returns the first non-null control of the device whose inclusive range contains Value. A
    ''' control without a range matches only when its ControlValue equals Value exactly. Returns
    ''' Nothing when none match. With controls Off=0, Dim range 1–99 and On=100, a Value of 50
    ''' returns the Dim control and 100 returns On.
    ''' </summary>
    Private Function GetTheOneIWant(ByVal dvRef As Integer, ByVal Value As Double) As HomeSeerAPI.CAPI.CAPIControl

        Dim ccobject As HomeSeerAPI.CAPI.CAPIControl
        Dim ccobjects() As HomeSeerAPI.CAPI.CAPIControl = Nothing
        ccobjects = hs.CAPIGetControl(dvRef)

        For Each ccobject In ccobjects
            If ccobject Is Nothing Then Continue For
            If ccobject.Range IsNot Nothing Then
                If (Value >= ccobject.Range.RangeStart And Value <= ccobject.Range.RangeEnd) Then
                    Return ccobject
                Else
                    Continue For
                End If
            Else
                If ccobject.ControlValue = Value Then
                    Return ccobject
                Else
                    Continue For
                End If
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Returns the first non-null control whose ControlUse equals Which, or Nothing. For a Dim
    ''' control it first writes DimValue into ControlValue, so the handler is asked for that level.
    ''' DimValue is 0 when omitted.
    ''' </summary>
    Private Function GetTheOneIWant(ByVal dvRef As Integer, ByVal Which As HomeSeerAPI.ePairControlUse, Optional ByVal DimValue As Double = 0) As HomeSeerAPI.CAPI.CAPIControl

        Dim ccobject As HomeSeerAPI.CAPI.CAPIControl
        Dim ccobjects() As HomeSeerAPI.CAPI.CAPIControl = Nothing
        ccobjects = hs.CAPIGetControl(dvRef)
        For Each ccobject In ccobjects
            If ccobject Is Nothing Then Continue For
            If ccobject.ControlUse = Which Then
                If Which = ePairControlUse._Dim Then
                    ccobject.ControlValue = DimValue
                    Return ccobject
                Else
                    Return ccobject
                End If
            Else
                Continue For
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Returns the smallest ControlValue among Dim controls when the device has any, otherwise the
    ''' smallest among its other controls; ranges are not consulted. With Dim controls at 1 and 5
    ''' and Off at 0, the result is 1, because Dim controls take precedence. A device with no
    ''' non-null controls returns the starting value 999999999.
    ''' </summary>
    Private Function GetMinDimValue(ByVal dvRef As Integer) As Integer

        Dim min As Integer
        Dim minoff As Integer
        Dim ccobjects() As HomeSeerAPI.CAPI.CAPIControl = Nothing
        min = 999999999
        minoff = 999999999
        ccobjects = hs.CAPIGetControl(dvRef)
        Dim bDimmer As Boolean
        For Each ccobject In ccobjects
            If ccobject Is Nothing Then Continue For
            If ccobject.ControlUse = ePairControlUse._Dim Then
                bDimmer = True
                If ccobject.ControlValue < min Then
                    min = ccobject.ControlValue
                End If
            Else
                If ccobject.ControlValue < minoff Then
                    minoff = ccobject.ControlValue
                End If
            End If
        Next
        If bDimmer = True Then
            Return min
        Else
            Return minoff
        End If

    End Function
    ''' <summary>
    ''' Returns the largest Dim level when the device has Dim controls, otherwise the largest
    ''' ControlValue among its other controls, and 0 when there are none. A Dim control with a range
    ''' contributes its RangeEnd by plain assignment, not by comparison. So the last ranged Dim
    ''' control in the list sets the result, unless a later unranged Dim control has a larger value.
    ''' </summary>
    Private Function GetMaxDimValue(ByVal dvRef As Integer) As Integer

        Dim max As Integer
        Dim maxon As Integer
        Dim ccobjects() As HomeSeerAPI.CAPI.CAPIControl = Nothing
        max = 0
        maxon = 0
        ccobjects = hs.CAPIGetControl(dvRef)
        Dim bDimmer As Boolean
        For Each ccobject In ccobjects
            If ccobject Is Nothing Then Continue For
            If ccobject.ControlUse = ePairControlUse._Dim Then
                bDimmer = True
                If ccobject.Range IsNot Nothing Then
                    max = ccobject.Range.RangeEnd
                Else
                    If ccobject.ControlValue > max Then
                        max = ccobject.ControlValue
                    End If
                End If
            Else
                If ccobject.ControlValue > maxon Then
                    maxon = ccobject.ControlValue
                End If
            End If
        Next
        If bDimmer = True Then
            Return max
        Else
            Return maxon
        End If
    End Function
#End Region


End Class
