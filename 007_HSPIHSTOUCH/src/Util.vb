Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports HomeSeerAPI

''' <summary>
''' The plug-in's shared host objects and helpers: the HomeSeer connection, the stored event
''' action data and the HTML pieces of the config page.
''' </summary>
Public Module Util
    Public hs As IHSApplication
    Public callback As IAppCallbackAPI
    Public instance As String = ""
    Public gEXEPath As String = ""

    ''' <summary>The plug-in runs in HomeSeer's folder, which holds Config, html, scripts and Logs.</summary>
    Public Sub GetEXEPath()
        gEXEPath = hs.GetAppPath()
    End Sub

    ''' <summary>Values stored under form field names; adding a key again replaces its value.</summary>
    <Serializable()> Public Class hsCollection
        Private ReadOnly items As New Dictionary(Of String, Object)

        Public ReadOnly Property Keys As ICollection(Of String)
            Get
                Return items.Keys
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As String) As Object
            Get
                Dim value As Object = Nothing
                items.TryGetValue(key, value)
                Return value
            End Get
        End Property

        Public Sub Add(ByVal value As Object, ByVal key As String)
            items(key) = value
        End Sub
    End Class

    ''' <summary>One event action's settings, kept by HomeSeer as DataIn/DataOut bytes.</summary>
    <Serializable()> Public Class action
        Inherits hsCollection
    End Class

    Public Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False
        Try
            Using stream As New MemoryStream()
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(stream, ObjIn)
                bteOut = stream.ToArray()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        If bteIn Is Nothing OrElse bteIn.Length = 0 Then Return False
        Using stream As New MemoryStream(bteIn)
            Dim formatter As New BinaryFormatter()
            ObjOut = formatter.Deserialize(stream)
        End Using
        Return True
    End Function

    ''' <summary>Splits url-encoded form data into name/value pairs.</summary>
    Public Sub GetFormData(ByVal data As String, ByRef count As Integer, ByRef pairs() As Pair)
        Dim fields As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(If(data, ""))
        count = fields.Count
        ReDim pairs(Math.Max(count - 1, 0))
        For i As Integer = 0 To count - 1
            pairs(i) = New Pair With {.Name = fields.GetKey(i), .Value = fields(i)}
        Next
    End Sub

    Public Enum HTML_Align
        LEFT = 1
        CENTER = 2
        RIGHT = 3
    End Enum

    Public Function HTML_StartTable(Optional ByVal border As Integer = 0, Optional ByVal cellpadding As Integer = 0, Optional ByVal widthPercent As Integer = 0,
                                    Optional ByVal style As String = "", Optional ByVal className As String = "") As String
        Return "<table border=""" & border & """ cellpadding=""" & cellpadding & """" & If(widthPercent > 0, " width=""" & widthPercent & "%""", "") &
            If(style <> "", " style=""" & style & """", "") & If(className <> "", " class=""" & className & """", "") & ">"
    End Function

    Public Function HTML_StartRow() As String
        Return "<tr>"
    End Function

    Public Function HTML_StartCell(ByVal className As String, ByVal colspan As Integer, Optional ByVal align As HTML_Align = HTML_Align.LEFT,
                                   Optional ByVal nowrap As Boolean = False, Optional ByVal rowspan As Integer = 1, Optional ByVal style As String = "") As String
        Return "<td class=""" & className & """ colspan=""" & colspan & """ rowspan=""" & rowspan & """ align=""" & align.ToString().ToLower() & """" &
            If(nowrap, " nowrap", "") & If(style <> "", " style=""" & style & """", "") & ">"
    End Function

    ''' <summary>Turns a name into hex digits so that it can be part of a form control's id.</summary>
    Public Function EncodeHex(ByVal text As String) As String
        Return BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(text)).Replace("-", "")
    End Function

    Public Function DecodeHex(ByVal hex As String) As String
        Dim bytes(hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return Text.Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>The levels of a HomeSeer user that a client may not log in with.</summary>
    Public Enum UserRight
        User_Invalid = 0
        User_Guest = 1
        User_Guest_Local = 5
    End Enum

    ''' <summary>The user's rights from HomeSeer's user list ("name|rights,..."); an unknown user is invalid.</summary>
    Public Function GetUserRight(ByVal name As String) As UserRight
        For Each entry As String In hs.GetUsers().Split(","c)
            Dim parts() As String = entry.Split("|"c)
            If parts.Length = 2 AndAlso parts(0).Trim.ToLower = name.ToLower Then Return CType(CInt(parts(1)), UserRight)
        Next
        Return UserRight.User_Invalid
    End Function
End Module

''' <summary>The delimiters of the touch-client protocol, which Microsoft.VisualBasic doesn't name.</summary>
Public Module ProtocolChars
    Public Const stx As String = ChrW(2)
    Public Const vbStx As String = ChrW(2)
    Public Const vbEtx As String = ChrW(3)
    Public Const vbEot As String = ChrW(4)
End Module

Public Class ControlChars
    Public Const Stx As String = ChrW(2)
End Class

Public Class Constants
    Public Const vbStx As String = ChrW(2)
End Class

''' <summary>The commands of the playercommand request, by number.</summary>
Public Enum music_commands
    music_cmd_play = 1
    music_cmd_pause = 2
    music_cmd_playifpaused = 3
    music_cmd_stopplay = 4
    music_cmd_tracknext = 5
    music_cmd_trackprev = 6
    music_cmd_startplay = 7
    music_cmd_volumeup = 8
    music_cmd_volumedown = 9
    music_cmd_mute = 10
    music_cmd_unmute = 11
    music_cmd_shuffletoggle = 12
    music_cmd_shuffle = 13
    music_cmd_repeat = 14
    music_cmd_volume = 15
    music_cmd_skiptotrack = 16
    music_cmd_GotoPosition = 17
    music_cmd_queadd = 18
End Enum

''' <summary>AES decryption of Base64 text: the key is the SHA-256 of the key text, the data an IV and the cipher text.</summary>
Public Class AES
    Private ReadOnly key() As Byte

    Public Sub New(ByVal keyText As String)
        Using sha As SHA256 = SHA256.Create()
            key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(keyText))
        End Using
    End Sub

    Public Function DecryptFromBase64(ByVal data As String) As String
        Dim bytes() As Byte = Convert.FromBase64String(data)
        Using cipher As Global.System.Security.Cryptography.Aes = Global.System.Security.Cryptography.Aes.Create()
            cipher.Key = key
            Dim iv(15) As Byte
            Array.Copy(bytes, iv, 16)
            cipher.IV = iv
            Using decryptor As ICryptoTransform = cipher.CreateDecryptor()
                Return Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(bytes, 16, bytes.Length - 16))
            End Using
        End Using
    End Function
End Class

''' <summary>Reads an RSS feed's XML into a DataSet, one table per element kind.</summary>
Public Class clsRSSParser
    Public Function ProcessData(ByVal data As String) As Data.DataSet
        Dim ds As New Data.DataSet
        ds.ReadXml(New Xml.XmlTextReader(New StringReader(data)) With {.XmlResolver = Nothing})
        Return ds
    End Function
End Class
