Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Class FoscamFinder

    ''' <summary>
    ''' The only camera kind the discovery thread assigns; every entry it creates carries this
    ''' value.
    ''' </summary>
    Public Enum CameraTypes
        FOSCAM = 1
    End Enum

    ''' <summary>
    ''' Picks the URL scheme. mpeg builds snapshot.cgi and decoder_control.cgi URLs, h264 builds
    ''' CGIProxy.fcgi commands. The discovery thread sets it from byte 15 of each reply.
    ''' </summary>
    Public Enum eFoscamModel
        mpeg = 0
        h264 = 1
    End Enum

    ''' <summary>
    ''' Start/stop pairs. On mpeg cameras each maps to a numeric decoder_control command. On h264
    ''' cameras each start maps to a ptzMove command and every stop maps to ptzStopRun.
    ''' </summary>
    Public Enum PanCommand
        PAN_RIGHT_START = 1
        PAN_RIGHT_STOP = 2
        PAN_LEFT_START = 3
        PAN_LEFT_STOP = 4
        PAN_UP_START = 5
        PAN_UP_STOP = 6
        PAN_DOWN_START = 7
        PAN_DOWN_STOP = 8
    End Enum

    ''' <summary>
    ''' One discovered camera as decoded from a discovery reply. Each new reply replaces the whole
    ''' entry, so CamLastSeen holds the time of the latest reply.
    ''' </summary>
    Public Class CamDesc
        Public CamName As String = ""
        Public CamIP As String = ""
        Public CamPort As Integer
        Public CamMAC As String
        Public CamModel As CameraTypes
        Public CamLastSeen As DateTime
        Public CamFoscamModel As eFoscamModel

        ''' <summary>
        ''' cport arrives as a String and is converted to Integer when assigned to CamPort; the
        ''' discovery thread passes an Integer here.
        ''' </summary>
        Sub New(ByVal cname As String, ByVal cip As String, ByVal cport As String, ByVal cmac As String, ByVal cam_type As CameraTypes, ByVal foscam_model As eFoscamModel)
            CamName = cname
            CamIP = cip
            CamPort = cport
            CamMAC = cmac
            CamModel = cam_type
            ' The aging pass drops entries stamped more than 60 seconds ago, so a camera stays
            ' listed only while it keeps answering probes.
            CamLastSeen = Date.Now
            CamFoscamModel = foscam_model
        End Sub
    End Class

    Public CamList As New System.Collections.SortedList

    ''' <summary>
    ''' Offsets into the packet header. The probe writes at txt_len_offset and reserve3, and the
    ''' parser reads text_offset and the model byte at txt_len_offset.
    ''' </summary>
    Const header_offset As Integer = 0
    Const operation_code_offset As Integer = 4
    Const reserve1 As Integer = 6
    Const reserver2 As Integer = 7
    Const txt_len_offset As Integer = 15
    Const reserve3 As Integer = 19
    Const text_offset As Integer = 23

    ''' <summary>
    ''' Offsets relative to the text section at text_offset. The parser adds 23 itself: name at 36 =
    ''' 23+13, IP at 57 = 23+34, port at 85 = 23+62. Here name_offset only serves as a copy length.
    ''' </summary>
    Const mac_offset As Integer = 0
    Const name_offset As Integer = 13
    Const ip_offset As Integer = 34
    Const port_offset As Integer = 62

    ''' <summary>
    ''' Discovery runs on a background thread, so it ends with the process; CamList stays empty
    ''' until this has been called.
    ''' </summary>
    Sub init()
        Dim cam_thread As New Thread(New ThreadStart(AddressOf CamThreadProc))
        cam_thread.IsBackground = True
        cam_thread.Start()
    End Sub

    Sub LoadCameras()

    End Sub

    ''' <summary>
    ''' Builds a snapshot URL for the first camera whose name matches case-insensitively, or returns
    ''' "" if none matches. Credentials come from the ini file: the user defaults to admin and the
    ''' password may be empty. Both are escaped with Uri.EscapeDataString.
    ''' </summary>
    Function GetURL(ByVal cam_name As String) As String
        Dim url As String
        Dim user As String
        Dim pass As String

        user = hs.GetINISetting("Cameras", "user_" & cam_name, "", "hspi_HSTouch.ini")
        If user = "" Then user = "admin"
        pass = hs.GetINISetting("Cameras", "pass_" & cam_name, "", "hspi_HSTouch.ini")


        Dim cd As CamDesc
        Dim kvp As DictionaryEntry

        ' The lock is held for the whole scan so the discovery thread cannot add or remove entries
        ' mid-enumeration, which would make the enumerator throw.
        SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
            For Each kvp In CamList
                cd = CType(kvp.Value, CamDesc)

                If cd.CamName.ToLower = cam_name.ToLower Then
                    If cd.CamFoscamModel = eFoscamModel.h264 Then
                        ' h264 cameras serve snapshots through CGIProxy with usr/pwd parameters;
                        ' mpeg cameras use snapshot.cgi with user/pwd.
                        url = "http://" & cd.CamIP & ":" & cd.CamPort.ToString & "/cgi-bin/CGIProxy.fcgi?cmd=snapPicture2&usr=" & Uri.EscapeDataString(user) & "&pwd=" & Uri.EscapeDataString(pass)
                    Else
                        url = "http://" & cd.CamIP & ":" & cd.CamPort.ToString & "/snapshot.cgi?user=" & Uri.EscapeDataString(user) & "&pwd=" & Uri.EscapeDataString(pass)
                    End If

                    ' Jumping out of the SyncLock still releases the lock.
                    GoTo common_exit
                End If
            Next
        End SyncLock

        Return ""
common_exit:
        Return url
    End Function

    ''' <summary>
    ''' Returns a script fragment that wraps the pan URL in an fhs.GetURL call. For example,
    ''' PAN_LEFT_START on an mpeg camera sends command=6. Returns "" when no camera matches or
    ''' pan_type is outside the eight enum values.
    ''' </summary>
    Function GetURLPan(ByVal cam_name As String, ByVal pan_type As PanCommand) As String
        Dim url As String, req As String = ""
        Dim user As String, pass As String
        Dim ret As String

        user = hs.GetINISetting("Cameras", "user_" & cam_name, "", "hspi_HSTouch.ini")
        If user = "" Then user = "admin"
        pass = hs.GetINISetting("Cameras", "pass_" & cam_name, "", "hspi_HSTouch.ini")


        Dim cd As CamDesc
        Dim kvp As DictionaryEntry

        SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
            For Each kvp In CamList
                cd = CType(kvp.Value, CamDesc)
                If cd.CamName.ToLower = cam_name.ToLower Then

                    If cd.CamFoscamModel = eFoscamModel.mpeg Then
                        ' hms-080 style
                        Select Case pan_type
                            Case PanCommand.PAN_RIGHT_START
                                req = "4"
                            Case PanCommand.PAN_RIGHT_STOP
                                req = "5"
                            Case PanCommand.PAN_LEFT_START
                                req = "6"
                            Case PanCommand.PAN_LEFT_STOP
                                req = "7"

                            Case PanCommand.PAN_UP_START
                                req = "0"
                            Case PanCommand.PAN_UP_STOP
                                req = "1"

                            Case PanCommand.PAN_DOWN_START
                                req = "2"
                            Case PanCommand.PAN_DOWN_STOP
                                req = "3"

                        End Select
                        ' req stays "" only for a pan_type outside the listed cases; the loop then
                        ' exits and the function returns "".
                        If req = "" Then GoTo foundit

                        url = "http://" & cd.CamIP & ":" & cd.CamPort.ToString & "/decoder_control.cgi?command=" & req & "&user=" & Uri.EscapeDataString(user) & "&pwd=" & Uri.EscapeDataString(pass)
                        ret = "&fhs.GetURL(""" & url & ""","""",true,80);"
                    Else
                        ' h264 style
                        Select Case pan_type
                            Case PanCommand.PAN_RIGHT_START
                                req = "ptzMoveRight"
                            Case PanCommand.PAN_RIGHT_STOP
                                req = "ptzStopRun"
                            Case PanCommand.PAN_LEFT_START
                                req = "ptzMoveLeft"
                            Case PanCommand.PAN_LEFT_STOP
                                req = "ptzStopRun"

                            Case PanCommand.PAN_UP_START
                                req = "ptzMoveUp"
                            Case PanCommand.PAN_UP_STOP
                                req = "ptzStopRun"

                            Case PanCommand.PAN_DOWN_START
                                req = "ptzMoveDown"
                            Case PanCommand.PAN_DOWN_STOP
                                req = "ptzStopRun"

                        End Select
                        If req = "" Then GoTo foundit

                        url = "http://" & cd.CamIP & ":" & cd.CamPort.ToString & "/cgi-bin/CGIProxy.fcgi?cmd=" & req & "&usr=" & Uri.EscapeDataString(user) & "&pwd=" & Uri.EscapeDataString(pass)
                        ret = "&fhs.GetURL(""" & url & ""","""",true,80);"

                    End If
                    ' Skips past Return "" to hand back the built fragment.
                    GoTo Common_exit
