' Builds and protects security-encapsulated Z-Wave frames and runs the key exchange used when a
' secure node is added, plus a holder class for add, remove and replicate operations.
' NetworkKeySet resets the temporary exchange key, derives working keys from it with
' LoadTemporaryKeys, and sends the network key secured with those keys; LoadKeys derives the same
' pair of keys from networkKey instead. EncryptPayload, DecryptPayload, MakeAuthTag and
' VerifyAuthTag all use the shared encKey and authKey fields, so whichever key load ran last
' decides which key they use. PRNGUpdate and PRNGOutput share innerState: each output call
' advances it, and the update call mixes RandomBuffer into it.
Option Strict Off
Option Explicit On


Imports Zensys.ZWave.Enums
Imports HSPI_ZWave.ZWaveAPI
Imports Scheduler
Imports System.Convert

Namespace HSPI_ZWave

Partial Friend Class ZWaveAPI
    Inherits Object

    ''' <summary>
    ''' Builds a frame with two header bytes, the IV, the optional encrypted payload, the receiver's
    ''' nonce ID byte and the MAC, in that order. IV and MAC must not be Nothing because their
    ''' lengths size the array.
    ''' </summary>
    Private Function ZW_SecurityEncapsulationMessageNonceGetFrame(ByVal IV As Byte(), ByVal encryptedPayload As Byte(), ByVal receiversNonceId As Byte, ByVal MAC As Byte()) As Byte()
        'This generates the encapsulated frame that is sent, and is
        '[CC][CMDCLASS][IV 8 bytes][encrypted payload n-1 bytes][receivers nonce ID 1 byte][MAC][8]bytes
        'It excludes the source and destination ID bytes
        Dim buf As Integer = 0
        Dim data_frame() As Byte
        If Not encryptedPayload Is Nothing Then
            ' The +1 and -1 terms cancel, so the upper bound is the total length minus one. With
            ' an 8-byte IV, a 5-byte payload and an 8-byte MAC the bound is 23, which gives a
            ' 24-byte frame.
            ReDim data_frame(1 + 1 + IV.Length + encryptedPayload.Length + 1 + MAC.Length - 1 + 1 - 1)
        Else
            ReDim data_frame(1 + 1 + IV.Length + 1 + MAC.Length - 1 + 1 - 1)
        End If

        ' buf is the write cursor and advances by one after every byte, so each section lands
        ' directly after the one before it.
        data_frame(buf) = ToByte(ZW_CommandClass.Security)
        buf += 1
        'SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET = 0xC1,
        data_frame(buf) = &HC1
        buf += 1

        For i As Integer = 0 To IV.Length - 1
            data_frame(buf) = IV(i)
            buf += 1
        Next

        If Not encryptedPayload Is Nothing Then
            'now write the encrypted command
            For i As Integer = 0 To encryptedPayload.Length - 1
                data_frame(buf) = encryptedPayload(i)
                buf += 1
            Next
        End If

        ' The nonce ID sits between the payload and the MAC. VerifyAuthTag skips exactly this one
        ' byte when it locates the MAC.
        data_frame(buf) = receiversNonceId
        buf += 1

        For i As Integer = 0 To MAC.Length - 1
            data_frame(buf) = MAC(i)
            buf += 1
        Next


        Return data_frame
    End Function

    ''' <summary>
    ''' Encrypts with encKey in OFB mode using the caller's IV. Only the first length bytes are kept
    ''' when length is shorter than the array; otherwise the whole array is encrypted.
    ''' </summary>
    Friend Function EncryptPayload(ByVal source As Byte(), ByVal length As Byte, ByVal IV As Byte()) As Byte()
        If length < source.Length Then
            ' A length of 0 gives an upper bound of -1, which makes an empty array, so nothing is
            ' encrypted.
            Dim tmp((length - 1) + 1 - 1) As Byte
            For I As Integer = 0 To length - 1
                tmp(I) = source(I)
            Next
            source = tmp
        End If

        ' The result is read back from source, so the code relies on AES_OFB transforming the
        ' array in place.
        AESEngine.AES_OFB(encKey, IV, source, False)
        Return source
    End Function

    ''' <summary>
    ''' OFB mode uses the same keystream for encryption and decryption, so this is the same call as
    ''' EncryptPayload, and it uses the same encKey and IV.
    ''' </summary>
    Friend Function DecryptPayload(ByVal cipherText As Byte(), ByVal nodeId As Byte, ByVal IV As Byte()) As Byte()
        'Returns only the decrypted payload (without authentication data)

        AESEngine.AES_OFB(encKey, IV, cipherText, False)
        Return cipherText
    End Function

    ''' <summary>
    ''' Computes AES CBC-MAC over the payload with authKey, using the serialized auth data as the
    ''' leading block input. Only the first 8 of the 16 output bytes are returned as the MAC.
    ''' </summary>
    Friend Function MakeAuthTag(ByVal payload As Byte(), ByRef LocalAuth As Classes_Other_Security.ZWaveSecurityAuthData) As Byte()
        Dim output(16 - 1) As Byte

        AESEngine.AES_CBCMAC(authKey, LocalAuth.ToByteArray, payload, output)
        'Now we take the first 8 bytes of the output as the mac.
        Dim ret(8 - 1) As Byte
        For i As Integer = 0 To 8 - 1
            ret(i) = output(i)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Recomputes the MAC over the encrypted section of a received frame and compares it with the
    ''' 8-byte MAC carried at the frame's end. A missing or short auth IV, or a frame under 19
    ''' bytes, returns False without computing anything.
    ''' </summary>
    Friend Function VerifyAuthTag(ByVal payload As Byte(), ByRef LocalAuth As Classes_Other_Security.ZWaveSecurityAuthData) As Boolean
        If LocalAuth Is Nothing Then Return False
        If LocalAuth.IV Is Nothing Then Return False

        ' The auth data IV must hold 16 bytes, which is twice the 8 IV bytes carried in the frame
        ' itself.
        If LocalAuth.IV.Length < 16 Then Return False

        'Header (2), IV (8), receivers nonce ID (1) and MAC (8) must all be present
        If payload Is Nothing OrElse payload.Length < 19 Then Return False

        'Takes a secure command, pulls out the sent mac
        'Calculates the mac locally
        'and verifies that they match
        'This should be the completed payload, containing the auth tag.

        'Local copy of payload without mac and nonce
        Dim tmp(payload.Length - 20) As Byte
        ' tmp has payload.Length - 19 bytes, taken from the bytes after the 2 header bytes and the
        ' 8 IV bytes. For a 25-byte frame that means 6 bytes at indexes 10 to 15, then the nonce
        ' ID at 16 and the MAC at 17 to 24.
        For i As Integer = 10 To (10 + tmp.Length - 1)
            tmp(i - 10) = payload(i)
        Next

        'Get the mac
        Dim sentMac(8 - 1) As Byte
        ' Starts one byte past the payload section so that the nonce ID byte is left out of the
        ' MAC.
        For i As Integer = (10 + tmp.Length + 1) To (payload.Length - 1)
            sentMac(i - (10 + tmp.Length + 1)) = payload(i)
        Next

        'Calculating the authtag on the payload
        Dim localmac(16 - 1) As Byte
        ' The local MAC uses the same CBC-MAC and the same 8-byte truncation as MakeAuthTag, so
        ' tags made there verify here when the auth data matches.
        AESEngine.AES_CBCMAC(authKey, LocalAuth.ToByteArray, tmp, localmac)
        Dim locmac(8 - 1) As Byte
        For i As Integer = 0 To 8 - 1
            locmac(i) = localmac(i)
        Next

        Return Util.IIf(ByteArrayEquals(locmac, sentMac), True, False)
    End Function

    ''' <summary>
    ''' Derives authKey by AES-ECB encrypting sixteen 0x55 bytes under networkKey, and encKey by
    ''' encrypting sixteen 0xAA bytes. This replaces any temporary keys loaded earlier.
    ''' </summary>
    Private Sub LoadKeys()
        'Key load
        Dim tmp() As Byte

        'Set authentication key
        tmp = Classes_Other_Security.ZWaveAES.RepeatByte16(&H55)
        AESEngine.AES_ECB(networkKey, tmp, authKey)

        'Set encryption key
        tmp = Classes_Other_Security.ZWaveAES.RepeatByte16(&HAA)
        AESEngine.AES_ECB(networkKey, tmp, encKey)
    End Sub

    ''' <summary>
    ''' Uses the same derivation as LoadKeys but with temporaryExchangeKey as the base. When verify
    ''' is True, the keys are only reloaded for the node that opened the exchange; other nodes leave
    ''' the keys untouched.
    ''' </summary>
    Private Sub LoadTemporaryKeys(ByVal verify As Boolean, ByVal tempNodeId As Byte)
        If verify AndAlso (tempNodeId = temporaryExchangeNodeId) Then

            'Set authentication key
            Dim tmp() As Byte = Classes_Other_Security.ZWaveAES.RepeatByte16(&H55)
            AESEngine.AES_ECB(temporaryExchangeKey, tmp, authKey)

            'Set encryption key
            tmp = Classes_Other_Security.ZWaveAES.RepeatByte16(&HAA)
            AESEngine.AES_ECB(temporaryExchangeKey, tmp, encKey)
        ElseIf Not verify Then
            ' Restarts the timer with a 3000 ms interval each time an exchange starts. It is
            ' disabled first so that the new interval takes effect from now.
            Me.temporaryExchangeKey_Timer.Enabled = False
            Me.temporaryExchangeKey_Timer.Interval = 3000
            Me.temporaryExchangeKey_Timer.Enabled = True
            Me.temporaryExchangeKey_Timer.Start()
            temporaryExchangeNodeId = tempNodeId

            'Set authentication key
            Dim tmp() As Byte = Classes_Other_Security.ZWaveAES.RepeatByte16(&H55)
            AESEngine.AES_ECB(temporaryExchangeKey, tmp, authKey)

            'Set encryption key
            tmp = Classes_Other_Security.ZWaveAES.RepeatByte16(&HAA)
            AESEngine.AES_ECB(temporaryExchangeKey, tmp, encKey)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Order matters here. The temporary key is reset first, then the frame carrying networkKey is
    ''' built, then the temporary working keys are loaded, and only then is the frame sent secured
    ''' with them. Any exception is logged and reported as TRANSMIT_COMPLETE_FAIL.
    ''' </summary>
    Friend Function NetworkKeySet(ByVal nodeId As Byte) As ZW_ControllerConst.SEND_DATA_Status
        Dim network_key_frame() As Byte
        Dim ret As ZW_ControllerConst.SEND_DATA_Status
        Try
            ' Goes through the non-generate path. The two-element array does not pass the 20-digit
            ' length check, so the key is filled from the freshly created tmpHexKey buffer.
            NetworkKeyExchangeKeySet(False, New Byte(1) {})
            network_key_frame = Zensys.ZWave.FrameGenerator.Zw_NetworkKeySetFrame(networkKey)
            LoadTemporaryKeys(False, nodeId)

            ret = ZW_ControllerConst.SEND_DATA_Status.Unset
            ' The length is cast to Byte, so the frame is assumed to fit within 255 bytes.
            ret = Me.ZW_SendDataSecure(nodeId, network_key_frame, CType(network_key_frame.Length, Byte), False)
            Return ret
        Catch ex As Exception
            Util.LogError("Exception setting the network key while adding a secure node (" & Util.Erl().ToString() & "):" & ex.Message, Nothing, "")
            Util.LogDebug("Exception setting the network key while adding a secure node (" & Util.Erl().ToString() & "):" & ex.Message, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try
    End Function

    ''' <summary>
    ''' Builds a security scheme inherit frame naming scheme 0 and sends it secured with whatever
    ''' encKey and authKey are currently loaded. Unlike NetworkKeySet, exceptions are not caught
    ''' here.
    ''' </summary>
    Friend Function NetworkKeySecuritySchemeInherit(ByVal nodeid As Byte) As ZW_ControllerConst.SEND_DATA_Status
        Dim security_scheme_inherit_frame() As Byte

        security_scheme_inherit_frame = Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeInheritFrame(CType(ZW_ControllerConst.SECURITY_SCHEME.ZW_SECURITY_SCHEME_0, Byte))
        Dim ret As ZW_ControllerConst.SEND_DATA_Status
        ret = ZW_ControllerConst.SEND_DATA_Status.Unset

        ret = Me.ZW_SendDataSecure(nodeid, security_scheme_inherit_frame, CType(security_scheme_inherit_frame.Length, Byte), False)
        Return ret
    End Function

    ''' <summary>
    ''' Fills temporaryExchangeKey either from 20 freshly generated octal digits or from 20 digits
    ''' supplied by the caller. In both cases the digits are packed two per byte into the first 10
    ''' bytes, and the last 6 bytes are zero.
    ''' </summary>
    Friend Sub NetworkKeyExchangeKeySet(ByVal generate As Boolean, ByVal tempOctalKey() As Byte)
        If generate Then
            'The temporary exchange key is a 35 digit alphanumeric string
            'It can be expanded into a 40 digit octal string by writing each octal part as a a set of 5 bits, after stripping of the leading 00000 3 bits. giving 40 three bit groups, totalling 15 bytes but for convenience this is padded to 16 bytes
            '35 - 20 random (octal) digits and 15 zeros (part of the standard)

            'The second portion needs to be printed in base 8
            Dim ctr As Integer = 0

            'This will be the random set of bytes
            Dim byteChoices(7) As Byte
            ' PRNGOutput writes 8 bytes into byteChoices, and ctr indexes the next unused one.
            PRNGOutput(byteChoices)

            Dim cnt As Integer = 0
            ' Uses rejection sampling: only bytes from 0 to 7 are kept, so every digit is uniform
            ' over the octal range. Since 8 of 256 values pass, about 640 bytes, or 80 PRNG calls,
            ' are needed on average.
            Do While cnt < 20
                'Value will be between 0 and 255
                If ctr = 8 Then
                    PRNGOutput(byteChoices)
                    ctr = 0
                End If
                'And check that the random value is E <= 7
                If byteChoices(ctr) <= 7 Then
                    ' Assumes temporaryOctalExchangeKey has room for 20 digits.
                    temporaryOctalExchangeKey(cnt) = byteChoices(ctr)
                    cnt += 1
                End If
                ctr += 1
            Loop

            Dim UnNest As Integer = 0
            Dim tmp As Byte
            ' Each key byte packs two digits, the first in the high nibble and the second in the
            ' low nibble. For example, digits 3 and 5 give 0x35. Ten bytes consume all 20 digits.
            For I As Integer = 0 To 15
                If I < 10 Then
                    'Then we need to bit shift and join things
                    tmp = temporaryOctalExchangeKey(UnNest) << 4
                    UnNest += 1
                    tmp = tmp Or temporaryOctalExchangeKey(UnNest)
                    temporaryExchangeKey(I) = tmp
                    UnNest += 1
                Else
                    temporaryExchangeKey(I) = 0
                End If
            Next
        Else
            Dim tmpHexKey(15) As Byte
            ' Input of any length other than 20 skips the packing, leaving tmpHexKey as it was
            ' created.
            If tempOctalKey.Length = 20 Then

                'Need to bit shift and join.
                Dim UnNest As Integer = 0
                Dim tmp As Byte

                For I As Integer = 0 To 15

                    If I < 10 Then
                        'Then we need to bit shift and join things
                        tmp = tempOctalKey(UnNest) << 4
                        UnNest += 1
                        tmp = tmp Or tempOctalKey(UnNest)
                        tmpHexKey(I) = tmp
                        UnNest += 1

                    Else
                        tmpHexKey(I) = 0
                    End If
                Next

            Else

            End If
            ' Copies the 16-byte buffer over the whole key, so no byte from an earlier key
            ' survives.
            For I As Integer = 0 To 15
                If I < tmpHexKey.Length Then
                    temporaryExchangeKey(I) = tmpHexKey(I)
                Else
                    temporaryExchangeKey(I) = 0
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Thin wrapper around Debug_Frame for logging byte arrays.
    ''' </summary>
    Friend Shared Function DisplayAsBytes(ByVal bytes() As Byte) As String
        Return Debug_Frame(bytes)
    End Function

    ''' <summary>
    ''' Shows a 16-byte IV as two labelled halves, with the first 8 bytes as SN and the last 8 as
    ''' RN. Any other length falls back to a plain dump.
    ''' </summary>
    Friend Shared Function DisplayIV(ByVal bytes() As Byte) As String
        If bytes.Length <> 16 Then Return Debug_Frame(bytes)
        Dim SN_IV(7) As Byte
        Dim RN_IV(7) As Byte
        Try
            Array.Copy(bytes, 0, SN_IV, 0, 8)
        Catch ex As Exception

        End Try
        Try
            Array.Copy(bytes, 8, RN_IV, 0, 8)
        Catch ex As Exception

        End Try
        Return "SN=" & Debug_Frame(SN_IV) & ", RN=" & Debug_Frame(RN_IV)
    End Function


    ''' <summary>
    ''' Two Nothing arrays count as equal, but one Nothing and one non-Nothing array do not.
    ''' Otherwise the lengths must match, and the comparison stops at the first differing byte.
    ''' </summary>
    Friend Function ByteArrayEquals(ByVal array1() As Byte, ByVal array2() As Byte) As Boolean
        If array1 Is Nothing AndAlso array2 Is Nothing Then Return True
        If array1 Is Nothing OrElse array2 Is Nothing Then Return False
        If array1.Length <> array2.Length Then Return False
        For i As Integer = 0 To array1.Length - 1
            If array1(i) <> array2(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Mixes RandomBuffer into innerState. The first 16 bytes go to K1 and later bytes go to K2
    ''' starting at index 0, then a two-round AES chain is computed and folded into the state.
    ''' </summary>
    Private Sub PRNGUpdate()
        Dim ents() As Byte = Me.RandomBuffer

        For I As Integer = 0 To ents.Length - 1
            If I < 16 Then
                K1(I) = ents(I)
            Else
                K2(I - 16) = ents(I)
            End If
        Next


        'Step 1
        ReDim H0(16 - 1) : For i As Integer = 0 To H0.Length - 1 : H0(i) = &HA5 : Next
        ' H1 is the constant block of 0xA5 bytes encrypted under K1.
        AESEngine.AES_ECB(K1, H0, H1)

        'Step 2
        For i As Integer = 0 To H1.Length - 1
            H1(i) = H1(i) Xor H0(i)
        Next
        ' H1 is XORed with H0 before this encryption, and the result is fed forward again in step
        ' 3.
        AESEngine.AES_ECB(K2, H1, H2)


        'Step 3
        For i As Integer = 0 To H2.Length - 1
            H2(i) = H2(i) Xor H1(i)
        Next


        'Step 4
        Dim out(16 - 1) As Byte
        ' The new state key is the old state XORed with H2. Encrypting the constant 0x36 block
        ' under it replaces innerState, so earlier state cannot be read back from the output.
        For i As Integer = 0 To innerState.Length - 1
            out(i) = innerState(i) Xor H2(i)
        Next
        Dim H3(16 - 1) As Byte : For I As Integer = 0 To H3.Length - 1 : H3(I) = &H36 : Next
        ReDim innerState(16 - 1)
        AESEngine.AES_ECB(out, H3, innerState)
    End Sub

    ''' <summary>
    ''' Returns 8 pseudo-random bytes in the caller's array, which must hold at least 8 bytes, and
    ''' advances innerState each call. The output comes from the old state before it changes, so no
    ''' state value produces two outputs.
    ''' </summary>
    Friend Function PRNGOutput(ByVal output As Byte()) As Byte()
        Dim tmp16(16 - 1) As Byte

        ReDim Me.H0(16 - 1)
        For I As Integer = 0 To 15
            Me.H0(I) = &HA5
        Next


        ' The output block is the 0xA5 constant block encrypted under the current state.
        AESEngine.AES_ECB(Me.innerState, Me.H0, tmp16)

        'Step 3 Use state as an entropy source
        Dim H3(16 - 1) As Byte : For I As Integer = 0 To H3.Length - 1 : H3(I) = &H36 : Next
        Dim State2(Me.innerState.Length - 1) As Byte
        Me.innerState.CopyTo(State2, 0)    'So we are not encrypting with the same key twice
        ReDim Me.innerState(16 - 1)
        ' The state moves forward by encrypting a different constant, 0x36, under the old state,
        ' so the output block and the next state differ even though both come from the same key.
        AESEngine.AES_ECB(State2, H3, Me.innerState)

        'Actually output a random number
        For i As Integer = 0 To 7
            ' Only the first half of the 16-byte block is exposed, and the other 8 bytes are
            ' discarded.
            output(i) = tmp16(i)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Pairs a byte buffer with a count.
    ''' </summary>
    Friend Class transmitq_item
        Public buf() As Byte
        Public count As Integer
    End Class

    ''' <summary>
    ''' Holds a payload buffer together with a running count of how many of its bytes have arrived.
    ''' </summary>
    Private Class TransportSession
        Public Payload() As Byte
        Public BytesReceived As Integer
    End Class

    Partial Friend Class clsAddRemReplicate
        'This class is used to hold the settings of add-remove-replicate operations

        ''' <summary>
        ''' this is set by ZWaveAPI when an add/remove/replicate is progress. It is read by each of the organizations worker routines as it comes in off the queue.
        ''' </summary>
        ''' <remarks></remarks>
        Dim mvarAPI As ZWaveAPI = Nothing : Public Operation As eAddRemRep_Op = eAddRemRep_Op._Unset_
        ''' <summary>
        ''' OpResponse, Finished, OpRet and ProcError are public or friend fields for MainProc and
        ''' its callers to exchange results; nothing in this class's Start methods touches them.
        ''' </summary>
        Friend OpResponse As Response_Frame_Object = Nothing, Finished As Boolean, OpRet As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Public ProcError As Boolean = False
        Public NewRoot As clsZWaveRoot_3dot0 = Nothing
        Dim mvarFinishProtocol As Boolean = False, FinishFuncID As Byte = 0
        ''' <summary>
        ''' Each mode starts at 0xFE until a Start method stores the caller's mode, and Priority
        ''' starts as True.
        ''' </summary>
        Dim mvarPriority As Boolean = True, mvarANNmode As ZW_ControllerConst.ADD_NODE_NETWORK_mode = &HFE, mvarRNNmode As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode = &HFE, mvarSLmode As ZW_ControllerConst.LEARN_MODE_Mode = &HFE, mvarCCmode As ZW_ControllerConst.CONTROLLER_CHANGE_mode = &HFE
        Dim mvarRes As ControllerFunction = Nothing

        Dim MainProcThread As Threading.Thread

        ''' <summary>
        ''' Clears OpResponse and OpRet so a new instance starts with no result recorded.
        ''' </summary>
        Public Sub New(ByRef ARR_Target_API As ZWaveAPI)
            ' Throws when ARR_Target_API is Nothing, so mvarAPI is always set once construction succeeds.
            If ARR_Target_API Is Nothing Then Throw New Exception("ZWaveAPI is required at initialization to use this class!")
            mvarAPI = ARR_Target_API : OpResponse = Nothing : OpRet = Nothing
        End Sub

        Public ReadOnly Property Priority() As Boolean
            Get
                Priority = mvarPriority
            End Get
        End Property
        ''' <summary>
        ''' Write-only partner of Priority. The getter and setter are split into two properties, so
        ''' the value is read through Priority and written here.
        ''' </summary>
        Public WriteOnly Property Set_Priority() As Boolean
            Set(ByVal value As Boolean)
                mvarPriority = value
            End Set
        End Property

        Public ReadOnly Property Add_Node_Network_Mode() As ZW_ControllerConst.ADD_NODE_NETWORK_mode
            Get
                Add_Node_Network_Mode = mvarANNmode
            End Get
        End Property
        Public WriteOnly Property Set_Add_Node_Network_Mode() As ZW_ControllerConst.ADD_NODE_NETWORK_mode
            Set(ByVal value As ZW_ControllerConst.ADD_NODE_NETWORK_mode)
                mvarANNmode = value
            End Set
        End Property

        Public ReadOnly Property Remove_Node_Network_Mode() As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode
            Get
                Remove_Node_Network_Mode = mvarRNNmode
            End Get
        End Property
        Public WriteOnly Property Set_Remove_Node_Network_Mode() As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode
            Set(ByVal value As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode)
                mvarRNNmode = value
            End Set
        End Property

        Public ReadOnly Property Learn_Mode_Mode() As ZW_ControllerConst.LEARN_MODE_Mode
            Get
                Learn_Mode_Mode = mvarSLmode
            End Get
        End Property
        Public WriteOnly Property Set_Learn_Mode_Mode() As ZW_ControllerConst.LEARN_MODE_Mode
            Set(ByVal value As ZW_ControllerConst.LEARN_MODE_Mode)
                mvarSLmode = value
            End Set
        End Property

        Public ReadOnly Property Controller_Change_Mode() As ZW_ControllerConst.CONTROLLER_CHANGE_mode
            Get
                Controller_Change_Mode = mvarCCmode
            End Get
        End Property
        Public WriteOnly Property Set_Controller_Change_Mode() As ZW_ControllerConst.CONTROLLER_CHANGE_mode
            Set(ByVal value As ZW_ControllerConst.CONTROLLER_CHANGE_mode)
                mvarCCmode = value
            End Set
        End Property

        ''' <summary>
        ''' Sets the operation, mode and result holder before starting the thread, so MainProc sees
        ''' them when it runs. Each Start call replaces MainProcThread with a new thread.
        ''' </summary>
        Public Sub Start_ADD_NODE_TO_NETWORK(ByVal ANNMode As ZW_ControllerConst.ADD_NODE_NETWORK_mode, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Add_Node_to_Network : Set_Add_Node_Network_Mode = ANNMode : Set_Priority = True
            mvarRes = Res
            ' The thread name combines the operation with the Util.GTS() text, which tells
            ' concurrent operations apart in debugging.
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Add_Node_To_Network_" & Util.GTS() : MainProcThread.Start()
        End Sub

        ''' <summary>
        ''' The abort variants that take a FuncID store it in FinishFuncID for MainProc, and none of
        ''' them changes the stored mode or result holder.
        ''' </summary>
        Public Sub Start_ADD_NODE_TO_NETWORK_ABORT(ByVal FuncID As Byte)
            FinishFuncID = FuncID
            Operation = eAddRemRep_Op.Add_Node_to_Network_ABORT : Set_Priority = True
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Add_Node_To_Network_ABORT_" & Util.GTS() : MainProcThread.Start()
        End Sub

        Public Sub Start_LEARN_MODE_REPLICATE_RECEIVE_ABORT()
            Operation = eAddRemRep_Op.Set_Learn_Replicate_Receive_ABORT : Set_Priority = True
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Set_Learn_Mode_Replicate_Receive_ABORT_" & Util.GTS() : MainProcThread.Start()
        End Sub

        Public Sub Start_CONTROLLER_CHANGE_REPLICATE_SEND_ABORT(ByVal FuncID As Byte)
            FinishFuncID = FuncID
            Operation = eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary_ABORT : Set_Priority = True
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Controller_Change_Replicate_Send_Shift_Primary_ABORT_" & Util.GTS() : MainProcThread.Start()
        End Sub

        Public Sub Start_REMOVE_NODE_FROM_NETWORK_ABORT(ByVal FuncID As Byte)
            FinishFuncID = FuncID
            Operation = eAddRemRep_Op.Remove_Node_from_Network_ABORT : Set_Priority = True
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Remove_Node_From_Network_ABORT_" & Util.GTS() : MainProcThread.Start()
        End Sub

        ''' <summary>
        ''' Stores CCMode and Res before the thread starts; NetworkWideInclusion is not stored
        ''' anywhere.
        ''' </summary>
        Public Sub Start_CONTROLLER_CHANGE(ByVal CCMode As ZW_ControllerConst.CONTROLLER_CHANGE_mode, ByVal NetworkWideInclusion As Boolean, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Controller_Change_Replicate_Send_Shift_Primary : Set_Controller_Change_Mode = CCMode : Set_Priority = True
            mvarRes = Res
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Controller_Change_" & Util.GTS() : MainProcThread.Start()
        End Sub

        Public Sub Start_SET_LEARN_MODE_REPLICATE_RECEIVE(ByVal SLMode As ZW_ControllerConst.LEARN_MODE_Mode, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Set_Learn_Replicate_Receive : Set_Learn_Mode_Mode = SLMode : Set_Priority = True
            mvarRes = Res
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Set_Learn_Mode_Replicate_Receive_" & Util.GTS() : MainProcThread.Start()
        End Sub

        Public Sub Start_REMOVE_NODE_FROM_NETWORK(ByVal RNMode As ZW_ControllerConst.REMOVE_NODE_NETWORK_mode, ByRef Res As ControllerFunction)
            Operation = eAddRemRep_Op.Remove_Node_from_Network : Set_Remove_Node_Network_Mode = RNMode : Set_Priority = True
            mvarRes = Res
            MainProcThread = New Threading.Thread(AddressOf MainProc) : MainProcThread.Name = "Remove_Node_From_Network_" & Util.GTS() : MainProcThread.Start()
        End Sub

    End Class

End Class
End Namespace
