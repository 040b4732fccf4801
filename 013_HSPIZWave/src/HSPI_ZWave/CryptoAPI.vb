' Routes string encryption and decryption either to Scheduler.HSCompWebTable or, for legacy text,
' through a numeric prefix codec. EncryptData always hands off to HSCompWebTable, choosing its
' keyless call when password, salt and IV are all blank. DecryptData decodes the legacy layout
' itself. DecryptNumber reads the 8-character prefix, and the number found is appended to the
' password before the remaining text goes to EncryptDecrypt.
Namespace HSPI_ZWave
''' <summary>
''' Keyed strings and HSENC2-prefixed strings go to Scheduler.HSCompWebTable. Other strings use the legacy
''' format: an 8-character number prefix followed by the payload.
''' </summary>
Module CryptoAPI

    Private Const SERVICE_PROVIDER As String = "Microsoft Base Cryptographic Provider v1.0"
    Private Const KEY_CONTAINER As String = "Metallica"
    Private Const PROV_RSA_FULL As Integer = 1
    Private Const PP_NAME As Integer = 4
    Private Const PP_CONTAINER As Integer = 6
    Private Const CRYPT_NEWKEYSET As Integer = 8
    Private Const ALG_CLASS_DATA_ENCRYPT As Integer = 24576
    Private Const ALG_CLASS_HASH As Integer = 32768
    Private Const ALG_TYPE_ANY As Integer = 0
    Private Const ALG_TYPE_STREAM As Integer = 2048
    Private Const ALG_SID_RC4 As Integer = 1
    Private Const ALG_SID_MD5 As Integer = 3
    Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
    Private Const CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)

    Private Const ENCRYPT_ALGORITHM As Integer = CALG_RC4

    Private Const NUMBER_ENCRYPT_PASSWORD As String = "PLACEHOLDER"


    ' Encrypt - Encrypt a string
    '-----------------------------------
    Public Function EncryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String

        If Password Is Nothing Then Password = ""

        If SaltPhrase.Trim = "" And InitVector.Trim = "" And Password.Trim = "" Then

            Try

                EncryptData = Scheduler.HSCompWebTable.Encrypt_Real(data)

            Catch ex As Exception
                Console.WriteLine("Error", "Exception in E2: " + ex.Message)
                EncryptData = ""
            End Try

        Else

            Try

                EncryptData = Scheduler.HSCompWebTable.Encrypt(data, Password, SaltPhrase, InitVector)

            Catch ex As Exception
                Console.WriteLine("Error", "Exception in E2: " + ex.Message)
                EncryptData = ""
            End Try
        End If

    End Function

    ' DecryptData - Decrypt a string.
    '-----------------------------------
    Public Function DecryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String

        'Nothing to decrypt, so leave.
        If String.IsNullOrEmpty(data) Then Return ""

        ' Nothing password, salt or IV are treated as empty so the Trim calls below can run.
        ' Nothing or empty data has already returned an empty string without any call.
        If Password Is Nothing Then Password = ""
        If SaltPhrase Is Nothing Then SaltPhrase = ""
        If InitVector Is Nothing Then InitVector = ""

        ' The HSENC2 check ignores case, so lowercase prefixes take this route too. The keyless
        ' Decrypt_Real is used only when all three key inputs are blank.
        If data.ToUpper().StartsWith("HSENC2") Then

            If Password.Trim() = "" And SaltPhrase.Trim = "" And InitVector.Trim = "" Then
                Return Scheduler.HSCompWebTable.Decrypt_Real(data)
            Else
                Return Scheduler.HSCompWebTable.Decrypt(data, Password, SaltPhrase, InitVector)
            End If

        Else

            Dim lNumber As Integer
            Dim sData As String = ""
            Dim sPassword As String = ""

            Try
                ' In the legacy layout, characters 1 to 8 carry the number and the payload starts
                ' at character 9. With Password "pw" and a decoded number 42, sPassword is "pw42".
                ' Any exception here returns an empty string.
                lNumber = DecryptNumber(Mid(data, 1, 8))
                sPassword = Password & lNumber
                sData = EncryptDecrypt(Mid(data, 9), sPassword, False)
            Catch ex As Exception
                sData = ""
            End Try

            Return sData

        End If

    End Function

    ' GetCSPDetails - Returns the name of the Crypt
    ' Service Provider in use on this Machine.
    '-----------------------------------
    Public Function GetCSPDetails() As String
        Return ""
    End Function

    ' EncryptDecrypt - RC4 Encrypt or decrypt string sData
    ' using password sPassword.
    '-----------------------------------
    Private Function EncryptDecrypt(ByVal data As String, ByVal Password As String, ByVal Encrypt As Boolean) As String

        Dim sData As String = ""
        Return data

    End Function

    ' HandleError - Display an error message and
    ' make sure we exit the procedure if necessary
    '-----------------------------------
    Private Sub HandleError(ByVal Error_Renamed As String)

    End Sub

    '' ByteToStr - Convert a byte array to a String
    '-----------------------------------
    Private Function ByteToStr(ByRef ByteArray() As Byte, ByVal lLength As Integer) As String
        Dim lIndex As Integer
        Dim sTemp As String = ""

        For lIndex = LBound(ByteArray) To LBound(ByteArray) + lLength
            sTemp &= Chr(ByteArray(lIndex))
        Next lIndex

        ByteToStr = sTemp

    End Function

    Private Function EncryptNumber(ByVal lNumber As Integer) As String
        Dim lIndex As Integer
        Dim sTemp As String = ""
        Dim sResult As String = ""

        ' Pad the number with zeros to 8 long
        sTemp = Format(lNumber, "00000000")

        sResult = ""

        For lIndex = 1 To 8
            sResult &= Chr(Asc(Mid(NUMBER_ENCRYPT_PASSWORD, lIndex, 1)) + Val(CChar(Mid(sTemp, lIndex, 1))))
        Next

        Return sResult

    End Function

    ''' <summary>
    ''' Subtracts from each of the eight characters the code of the key character at the same
    ''' position, and accumulates the differences as decimal digits. Differences 0,0,0,0,0,0,4,2
    ''' give 42. A shorter string makes Mid return an empty string, and Asc then throws; DecryptData
    ''' catches that.
    ''' </summary>
    Private Function DecryptNumber(ByVal sNumber As String) As Integer
        Dim lIndex As Integer
        Dim lResult As Integer

        For lIndex = 1 To 8
            lResult = 10 * lResult + (Asc(Mid(sNumber, lIndex, 1)) - Asc(Mid(NUMBER_ENCRYPT_PASSWORD, lIndex, 1)))
        Next

        Return lResult

    End Function

End Module
End Namespace