foundit:
                    Exit For
                End If
            Next
        End SyncLock

        Return ""
Common_exit:
        Return ret
    End Function

    ''' <summary>
    ''' Each cycle broadcasts a probe, waits one second, drains all queued replies into CamList,
    ''' drops one stale entry and sleeps five seconds, so a cycle is roughly six seconds.
    ''' </summary>
    Private Sub CamThreadProc()
        Dim ip As EndPoint
        Dim udp As Socket
        Dim temp_buff() As Byte


        Try

            udp = New Socket(AddressFamily.InterNetwork, _
            SocketType.Dgram, ProtocolType.Udp)

            ' ReuseAddress lets this bind share port 10000 with other sockets. EnableBroadcast is
            ' required, or sending to the broadcast address fails.
            udp.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            udp.EnableBroadcast = True
            Dim bind_ip As IPEndPoint

            ' Listens on port 10000 on all interfaces; the probe goes to the same port, so camera
            ' replies arrive on this socket.
            bind_ip = New IPEndPoint(IPAddress.Any, 10000)

            udp.Bind(bind_ip)

        Catch e As Exception
            hs.WriteLog("HSTouch Server", "Error starting Foscam listener, is there another application using port 10000?")
            Exit Sub
        End Try

        ' ReDim's bound is inclusive, so this gives a 2049-byte receive buffer.
        ReDim temp_buff(2048)

        Do While (1)
            Try
                Dim ep As New IPEndPoint(IPAddress.Broadcast, 10000)
                ip = ep
                Dim b() As Byte
                ' A 27-byte probe (indices 0 to 26); bytes not set below stay zero.
                ReDim b(26)

                b(0) = &H4D ' "MO_I"
                b(1) = &H4F
                b(2) = &H5F
                b(3) = &H49

                b(txt_len_offset) = 4
                b(reserve3) = 4
                b(26) = 1

                ' Send failures are swallowed so the loop still reads replies and ages entries.
                udp.SendTo(b, ip)


            Catch e As Exception

            End Try

            System.Threading.Thread.Sleep(1000)


            Try
                ' A zero-timeout Poll drains every datagram already queued without blocking; the
                ' preceding one-second sleep gives cameras time to answer.
                While (udp.Poll(0, SelectMode.SelectRead))
                    Dim read_count As Integer
                    ' ReceiveFrom overwrites ip with the sender; the next cycle rebuilds the
                    ' broadcast endpoint.
                    read_count = udp.ReceiveFrom(temp_buff, ip)
                    If Convert.ToChar(temp_buff(0)) = "M" And Convert.ToChar(temp_buff(1)) = "O" And Convert.ToChar(temp_buff(2)) = "_" And Convert.ToChar(temp_buff(3)) = "I" Then

                        ' Only replies with bytes 4 and 5 equal to 1 and 0 are parsed. The probe
                        ' has 0 at byte 4, so its own broadcast echo is ignored.
                        If temp_buff(4) = 1 And temp_buff(5) = 0 Then

                            Dim tbuff(20) As Byte
                            Dim i As Integer

                            ' Copies 13 bytes starting at offset 23; the resulting text is stored
                            ' as CamMAC.
                            Array.Copy(temp_buff, text_offset, tbuff, 0, name_offset)
                            Dim txt As String
                            txt = System.Text.Encoding.UTF8.GetString(tbuff)

                            ReDim tbuff(20)
                            ' Reads the name from byte 36 up to the first zero or 21 bytes; an
                            ' empty name becomes Anonymous.
                            For i = 0 To 20
                                If temp_buff(36 + i) = 0 Then Exit For
                                tbuff(i) = temp_buff(36 + i)
                            Next
                            Dim cname As String
                            cname = System.Text.Encoding.UTF8.GetString(tbuff).TrimEnd(Chr(0))
                            If tbuff(0) = 0 Then cname = "Anonymous"

                            ReDim tbuff(3)
                            Array.Copy(temp_buff, 57, tbuff, 0, 4)
                            Dim netip As String
                            netip = tbuff(0).ToString + "." + tbuff(1).ToString + "." + tbuff(2).ToString + "." + tbuff(3).ToString
                            If netip = "0.0.0.0" Then GoTo keep_camera

                            ReDim tbuff(1)
                            Array.Copy(temp_buff, 85, tbuff, 0, 2)
                            Dim port As Integer
                            ' The port is big-endian: bytes 0x1F,0x90 give 31*256+144 = 8080.
                            port = tbuff(0) * 256 + tbuff(1)

                            Dim foscam_model As eFoscamModel
                            ' A value of 98 at byte 15 marks an h264 camera; any other value means
                            ' mpeg.
                            If temp_buff(txt_len_offset) = 98 Then
                                foscam_model = eFoscamModel.h264
                            Else
                                foscam_model = eFoscamModel.mpeg
                            End If

                            SyncLock HST_Server.FoscamAccess.CamList.SyncRoot

                                Dim cl_index As String
                                cl_index = cname & netip
                                ' Remove then Add replaces the entry and refreshes CamLastSeen;
                                ' Add on an existing key would throw.
                                If CamList.ContainsKey(cl_index) Then CamList.Remove(cl_index)
                                CamList.Add(cl_index, New CamDesc(cname, netip, port, txt, CameraTypes.FOSCAM, foscam_model))

                            End SyncLock
                        End If
keep_camera:
                    End If
                End While
            Catch e As Exception

            End Try

            Try
                SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
                    Dim cd As CamDesc
                    Dim kvp As DictionaryEntry
                    Dim diff As Integer

                    ' At most one stale entry is removed per cycle, then control jumps out, since
                    ' changing the list during For Each invalidates the enumerator. Further stale
                    ' entries go on later cycles.
                    For Each kvp In CamList
                        cd = CType(kvp.Value, CamDesc)

                        diff = (Date.Now - cd.CamLastSeen).TotalSeconds

                        If (Date.Now - cd.CamLastSeen).TotalSeconds > 60 Then

                            ' Rebuilds the key from name and IP exactly as the insert formed it.
                            CamList.Remove(cd.CamName + cd.CamIP)
                            GoTo common_exit
                        End If
                    Next
                End SyncLock
common_exit:

            Catch e As Exception

            End Try

            ' Together with the one-second sleep this sets the cycle period. The loop never ends;
            ' the thread stops only with the process.
            System.Threading.Thread.Sleep(5000)
        Loop

    End Sub
End Class
