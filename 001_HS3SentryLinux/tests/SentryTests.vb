Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Xunit

' The sentry's checks against a loopback web server that serves css/hs.css and then stops.
Public Class SentryTests
    ''' <summary>
    ''' Picked once per test run and shared by settings.ini and ServeCss, so the sentry probes the
    ''' same port the loopback server listens on.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' BaseDirectory ends in a separator, so GetDirectoryName returns that folder itself rather
    ''' than its parent.
    ''' </summary>
    Private Shared ReadOnly ExeDir As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
    Private Shared ReadOnly Watchdog As String = Path.Combine(ExeDir, "watchdog.test")

    ''' <summary>
    ''' Runs once before any test: points settings.ini at the loopback server with an error count of
    ''' 3, which the watchdog test counts towards, and empties the watchdog file.
    ''' </summary>
    Shared Sub New()
        Directory.CreateDirectory(Path.Combine(ExeDir, "config"))
        File.WriteAllText(Path.Combine(ExeDir, "config", "settings.ini"),
            "[Settings]" & vbLf & "SentryIP=127.0.0.1" & vbLf & "gWebSvrPort=" & Port & vbLf &
            "SentryErrorCount=3" & vbLf & "WatchdogPath=" & Watchdog & vbLf)
        File.WriteAllText(Watchdog, "")
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the OS choose a free port, and stopping the listener at once
        ' frees it for HttpListener.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function ServeCss() As HttpListener
        Dim server As New HttpListener()
        server.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        server.Start()
        server.BeginGetContext(AddressOf Answer, server)
        Return server
    End Function

    Private Shared Sub Answer(ar As IAsyncResult)
        Dim server = CType(ar.AsyncState, HttpListener)
        Try
            Dim ctx = server.EndGetContext(ar)
            ' The next accept is armed before answering, so later checks are served. Once Stop
            ' runs, EndGetContext throws and the empty catch ends the chain.
            server.BeginGetContext(AddressOf Answer, server)
            Dim body = Text.Encoding.UTF8.GetBytes(If(ctx.Request.Url.AbsolutePath = "/css/hs.css", "body{}", ""))
            ctx.Response.StatusCode = If(body.Length > 0, 200, 404)
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function WatchdogOpened(sn As Sentry) As Boolean
        ' Reads the private wd field by reflection. A non-Nothing value counts as the watchdog
        ' having been opened.
        Return GetType(Sentry).GetField("wd", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sn) IsNot Nothing
    End Function

    <Fact>
    Public Sub LogsStartAndEachFailedCheck()
        Dim log = Path.Combine(ExeDir, "hs_sentry.log")
        ' Deleted first so the count below sees only this test's lines: one good check, then one
        ' failed check after Stop.
        If File.Exists(log) Then File.Delete(log)
        Dim server = ServeCss()
        Dim sn As New Sentry
        sn.Init()
        sn.CheckFromTimer()
        server.Stop()
        sn.CheckFromTimer()
        Dim logText = File.ReadAllText(log)
        Assert.Contains("Sentry Service Started, using IP: 127.0.0.1", logText)
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(logText, "Error accessing web server").Count)
    End Sub

    <Fact>
    Public Sub OpensWatchdogAfterConfiguredFailuresInARow()
        Dim server = ServeCss()
        Dim sn As New Sentry
        sn.Init()
        Assert.Equal(20, sn.CheckInterval)
        sn.CheckFromTimer()
        server.Stop()
        ' After Stop every check fails. Two failures leave the watchdog closed, and the third,
        ' matching SentryErrorCount=3, opens it.
        sn.CheckFromTimer()
        sn.CheckFromTimer()
        Assert.False(WatchdogOpened(sn))
        sn.CheckFromTimer()
        Assert.True(WatchdogOpened(sn))
    End Sub

    <Fact>
    Public Sub SettingsAfterARepeatedSectionAreRead()
        Dim iniPath = Path.Combine(ExeDir, "config", "repeated.ini")
        ' The second header differs only in case. The test expects its key to be readable under
        ' Settings, and the later [Log] section to be read too.
        File.WriteAllText(iniPath, "[Settings]" & vbLf & "SentryIP=127.0.0.1" & vbLf & "[settings]" & vbLf &
            "WatchdogPath=/tmp/wd" & vbLf & "[Log]" & vbLf & "Level=2" & vbLf)
        Dim ini As New CiniFile With {.INIFile = iniPath}
        Assert.Equal("/tmp/wd", ini.GetFile("Settings", "WatchdogPath"))
        Assert.Equal("2", ini.GetFile("Log", "Level"))
    End Sub
End Class
