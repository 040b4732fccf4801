Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Web
Imports System.Net.Sockets
Imports System.Drawing.Imaging
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.Scs.Server
Imports HomeSeerAPI
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Scheduler
Imports System.Net.Security

Partial Friend Class HSTServer


    ''' <summary>
    ''' Relays a text message to one named client or, when field 5 is "BROADCAST", to every live
    ''' client. Fields 3 and 4 form the payload. The requester then gets "ok" or "error", framed by
    ''' its request id.
    ''' </summary>
    Protected Sub OtherCommand_SendMessage(ByVal Command_Args As Command_Data)
        Try

            WriteDebug(Command_Args.dataArray(3))
            WriteDebug(Command_Args.dataArray(4))


            WriteDebug("Got SendMessage request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))

            Dim ToSocket As ClientConnection
            Dim ClientEntry As DictionaryEntry
            Dim CommandLine As String
            Dim Found As Boolean
            Dim Failed As Boolean

            ' Holding ClientTable.SyncRoot keeps the table from changing while it is enumerated,
            ' and all sends happen inside the lock.
            SyncLock ClientTable.SyncRoot
                For Each ClientEntry In ClientTable
                    ToSocket = ClientEntry.Value
                    ' A client qualifies only if it is not flagged for removal and is still
                    ' connected. Either a name match or the BROADCAST target then selects it.
                    If Not ToSocket.ReadyToRemove And ToSocket.Connected = True And (ToSocket.Name = Command_Args.dataArray(5) Or Command_Args.dataArray(5) = "BROADCAST") Then
                        Found = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        ' Outgoing frame: for example, field 3 "Title" and field 4 "Body" give
                        ' "BROADCAST|Title|Body|" followed by the vbStx terminator.
                        CommandLine = "BROADCAST|" & Command_Args.dataArray(3) & "|" & Command_Args.dataArray(4) & "|"
                        WriteDebug("Sending message to client...")
                        ' One failed send marks the whole request as failed, but the loop still
                        ' goes on to the remaining broadcast targets.
                        If ToSocket.SendData(CommandLine & vbStx) = False Then
                            Failed = True
                        End If
                        ' For a named target the first live match ends the search, so when names
                        ' are duplicated only the first entry found receives the message.
                        If Command_Args.dataArray(5) <> "BROADCAST" Then Exit For
                    End If
                Next
            End SyncLock
            ' An error reply is sent when no client matched or any send failed, so a broadcast
            ' with no live clients also returns error.
            If Not Found = True Or Failed Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
            Else
                WriteDebug("Sending ok to client.")
                Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
            End If
        Catch ex As Exception
            WriteDebug("ERROR: Exception in OtherCommand_SendMessage  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the request line to the client named in field 4, not field 5 as in SendMessage. The
    ''' requester is answered from inside the loop once the send result is known.
    ''' </summary>
    Protected Sub OtherCommand_SendFile(ByVal Command_Args As Command_Data)
        Try
            WriteDebug("Got SendFile request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))

            Dim ToSocket As ClientConnection
            Dim ClientEntry As DictionaryEntry
            Dim CommandLine As String
            Dim Found As Boolean

            SyncLock ClientTable.SyncRoot
                For Each ClientEntry In ClientTable
                    ToSocket = ClientEntry.Value
                    If Not ToSocket.ReadyToRemove And ToSocket.Connected = True And ToSocket.Name = Command_Args.dataArray(4) Then
                        Found = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        ' Fields 0 and 1 were blanked above, so the joined line starts with "||".
                        ' Substring(2) strips those two separators: {"a","b","c","d"} joins to
                        ' "||c|d" and is sent as "c|d".
                        CommandLine = Join(Command_Args.dataArray, "|")
                        WriteDebug("Sending data to client...")
                        If ToSocket.SendData(CommandLine.Substring(2) & vbStx) = False Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
                        Else
                            WriteDebug("Sending ok to client.")
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
                        End If
                        Exit For
                    End If
                Next
            End SyncLock
            ' An error is sent here only when no live client had the name; a matched client
            ' already got its ok or error reply inside the loop.
            If Not Found = True Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
            End If
            WriteDebug("Done sending data to client")
        Catch ex As Exception
            WriteDebug("ERROR: Exception in OtherCommand_SendFile  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & vbStx)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a roster of live clients and returns it in one reply. Records are separated by vbCr,
    ''' and each record's fields (name, IP, type, version, platform) are separated by Chr(3).
    ''' </summary>
    Protected Sub OtherCommand_Clients(ByVal Command_Args As Command_Data)
        Try
            Dim strClients As String
            Dim ClientEntry As DictionaryEntry
            Dim s As ClientConnection


            strClients = ""
            SyncLock (ClientTable.SyncRoot)
                For Each ClientEntry In ClientTable
                    s = ClientEntry.Value

                    WriteDebug("FOUND" & s.Name & ":" & s.RemoteIPAddress.ToString)
                    'Only add clients that are actually connected, otherwise we will have a ton of disconnected clients in the list
                    If Not s.ReadyToRemove And s.Connected = True Then
                        WriteDebug(s.Name & ":" & s.RemoteIPAddress.ToString & " is connected, adding to the list")
                        ' The first record has no leading vbCr, so separators appear only between
                        ' records. With no live clients the reply is just the id followed by "|".
                        If strClients = "" Then
                            strClients = s.Name & Chr(3) & s.RemoteIPAddress.ToString & Chr(3) & s.Client_Type & Chr(3) & s.Client_Version & Chr(3) & s.Client_Platform
                        Else
                            strClients = strClients & vbCr & s.Name & Chr(3) & s.RemoteIPAddress.ToString & Chr(3) & s.Client_Type & Chr(3) & s.Client_Version & Chr(3) & s.Client_Platform
                        End If
                    Else
                        WriteDebug(s.Name & ":" & s.RemoteIPAddress.ToString & " is NOT connected, not adding to the list")
                    End If
                Next
            End SyncLock

            Command_Args.sender.SendData(Command_Args.id & "|" & strClients & vbStx)
        Catch ex As Exception
            ' On an exception no reply is sent to the requester; only a log entry is written.
            hs.WriteLog("HSTouch Server ERROR", "Exception in Clients line  : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Plain-text login: parms hold "user::password", which is checked against HomeSeer's web
    ''' users. Accounts with invalid or guest rights are refused even when the password is correct.
    ''' </summary>
    Protected Sub OtherCommand_Authenticate(ByVal Command_Args As Command_Data)
        WriteDebug("Got data from " & Command_Args.sender.Name & " : (AUTHENTICATION MESSAGE)")
        'Cleartext login, only support for plugin version
        If Command_Args.parms.Contains("::") = False Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & vbStx)
        Else
            ' Splitting on "::" puts the user in element 0 and the password in element 1, and both
            ' are trimmed before validation.
            Dim strLogin() As String = Split(Command_Args.parms, "::")
            Dim bValidUser As Boolean = False
            ' Any exception from validation counts as a failed login rather than escaping the
            ' handler.
            Try
                bValidUser = hs.WEBValidateUser(strLogin(0).Trim, strLogin(1).Trim)

            Catch ex As Exception
                bValidUser = False
            End Try

            If Not bValidUser = True Then
                Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & vbStx)
            Else
                Dim CurrentRight As UserRight = UserRight.User_Invalid
                Try
                    CurrentRight = GetUserRight(strLogin(0).Trim)
                Catch ex As Exception
                    CurrentRight = UserRight.User_Invalid
                End Try
                ' The reply differs by reason: "Bad user/pass" for wrong credentials, and "INVALID
                ' LEVEL" when the account's right is User_Invalid, User_Guest or User_Guest_Local.
                If CurrentRight = UserRight.User_Invalid Or CurrentRight = UserRight.User_Guest Or CurrentRight = UserRight.User_Guest_Local Then
                    Command_Args.sender.SendData(Command_Args.id & "|INVALID LEVEL" & vbStx)
                Else
                    ' IsAuthenticated is set before the ok reply goes out, so the flag is already
                    ' in place when the client sees success.
                    Command_Args.sender.IsAuthenticated = True
                    Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
                    ' iPhone and Android clients skip the time push. For any other platform, a
                    ' TIMECHANGE line with the server's current time is passed to
                    ' HST_Server.SendToClients.
                    If Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone Or Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android Then
                    Else
                        'UPDATE THE HS TIME ON THIS CLIENT
                        HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & vbStx)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Follows the same flow as OtherCommand_Authenticate, except that each half of
    ''' "user::password" arrives Base64-encoded and encrypted. Both halves are decrypted with the
    ''' AES helper before validation.
    ''' </summary>
    Protected Sub OtherCommand_AuthenticateENC(ByVal Command_Args As Command_Data)
        'Encrypted Authentication, used for all iOS/non-windows clients
        If Command_Args.parms.Contains("::") = False Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & vbStx)
        Else
            Dim bWasEncrypted As Boolean = False
            Dim strLogin() As String = Split(Command_Args.parms, "::")
            Dim bValidUser As Boolean = False
            Dim aes As AES
            Dim strUserName, strPass As String
            strUserName = ""
            Try
                ' A new AES instance is created for each of the two fields.
                aes = New AES("CIPHER_KEY_PLACEHOLDER")
                strUserName = aes.DecryptFromBase64(strLogin(0))
                aes = New AES("CIPHER_KEY_PLACEHOLDER")
                strPass = aes.DecryptFromBase64(strLogin(1))
                aes = Nothing
                bValidUser = hs.WEBValidateUser(strUserName, strPass)
            Catch ex As Exception
                Console.WriteLine("Error with decryption: " & ex.Message & ex.StackTrace)
                bValidUser = False
            End Try

            If Not bValidUser = True Then
                ' strUserName stays "" if decrypting the name failed, so the log line then shows
                ' an empty name.
                hs.WriteLog("Error", "Client login refused, bad username/pass, username requested was: " & strUserName)
                Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & vbStx)
            Else
                Dim CurrentRight As UserRight = UserRight.User_Invalid
                Try
                    CurrentRight = GetUserRight(strUserName)
                Catch ex As Exception
                    CurrentRight = UserRight.User_Invalid
                End Try
                If CurrentRight = UserRight.User_Invalid Or CurrentRight = UserRight.User_Guest Or CurrentRight = UserRight.User_Guest_Local Then
                    Command_Args.sender.SendData(Command_Args.id & "|INVALID LEVEL" & vbStx)
                Else
                    Command_Args.sender.IsAuthenticated = True
                    Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
                    If Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone Or Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android Then
                    Else
                        'UPDATE THE HS TIME ON THIS CLIENT
                        HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & vbStx)
                    End If
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Sets gDebug from parms through CBool: "True" or "1" gives True, and "False" or "0" gives
    ''' False. A value CBool cannot convert jumps to the Catch, and no reply is sent.
    ''' </summary>
    Protected Sub OtherCommand_DebugHost(ByVal Command_Args As Command_Data)
        Try
            gDebug = CBool(Command_Args.parms)

            WriteDebug("Got DebugHost data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugHost line  : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the same gDebug flag as DebugHost; only the log text differs.
    ''' </summary>
    Protected Sub OtherCommand_DebugComm(ByVal Command_Args As Command_Data)
        Try
            gDebug = CBool(Command_Args.parms)

            WriteDebug("Got DebugComm data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & vbStx)
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replies with the LAN and WAN web addresses separated by Chr(6).
    ''' </summary>
    Protected Sub OtherCommand_GetHSWebSite(ByVal Command_Args As Command_Data)
        Try

            Dim myRet As String

            myRet = "http://" & Mid(hs.LANIP(), 1, InStr(hs.LANIP, "(") - 1).Trim & ":" & hs.WebServerPort & Chr(6) & "http://" & Mid(hs.WANIP(), 1, InStr(hs.WANIP, "(") - 1).Trim & ":" & hs.WebServerPort
            Command_Args.sender.SendData(Command_Args.id & "|" & myRet & vbStx)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Parms carry Chr(3)-separated fields: title, URL, item count, and optionally the current
    ''' directory and current RSS value. The result of GetRSSData is returned after the id.
    ''' </summary>
    Protected Sub OtherCommand_RSSData(ByVal Command_Args As Command_Data)
        Dim sTitle As String = ""
        Dim sURL As String = ""
        Dim sRet As String = ""
        Dim sNumItems As String = ""
        Dim txtCurDir As String = ""
        Dim txtCurRSS As String = ""
        Try
            Try
                Command_Args.dataArray = Split(Command_Args.parms, Chr(3))
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            ' The first three fields are required. With fewer fields, indexing throws, and the
            ' outer Catch logs the error and replies with Command_Args.sRet.
            sTitle = Command_Args.dataArray(0).Trim
            sURL = Command_Args.dataArray(1).Trim
            sNumItems = Command_Args.dataArray(2).Trim
            ' Fields 3 and 4 are optional; when one is missing, its variable stays "".
            Try
                txtCurDir = Command_Args.dataArray(3).Trim

            Catch ex As Exception

            End Try

            Try
                txtCurRSS = Command_Args.dataArray(4).Trim

            Catch ex As Exception

            End Try

            If sTitle = "" Then
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
            End If

            sRet = GetRSSData(sTitle, sURL, sNumItems, txtCurDir, txtCurRSS)
            Command_Args.sender.SendData(Command_Args.id & "|" & sRet & vbStx)

        Catch ex As Exception
            hs.WriteLog("HSTouch Server", "Error in RSSData: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a file from below the HomeSeer application folder as "FILE" followed by its Base64
    ''' content. It replies "NOTHING" when the path is rejected or the file cannot be read.
    ''' </summary>
    Protected Sub OtherCommand_GetFile(ByVal Command_Args As Command_Data)
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")

        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        Dim FileName As String = ""

        Try

            FileName = Command_Args.dataArray(0).Trim
            Dim BaseDir As String = Path.GetFullPath(hs.GetAppPath & "/")
            FileName = Path.GetFullPath(hs.GetAppPath & "/" & FileName.Replace("file://", ""))

            WriteDebug("Requesting normal file: " & FileName)

            ' Resolved paths that do not start with the app folder, compared case-insensitively,
            ' are answered with "NOTHING" before any file access.
            If Not FileName.StartsWith(BaseDir, StringComparison.OrdinalIgnoreCase) Then
                Command_Args.sRet = "NOTHING"
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
                Exit Sub
            End If

        Catch ex As Exception
            ' Also reached when the earlier split left dataArray as Nothing, so a malformed
            ' request gets the same "NOTHING" reply.
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
            Exit Sub
        End Try

        Try
            ' The whole file is read into memory and sent in a single reply. A read failure of any
            ' kind is logged as not found and answered with "NOTHING".
            Dim bytes() As Byte = File.ReadAllBytes(FileName)
            Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(bytes) & vbStx)
        Catch ex As Exception
            hs.WriteLog("Error", "File requested by client was not found: " & FileName)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        End Try


    End Sub


End Class
