Imports System.Security.Cryptography
Imports System.Threading

Namespace HSPI_ZWave
''' <summary>
''' The Z-Wave S0 security layer that ZWaveAPI uses: AES-128 in the modes S0 needs (ECB for the
''' keys, OFB for the payload, CBC-MAC for the authentication tag), the nonces exchanged with each
''' node, and the authentication data of a message.
''' </summary>
Friend Module Classes_Other_Security

    Friend Class SecurityAPIException
        Inherits Exception
        Friend Sub New(ByVal Message As String, ByVal Inner As Exception)
            MyBase.New(Message, Inner)
        End Sub
    End Class

    Friend Class ApplicationLayerNotSupportedException
        Inherits Exception
        Friend Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Friend Enum NonceWaitState
        Waiting = 0
        Got_It = 1
        Timed_Out = 2
    End Enum

    ''' <summary>AES-128 with a 16-byte key on 16-byte blocks.</summary>
    Friend Class ZWaveAES
        Friend Shared Function RepeatByte16(ByVal b As Byte) As Byte()
            Dim r(15) As Byte
            For i As Integer = 0 To 15
                r(i) = b
            Next
            Return r
        End Function

        ''' <summary>Encrypts one block: output = AES(key, input).</summary>
        Friend Sub AES_ECB(ByVal Key() As Byte, ByVal Input() As Byte, ByRef Output() As Byte)
            Using a As Aes = Aes.Create()
                a.Mode = CipherMode.ECB
                a.Padding = PaddingMode.None
                a.Key = Key
                Using e As ICryptoTransform = a.CreateEncryptor()
                    Dim r() As Byte = e.TransformFinalBlock(Input, 0, 16)
                    If Output Is Nothing OrElse Output.Length < 16 Then ReDim Output(15)
                    Array.Copy(r, Output, 16)
                End Using
            End Using
        End Sub

        ''' <summary>Encrypts or decrypts Data in place with the OFB keystream of IV (the same both ways).</summary>
        Friend Sub AES_OFB(ByVal Key() As Byte, ByVal IV() As Byte, ByRef Data() As Byte, ByVal Unused As Boolean)
            Dim stream(15) As Byte
            Array.Copy(IV, stream, 16)
            For i As Integer = 0 To Data.Length - 1
                If i Mod 16 = 0 Then AES_ECB(Key, CType(stream.Clone, Byte()), stream)
                Data(i) = Data(i) Xor stream(i Mod 16)
            Next
        End Sub

        ''' <summary>
        ''' The CBC-MAC of S0: AuthData is the 16-byte IV then the header (security header, sender,
        ''' receiver, length); the IV is encrypted first, then the header and Payload are chained
        ''' in 16-byte blocks, the last one padded with zeros.
        ''' </summary>
        Friend Sub AES_CBCMAC(ByVal Key() As Byte, ByVal AuthData() As Byte, ByVal Payload() As Byte, ByRef Output() As Byte)
            Dim mac(15) As Byte
            AES_ECB(Key, AuthData.Take(16).ToArray, mac)
            Dim data As New List(Of Byte)(AuthData.Skip(16))
            If Payload IsNot Nothing Then data.AddRange(Payload)
            Do While data.Count Mod 16 <> 0
                data.Add(0)
            Loop
            For b As Integer = 0 To data.Count - 1 Step 16
                Dim blk(15) As Byte
                For i As Integer = 0 To 15
                    blk(i) = mac(i) Xor data(b + i)
                Next
                AES_ECB(Key, blk, mac)
            Next
            Output = mac
        End Sub
    End Class

    ''' <summary>What the authentication tag of one S0 message covers.</summary>
    Friend Class ZWaveSecurityAuthData
        ''' <summary>The sender's nonce (bytes 0 to 7), then the receiver's (8 to 15).</summary>
        Friend IV(15) As Byte
        Friend SH As Byte
        Friend SenderNodeId As Byte
        Friend ReceiverNodeId As Byte
        Friend PayloadLength As Byte

        Friend Function ToByteArray() As Byte()
            Dim r As New List(Of Byte)(IV)
            r.Add(SH)
            r.Add(SenderNodeId)
            r.Add(ReceiverNodeId)
            r.Add(PayloadLength)
            Return r.ToArray
        End Function
    End Class

    ''' <summary>A nonce request to a node and the payload waiting for its answer.</summary>
    Friend Class NonceRequest
        Friend nrqData() As Byte
        Friend nrqLen As Integer
        Friend nrqNodeId As Byte
        ''' <summary>Seconds to wait for the node's nonce.</summary>
        Friend nrqLifeLeft As Integer = 10
        Friend TheirNonce() As Byte
        Friend Waiting As Boolean
        Friend ReadOnly Got As New ManualResetEvent(False)
    End Class

    ''' <summary>
    ''' The nonces of the S0 exchange: ours, each given out once under its id (its first byte)
    ''' and valid for 10 seconds, and the one each node sent us for our next message.
    ''' </summary>
    Friend Class ZWaveNonces
        Private Const OurNonceLifeSeconds As Integer = 10
        Private ReadOnly Ours As New Dictionary(Of Byte, Tuple(Of Byte(), Date))
        Private ReadOnly Requests As New Dictionary(Of Byte, NonceRequest)
        Private ReadOnly Rng As RandomNumberGenerator = RandomNumberGenerator.Create()

        Friend Sub New(ByVal API As ZWaveAPI)
        End Sub

        ''' <summary>A new nonce of ours for a node, with an id no other live nonce has.</summary>
        Friend Function CreateOurNonce(ByVal NodeID As Byte) As Byte()
            SyncLock Ours
                For Each k As Byte In Ours.Where(Function(p) Date.Now.Subtract(p.Value.Item2).TotalSeconds > OurNonceLifeSeconds).Select(Function(p) p.Key).ToList
                    Ours.Remove(k)
                Next
                Dim n(7) As Byte
                Do
                    Rng.GetBytes(n)
                Loop While n(0) = 0 OrElse Ours.ContainsKey(n(0))
                Ours(n(0)) = Tuple.Create(CType(n.Clone, Byte()), Date.Now)
                Return n
            End SyncLock
        End Function

        ''' <summary>Our nonce with that id, once; Nothing when unknown or expired.</summary>
        Friend Function RetrieveOurNonceByID(ByVal ID As Byte) As Byte()
            SyncLock Ours
                Dim t As Tuple(Of Byte(), Date) = Nothing
                If Not Ours.TryGetValue(ID, t) Then Return Nothing
                Ours.Remove(ID)
                If Date.Now.Subtract(t.Item2).TotalSeconds > OurNonceLifeSeconds Then Return Nothing
                Return t.Item1
            End SyncLock
        End Function

        Friend Function RequestTheirNonce(ByVal NodeID As Byte) As NonceRequest
            SyncLock Requests
                Dim r As NonceRequest = Nothing
                If Not Requests.TryGetValue(NodeID, r) Then
                    r = New NonceRequest With {.nrqNodeId = NodeID}
                    Requests(NodeID) = r
                End If
                Return r
            End SyncLock
        End Function

        ''' <summary>Starts waiting for a node's nonce: any nonce it sent before is dropped.</summary>
        Friend Sub WaitForTheirNonce_Reset(ByVal NodeID As Byte)
            Dim r As NonceRequest = RequestTheirNonce(NodeID)
            r.TheirNonce = Nothing
            r.Waiting = True
            r.Got.Reset()
        End Sub

        ''' <summary>A node's Nonce Report.</summary>
        Friend Sub SaveTheirNonce(ByVal NodeID As Byte, ByVal Nonce() As Byte)
            Dim r As NonceRequest = RequestTheirNonce(NodeID)
            r.TheirNonce = Nonce
            r.Got.Set()
        End Sub

        Friend Function WaitForTheirNonce(ByVal NodeID As Byte) As NonceWaitState
            Dim r As NonceRequest = RequestTheirNonce(NodeID)
            If r.Got.WaitOne(Math.Max(1, r.nrqLifeLeft) * 1000) Then Return NonceWaitState.Got_It
            r.Waiting = False
            Return NonceWaitState.Timed_Out
        End Function

        ''' <summary>Whether an exchange with the node waits for its nonce.</summary>
        Friend Function NodeNonceActivity(ByVal NodeID As Byte) As Boolean
            Dim r As NonceRequest = Nothing
            SyncLock Requests
                If Not Requests.TryGetValue(NodeID, r) Then Return False
            End SyncLock
            Return r.Waiting AndAlso r.TheirNonce Is Nothing
        End Function

        ''' <summary>The node's nonce, once, and its id (its first byte); 0 when there is none.</summary>
        Friend Function RetrieveTheirNonce(ByVal NodeID As Byte, ByRef Nonce() As Byte) As Byte
            Dim r As NonceRequest = RequestTheirNonce(NodeID)
            Nonce = r.TheirNonce
            r.TheirNonce = Nothing
            r.Waiting = False
            If Nonce Is Nothing OrElse Nonce.Length <> 8 Then Return 0
            Return Nonce(0)
        End Function
    End Class
End Module
End Namespace
