Option Strict Off
Option Explicit On
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text


Friend Class ClientConnection
    Implements IDisposable

    ''' <summary>
    ''' Because VB array bounds are upper indices, this allocates READ_BUFFER_SIZE + 1 = 256 bytes,
    ''' and each BeginRead asks for up to readBuffer.Length bytes.
    ''' </summary>
    Protected Const READ_BUFFER_SIZE As Integer = 255
    Public MyTCPClient As TcpClient = Nothing
    Protected readBuffer As Byte() = New Byte(READ_BUFFER_SIZE) {}
    Protected readerThread As Thread

    ''' <summary>
    ''' Holds the received text after the last Chr(2) terminator, which is carried across reads
    ''' until the terminator arrives; ProcessReceivedMessage clears and refills it.
    ''' </summary>
    Friend StrBuffer As New StringBuilder
    Friend Name As String = ""
    Friend LastTimeStamp As Date = Now '' When did we last hear from this guy
    Friend ConnectTime As Date = Now '' When did we first connect to this guy
    Friend Last_OK_Trans_ID As String = "" ' Last confirmed transaction ID.
    Friend IsAuthenticated As Boolean = False '' Did this client pass authentication
    Friend Enum Client_Platforms
        Client_Platform_Unknown
        Client_Platform_Windows
        Client_Platform_PPC = 4
        Client_Platform_CE5
        Client_Platform_iPhone
        Client_Platform_Android
    End Enum
    Friend Client_Platform As Client_Platforms = Client_Platforms.Client_Platform_Unknown
    Friend Client_Version As String = "" '' Client version is read from the client during connection.  
    ''' <summary>
    ''' The version checks look only at the leading characters of the trimmed Client_Version, so
    ''' "3.05" also counts as 3.0, and an empty version matches neither check.
    ''' </summary>
    Friend Function IsVer3_0() As Boolean
        If Client_Version.Trim.StartsWith("3.0") Then Return True
        Return False
    End Function
    Friend Function IsVer3_1() As Boolean
        If Client_Version.Trim.StartsWith("3.1") Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Each endpoint property falls back to IPAddress.None or port 0 when MyTCPClient or its socket
    ''' is gone, for example after Disconnect sets it to Nothing, so log lines can call them without
    ''' a guard.
    ''' </summary>
    Friend ReadOnly Property RemoteIPAddress As IPAddress
        Get
            Try
                Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Address
            Catch ex As Exception
                Return System.Net.IPAddress.None
            End Try
        End Get
    End Property
    Friend ReadOnly Property RemotePort As Integer
        Get
            Try
                Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Port
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    Friend ReadOnly Property ConnectionID As System.Net.IPEndPoint
        Get
            Try
                Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint)
            Catch ex As Exception
                Return New System.Net.IPEndPoint(System.Net.IPAddress.None, 0)
            End Try
        End Get
    End Property
    Friend ReadOnly Property Connected As Boolean
        Get
            Try
                Return MyTCPClient.Connected
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Friend Enum Client_Types
        Client_Type_Unknown


        '' 1  means that this connection is HSTDesigner connection
        Client_Type_HST_Designer

        Client_Type_HST_Client

        Client_Type_MCE_Client

    End Enum
    Friend Client_Type As Client_Types = Client_Types.Client_Type_Unknown
    Friend ConnectionKey As Integer
    Friend ReadyToRemove As Boolean = False
    ''' <summary>
    ''' Raised once for each complete Chr(2)-terminated message, on the thread that runs the read
    ''' callback.
    ''' </summary>
    Friend Event LineReceived(ByRef sender As ClientConnection, ByVal Command_args As HSTServer.Command_Data)
    ''' <summary>
    ''' Raised at most once per instance, as the last step of Disconnect.
    ''' </summary>
    Friend Event LineDisconnected(ByRef sender As ClientConnection)
    Friend Speaker As SpeakerClient
    Friend Sub Disconnect()
        ' Interlocked.Exchange sets the flag to 1 and returns the old value, so only the first
        ' caller on any thread runs the teardown, and later calls from SendData or StreamReceiver
        ' return at once.
        If Interlocked.Exchange(_DisconnectCalled, 1) <> 0 Then Exit Sub
        Try
            hs.WriteLog("HSTouch Server", "Client " & Name.Trim & " (" & RemoteIPAddress.ToString & "/" & RemotePort.ToString & ") has raised LineDisconnected.")
        Catch ex As Exception

        End Try

        ' Teardown runs from the stream, to socket shutdown, to socket close, to client close,
        ' each in its own Try so that a failure at one layer still lets the later steps run.
        Try
            Dim s As IO.Stream = IO.Stream.Synchronized(MyTCPClient.GetStream)
            s.Close()
        Catch ex As Exception

        End Try

        Try
            MyTCPClient.Client.Shutdown(SocketShutdown.Both)

        Catch ex As Exception

        End Try


        Try
            MyTCPClient.Client.Close()
        Catch ex As Exception

        End Try

        Try
            MyTCPClient.Close()
        Catch ex As Exception

        End Try
        ' With the reference cleared, ReadData, SendData and StreamReceiver stop at their Nothing
        ' checks.
        MyTCPClient = Nothing

        RaiseEvent LineDisconnected(Me)
    End Sub

    ''' <summary>
    ''' The stream is fetched once here and reused by ReadData, SendData and StreamReceiver; if
    ''' GetStream throws, _Stream stays Nothing.
    ''' </summary>
    Friend Sub New(ByVal TheClient As TcpClient)
        Try
            MyTCPClient = TheClient
            MyTCPClient.SendTimeout = 60000 '' So, the send won't block forever
            _Stream = MyTCPClient.GetStream()  ''' Get the stream here... so that we don't do it at each send.

        Catch ex As Exception

        End Try
    End Sub
    Private _Stream As System.Net.Sockets.NetworkStream
    Private _DisconnectCalled As Integer = 0
    ''' <summary>
    ''' One Decoder is kept for the whole connection, so a multi-byte character split across two
    ''' reads keeps its first bytes in the decoder state until the next read completes it.
    ''' </summary>
    Private _Decoder As Decoder = Encoding.Default.GetDecoder()
    ''' <summary>
    ''' Starts one asynchronous read. StreamReceiver calls this again when it finishes, so only one
    ''' read is pending at a time, and the chain ends once MyTCPClient is Nothing.
    ''' </summary>
    Public Sub ReadData()

        If MyTCPClient IsNot Nothing Then
            Try
                _Stream.BeginRead(readBuffer, 0, readBuffer.Length, AddressOf StreamReceiver, Me)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Converts the whole string and writes it under a lock on _Stream, so concurrent senders don't
    ''' interleave their bytes; empty input, a disconnected client or a general exception return
    ''' False.
    ''' </summary>
    Friend Function SendData(ByRef Data As String) As Boolean
        If String.IsNullOrEmpty(Data) Then Return False
        Dim waitCount As Integer = 0
        While True
            Try
                If MyTCPClient IsNot Nothing Then
                    If MyTCPClient.Connected Then

                        SyncLock _Stream
                            Dim byteStr() As Byte = StringToBytes(Data)
                            _Stream.Write(byteStr, 0, byteStr.Length)

                        End SyncLock
                    Else
                        hs.WriteLog("HSTouch Server ERROR", "Unable to send data to client.  The client " & RemoteIPAddress.ToString & "/" & RemotePort.ToString & " is disconnected.")
                        Me.Disconnect()

                        Return False
                    End If
                End If
            Catch sockExp As SocketException
                ' 10035 is handled as the would-block case named in the log text: the write is
                ' retried every 100 ms and abandoned after 200 tries (20000 ms) without
                ' disconnecting; any other socket error leaves the loop.
                If sockExp.ErrorCode = 10035 Then
                    Thread.Sleep(100)
                    waitCount += 100
                    If waitCount >= 20000 Then
                        hs.WriteLog("IFACE_NAME", "Error sending data to client, timeout with WouldBlock error")
                        Return False
                    End If
                    Continue While
                Else

                    Exit While

                End If

            Catch Exp As Exception
                hs.WriteLog("HSTouch Server ERROR", "Exception in SendData line  : " & Exp.Message)
                Me.Disconnect()

                Return False
            End Try
            Exit While
        End While


        Return True


    End Function

    ''' <summary>
    ''' Completes the pending read, decodes the bytes, passes the text to ProcessReceivedMessage and
    ''' then re-arms reading with ReadData; the early exits for a missing, disconnected or dropped
    ''' client skip the re-arm.
    ''' </summary>
    Protected Sub StreamReceiver(ByVal ar As IAsyncResult)
        Dim bytesRead As Integer
        Dim strReceived As String = ""
        Try
            If MyTCPClient Is Nothing Then Exit Sub
            If MyTCPClient.Connected = False Then Exit Sub


            ' completes the pending read
            Try
                Try
                    bytesRead = _Stream.EndRead(ar)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                Return

            End Try


            ' A completed read of zero bytes means the peer closed its side of the connection.
            If (bytesRead = 0) Then
                ' the client has disconnected from the server

                hs.WriteLog("HSTouch Server Warning", "Client dropped connection " & RemoteIPAddress.ToString & "/" & RemotePort)
                Try

                    Me.Disconnect()
                    Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try

            End If

            If bytesRead > 0 Then

                ' The array is declared with GetCharCount as its upper bound, so it holds one
                ' extra element; charCount from GetChars limits the string to the chars actually
                ' produced.
                Dim chars(_Decoder.GetCharCount(readBuffer, 0, bytesRead)) As Char
                Dim charCount As Integer = _Decoder.GetChars(readBuffer, 0, bytesRead, chars, 0)
                strReceived = New String(chars, 0, charCount)
                ProcessReceivedMessage(strReceived, readBuffer)
            End If
            ' Set after every callback that gets this far, including ones whose text holds no
            ' terminator yet.
            LastTimeStamp = Now

        Catch iex As System.IO.IOException

            hs.WriteLog("HSTouch Server ERROR", "Client dropped connection unexpectedly " & RemoteIPAddress.ToString & "/" & RemotePort & " " & iex.Message)

            Me.Disconnect()


        Catch ex As Exception
            If gShutDown = False Then hs.WriteLog("HSTouch Server ERROR", "Error receiving data from client " & RemoteIPAddress.ToString & "/" & RemotePort & " " & ex.Message)

        End Try
        ReadData()

    End Sub

    ''' <summary>
    ''' Reassembles messages that end with Chr(2); inside each message, fields are separated by "|"
    ''' in the order cmd_type|id|cmd|parms.
    ''' </summary>
    Protected Sub ProcessReceivedMessage(ByVal data As String, ByVal RawData As Byte())
        Dim CommandData As New HSTServer.Command_Data With {.sender = Me, .data = data, .RawData = RawData}

        CommandData.cmd_type = ""
        CommandData.cmd = ""
        CommandData.id = ""
        CommandData.parms = ""
        CommandData.ldata = ""

        Try
            CommandData.sender.StrBuffer.Append(data)
            ' Text without a terminator only accumulates, and nothing is raised until a Chr(2)
            ' arrives.
            If InStr(data, Chr(2)) = 0 Then Exit Sub
            CommandData.ldata = CommandData.sender.StrBuffer.ToString

            CommandData.sender.StrBuffer.Length = 0
            ' For example, "A|1|x|p" & Chr(2) & "B|2" splits into two pieces: the first is
            ' complete, and "B|2" has no terminator yet, so it goes back into StrBuffer. When the
            ' text ends with Chr(2), the last piece is empty and nothing is kept.
            Dim sss() As String = CommandData.ldata.Split(Chr(2))

            If CommandData.ldata.EndsWith(Chr(2)) = False Then CommandData.sender.StrBuffer.Append(sss(sss.Length - 1))
            Dim i As Integer
            ' Skips the last piece, which is either empty or the unfinished remainder.
            For i = 0 To sss.Length - 2
                CommandData.dataArray = sss(i).Split(Chr(124))
                ' A message with fewer than three fields is skipped without raising LineReceived.
                Try
                    CommandData.cmd_type = CommandData.dataArray(0)
                Catch
                    Continue For
                End Try
                Try
                    CommandData.id = CommandData.dataArray(1)
                Catch
                    Continue For
                End Try
                Try
                    CommandData.cmd = CommandData.dataArray(2)
                Catch
                    Continue For
                End Try

                CommandData.parms = ""
                Try
                    ' Fields from index 3 onward are joined again with "|", so parameters may
                    ' contain the separator; "T|5|set|a|b" gives parms "a|b". With exactly four
                    ' fields, parms is field 3. With three fields the index is out of range, the
                    ' Catch absorbs it, and parms stays "".
                    If UBound(CommandData.dataArray) > 3 Then
                        CommandData.parms = ""

                        For j As Integer = 3 To UBound(CommandData.dataArray)
                            If j > 3 Then CommandData.parms &= "|"
                            CommandData.parms &= CommandData.dataArray(j)
                        Next
                    Else
                        CommandData.parms = CommandData.dataArray(3)
                    End If

                Catch
                End Try
                ' The same Command_Data instance is passed for every message in this batch, and
                ' its fields are overwritten before each raise.
                RaiseEvent LineReceived(Me, CommandData)
            Next
        Catch Exp As Exception
            hs.WriteLog("HSTouch Server ERROR", "Exception in OnLineReceived line  : " & Exp.Message)
        End Try

    End Sub
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only closes the TcpClient; it neither raises LineDisconnected nor sets
        ' _DisconnectCalled, so Disconnect can still run its teardown after Dispose.
        If Not Me.disposedValue Then
            If disposing Then
                Dim c As TcpClient = MyTCPClient
                If c IsNot Nothing Then c.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception

        End Try
    End Sub
#End Region


End Class
