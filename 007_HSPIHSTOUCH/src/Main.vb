' Starts the plugin as its own process and keeps it linked to the HomeSeer server until the link
' ends. Main reads "key=value" command-line arguments and turns the server name into an IPv4
' address. It then opens two SCS clients to the same endpoint on port 10400, one exposing
' IHSApplication and one IAppCallbackAPI, both with plugin as their client object. After both
' answer an APIVersion call, the proxies go into Util.hs and Util.callback and the plugin
' registers its instance name. The thread then polls the connection and ends the process when it
' drops or HSPI.bShutDown is set.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Configuration.Assemblies
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Threading
Imports System.Web

Imports Scheduler
Imports HomeSeerAPI
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.IO.Stream

Imports System.Data.SqlClient

Imports HSCF
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.Messages
Imports HSCF.Communication.ScsServices.Client

Module Main

    ''' <summary>
    ''' The single HSPI object handed to both clients; it is given the instance name once
    ''' registration succeeds.
    ''' </summary>
    Public plugin As New HSPI

    Friend HSUser As String = "default"
    Friend HSPass As String = "default"

    Public sIp As String = "127.0.0.1"
    Public WithEvents client As IScsServiceClient(Of IHSApplication)
    Private WithEvents clientCallback As IScsServiceClient(Of IAppCallbackAPI)
    Private host As IHSApplication

    Sub Main()
        Dim cmdargs As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        For Each s In cmdargs
            Dim vals() As String = s.Split(New String() {"="}, StringSplitOptions.None)

            ' Keys are matched ignoring case and unknown keys are ignored; "instance=Kitchen" sets
            ' Util.instance to "Kitchen", while a bare "instance" has no value and falls to the
            ' Catch, giving an empty instance.
            Select Case vals(0).ToLower
                Case "server"
                    sIp = vals(1)
                Case "instance"
                    Try
                        Util.instance = vals(1) ' passed in from HS
                    Catch ex As Exception
                        Util.instance = ""
                    End Try
            End Select
        Next
        Console.WriteLine("Plugin: HSTouch Server Instance: " & Util.instance & " starting...")
        Dim ad As IPAddress = Nothing
        If IPAddress.TryParse(sIp, ad) Then

        Else
            ' assume HS name or IP address passed 
            Dim he As IPHostEntry = Nothing
            Try
                ' A name that cannot be resolved ends Main after a two-second pause, which ends
                ' the process.
                he = Dns.GetHostEntry(sIp)
            Catch ex As Exception
                Console.WriteLine("Cannot resolve server " & sIp & ": " & ex.Message)
                wait(2)

                Exit Sub
            End Try
            ' convert to IP address
            Dim addressList() As IPAddress = he.AddressList

            ' The first IPv4 address wins; if the host has none, sIp keeps the name as given.
            For i As Integer = 0 To (addressList.Length - 1)
                Dim ipa As IPAddress = addressList(i)
                If ipa.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    sIp = ipa.ToString
                    Exit For
                End If
            Next

        End If


        Console.WriteLine("Connecting to server at " & sIp & "...")
        'Create the needed client
        client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(sIp, 10400), plugin)

        clientCallback = ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New ScsTcpEndPoint(sIp, 10400), plugin)

        Dim nTries As Integer = 1
        While True
            Try
                'Connect to the server
                client.Connect()
                clientCallback.Connect()

                host = client.ServiceProxy
                ' The call forces a round trip, so a connection that is not really usable throws
                ' here and is then retried or abandoned.
                Dim n As Double = host.APIVersion ' make the call to see if connected


                Util.callback = clientCallback.ServiceProxy ' the application callback object
                n = Util.callback.APIVersion

            Catch ex As Exception
                Console.WriteLine("Cannot connect attempt " & nTries.ToString & ": " & ex.Message)
                ' Only timeouts are retried: nTries starts at 1 and grows by one per timeout, so
                ' the fifth timeout makes it 6 and drops to the cleanup below, allowing five
                ' attempts in all.
                If ex.Message.ToLower.Contains("timeout occurred.") Then
                    nTries += 1
                    If nTries < 6 Then Continue While
                End If
                If Not client Is Nothing Then
                    client.Dispose()
                    client = Nothing
                End If
                If Not clientCallback Is Nothing Then
                    clientCallback.Dispose()
                    clientCallback = Nothing
                End If
                wait(4)

                Exit Sub
            End Try
            Exit While
        End While
        Try
            host.Connect("HSTouch Server", Util.instance)


            Util.callback = Util.callback

            Util.hs = host
            plugin.OurInstanceFriendlyName = Util.instance
            Console.WriteLine("Connected, waiting to be initialized...")
            ' Only the main client's state is polled, every 10 ms; the callback client's state is
            ' not checked.
            Do
                System.Threading.Thread.Sleep(10)
            Loop While client.CommunicationState = CommunicationStates.Connected And Not HSPI_HSTOUCH.HSPI.bShutDown
            Console.WriteLine("Connection lost, exiting")
            client.Disconnect()
            clientCallback.Disconnect()

            wait(2)
            End
        Catch ex As Exception
            Console.WriteLine("Cannot connect(2): " & ex.Message)
            wait(2)

            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Only logs; the loop in Main notices the state change and ends the process.
    ''' </summary>
    Private Sub client_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles client.Disconnected
        Console.WriteLine("Disconnected from server - client")
    End Sub

    Private Sub wait(ByVal secs As Integer)
        Threading.Thread.Sleep(secs * 1000)
    End Sub

    Friend colTrigs_Sync As SortedList
    Friend colTrigs As SortedList
    Friend colActs_Sync As SortedList
    Friend colActs As SortedList


End Module
