' Connects this process to the HomeSeer speech service as a speaker client and answers the calls
' that service makes back. Init must run first: it opens the TCP service client with this object
' as the callback target and checks the server's interface version. It then registers the
' machine's host name, an IPv4 address and the configured user and password. Recognize uses the
' proxy and host name that Init saved. Among the IFromSpeaker callbacks, speech, wave playback and
' start-listening go to HST_Server under client_name, MEDIAPlay runs a shell script, and the
' others do nothing or return default values.
Imports System.Net.Sockets
Imports System.Net
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

Public Class SpeakerClient
    Implements HomeSeerAPI.IFromSpeaker
    ''' <summary>
    ''' Proxy to the speech service, set by Init after Connect succeeds; Recognize calls through it.
    ''' </summary>
    Public gSpeakHost As ISpeechAPI

    ''' <summary>
    ''' WithEvents lets client_Disconnected handle this connection's Disconnected event.
    ''' </summary>
    Private WithEvents client As IScsServiceClient(Of ISpeechAPI)

    ''' <summary>
    ''' The server's reported version must equal this value for Init to continue.
    ''' </summary>
    Public Const SPEAKER_INTERFACE_VERSION As Short = 10S

    ''' <summary>
    ''' Name passed to HST_Server with each forwarded speak or listen request.
    ''' </summary>
    Public client_name As String = ""
    ''' <summary>
    ''' Host name set by Init and sent with each Recognize call.
    ''' </summary>
    Private host As String

    ''' <summary>
    ''' Returns True only when every step succeeds. Each failure after the client is created calls
    ''' DisconnectNow before returning False.
    ''' </summary>
    Public Function Init(ByVal instance As String)

        Util.hs.WriteLog("HSTouch Server", "Connecting speaker client to HomeSeer IP " + Main.sIp)
        System.Console.WriteLine("Connecting speaker client to HomeSeer IP " + Main.sIp)

        Try
            ' Me is the callback object, so calls from the server arrive at this class's
            ' IFromSpeaker members.
            client = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(
                New ScsTcpEndPoint(Main.sIp, 10401), Me)
        Catch ex As Exception
            System.Console.WriteLine("Error creating connection setup: " + ex.Message)
            Return False
        End Try

        Try
            client.Connect()
            gSpeakHost = client.ServiceProxy

            Dim version As String = ""

            Try
                ' A failing version call is treated as a bad connection rather than as a version
                ' mismatch.
                version = gSpeakHost.version()
            Catch ex As Exception
                System.Console.WriteLine("Error attempting to connect to server, please check your connection options:" + ex.Message)
                DisconnectNow()
                Return False
            End Try

            If version <> SPEAKER_INTERFACE_VERSION Then
                System.Console.WriteLine("This plugin is the incorrect version and needs to be upgraded before it will communicate with the server. (API version mismatch)")
                DisconnectNow()
                Return False
            End If

            Dim sAns As String = ""

            Dim sHostName As String = System.Net.Dns.GetHostName()
            Dim ipHostInfo As IPHostEntry = System.Net.Dns.GetHostEntry(sHostName)
            ' Try getting ipv4
            Dim ips As String = GetIPv4_6(ipHostInfo, AddressFamily.InterNetwork).ToString()
            host = System.Net.Dns.GetHostName()

            Dim user, pass As String
            ' Credentials come from the Settings section of hspi_HSTouch.ini, with "default" as
            ' the fallback value.
            user = Util.hs.GetINISetting("Settings", "speakeruser", "default", "hspi_HSTouch.ini")
            pass = Util.hs.GetINISetting("Settings", "speakerpass", "default", "hspi_HSTouch.ini")

            sAns = gSpeakHost.Connect(host, instance, ips, user, pass)

            ' An empty answer means the server accepted the registration. Any other answer is the
            ' server's error text and is written to the HomeSeer log.
            If sAns <> "" Then
                Util.hs.WriteLog("HSTouch Server", "Error, Unable to connect speaker client interface: " + sAns)
                DisconnectNow()
                Return False
            End If

        Catch ex As Exception
            System.Console.WriteLine("HSTouch error connecting speaker client: " + ex.Message)
            DisconnectNow()
            Return False
        End Try

        Return True
    End Function

    Public Function Recognize(ByVal phrase As String, ByVal instance As String)
        ' Sends the phrase with the host name from Init; until Init succeeds, host and gSpeakHost
        ' are unset.
        Return gSpeakHost.RecognizeRaw(phrase, host, instance)
    End Function

    ''' <summary>
    ''' Starts from the first address and replaces it with the first one of the requested family.
    ''' For example, a list holding an IPv6 and then an IPv4 address, asked for InterNetwork, gives
    ''' the IPv4 one. With no match, the first address is returned.
    ''' </summary>
    Private Function GetIPv4_6(ByVal ipHostInfo As IPHostEntry, ByVal AddrFamily As AddressFamily) As System.Net.IPAddress
        Dim x As Integer

        GetIPv4_6 = ipHostInfo.AddressList(0)

        For x = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(x).AddressFamily = AddrFamily Then ' Found the IPv4 address that was asked for
                GetIPv4_6 = ipHostInfo.AddressList(x)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Swallows every exception, so the failure paths in Init and the server-called Disconnect can
    ''' use it without further handling.
    ''' </summary>
    Private Sub DisconnectNow()
        Try
            If Not client Is Nothing Then
                Try
                    client.Disconnect()
                Catch

                End Try

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub client_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles client.Disconnected
        ' Only logs the disconnect; nothing here reconnects the client.
        System.Console.WriteLine("Speaker client " + client_name + " has disconnected.")
    End Sub

    Public Function Disconnect() As Boolean Implements HomeSeerAPI.IFromSpeaker.Disconnect
        ' A disconnect requested by the server closes the same connection Init opened.
        DisconnectNow()
        Return False
    End Function

    Public Function GetListenMode() As Integer Implements HomeSeerAPI.IFromSpeaker.GetListenMode
        ' Return Nothing gives the type's default, here and in the other stub members: 0 for
        ' numbers, False for Boolean and a null String.
        Return Nothing
    End Function

    Public Function GetListenStatus() As Boolean Implements HomeSeerAPI.IFromSpeaker.GetListenStatus
        Return Nothing
    End Function

    Public Function GetMuteStatus() As Boolean Implements HomeSeerAPI.IFromSpeaker.GetMuteStatus
        Return Nothing
    End Function

    Public Function GetPauseStatus() As Short Implements HomeSeerAPI.IFromSpeaker.GetPauseStatus
        Return Nothing
    End Function

    Public Function GetVoiceName() As String Implements HomeSeerAPI.IFromSpeaker.GetVoiceName
        Return Nothing
    End Function

    Public Function GetVolume() As Integer Implements HomeSeerAPI.IFromSpeaker.GetVolume
        Return Nothing
    End Function

    Public Function IsBusy() As Boolean Implements HomeSeerAPI.IFromSpeaker.IsBusy
        Return False
    End Function

    Public Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String) As String Implements HomeSeerAPI.IFromSpeaker.MEDIAFunction
        Return Nothing
    End Function

    Public Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer Implements HomeSeerAPI.IFromSpeaker.MEDIAPlay
        ' Runs play_audio.sh from the working directory with the file name in single quotes, each
        ' embedded quote written as '\''; for example, it's becomes 'it'\''s'.
        Dim procstartinfo As New System.Diagnostics.ProcessStartInfo("./play_audio.sh", "'" + Replace(filename, "'", "'\''") + "'")
        ' The following commands are needed to redirect the standard output and capture it in ps_stdout.
        procstartinfo.UseShellExecute = False
        procstartinfo.RedirectStandardOutput = True
        Using proc As System.Diagnostics.Process = System.Diagnostics.Process.Start(procstartinfo)
            ' Reading all output before WaitForExit keeps the script from blocking on a full
            ' output pipe. The call returns only after the script ends.
            Dim ps_stdout As String = proc.StandardOutput.ReadToEnd()
            'Wait for the process to finish.
            proc.WaitForExit()
            Console.WriteLine(ps_stdout)
        End Using
        Return Nothing
    End Function

    Public Sub MuteAudio() Implements HomeSeerAPI.IFromSpeaker.MuteAudio

    End Sub

    Public Sub PauseAudio() Implements HomeSeerAPI.IFromSpeaker.PauseAudio

    End Sub

    Public Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer) Implements HomeSeerAPI.IFromSpeaker.PlayWaveFile
        ' The "FILE:" prefix marks the text as a file name for HST_Server.Speak.
        HST_Server.Speak("FILE:" + fname, client_name)
    End Sub

    Public Function SendMessage(ByVal message As String, ByVal showballoon As Boolean) As Integer Implements HomeSeerAPI.IFromSpeaker.SendMessage
        Return Nothing
    End Function

    Public Function SetListenMode(ByVal mode As Integer) As Integer Implements HomeSeerAPI.IFromSpeaker.SetListenMode
        Return Nothing
    End Function

    Public Sub SetSpeaker(ByVal speaker_name As String) Implements HomeSeerAPI.IFromSpeaker.SetSpeaker

    End Sub

    Public Function SetSpeakingSpeed(ByVal speed As Integer) As Integer Implements HomeSeerAPI.IFromSpeaker.SetSpeakingSpeed
        Return Nothing
    End Function

    Public Function SetVoice(ByVal voice As String) As Short Implements HomeSeerAPI.IFromSpeaker.SetVoice
        Return Nothing
    End Function

    Public Sub SetVolume(ByVal vol As Integer) Implements HomeSeerAPI.IFromSpeaker.SetVolume

    End Sub

    Public Sub SetVRState(ByVal [state] As String) Implements HomeSeerAPI.IFromSpeaker.SetVRState

    End Sub

    Public Sub SpeakText(ByVal speaktxt As String, ByVal wait As Boolean) Implements HomeSeerAPI.IFromSpeaker.SpeakText
        HST_Server.Speak(speaktxt, client_name)
    End Sub

    Public Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "") Implements HomeSeerAPI.IFromSpeaker.SpeakToFile

    End Sub

    Public Sub StartListen() Implements HomeSeerAPI.IFromSpeaker.StartListen
        ' Forwards a start-listening action for this client, with empty extra arguments.
        HST_Server.ClientAction(HSTServer.Actions.Start_Listening, client_name, "", "")
    End Sub

    Public Sub StopListen() Implements HomeSeerAPI.IFromSpeaker.StopListen

    End Sub

    Public Sub StopSpeaking() Implements HomeSeerAPI.IFromSpeaker.StopSpeaking

    End Sub

    Public Sub UnMuteAudio() Implements HomeSeerAPI.IFromSpeaker.UnMuteAudio

    End Sub

    Public Sub UnPauseAudio() Implements HomeSeerAPI.IFromSpeaker.UnPauseAudio

    End Sub

    Public Sub VRChanged() Implements HomeSeerAPI.IFromSpeaker.VRChanged

    End Sub
End Class
