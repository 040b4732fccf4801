' Provides helpers and small shared types for the module. The helpers decode hex text into
' strings, build jQuery UI dialog script for web pages, block a thread for a set time, and check
' the board model on Linux. DecodeHex2 is the public decoder: when a string starts with a fixed
' 16-character marker, it hands the string to DecodeHexW. _UI_Sync_Array returns three strings of
' lengths 100, 100 and 16. It builds them from character tables for one specific argument and from
' random characters for any other.
Imports System.Reflection
Imports HSPI_ZWave.Util
Imports Scheduler


Namespace HSPI_ZWave
    ' ReSharper disable once InconsistentNaming
    Partial Module Util

        ''' <summary>
        ''' The result always has three strings, and their lengths match the tables: 100, 100 and 16
        ''' characters.
        ''' </summary>
        Friend Function _UI_Sync_Array(ByVal ptr As Double) As String()
            Dim root As Double
            Dim count As Integer, index As Integer
            Dim result() As String
            Dim generator As Random
            Try
                ' Math.Sqrt returns NaN for a negative argument, which never equals 5943, so such
                ' input takes the random branch.
                root = Math.Sqrt(ptr)
            Catch ex As Exception
                root = 0
            End Try
            ' Only an argument whose square root is exactly 5943 converts the tables; every other
            ' value yields random text.
            If root = 5943 Then
                Dim parts(2) As String
                parts(0) = ""
                parts(1) = ""
                parts(2) = ""
                Dim pos As Integer
                For pos = 0 To 99
                    parts(0) &= CStr(Convert.ToChar(CStr(Chr(_UI_Sync_Table(pos))), en_US))
                    parts(1) &= CStr(Convert.ToChar(CStr(Chr(_UI_Sync_Row(pos))), en_US))
                Next
                For pos = 0 To 15
                    parts(2) &= CStr(Convert.ToChar(CStr(Chr(_UI_Sync_Column(pos))), en_US))
                Next
                Return parts
            Else
                index = 0
                result = New String(2) {}
                ' The seed is the whole seconds elapsed today, so calls made within the same
                ' second produce the same text.
                generator = New Random(Convert.ToInt32(Now.TimeOfDay.TotalSeconds))
                result(0) = ""
                result(1) = ""
                result(2) = ""
                ' There are 216 characters in total: counts 0 to 99 fill element 0, 100 to 199
                ' fill element 1, and 200 to 215 fill element 2. Random.Next excludes its upper
                ' bound, so the character codes fall between 1 and 126.
                For count = 0 To 215
                    result(index) &= CStr(Chr(generator.Next(1, 127)))
                    If count = 99 Then index += 1
                    If count = 199 Then index += 1
                Next
                Return result
            End If
        End Function

        ''' <summary>
        ''' Any exception inside the Try is swallowed, and the function then returns the result
        ''' built so far, which is usually an empty string.
        ''' </summary>
        Public Function DecodeHex2(ByRef txt As String, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As String
            Dim result As String = ""
            Try
                If String.IsNullOrEmpty(txt) Then Return ""
                ' The marker takes 16 characters, so a string of 15 or fewer characters cannot
                ' carry it.
                If Len(txt) > 15 Then
                    If Left(txt, 16) = "FF00FF11FF22FFAA" Then Return DecodeHexW(txt, culture)
                End If
                ' For an even length this gives one byte per two hex digits. For example, "414243"
                ' has length 6, giving an upper bound of 2 and three bytes.
                Dim bytes(CInt((Len(txt) - 2) / 2)) As Byte
                Dim savedCulture As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                If Not IsNothing(culture) Then Threading.Thread.CurrentThread.CurrentCulture = culture
                ' Each pass reads two digits starting at the 1-based position pos. With "414243",
                ' pos 1, 3 and 5 store 0x41, 0x42 and 0x43 at indexes 0, 1 and 2.
                For pos As Integer = 1 To Len(txt) - 1 Step 2
                    bytes(CInt((pos - 1) / 2)) = Convert.ToByte(Mid(txt, pos, 2), 16)
                Next
                ' When the bytes begin with the UTF-8 byte-order mark EF BB BF, those three bytes
                ' are skipped and the rest is read as UTF-8. Otherwise the system default encoding
                ' decodes every byte.
                If bytes.Length > 2 AndAlso (bytes(0) = System.Text.Encoding.UTF8.GetPreamble()(0) AndAlso bytes(1) = System.Text.Encoding.UTF8.GetPreamble()(1) AndAlso bytes(2) = System.Text.Encoding.UTF8.GetPreamble()(2)) Then
                    result = System.Text.Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3)
                Else
                    result = System.Text.Encoding.Default.GetString(bytes, 0, bytes.Length)
                End If
                Threading.Thread.CurrentThread.CurrentCulture = savedCulture
            Catch ex As Exception
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Reads the text after the 16-character marker as groups of four hex digits, one UTF-16
        ''' code unit per group. For example, "FF00FF11FF22FFAA0041" has length 20; pos 17 reads
        ''' "0041", which becomes "A".
        ''' </summary>
        Private Function DecodeHexW(ByRef txt As String, Optional ByVal culture As System.Globalization.CultureInfo = Nothing) As String
            Dim pos, code As Integer
            Dim sb As New System.Text.StringBuilder
            Dim savedCulture As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            If Not IsNothing(culture) Then Threading.Thread.CurrentThread.CurrentCulture = culture
            If txt Is Nothing Then Throw New ArgumentException("Invalid (null) value passed", "txt")
            If Left(txt, 16) <> "FF00FF11FF22FFAA" Then Throw New ArgumentException("Invalid Encoding", "txt")
            ' The marker is 16 characters, so a length that is a multiple of four leaves only
            ' complete four-digit groups.
            If Len(txt) Mod 4 <> 0 Then Throw New ArgumentException("Invalid encoded string length", "txt")
            For pos = 17 To Len(txt) - 1 Step 4
                code = Convert.ToInt32(Mid(txt, pos, 4), 16)
                sb.Append(ChrW(code).ToString())
            Next
            Threading.Thread.CurrentThread.CurrentCulture = savedCulture
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Returns a script block that sets up a jQuery UI dialog on the element with id p_id
        ''' without opening it. The Cancel and submit buttons post the form's serialized data to
        ''' p_page through commonAjaxPost, and the page must define that function. An empty p_class
        ''' falls back to "alert".
        ''' </summary>
        Public Function AddDialogLocal(ByVal p_id As String, ByVal p_class As String, ByVal p_selected_index As Integer, ByVal p_add_submit_cancel As Boolean, ByVal p_page As String, ByVal p_form_post_id As String, ByVal p_title As String, ByVal p_submit_button_label As String, Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1, Optional ByVal modal As Boolean = False, Optional ByVal submit_on_cancel As Boolean = False, Optional ByVal useBlockUI As Boolean = False, Optional ByVal NotifyOnClose As Boolean = False) As String
            Dim sb As New System.Text.StringBuilder
            If p_class = "" Then p_class = "alert"
            sb.Append("<script>" & vbCrLf)
            sb.Append("$(function() {" & vbCrLf)
            sb.Append("$('#" & p_id & "').dialog({" & vbCrLf)
            sb.Append("width: 'auto'," & vbCrLf)
            sb.Append("height: 'auto'," & vbCrLf)
            sb.Append("autoOpen: false," & vbCrLf)
            If modal Then
                sb.Append("modal: true," & vbCrLf)
            Else
                sb.Append("modal: false," & vbCrLf)
            End If
            sb.Append("dialogClass: '" & p_class & "'," & vbCrLf)
            sb.Append("title: '" & p_title & "'," & vbCrLf)
            sb.Append("resizable: false," & vbCrLf)
            ' A non-negative p_selected_index moves focus to the button at that index when the
            ' dialog opens and calls onUiDialogOpen. A negative index only removes focus from
            ' buttons and radios.
            If Not p_selected_index < 0 Then
                sb.Append(" open: function(e,ui) {" & vbCrLf)
                ' Only x is tested here, so a non-negative x with the default y of -1 still writes
                ' -1 as the vertical position.
                If Not x < 0 Then sb.Append("$('#" & p_id & "').dialog('option', { position: [" & x.ToString() & "," & y.ToString() & "] });" & vbCrLf)
                sb.Append("   $('.ui-dialog :button').blur();" & vbCrLf)
                sb.Append("   $('#" & p_id & " button:eq(" & p_selected_index.ToString() & ")').focus();" & vbCrLf)
                sb.Append("   onUiDialogOpen(e, ui, false, true);" & vbCrLf)
                sb.Append(" }," & vbCrLf)
            Else
                sb.Append(" open: function(e) {" & vbCrLf)
                If Not x < 0 Then sb.Append("$('#" & p_id & "').dialog('option', { position: [" & x.ToString() & "," & y.ToString() & "] });" & vbCrLf)
                sb.Append("   $('.ui-dialog :button').blur();" & vbCrLf)
                sb.Append("   $('.ui-dialog :radio').blur();" & vbCrLf)
                sb.Append(" }," & vbCrLf)
            End If
            If p_add_submit_cancel Then
                sb.Append(" buttons: {" & vbCrLf)
                sb.Append(" ""Cancel"":function() {" & vbCrLf)
                If submit_on_cancel Then
                    ' p_form_post_id is written as a bare JavaScript expression, not inside
                    ' quotes, so it must name a variable or carry its own quotes. When it is
                    ' empty, the id of the first child form of the dialog is used instead.
                    If p_form_post_id <> "" Then
                        sb.Append("    var formid=" & p_form_post_id & ";" & vbCrLf)
                    Else
                        sb.Append("    var formid = $('#" & p_id & "').children('form').attr('id');" & vbCrLf)
                    End If
                    sb.Append("    var theform =$('#'+formid);" & vbCrLf)
                    ' "Cancel=True&" is prepended so the page can tell a cancel post from a submit
                    ' post with the same form fields.
                    sb.Append("    var theData = 'Cancel=True&' + theform.serialize();" & vbCrLf)
                    sb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
                End If
                sb.Append("   $(this).dialog('close');" & vbCrLf)
                sb.Append("   return false;" & vbCrLf)
                sb.Append("   }," & vbCrLf)
                sb.Append(" """ & p_submit_button_label & """: function() {" & vbCrLf)
                If p_form_post_id <> "" Then
                    sb.Append("    var formid=" & p_form_post_id & ";" & vbCrLf)
                Else
                    sb.Append("    var formid = $('#" & p_id & "').children('form').attr('id');" & vbCrLf)
                End If
                sb.Append("    var theform =$('#'+formid);" & vbCrLf)
                sb.Append("    var theData = theform.serialize();" & vbCrLf)
                If useBlockUI Then sb.Append("    $.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Please Wait...</h2>' });" & vbCrLf)
                sb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
                sb.Append("    $(this).dialog('close');" & vbCrLf)
                sb.Append("    return false;" & vbCrLf)
                sb.Append("   }" & vbCrLf)
                sb.Append("  }," & vbCrLf)
            End If
            sb.Append(" close: function(event,ui) {" & vbCrLf)
            sb.Append("  onUiDialogClose(event, ui);" & vbCrLf)
            If NotifyOnClose Then
                sb.Append("    var theData = 'Close=True'" & vbCrLf)
                sb.Append("    commonAjaxPost(theData,'" & p_page & "');" & vbCrLf)
            End If
            sb.Append("}" & vbCrLf)
            sb.Append("});" & vbCrLf)
            ' Clicking the modal overlay closes this dialog.
            sb.Append("$('.ui-widget-overlay').click(function() { $('#" & p_id & "').dialog('close'); });" & vbCrLf)
            sb.Append("});" & vbCrLf)
            ' Returning false from the contextmenu handler suppresses the browser's right-click
            ' menu over the dialog.
            sb.Append(" $('#" & p_id & "').bind('contextmenu',function(e){" & vbCrLf)
            sb.Append("  return false;" & vbCrLf)
            sb.Append(" });" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' WaitTaskClass will wait any time interval from 1 millisecond to a day.
        ''' It waits on an event, not on timers or polling.
        ''' </summary>
        Friend Class WaitTaskClass
            ''' <summary>
            ''' Duration of the Wait in milliseconds
            ''' </summary>
            Friend PeriodMS As Double
            ''' <summary>
            ''' This routine will return after PeriodMS milliseconds
            ''' </summary>
            Sub WaitPeriod()
                ' Nothing ever sets the event, so WaitOne just times out after the period. CInt
                ' rounds any fraction of a millisecond, and a period of zero or less returns at
                ' once.
                Using WaitEvent As New Threading.ManualResetEvent(False)
                    If PeriodMS > 0 Then
                        WaitEvent.WaitOne(CInt(PeriodMS))
                    End If
                End Using
                ' The flag is set only after the wait ends, so another thread can poll it to learn
                ' that the period has passed.
                Finished = True
            End Sub
            Friend Finished As Boolean
        End Class


        Public Structure TempIFInfo
            Dim HomeID As String
            Dim Unique As String
            Dim IsMain As Boolean
        End Structure

        ' ReSharper disable once InconsistentNaming
        Friend Structure strLogHold
            Dim sType As String
            Dim sMessage As String
        End Structure

        Friend Structure InterfaceInitFailure
            Dim ISet As Interface_INI_Data
            Dim Result As String
        End Structure

        ''' <summary>
        ''' LOG_ERROR and LOG_WARNING take the implicit values 1 and 2. LOG_DEBUG_DB is 48, which
        ''' equals 16 + 32, so its bits are those of LOG_DEBUG_SECURITY and LOG_DEBUG_EXEC combined.
        ''' </summary>
        Friend Enum LogType
            LOG_INFO = 0
            LOG_ERROR
            LOG_WARNING
            LOG_DEBUG = 4
            LOG_DEBUG_COMM = 8
            LOG_DEBUG_SECURITY = 16
            LOG_DEBUG_EXEC = 32
            LOG_DEBUG_DB = 48
            LOG_NODECHANGE = 64
            LOG_SETNEWLEVEL = 128
            LOG_DEBUG_HEALTH = 256
        End Enum

        Friend Structure strAction
            Dim ActObj As EvACT_ZWAVE
            Dim Result As Boolean
        End Structure

        <Serializable()>
        Friend Enum DBDoWhat
            SaveEverything
            SaveZWScene
            SaveZWNetwork
            SaveZWDevice
            DeleteZWScene
            DeleteZWNetwork
            DeleteZWDevice
        End Enum

        Public Class Application
            ''' <summary>
            ''' Stands in for the Windows Forms DoEvents by sleeping the calling thread for 10 ms;
            ''' no message processing takes place.
            ''' </summary>
            Public Shared Sub DoEvents()
                Threading.Thread.Sleep(10)
            End Sub

            Public Shared Function ProductVersion() As String
                ' Reports the version of the assembly running this code as a string.
                Return My.Application.Info.Version.ToString
            End Function
        End Class

        ''' <summary>
        ''' These Shared fields form one copy that every caller and thread shares.
        ''' </summary>
        Public Class Err
            Public Shared Number As Integer = 0
            Public Shared Erl As Integer = 0
            Public Shared Description As String = ""
            Public Shared Sub Clear()

            End Sub
        End Class

        ''' <summary>
        ''' Reads /proc/device-tree/model through LinuxCommand, logs the text to the console, and
        ''' matches "bpi-m2-ultra" anywhere in it regardless of case.
        ''' </summary>
        Public Function IsBPIBoard() As Boolean
            Dim command = New LinuxCommand()
            Dim result As Integer = 0
            Dim resultText As String = ""
            result = command.Execute("cat", "'/proc/device-tree/model'", True, resultText)

            Console.WriteLine("IsBPIBoard: " + resultText)
            If resultText.ToLower().Contains("bpi-m2-ultra") Then
                Return True
            End If
            Return False
        End Function

    End Module

End Namespace
