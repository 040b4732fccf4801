' A monitor that probes a local web server by downloading a stylesheet over HTTP and, after a
' configured number of failed probes, opens the Linux watchdog device so the hardware resets the
' machine. Init must run first: it sets the executable directory that every settings read and log
' write depend on, then resolves the host IP, port and failure limit. CheckFromTimer re-reads port
' and IP on each call and then calls IsWebServerOK, which raises or resets the shared failure
' counter, before comparing that counter with the limit. Settings come from INI files under the
' config folder, with the caller's default used when a value is empty.
Imports System.Net.Sockets
Imports HS3SentryLinux.Common.IniFile
Imports HS3SentryLinux.Common.Utils
Imports System.IO
Imports System.Text

Public Class Sentry
    Shared gEXEPath As String
    Shared ServerPort As Integer
    Private HostIP As String
    ''' <summary>
    ''' Counts consecutive failed downloads. It is shared across instances and reset to 0 only by a
    ''' download with a non-empty body.
    ''' </summary>
    Shared AccessError As Integer
    Shared SentryErrorCount As Integer
    ''' <summary>
    ''' Holds the watchdog stream once it has been opened; nothing in the class closes it.
    ''' </summary>
    Private wd As FileStream = Nothing

    Public Property CheckInterval As Integer
        Get
            ' Read from the INI file on every Get, with a default of 20. Val yields 0 for
            ' non-numeric text, and the setter discards its value.
            Return Val(Trim(GetINISetting("Settings", "SentryCheckInterval", "20")))
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Sub Init()
        gEXEPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory()) 'get path in which this program is running
        HostIP = GetINISetting("Settings", "SentryIP", "")
        ' Falls back to the machine's own DNS entry and picks an IPv4 address through GetIPv4_6.
        If HostIP = "" Then HostIP = GetIPv4_6(System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()), AddressFamily.InterNetwork).ToString
        SaveToFile(vbNewLine & Now & ":BravoBex HS3 Sentry Service Started, using IP: " & HostIP)

        ServerPort = Val(Trim(GetINISetting("Settings", "gWebSvrPort", 80))) 'check server port used
        ' With the default of 6, the sixth consecutive failed probe reaches the watchdog branch,
        ' because IsWebServerOK increments the counter before CheckFromTimer compares it.
        SentryErrorCount = Val(Trim(GetINISetting("Settings", "SentryErrorCount", 6))) 'how many errors before rebooting
    End Sub

    ''' <summary>
    ''' Return the last valid IPv4 address, or the first address of another family; otherwise the first address
    ''' </summary>
    Function GetIPv4_6(ByVal ipHostInfo As System.Net.IPHostEntry, ByVal AddrFamily As System.Net.Sockets.AddressFamily) As System.Net.IPAddress
        ' Seeds the result with the first entry so that something is returned when nothing
        ' matches; an empty AddressList fails here.
        Dim TheIpAddress As System.Net.IPAddress = ipHostInfo.AddressList(0)
        For Each IPA In ipHostInfo.AddressList
            If IPA Is Nothing Then Continue For
            If IPA.AddressFamily = AddrFamily Then
                If AddrFamily = AddressFamily.InterNetwork Then
                    If IPV4AppearsValid(IPA.ToString) Then
                        TheIpAddress = IPA
                    End If
                Else
                    TheIpAddress = IPA
                    Exit For
                End If
            End If
        Next
        Return TheIpAddress
    End Function

    Private Function IPV4AppearsValid(ByVal IPA As String) As Boolean
        'Check for invalid internal network IPs
        If String.IsNullOrEmpty(IPA) Then Return False
        If Not IPA.Contains(".") Then Return False

        If IPA = "0.0.0.0" Then Return False
        If IPA = "127.0.0.0" Then Return False
        If IPA = "127.0.0.1" Then Return False

        Dim dots() As String = Split(IPA, ".")
        ' Split yields four or more parts only when the text has at least three dots.
        If (dots.Length < 4) Then Return False ' not enough dots? Not an ip
        If dots(0).Trim = "0" Then Return False 'not valid
        If dots(0).Trim = "255" Then Return False 'subnet ?
        If dots(0).Trim = "10" Then Return True 'internal network; class A
        If dots(0).Trim = "172" Then 'could be 16-31
            Dim sp As Integer = Val(dots(1).Trim)
            If sp >= 16 And sp <= 31 Then Return True 'internal network; class B
        End If
        If dots(0).Trim = "192" Then
            If dots(1).Trim = "168" Then Return True 'internal network; class C
        End If
        Dim d As Integer = Val(dots(0).Trim)
        If d >= 224 And d < 254 Then Return False
        Return True
    End Function

    Sub CheckFromTimer()
        ' Re-read on each tick so that edits to the INI take effect without a restart.
        ServerPort = Val(Trim(GetINISetting("Settings", "gWebSvrPort", 80))) 'check server port used

        HostIP = GetINISetting("Settings", "SentryIP", "")
        If HostIP = "" Then HostIP = GetIPv4_6(System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()), AddressFamily.InterNetwork).ToString

        If IsWebServerOK() Then
            Exit Sub
        End If

        ' Reached only after a failed probe. Because the counter is not reset here, every later
        ' failed probe retries the watchdog open.
        If AccessError >= SentryErrorCount Then
            SaveToFile(vbNewLine & Now & ":Cannot access BravoBex, shutting down system and re-starting...")
            Try
                ' Opening the Linux watchdog device (setting WatchdogPath) arms it. Nothing here writes
                ' to it, so the hardware resets the box when its timeout runs out. If the open fails,
                ' AccessError stays at or above the limit, so the next failed check tries again.
                wd = System.IO.File.Open(GetINISetting("Settings", "WatchdogPath", "/dev/watchdog"), FileMode.Open, FileAccess.ReadWrite)
            Catch ex As Exception
                Console.WriteLine("SENTRY Error accessing watchdog: " & ex.Message)
            End Try
        End If
    End Sub

    Private Function IsWebServerOK() As Boolean
        Dim client As New System.Net.WebClient
        Dim CSSUrl As String = "http://" & HostIP & ":" & ServerPort & "/css/hs.css"

        Dim data As Byte()
        Try
            data = client.DownloadData(CSSUrl)
        Catch ex As Exception
            SaveToFile(vbNewLine & Now & ":Error accessing web server: " & ex.Message)
            AccessError += 1
            Return False
        End Try
        Dim strReceiveData As String = New UTF8Encoding().GetString(data)
        If Not strReceiveData = "" Then
            AccessError = 0
            Return True
        End If
        ' An empty body counts as a failure but leaves AccessError unchanged, so it neither
        ' advances toward a reboot nor resets the count.
        Return False
    End Function

    ''' <summary>
    ''' Appends the text verbatim, so callers prepend vbNewLine themselves. Returns "error" on
    ''' failure and an empty string on success.
    ''' </summary>
    Function SaveToFile(ByVal data As String) As String
        Dim sFile As String = gEXEPath & "/hs_sentry.log"
        Try
            System.IO.File.AppendAllText(sFile, data)
        Catch ex As Exception
            Console.WriteLine("SENTRY error writing file: " & ex.Message)
            Return "error"
        End Try
        Return ""
    End Function

    Private Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String
        Return GetSettingWithFile("", section, key, default_val, FileName)
    End Function

    Private Function GetSettingWithFile(ByVal loc As String, ByVal section As String, ByVal key As String, ByVal default_ As String, ByVal FileName As String) As String
        Dim inif As New CiniFile
        If Not FileName = "" Then inif.INIFile = gEXEPath & "/config/" & FileName 'use passed name
        If FileName = "" Then inif.INIFile = gEXEPath & "/config/settings.ini" 'use general INI file
        Dim s As String = inif.GetFile(section, key)
        ' An empty value from GetFile is treated as absent, so a key that is set to an empty value
        ' also gets the default.
        If s = "" Then s = default_ 'use passed value instead
        Return s
    End Function

    Private Sub SaveINISetting(ByVal section As String, ByVal key As String, ByRef Value As Object, Optional ByVal FileName As String = "")
        SaveSettingWithFile("", section, key, Value, FileName)
    End Sub

    Private Sub SaveSettingWithFile(ByVal loc As String, ByVal section As String, ByVal key As String, ByVal Value As Object, ByVal FileName As String)
        Dim inif As New CiniFile
        ' Any failure from here on, including the conversion of Value to String or the write
        ' itself, is silently skipped.
        On Error Resume Next
        Dim s As String = Value
        If Not FileName = "" Then
            inif.INIFile = gEXEPath & "/config/" & FileName
        Else
            inif.INIFile = gEXEPath & "/config/settings.ini"
        End If
        inif.WriteFile(section, key, s)
    End Sub

End Class
