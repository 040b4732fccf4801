Option Strict Off
Option Explicit On

Imports System.Threading.Thread
Imports Zensys.ZWave
Imports System.IO.Ports
Imports Scheduler
Imports System.Timers
Imports System.Web
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports HSPI_ZWave.ZWave_Utils

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

#Region "Public Variables"

#End Region

#Region "Private Variables - Security"


#End Region

#Region "Security Application Command Handlers"

    ''' <summary>
    ''' Decrypts one Security Message Encapsulation frame and feeds the result back into normal
    ''' command handling. It checks the length, builds the 16-byte IV from the sender's nonce plus
    ''' our own nonce looked up by the ID the frame carries, verifies the authentication tag and
    ''' decrypts. It then joins split sequenced frames using the shared securitySequence and
    ''' securitySequenceList, and rebuilds a status/source/length frame for
    ''' ApplicationCommandHandler_Stuffer. Failure paths log, mostly only under gDebugLog, and drop
    ''' the frame without replying.
    ''' </summary>
    Private Sub ProcessIncomingSecure_SECURITY_SECURITY_Message_Encapsulation(ByRef datalen As Byte, ByVal source As Byte,
                                                                              ByVal SecCommand As ZW_ConstantsEnums.ZW_SECURITY, ByRef status As Byte, ByRef Data() As Byte)
        'This method decrypts the incoming data and then passes it onto the start of our receiving handler to process the decrypted message.
        Dim AuthTag As New Classes_Other_Security.ZWaveSecurityAuthData

        Dim SendersNonce() As Byte
        Dim OurNonce() As Byte
        Dim CipherText() As Byte
        Dim PlainText() As Byte
        Dim ReceivedDecryptedFrame() As Byte

        Try

            ' 19 is the fixed overhead read below: two header bytes, eight sender nonce bytes at
            ' indexes 2..9, the nonce ID byte and the eight trailing bytes after it. So 19 means
            ' an empty payload, and anything shorter cannot be indexed.
            If datalen < 19 Then
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Incomplete packet - length too short.")
                Exit Sub
            End If

            ' SendersNonce is a copy kept only for the log line; the same eight bytes fill
            ' IV(0..7).
            ReDim SendersNonce(7)
            For i As Integer = 2 To 9
                AuthTag.IV(i - 2) = Data(i)
                SendersNonce(i - 2) = Data(i)
            Next 'construct the first part of the IV using the senders nonce.
            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Sender's NONCE=" & DisplayAsBytes(SendersNonce))

            OurNonce = Nothing
            ' The nonce ID sits just before the last eight bytes. Example: datalen 25 puts the ID
            ' at index 16, the payload at indexes 10..15 and the trailing bytes at 17..24.
            OurNonce = Nonces.RetrieveOurNonceByID(Data(datalen - 9))  'Get our Nonce according to its ID.
            ' Our half of the IV must be a full eight bytes. A Nothing or wrong-length result
            ' would leave the IV incomplete, so the frame is dropped before any decryption.
            If OurNonce IsNot Nothing AndAlso OurNonce.Length = 8 Then
                Array.Copy(OurNonce, 0, AuthTag.IV, 8, 8)
            Else
                If gDebugLog Then Util.LogDebugSecure(gFriendlyName & " : Secure message received from node " & source.ToString & " but part of the security is invalid or expired - cannot decrypt the data. (Not Processed)")
                Exit Sub
            End If
            'constuct the second part of the IV using our last nonce to the destination.

            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: AuthTag IV=" & DisplayIV(AuthTag.IV))

            ' These fields go with the IV into VerifyAuthTag. The receiver is set to CTRL_Node and
            ' the length counts payload bytes only, excluding the 19 overhead bytes.
            AuthTag.SH = SecCommand
            AuthTag.SenderNodeId = source
            AuthTag.ReceiverNodeId = CTRL_Node
            AuthTag.PayloadLength = datalen - 19
            ' An upper bound of Data.Length - 20 gives Data.Length - 19 elements, matching
            ' PayloadLength when Data holds exactly datalen bytes. With 25 bytes the loop copies
            ' indexes 10..15.
            ReDim CipherText(Data.Length - 20)
            For i = 10 To (CipherText.Length + 9)
                CipherText(i - 10) = Data(i)
            Next 'copy the payload part to the CipherText minus the first header 2 bytes and reciver and senders nonces (16 bytes)

            ' Authentication runs before decryption, so a frame that fails the check is never
            ' decrypted or acted on.
            If Not VerifyAuthTag(Data, AuthTag) Then
                If gDebugLog Then Util.LogDebugSecure(gFriendlyName & " : Secure message received from node " & source.ToString & " but its authentication code does not match - cannot trust the data. (Not Processed)")
                Exit Sub
            End If

            PlainText = DecryptPayload(CipherText, source, AuthTag.IV)

            ' The first plaintext byte is a sequencing header, tested as a number under Option
            ' Strict Off. Zero means a single unsequenced frame, bit 0x20 marks the second of a
            ' pair, bit 0x10 the first, and the low four bits carry the sequence ID.
            If PlainText(0) Then
                If (PlainText(0) And Convert.ToByte(32)) = 32 Then ' is this frame a sequenced frame.
                    ' The second part is joined only when its ID equals the one stored by the
                    ' first part; that ID is also the key for the stored bytes in
                    ' securitySequenceList.
                    If securitySequence = (PlainText(0) And Convert.ToByte(15)) Then 'is this the frame we were expecting.
                        ' The upper bound is the stored length plus PlainText.Length - 2, leaving
                        ' room for the stored part plus this part without its header byte.
                        ' Example: a stored 10-byte part and a 6-byte plaintext give 15 bytes, 10
                        ' + 5.
                        Dim tempWholeFramePlain(securitySequenceList.Item(securitySequence).Length + PlainText.Length - 2) As Byte
                        Dim tempPartFrame(PlainText.Length - 2) As Byte
                        For i = 1 To PlainText.Length - 1
                            tempPartFrame(i - 1) = PlainText(i)
                        Next
                        securitySequenceList.Item(securitySequence).CopyTo(tempWholeFramePlain, 0)
                        tempPartFrame.CopyTo(tempWholeFramePlain, securitySequenceList.Item(securitySequence).Length)
                        PlainText = tempWholeFramePlain
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")Received complete sequenced frame. ID: " & securitySequence)
                    Else
                        If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")Received sequenced frame, out of sequence. Current is: " & securitySequence & _
                                                              "Frame claims: " & ((PlainText(0) And Convert.ToByte(15)).ToString))
                        ' A mismatched second part is discarded, and the stored first part is left
                        ' in place for a later match.
                        Util.LogWarning(gFriendlyName & " : Secure message received from node " & source.ToString & ". It was successfully decrypted but the data sequence ID is out of sequence. (Not Processed)")
                        Exit Sub
                    End If
                ElseIf (PlainText(0) And Convert.ToByte(16)) = 16 Then ' is this the first of 2 sequenced frames.
                    ' The ID is saved in the shared securitySequence field so the next incoming
                    ' second part can be matched against it.
                    securitySequence = Convert.ToByte(PlainText(0) And Convert.ToByte(15))
                    Dim tempPartFrame(PlainText.Length - 2) As Byte
                    For i = 1 To PlainText.Length - 1
                        tempPartFrame(i - 1) = PlainText(i)
                    Next
                    ' Removing first lets a repeated first part with the same ID replace the older
                    ' one rather than collide on Add.
                    If securitySequenceList.ContainsKey(securitySequence) Then
                        securitySequenceList.Remove(securitySequence)
                    End If
                    securitySequenceList.Add(securitySequence, tempPartFrame)
                    Util.LogWarningOK("Received sequenced frame, part 1. Waiting for part 2. (" & securitySequence & ")", gDebugLog)
                    ' Nothing is dispatched yet; the stored bytes, header removed, wait for the
                    ' matching second part.
                    Exit Sub
                Else
                    ' A non-zero header without either sequencing bit is treated like an
                    ' unsequenced frame: only the header byte is stripped.
                    Dim tempPlain(PlainText.Length - 2) As Byte
                    For i = 1 To PlainText.Length - 1
                        tempPlain(i - 1) = PlainText(i)
                    Next
                    PlainText = tempPlain
                End If
            Else
                Dim tempPlain(PlainText.Length - 2) As Byte
                For i = 1 To PlainText.Length - 1
                    tempPlain(i - 1) = PlainText(i)
                Next
                PlainText = tempPlain
            End If

            ' At least a command class byte and a command byte are needed to build the frame
            ' below.
            If PlainText.Length < 2 Then
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: ERROR - decrypted data is too short.")
                If PlainText.Length > 0 Then
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")Decrypted payload received is TOO SHORT: " & Debug_Frame(PlainText))
                Else
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")Decrypted payload received is TOO SHORT: (EMPTY)")
                End If
                Exit Sub
            End If

            ' The rebuilt layout is status, source, payload length, then the payload starting with
            ' class and command. Example: a 4-byte payload gives a 7-byte frame, and the loop
            ' fills indexes 5..6 from PlainText(2..3).
            ReDim ReceivedDecryptedFrame(3 + PlainText.Length - 1)
            ReceivedDecryptedFrame(0) = status
            ReceivedDecryptedFrame(1) = source
            ReceivedDecryptedFrame(2) = PlainText.Length
            ReceivedDecryptedFrame(3) = PlainText(0)
            ReceivedDecryptedFrame(4) = PlainText(1)
            For i = 5 To 3 + PlainText.Length - 1
                ReceivedDecryptedFrame(i) = PlainText(i - 3)
            Next

            ' A decrypted payload whose class byte is the security class goes back through
            ' ProcessIncomingSecure, with True as its second argument, instead of to the general
            ' handler.
            If ReceivedDecryptedFrame(3) = Convert.ToByte(&H98) Then 'is the decrypted frame itself a Secure Message Encapsulated frame (Security command class) - this is an illegal frame.
                If gDebugLog Then Util.LogDebugSecure("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Recursively calling ProcessIncomingSecure")
                ProcessIncomingSecure(ReceivedDecryptedFrame, True)
            Else

                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")################################")
                Dim cmnd As Zensys.ZWave.CommandClasses.Types
                Try
                    ' If the class byte cannot be converted, COMMAND_CLASS_MARK is used. cmnd only
                    ' shapes the log text below, not where the frame is sent.
                    cmnd = CType(ReceivedDecryptedFrame(3), Zensys.ZWave.CommandClasses.Types)
                Catch ex As Exception
                    cmnd = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
                End Try

                If cmnd = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                    Dim SecCmnd As ZW_ConstantsEnums.ZW_SECURITY = CType(ReceivedDecryptedFrame(4), ZW_ConstantsEnums.ZW_SECURITY)
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")   DECRYPTED SECURITY PAYLOAD Class=" & cmnd.ToString & ", Command=" & SecCmnd.ToString _
                                                          & ", Passing it back to the ApplicationCommandHandler.")

                Else
                    If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")   DECRYPTED SECURITY PAYLOAD Class=" & cmnd.ToString _
                                                          & ", Passing it back to the ApplicationCommandHandler.")

                End If
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")################################")
                ' The handler receives the plaintext as though it had arrived unencrypted, with
                ' the original status byte and source node.
                ApplicationCommandHandler_Stuffer(ReceivedDecryptedFrame)

            End If

        Catch ex As Exception
            ' Errors, including index errors from malformed data, end here. The message is logged
            ' only when gDebugLog is set, and the frame is dropped.
            Dim msg As String
            msg = "Exception processing Security Message Encapsulation frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)

        End Try

    End Sub

    ''' <summary>
    ''' Parses another node's list of secure command classes. Bytes from index 3 onward are
    ''' supported classes until a 239 byte, after which they are controlled classes. Non-empty lists
    ''' are stored in MyNetwork for that node and mark it as having secure classes; unencrypted
    ''' reports are ignored.
    ''' </summary>
    Private Sub ProcessIncomingSecure_Handle_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(ByVal Data() As Byte, ByVal source As Byte, ByVal IsSecure As Boolean)
        'This is a secure version of the SECURITY_COMMANDS_SUPPORTED_REPORT
        Dim ListLength As Integer
        Try
            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: START - IsSecure=" & IsSecure.ToString)
            If IsSecure Then
                Dim SupportedMark As Boolean = False
                Dim SupportList As New List(Of Zensys.ZWave.CommandClasses.Types)
                Dim ControlsList As New List(Of Zensys.ZWave.CommandClasses.Types)

                For pos = 3 To Data.Length - 1
                    ' The per-byte Try means one byte that fails to convert is skipped without
                    ' losing the rest of the list.
                    Try
                        If Data(pos) = 239 Then
                            If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")SECURE command classes received MARK")
                            SupportedMark = True
                        Else
                            If SupportedMark = False Then
                                SupportList.Add(CType(Data(pos), Zensys.ZWave.CommandClasses.Types))
                                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: Supports..." & CType(Convert.ToInt32(Data(pos)), Zensys.ZWave.CommandClasses.Types).ToString())
                            Else
                                ControlsList.Add(CType(Data(pos), Zensys.ZWave.CommandClasses.Types))
                                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: Controls..." & CType(Convert.ToInt32(Data(pos)), Zensys.ZWave.CommandClasses.Types).ToString())
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' The 239 marker itself is not counted. Example: bytes 25 86 EF 20 from index 3
                ' give two supported, one controlled, total 3.
                ListLength = SupportList.Count + ControlsList.Count
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")**** SECURITY_COMMANDS_SUPPORTED_REPORT: Total Count=" & ListLength.ToString)
                Util.LogInfo("Received information on " & ListLength.ToString & " secure command classes from node " & source.ToString)

                ' An empty list leaves the node's stored value unchanged rather than clearing it.
                If gZWave IsNot Nothing AndAlso LocalRoot(source) IsNot Nothing Then 'Make sure that the system is working normally and that the node entery is not null.
                    If SupportList.Count > 0 Then
                        MyNetwork.Classes_Supported_Secure(source) = SupportList.ToArray
                        MyNetwork.Secure_Classes_Present(source) = True
                    End If
                    If ControlsList.Count > 0 Then
                        MyNetwork.Classes_Controlled_Secure(source) = ControlsList.ToArray
                        MyNetwork.Secure_Classes_Present(source) = True
                    End If
                End If
                If gDebugLog Then Util.LogDebugSecure("(N" & source.ToString & ")----ProcessIncomingSecure, SECURITY COMMANDS SUPPORTED REPORT: Passing the decrypted payload to the ApplicationCommandHandler")
            End If

        Catch ex As Exception
            Dim msg As String
            msg = "Exception processing Security Commands Supported Report frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Answers a secure Commands Supported Get by sending our own report back to the source. The
    ''' report is built as 0x98, 3, a zero reports-to-follow byte, the supported classes, the marker
    ''' byte, then the controlled classes. Example: supported 25 00 86 with no controlled classes
    ''' gives 98 03 00 25 86 EF. Requests that arrived unencrypted get no reply.
    ''' </summary>
    Private Sub ProcessIncomingSecure_SECURITY_SECURITY_COMMANDS_SUPPORTED_REPORT(ByVal Data() As Byte, ByVal source As Byte, ByVal IsSecure As Boolean)
        Try
            If IsSecure Then
                Dim Mark As Byte = 0
                Dim Supported() As Byte = Nothing
                Dim Controlled() As Byte = Nothing
                Dim SECURITY_COMMANDS_SUPPORTED_REPORT() As Byte = Nothing
                ' Fills all three ByRef outputs; its count return value is not used here.
                SupportedCommandClasses(Supported, Controlled, Mark)

                Dim tempPacket As New List(Of Byte)

                tempPacket.Add(Convert.ToByte(&H98)) 'Security command class
                tempPacket.Add(Convert.ToByte(3)) 'SECURITY_COMMANDS_SUPPORTED_REPORT

                tempPacket.Add(0) 'reports to follow

                If Supported IsNot Nothing AndAlso Supported.Length > 0 Then

                    For Each cc As Byte In Supported
                        ' Zero entries are dropped so they never appear in the report as class
                        ' bytes.
                        If Not cc = 0 Then
                            tempPacket.Add(cc)
                        End If
                    Next
                End If

                ' The marker is written even when no controlled classes follow.
                tempPacket.Add(Mark)

                If Controlled IsNot Nothing AndAlso Controlled.Length > 0 Then

                    For Each cc As Byte In Controlled

                        If Not cc = 0 Then
                            tempPacket.Add(cc)
                        End If

                    Next
                End If

                SECURITY_COMMANDS_SUPPORTED_REPORT = tempPacket.ToArray

                If gDebugLog Then Util.LogDebugSecure("Received SECURITY_COMMANDS_SUPPORTED_GET - sending list in response.")

                ' Sent through ZW_SendDataSecure, so the reply is itself encrypted; the length
                ' passed is the whole report array.
                ZW_SendDataSecure(source, SECURITY_COMMANDS_SUPPORTED_REPORT, SECURITY_COMMANDS_SUPPORTED_REPORT.Length, False)
            End If


        Catch ex As Exception
            Dim msg As String
            msg = "Exception processing Security Commands Supported GET frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Accepts a new network key only under four conditions: this node is marked added securely,
    ''' the frame was encrypted, the source passes ValidNode, and the frame has at least 18 bytes
    ''' (two header bytes plus 16 key bytes at indexes 2..17). The key is copied into networkKey,
    ''' LoadKeys and SaveKey run, and a Network Key Verify frame is sent back securely.
    ''' </summary>
    Private Sub ProcessIncomingSecure_SECURITY_NETWORK_KEY_SET(ByVal Data() As Byte, ByVal source As Byte, ByVal IsSecure As Boolean)
        'This method received the Network Key set by a master - which have to be done securely.
        Try
            If m_AddedSecurely AndAlso IsSecure AndAlso ValidNode(source) AndAlso Data IsNot Nothing AndAlso Data.Length > 17 Then

                Dim tempData(15) As Byte
                For i As Integer = 0 To 15
                    tempData(i) = Data(i + 2)
                Next
                ' networkKey must already hold at least 16 bytes, since CopyTo overwrites its
                ' first 16 in place.
                tempData.CopyTo(networkKey, 0)
                LoadKeys()
                SaveKey()

                Util.LogInfo("<b>New Security Key received from node " & source.ToString & " and is now activated.</b>", , "#E99B00")
                If gDebugLog Then Util.LogDebugSecure("Network Key received")

                ' The verify frame is sent only after LoadKeys and SaveKey have run on the new
                ' networkKey.
                ZW_SendDataSecure(source, Zensys.ZWave.FrameGenerator.Zw_NetworkKeyVerifyFrame, Zensys.ZWave.FrameGenerator.Zw_NetworkKeyVerifyFrame.Length, False)
            Else
                ' An unencrypted or short key frame also ends here. Any later key set is then
                ' refused until m_AddedSecurely is set again.
                m_AddedSecurely = False

            End If

        Catch ex As Exception
            Dim msg As String
            msg = "Exception processing Security Network Key SET frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)

        End Try

    End Sub

    ''' <summary>
    ''' Reads the requested scheme from Data(2). A 0 marks us added securely and sets our scheme to
    ''' 0 only if it was 0 or 1; a 1 marks us added securely without changing the scheme; a 2 clears
    ''' the flag; any other value leaves the flag as it was. When the flag ends up set, a Scheme
    ''' Report carrying m_securityScheme is sent back securely. Data shorter than three bytes raises
    ''' an index error that the Catch logs.
    ''' </summary>
    Private Sub ProcessIncomingSecure_SECURITY_SCHEME_INHERIT(ByVal Data() As Byte, ByVal source As Byte, ByVal IsSecure As Boolean)
        'This method applies the security scheme that the including controller asks us to inherit.
        Try
            If Not IsSecure Then Exit Sub

            Dim TryScheme As Byte = Data(2)
            Select Case TryScheme
                Case 0 ' No scheme
                    m_AddedSecurely = True
                    If m_securityScheme = Convert.ToByte(0) OrElse m_securityScheme = Convert.ToByte(1) Then
                        m_securityScheme = 0
                    Else
                        'error
                        If gDebugLog Then Util.LogDebugSecure("Ilegal Scheme Inheritance: " & TryScheme.ToString)
                    End If
                Case 2 ' All other schemes
                    m_AddedSecurely = False
                Case 1 'Advanced Encryption Standard (AES)
                    m_AddedSecurely = True
                    If m_securityScheme = Convert.ToByte(1) Then

                    ElseIf m_securityScheme = Convert.ToByte(0) Then
                        m_AddedSecurely = True
                    Else
                        'error
                        If gDebugLog Then Util.LogDebugSecure("Ilegal Scheme Inheritance: " & TryScheme.ToString)
                    End If
            End Select

            If m_AddedSecurely Then
                ZW_SendDataSecure(source, Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme), Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme).Length, False)
                If gDebugLog Then Util.LogDebugSecure("Inherited Security Scheme from Including controller: " & m_securityScheme.ToString)
            Else
                If gDebugLog Then Util.LogDebugSecure("Inherited Security Scheme from Including controller is INVALID: " & TryScheme.ToString)
            End If

        Catch ex As Exception
            Dim msg As String
            msg = "Exception processing Security Scheme Inherit frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)

        End Try

    End Sub

    ''' <summary>
    ''' Only records that a Scheme Report arrived, by setting
    ''' NetworkKeySecuritySchemeInheritReportRecieved. The frame's bytes are not read, and the flag
    ''' is set before the Try, so it is set for any report.
    ''' </summary>
    Private Sub ProcessIncomingSecure_SECURITY_SCHEME_REPORT(ByVal Data() As Byte, ByVal source As Byte)

        NetworkKeySecuritySchemeInheritReportRecieved = True

        Try

        Catch ex As Exception
            Dim msg As String
            msg = "Exception processing Security Scheme Report frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)

        End Try

    End Sub

    ''' <summary>
    ''' Handles a Scheme Get from an including controller. Data(2) is the offered scheme; it is
    ''' matched against m_securityScheme to set m_AddedSecurely and to choose which form of
    ''' NetworkKeyExchangeKeySet to call. Afterwards, temporary keys are loaded for the source and
    ''' our scheme is reported back through MASTER_Send_Data_Security.
    ''' </summary>
    Private Sub ProcessIncomingSecure_SECURITY_SCHEME_GET(ByVal Data() As Byte, ByVal source As Byte)
        If Data Is Nothing Then Exit Sub
        ' Data(2) is read below, so at least three bytes are required.
        If Data.Length < 3 Then Exit Sub

        Try

            Dim TrySecurityScheme As Byte = Data(2)

            Select Case TrySecurityScheme
                Case 0 'From IZW
                    m_AddedSecurely = True
                    If m_securityScheme = 0 OrElse m_securityScheme = 1 Then
                        ' The False form with a two-element array is used when offered scheme 0
                        ' meets our scheme 0 or 1.
                        NetworkKeyExchangeKeySet(False, New Byte(1) {})
                    Else
                        If gDebugLog Then Util.LogDebugSecure("No common security scheme: " & TrySecurityScheme.ToString)
                    End If
                Case 2
                    m_AddedSecurely = False
                    If m_securityScheme = 1 OrElse m_securityScheme = 2 Then
                        ' Offered scheme 2 clears m_AddedSecurely but still calls the True form
                        ' when our scheme is 1 or 2.
                        NetworkKeyExchangeKeySet(True, Nothing)
                        If gDebugLog Then Util.LogDebugSecure("Exchanging key")
                    Else
                        If gDebugLog Then Util.LogDebugSecure("No common security scheme: " & TrySecurityScheme.ToString)
                    End If
                Case 1
                    m_AddedSecurely = True
                    If m_securityScheme = 1 Then
                        NetworkKeyExchangeKeySet(True, Nothing)
                        If gDebugLog Then Util.LogDebugSecure("Exchanging key")
                    ElseIf m_securityScheme = Convert.ToByte(0) Then
                        NetworkKeyExchangeKeySet(False, New Byte(1) {})
                    Else
                        If gDebugLog Then Util.LogDebugSecure("No common security scheme: " & TrySecurityScheme.ToString)
                    End If

            End Select

            ' Runs for every offered value, including the no-common-scheme cases and values
            ' outside 0..2.
            LoadTemporaryKeys(False, source)

            ' The report carries our current m_securityScheme, not the offered value.
            MASTER_Send_Data_Security(source, Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme), False)
        Catch ex As Exception
            Dim msg As String
            msg = "Exception processing Security Scheme GET frame from node " & source.ToString & " : = " & ex.Message
            If gDebugLog Then Util.LogDebugSecure(msg)

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Generates a List of all command classes that this controller supports - by inferring that if we have a class available that it is supported by us.
    ''' </summary>
    ''' <param name="Supported"></param>
    ''' <param name="Controlled"></param>
    ''' <param name="Mark"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SupportedCommandClasses(ByRef Supported() As Byte, ByRef Controlled() As Byte, ByRef Mark As Byte) As Byte ' Zw_SupportedCommandClasses
        ' Fills Supported from CCUse, Controlled from an empty list and Mark with 239, and returns
        ' their combined length plus one for the marker. Example: 12 supported and 0 controlled
        ' return 13.
        Dim SuppList As New List(Of Byte)
        Dim ContList As New List(Of Byte)

        Try
            ' ContList is never filled, so Controlled is an empty array whenever this step
            ' succeeds.
            SuppList = CCUse.GetSupported

            Supported = SuppList.ToArray
            Mark = Convert.ToByte(239)
            Controlled = ContList.ToArray
            Dim ListLen As Byte = 0
            ' A Nothing or empty array adds nothing to the count.
            If Supported Is Nothing Then ' sometime Security has 0 supported commands as value might be that that is not true
            ElseIf Supported.Length < 1 Then
            Else

                ListLen = Supported.Length
            End If
            If Controlled Is Nothing Then ' sometime Security has 0 supported commands as value might be that that is not true
            ElseIf Controlled.Length < 1 Then
            Else

                ListLen += Controlled.Length
            End If


            ' The extra one counts the marker byte written between the two lists.
            ListLen += 1

            Return ListLen

        Catch ex As Exception
            Util.LogError("Exception creating lists of supported and controlled command classes: " & ex.Message)

            ' On an exception the count is 0, and the ByRef outputs keep whatever was assigned
            ' before the failure. If GetSupported throws, none are set and Mark keeps the caller's
            ' value.
            Return 0

        End Try

    End Function

#Region "Helper Functions"

    ''' <summary>
    ''' Advances the shared sequenceCounter and returns it, wrapping to 0 after 15 so results stay
    ''' in 0..15, the range of the four-bit ID masked with 15 above. Example: 14 gives 15, 15 gives
    ''' 0, 0 gives 1; a value above 15 also resets to 0.
    ''' </summary>
    Private Function GetSequenceCounter() As Integer
        If sequenceCounter >= 15 Then
            sequenceCounter = 0
        Else
            sequenceCounter += 1
        End If
        GetSequenceCounter = sequenceCounter

    End Function

    ''' <summary>
    ''' The result is preset to 0, so any header type not listed in the Select returns 0 rather than
    ''' a header byte.
    ''' </summary>
    Private Function Get_Security_Header(ByVal Type As SecurityHeaderType) As Byte
        Get_Security_Header = 0
        Select Case Type
            Case SecurityHeaderType.Message
                Get_Security_Header = CByte(&H81)
            Case SecurityHeaderType.Message_with_NReq
                Get_Security_Header = CByte(&HC1)
            Case SecurityHeaderType.Nonce
                Get_Security_Header = CByte(&H80)
            Case SecurityHeaderType.Nonce_Request
                Get_Security_Header = CByte(&H40)
        End Select
    End Function

#End Region

End Class
End Namespace
